Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
''' <summary>
''' Shared helpers for worksheet handling. Most overloads act on the active workbook or active sheet
''' of ExcelProviders.Application, so the result depends on what is active when they are called.
''' </summary>
Public Class ExcelSheetManager

    '''--------------------------------------------------------------------
    '''<summary>
    ''' Name of worksheet containing validation data for drop down list boxes.
    ''' The validation data is shifted far to the right
    '''  In the worksheet but is maintained in a worksheet so that ranges 
    '''  can be shared with validation lists.
    '''</summary>
    '''--------------------------------------------------------------------
    Public Const ValidationListSheetName As String = "xdifValidationLists"

    '''--------------------------------------------------------------------
    '''<summary>   
    ''' Name of Import sheet used by xdif to import existing data to 
    ''' a BaseDataSet
    '''</summary>
    '''--------------------------------------------------------------------
    Public Const ImportSheetName As String = "Import Sheet"

    '''--------------------------------------------------------------------
    '''<summary>
    ''' Name of worksheet used by xdif when doing any processing that requires
    ''' a data entry form and decisions by a user beyond the scope of Wizards
    ''' and UserForms, like setting data validation or auditing cells.
    '''</summary>
    '''--------------------------------------------------------------------
    Public Const AutomationSheetName As String = "Automation"

    ''' <summary>
    ''' Temporary name that SwapSheetNames uses so the two sheets never hold the same name at once.
    ''' It is built once per process from the milliseconds elapsed since a fixed base date, which
    ''' makes a clash with a real sheet name unlikely.
    ''' </summary>
    Private Shared ReadOnly _dummyWorksheetName As String = "Dummy" & DateTime.Now.Subtract(New DateTime(2011, 1, 1)).TotalMilliseconds


    '''--------------------------------------------------------------------
    '''<summary>
    ''' If the configuration file designates showing the xdif sheets, then 
    ''' they are shown when activating a workbook.
    '''</summary>
    '''--------------------------------------------------------------------
    Public Shared ReadOnly Property ShowInsightSheets() As Boolean
        Get
            ' TryParse sets showSheets to False when the setting is missing or is not "True"/"False", so
            ' the sheets stay hidden by default.
            Dim showSheets As Boolean
            Boolean.TryParse(System.Configuration.ConfigurationManager.AppSettings("ShowInsightSheets"), showSheets)
            Return showSheets
        End Get
    End Property

    '''--------------------------------------------------------------------
    '''<summary>
    ''' Replaces invalid characters from the equivalent characters in Excel.
    '''</summary>
    '''<param name="sheetName">The sheetname to check.</param>
    '''<returns>Sheetname with invalid characters replaced.</returns>
    '''--------------------------------------------------------------------
    Public Shared Function ReplaceInvalidSheetCharacters(ByVal sheetName As String) As String
        ' Uses a single space as the replacement, so "Q1/Q2" becomes "Q1 Q2".
        Return ReplaceInvalidSheetCharacters(sheetName, " ")
    End Function

    '''--------------------------------------------------------------------
    '''<summary>
    ''' Replaces invalid characters from the equivalent characters in Excel.
    '''</summary>
    '''<param name="sheetName">The sheetname to check.</param>
    '''<returns>Sheetname with invalid characters replaced.</returns>
    '''--------------------------------------------------------------------
    Public Shared Function ReplaceInvalidSheetCharacters(ByVal sheetName As String, ByVal replaceWith As String) As String
        ' A null name is rejected here rather than failing inside the Replace chain.
        If sheetName Is Nothing Then
            Throw New ArgumentNullException("sheetName")
        End If

        ' Replaces each of : \ / ? * [ ] and the apostrophe. The length is kept when replaceWith
        ' is one character, and it can change if replaceWith is longer or empty.
        Return sheetName.Replace(":", replaceWith).Replace("\", replaceWith).Replace("/", replaceWith).Replace("?", replaceWith).Replace("*", replaceWith).Replace("[", replaceWith).Replace("]", replaceWith).Replace("'", replaceWith)
    End Function

    '''--------------------------------------------------------------------
    '''<summary>
    ''' Swaps sheet names
    '''</summary>
    ''' <param name="sheet1"></param>
    ''' <param name="sheet2"></param>
    '''--------------------------------------------------------------------
    Public Shared Sub SwapSheetNames(ByVal sheet1 As IWorksheet, ByVal sheet2 As IWorksheet)
        ' Both names are captured before any rename, because each RenameSheet call changes the
        ' sheet's Name.
        Dim sh1 As String = sheet1.Name
        Dim sh2 As String = sheet2.Name

        ' Moving sheet1 to the temporary name first frees sh1, so sheet2 can take it without
        ' RenameSheet treating it as a duplicate and adding a " (n)" suffix. The order of the
        ' three renames matters.
        RenameSheet(sheet1, _dummyWorksheetName)
        RenameSheet(sheet2, sh1)
        RenameSheet(sheet1, sh2)

    End Sub

    '''--------------------------------------------------------------------
    '''<summary>
    ''' Removes the workbook name from the name of a sheet
    '''</summary>
    '''<param name="fullSheetName"></param>
    '''--------------------------------------------------------------------
    Public Shared Function RemoveWorkbookName(ByVal fullSheetName As String) As String
        ' get the workbook name
        Dim workbookName As String = fullSheetName.Split("]"c)(0) & "]"

        ' Strips the text up to and including the first "]" of fullSheetName, then every
        ' doubled apostrophe. With a prefix of "[Book1]", "[Book1]Data" becomes "Data".
        Return fullSheetName.Replace(workbookName, "").Replace("''", "")
    End Function

    '''--------------------------------------------------------------------
    '''<summary>
    ''' Gets a list of names of all sheets in active workbook
    '''</summary>
    '''--------------------------------------------------------------------
    Public Shared Function AllSheetNames() As IList(Of String)
        Return AllSheetNames(ExcelProviders.Application.ActiveWorkbook)
    End Function

    '''--------------------------------------------------------------------
    '''<summary>
    ''' Gets a list of names of sheets in the passed workbook
    '''</summary>
    '''--------------------------------------------------------------------
    Public Shared Function AllSheetNames(ByVal workbook As IWorkbook) As IList(Of String)
        ' Returns a new list in the order of the Worksheets collection, so later changes to the
        ' workbook do not affect it.
        Return (From item As IWorksheet In workbook.Worksheets Select item.Name).ToList()
    End Function

    '''--------------------------------------------------------------------
    '''<summary>
    ''' Returns the name of the active sheet
    '''</summary>
    '''--------------------------------------------------------------------
    Public Shared Function ActiveSheetName() As String
        Return ExcelProviders.Application.ActiveSheet.Name
    End Function

    '''--------------------------------------------------------------------
    '''<summary>
    ''' Returns the full name of the active sheet
    '''</summary>
    '''--------------------------------------------------------------------
    Public Shared Function ActiveSheetFullName() As String
        ' The two names are joined with no separator between them.
        Return ExcelProviders.Application.ActiveWorkbook.Name & ExcelProviders.Application.ActiveSheet.Name
    End Function

    '''--------------------------------------------------------------------
    '''<summary>
    ''' Inserts a worksheet with the given name, or activeSheetName 
    ''' if name = null, AFTER the active worksheet.
    '''</summary>
    ''' <param name="name">Name to give the sheet</param>
    '''<returns>The final name of the sheet.</returns>
    '''--------------------------------------------------------------------
    Public Shared Function InsertSheet(ByVal name As String) As String
        ' Passes no before or after sheet, so the placement is whatever Worksheets.Add does with
        ' neither given. The sheet is not activated here.
        Return InsertSheet(ExcelProviders.Application.ActiveWorkbook, name, Nothing, Nothing, False)
    End Function

    '''--------------------------------------------------------------------
    '''<summary>
    ''' Inserts a worksheet with the given name, or activeSheetName 
    ''' if name = null, at the position represented.
    '''</summary>
    ''' <param name="workbook">The workbook to Insert the sheet into</param>
    ''' <param name="name">Name to give the sheet</param>
    ''' <param name="position">Position to Insert sheet</param>
    '''<returns>The final name of the sheet.</returns>
    '''--------------------------------------------------------------------
    Public Shared Function InsertSheet(ByVal workbook As IWorkbook, ByVal name As String, ByVal position As Integer) As String
        ' A position past the last index appends the new sheet after the last sheet. Any other
        ' position places the new sheet in front of the sheet currently at that index.
        If (position >= workbook.Worksheets.Count) Then
            Return InsertSheet(workbook, name, Nothing, workbook.Worksheets.Last(), False)
        Else
            ' hacky puts the sheet right before the indicated sheet.
            Return InsertSheet(workbook, name, workbook.Worksheets(position), Nothing, False)
        End If
    End Function

    '''--------------------------------------------------------------------
    '''<summary>
    ''' Inserts a worksheet with the given name, or activeSheetName 
    ''' if name = null, after the given afterSheet, or at the end
    '''</summary>
    ''' <param name="workbook">The workbook to Insert the sheet into</param>
    ''' <param name="name">Name to give the sheet</param>
    ''' <param name="beforeSheet">Sheet BEFORE which to insert new sheet</param>
    ''' <param name="afterSheet">Sheet AFTER which to insert new sheet</param>
    '''<returns>The final name of the sheet.</returns>
    '''--------------------------------------------------------------------
    Public Shared Function InsertSheet(ByVal workbook As IWorkbook, ByVal name As String, Optional ByVal beforeSheet As IWorksheet = Nothing, Optional ByVal afterSheet As IWorksheet = Nothing, Optional ByVal activate As Boolean = False) As String
        Dim result As String
        ' Adds exactly one sheet. When both beforeSheet and afterSheet are Nothing, the placement
        ' is left to Add.
        Dim newSheet As IWorksheet = workbook.Worksheets.Add(beforeSheet, afterSheet, 1)

        If activate Then
            newSheet.Activate()
        End If

        If (Not name Is Nothing) Then
            ' The returned name can differ from name, because RenameSheet replaces invalid
            ' characters, truncates to 31 characters and may add a " (n)" suffix.
            result = RenameSheet(newSheet, name)
        Else
            ' With no name given, this returns the active sheet's name, which matches the new
            ' sheet only if the new sheet is the active one.
            result = ActiveSheetName()
        End If
        Return result
    End Function

    '''--------------------------------------------------------------------
    '''<summary>
    ''' Renames the active sheet with the name given.  If a sheet with
    ''' this name already exists, then the name is appended with 
    ''' properly named sheet.
    '''</summary>
    ''' <param name="newName">New name of sheet</param>
    '''<returns>String containing new name given to the sheet</returns>
    '''--------------------------------------------------------------------
    Public Shared Function RenameActiveSheet(ByVal newName As String) As String
        Return RenameSheet(ExcelProviders.Application.ActiveSheet, newName)
    End Function

    '''--------------------------------------------------------------------
    '''<summary>
    ''' Renames a sheet with the name given.  If a sheet with
    ''' this name already exists, then the name is appended with 
    ''' properly named sheet.
    ''' Prevents sheet names with identical names except for other
    ''' invalid characters.
    '''</summary>
    '''--------------------------------------------------------------------
    Public Shared Function RenameSheet(ByVal sheet As IWorksheet, ByRef newName As String) As String
        Dim result As String
        Dim sheetNameAlreadyExists As Boolean
        Dim names As IEnumerable(Of String)
        Dim numExisting As Integer
        Dim index As Integer

        ' An unchanged name returns at once, with no cleaning, truncation or duplicate check.
        If sheet.Name = newName Then
            result = newName
        Else
            ' newName is ByRef, so the caller's variable also receives the cleaned, truncated and
            ' de-duplicated name.
            newName = ReplaceInvalidSheetCharacters(newName)
            newName = Left(newName, 31)
            sheetNameAlreadyExists = False
            names = AllSheetNames(sheet.Parent)
            numExisting = 0

            For Each sheetname As String In names
                ' Counts every sheet whose name contains the first 26 characters of the new name,
                ' ignoring case. This count is the first suffix number tried. The sheet being
                ' renamed is included in the scan.
                If sheetname.ToString().IndexOf(Left(newName, 26), StringComparison.InvariantCultureIgnoreCase) <> -1 Then
                    numExisting = numExisting + 1
                End If
                ' Only an exact, case-insensitive match on another sheet forces a suffix. A name
                ' that merely contains the new name does not.
                If sheetname.ToString().Equals(newName.ToLower(), StringComparison.InvariantCultureIgnoreCase) AndAlso Not sheetname.Equals(sheet.Name) Then
                    sheetNameAlreadyExists = True
                End If
            Next

            If sheetNameAlreadyExists Then
                Dim baseName As String

                ' sheet is an existing sheet, so don't rename this one, but keep increasing
                ' the number until we find a number that hasn't been taken.
                baseName = Left(newName, 31 - (" (" & numExisting.ToString() & ")").Length)                         '' Excel limits to 31 characters
                baseName = baseName & " (" & numExisting.ToString() & ")"
                ' Repeats full passes until one pass finds no sheet containing the candidate,
                ' ignoring case. Each hit raises the number and rebuilds the candidate during the
                ' pass, so a clean final pass is what guarantees the name is free.
                Do
                    Dim nameTaken As Boolean = False
                    For Each sheetname As String In names
                        index = sheetname.ToString().IndexOf(baseName, StringComparison.InvariantCultureIgnoreCase)
                        If index <> -1 Then
                            numExisting = numExisting + 1
                            baseName = Left(newName, 31 - (" (" & numExisting.ToString() & ")").Length)       '' Excel limits to 31 characters
                            baseName = baseName & " (" & numExisting.ToString() & ")"
                            nameTaken = True
                        End If
                    Next

                    If Not nameTaken Then
                        Exit Do
                    End If
                Loop
                newName = baseName
            End If
            sheet.Name = newName
            result = newName
        End If
        Return result
    End Function

    '''--------------------------------------------------------------------
    '''<summary>
    ''' Deletes the indicated worksheet 
    '''</summary>
    ''' <param name="sheetName"></param>
    ''' <returns>True if successful.</returns>
    '''--------------------------------------------------------------------
    Public Overloads Shared Function DeleteSheet(ByVal sheetName As String) As Boolean
        ' Looks the sheet up in the active workbook only.
        Dim sheet As IWorksheet = ExcelProviders.Application.ActiveWorkbook.Worksheets(sheetName)
        Return DeleteSheet(sheet)
    End Function

    '''--------------------------------------------------------------------
    '''<summary>
    ''' Deletes the indicated worksheet 
    '''</summary>
    ''' <param name="worksheet"></param>
    ''' <returns>True if successful.</returns>
    '''--------------------------------------------------------------------
    Public Overloads Shared Function DeleteSheet(ByVal worksheet As IWorksheet) As Boolean
        ' Any exception, including one from hiding or clearing, returns False. Steps already done
        ' are not undone, so a failed delete can leave the sheet hidden and its used range
        ' cleared.
        Dim result As Boolean = True
        Dim state As New ExcelStateManager()

        Try
            worksheet.Visible = xlSheetVisibility.xlSheetHidden
            worksheet.UsedRange.Clear()
            ' Turned off so Excel does not show its delete confirmation prompt.
            ExcelProviders.Application.DisplayAlerts = False
            worksheet.Delete()
        Catch ex As Exception
            result = False
        Finally
            ' Runs on every path, including after an exception.
            state.RestoreFromManual()
        End Try

        Return result
    End Function

    '''--------------------------------------------------------------------
    '''<summary>
    ''' Selects the indicated sheet
    '''</summary>
    '''--------------------------------------------------------------------
    Public Shared Sub SelectSheet(ByVal sheetName As String)
        Dim sheet As IWorksheet = ExcelProviders.Application.ActiveWorkbook.Worksheets(sheetName)
        ' Passing True makes this sheet replace the current sheet selection rather than extend it.
        sheet.Select(True)
    End Sub

    '''--------------------------------------------------------------------
    '''<summary>
    ''' Unhides the indicated sheet
    '''</summary>
    '''--------------------------------------------------------------------
    Public Shared Sub UnhideSheet(ByVal sheetName As String)
        Dim sheet As IWorksheet = ExcelProviders.Application.ActiveWorkbook.Worksheets(sheetName)
        sheet.Visible = xlSheetVisibility.xlSheetVisible
    End Sub

    '''--------------------------------------------------------------------
    '''<summary>
    ''' Hides the indicated sheet
    '''</summary>
    '''--------------------------------------------------------------------
    Public Shared Sub HideSheet(ByVal sheetname As String, Optional ByVal veryHidden As Boolean = False)
        Dim sheet As IWorksheet = ExcelProviders.Application.ActiveWorkbook.Worksheets(sheetname)

        If veryHidden Then
            ' A very hidden sheet does not appear in Excel's Unhide dialog and can be shown again
            ' only from code.
            sheet.Visible = xlSheetVisibility.xlSheetVeryHidden
        Else
            sheet.Visible = xlSheetVisibility.xlSheetHidden
        End If
    End Sub

End Class
End Namespace
