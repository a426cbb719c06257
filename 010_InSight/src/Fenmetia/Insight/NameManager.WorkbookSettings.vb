' Reads and writes settings that a workbook keeps as Excel defined names, for automation, zero
' suppression, refresh behaviour and budget ranges. Most getters evaluate a name through the
' application or a worksheet and check the type of the result, returning a fixed default when the
' name is missing, evaluates to an error or holds another type. The worksheet overloads look only
' at that sheet's own Names collection, while the application overloads go through Evaluate. The
' delete helpers remove names built from a prefix and a two-digit index, at both workbook and
' sheet level, and the Save methods write values back into the active workbook's names.
Imports System.Text.RegularExpressions
Imports Fenmetia.Insight.Interfaces.Excel
Imports Fenmetia.Insight.Configuration
Imports System.Reactive.Linq

Namespace Fenmetia.Insight
Partial Public Class NameManager
    Implements IDisposable

    ''' <summary>
    ''' When the name is absent the result is MultipleSheets. Otherwise the name's value is
    ''' evaluated and its text parsed by enum member name, so text that is not a member name makes
    ''' Enum.Parse throw instead of falling back.
    ''' </summary>
    Public Shared Function GetSheetAutomationType(ByVal workbook As IWorkbook, ByVal index As Integer) As SheetAutomationType
        Dim name = workbook.Names(SheetAutomationTypeName(index))
        Dim automationType As SheetAutomationType = SheetAutomationType.MultipleSheets
        If name IsNot Nothing Then
            automationType = DirectCast(
                [Enum].Parse(automationType.[GetType](),
                             CStr(ExcelProviders.Application.Evaluate(name.Value))),
                SheetAutomationType)
        End If
        Return automationType
    End Function

    Public Shared Function GetAutomationOutputSheetName(ByVal workbook As IWorkbook, ByVal index As Integer) As String
        Dim rval As String = Nothing
        ' The name wrapper is disposed once it has been evaluated. A missing name, or a value that
        ' does not evaluate to a String, gives Nothing.
        Using name = workbook.Names(AutomationOutputSheetName(index))
            If name IsNot Nothing Then
                rval = TryCast(name.Application.Evaluate(name.Value), String)
            End If
        End Using
        Return rval
    End Function

    ''' <summary>
    ''' The Application used for Intersect is taken from the first trigger, which is why the empty
    ''' list is checked first. The loop stops at the first trigger whose range overlaps the given
    ''' range.
    ''' </summary>
    Public Shared Function IsZeroSuppressionTrigger(ByVal range As IRange) As Boolean
        Dim rval As Boolean = False
        Dim triggers = GetZeroSuppressionTriggerNames(range.Worksheet)

        If triggers.Any Then
            Dim app = triggers.First.Application

            For Each trigger In triggers
                If app.Intersect(range, trigger.RefersToRange) IsNot Nothing Then
                    rval = True
                    Exit For
                End If
            Next
        End If
        Return rval
    End Function

    ''' <summary>
    ''' Only the worksheet's own names are scanned. The result is an empty list, never Nothing, when
    ''' none match.
    ''' </summary>
    Public Shared Function GetZeroSuppressionTriggerNames(ByVal worksheet As IWorksheet) As List(Of IName)
        Dim rval As New List(Of IName)

        For Each name In worksheet.Names
            If NameIsZeroSuppressionTrigger(name) Then
                rval.Add(name)
            End If
        Next

        Return rval
    End Function

    ''' <summary>
    ''' The pattern is unanchored, so any name that contains "SuppressionTrigger" followed by at
    ''' least one digit matches. For example "Sheet1!SuppressionTrigger3" matches, and a name ending
    ''' in "SuppressionTrigger" with no digit does not.
    ''' </summary>
    Public Shared Function NameIsZeroSuppressionTrigger(ByVal name As IName) As Boolean
        Const PATTERN = "SuppressionTrigger(\d+)"
        Dim reg As New Regex(PATTERN)
        Return reg.Match(name.Name).Success
    End Function

    ''' <summary>
    ''' Any non-Boolean result, such as an error value for a missing name, counts as True, so
    ''' suppression on refresh is on by default.
    ''' </summary>
    Public Shared Function GetZeroSuppressionOnRefresh(ByVal application As IApplication) As Boolean
        Dim isZeroSuppresionOnRefresh = application.Evaluate(SUPPRESSIONREFRESH)
        If Not TypeOf (isZeroSuppresionOnRefresh) Is Boolean Then
            isZeroSuppresionOnRefresh = True
        End If
        Return CBool(isZeroSuppresionOnRefresh)
    End Function

    ''' <summary>
    ''' Same default of True as the application overload, but the name is evaluated through the
    ''' worksheet.
    ''' </summary>
    Public Shared Function GetZeroSuppressionOnRefresh(ByVal worksheet As IWorksheet) As Boolean
        Dim isZeroSuppresionOnRefresh = worksheet.Evaluate(SUPPRESSIONREFRESH)
        If Not TypeOf (isZeroSuppresionOnRefresh) Is Boolean Then
            isZeroSuppresionOnRefresh = True
        End If
        Return CBool(isZeroSuppresionOnRefresh)
    End Function

    ''' <summary>
    ''' A non-Boolean result defaults to False here, unlike the suppression-on-refresh getters.
    ''' </summary>
    Public Shared Function GetSuppressPressed(ByVal application As IApplication) As Boolean
        Dim isSuppressPressed = application.Evaluate(SuppressPRESSED)
        If Not TypeOf (isSuppressPressed) Is Boolean Then
            isSuppressPressed = False
        End If
        Return DirectCast(isSuppressPressed, Boolean)
    End Function

    ''' <summary>
    ''' The name is not evaluated. Its stored formula text is compared with "=true", ignoring case,
    ''' so "=TRUE" gives True while a missing name (Nothing through ?.) or any other formula such as
    ''' "=1=1" gives False.
    ''' </summary>
    Public Shared Function GetSuppressPressed(ByVal worksheet As IWorksheet) As Boolean
        Dim names = worksheet.Names

        Return String.Equals(names(SuppressPRESSED)?.Value, "=true", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Defaults to False when the evaluated value is not a Boolean.
    ''' </summary>
    Public Shared Function GetZeroSuppressionOnTriggers(ByVal application As IApplication) As Boolean
        Dim isZeroSuppresionOnTriggers = application.Evaluate(SUPPRESSIONONTRIGGERS)
        If Not TypeOf (isZeroSuppresionOnTriggers) Is Boolean Then
            isZeroSuppresionOnTriggers = False
        End If
        Return CBool(isZeroSuppresionOnTriggers)
    End Function

    ''' <summary>
    ''' Uses the same literal "=true" text comparison as the worksheet overload of
    ''' GetSuppressPressed.
    ''' </summary>
    Public Shared Function GetZeroSuppressionOnTriggers(ByVal worksheet As IWorksheet) As Boolean
        Dim names = worksheet.Names
        Return String.Equals(names(SUPPRESSIONONTRIGGERS)?.Value, "=true", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' TryCast gives Nothing when the name does not evaluate to a range.
    ''' </summary>
    Public Shared Function GetExcludeZeroSuppression(ByVal application As IApplication) As IRange
        Return TryCast(application.Evaluate(SUPPRESSIONEXCLUDE), IRange)
    End Function

    Public Shared Function GetZeroSuppresion(ByVal application As IApplication) As IRange
        Return TryCast(application.Evaluate(COLLAPSERANGE), IRange)
    End Function

    ''' <summary>
    ''' Subtracts the excluded cells from the collapse range. If the exclude name is missing or not
    ''' a range, the whole collapse range is returned, and if the collapse range itself is missing
    ''' the result is Nothing.
    ''' </summary>
    Public Shared Function GetResolvedZeroSuppresion(ByVal application As IApplication) As IRange
        Dim zeroSuppresionRange = GetZeroSuppresion(application)
        If zeroSuppresionRange IsNot Nothing Then
            Dim excludeZeroSuppresionRange = GetExcludeZeroSuppression(application)
            If excludeZeroSuppresionRange IsNot Nothing Then
                zeroSuppresionRange = zeroSuppresionRange.Subtract(excludeZeroSuppresionRange)
            End If
        End If
        Return zeroSuppresionRange
    End Function

    ''' <summary>
    ''' ?. yields Nothing when the sheet has no such name, so no exception is raised for a missing
    ''' setting.
    ''' </summary>
    Public Shared Function GetZeroSuppresion(ByVal worksheet As IWorksheet) As IRange
        With worksheet.Names
            Return .Item(COLLAPSERANGE)?.RefersToRange
        End With
    End Function

    Public Shared Function GetExcludeZeroSuppression(ByVal worksheet As IWorksheet) As IRange
        With worksheet.Names
            Return .Item(SUPPRESSIONEXCLUDE)?.RefersToRange
        End With
    End Function

    ''' <summary>
    ''' Counterpart of the application overload that uses only sheet-level names.
    ''' </summary>
    Public Shared Function GetResolvedZeroSuppresion(ByVal worksheet As IWorksheet) As IRange
        Dim zeroSuppresionRange = GetZeroSuppresion(worksheet)
        If zeroSuppresionRange IsNot Nothing Then
            Dim excludeZeroSuppresionRange = GetExcludeZeroSuppression(worksheet)
            If excludeZeroSuppresionRange IsNot Nothing Then
                zeroSuppresionRange = zeroSuppresionRange.Subtract(excludeZeroSuppresionRange)
            End If
        End If
        Return zeroSuppresionRange
    End Function

    ''' <summary>
    ''' Errors and other non-range results become Nothing.
    ''' </summary>
    Public Shared Function GetZeroRowSuppresion() As IRange
        Dim o = ExcelProviders.Application.Evaluate(COLLAPSEEXTENDEDROW)
        If TypeOf o Is IRange Then
            Return DirectCast(o, IRange)
        End If
        Return Nothing
    End Function

    Public Shared Function GetZeroColumnSuppresion() As IRange
        Dim o = ExcelProviders.Application.Evaluate(COLLAPSEEXTENDEDCOLUMN)
        If TypeOf o Is IRange Then
            Return DirectCast(o, IRange)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' True only when the name evaluates to exactly the text "A1". Any other string, a Boolean or
    ''' an error gives False.
    ''' </summary>
    Public Shared Function GetZeroSuppresionExtended() As Boolean
        Dim o = ExcelProviders.Application.Evaluate(COLLAPSEUSEEXTENDED)
        If TypeOf o Is String AndAlso o.ToString = "A1" Then
            o = True
        Else
            o = False
        End If
        Return CBool(o)
    End Function

    ''' <summary>
    ''' Defaults to True when the setting is not a Boolean.
    ''' </summary>
    Public Shared Function GetSuppressRows() As Boolean
        Dim o = ExcelProviders.Application.Evaluate(SUPPRESSROW)
        If TypeOf o Is Boolean Then
            Return CBool(o)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Passes every worksheet of the workbook, so sheet-level copies are removed as well as the
    ''' workbook name.
    ''' </summary>
    Private Shared Function DeleteIndexedName(ByVal workbook As IWorkbook, ByVal namePrefix As String,
                                              ByVal index As Integer) As Boolean
        Return DeleteIndexedName(workbook, namePrefix, index, workbook.Worksheets)
    End Function

    ''' <summary>
    ''' The name is the prefix plus a two-digit index, so prefix "X" with index 7 gives "X07". The
    ''' workbook lookup has already succeeded when DeleteName is called, so the exact name is the
    ''' one removed. The result is True if any copy was found, and passing Nothing for worksheets
    ''' checks only the workbook collection.
    ''' </summary>
    Private Shared Function DeleteIndexedName(ByVal workbook As IWorkbook, ByVal namePrefix As String,
                                              ByVal index As Integer, ByVal worksheets As IWorksheets) As Boolean
        Dim anyDeleted As Boolean = False
        If workbook.Names(namePrefix & index.ToString("00")) IsNot Nothing Then
            anyDeleted = True
            DeleteName(workbook, namePrefix & index.ToString("00"))
        End If

        If worksheets IsNot Nothing Then
            For Each worksheet As IWorksheet In worksheets
                Dim name = worksheet.Names(namePrefix & index.ToString("00"))
                If name IsNot Nothing Then
                    anyDeleted = True
                    name.Delete()
                End If
            Next
        End If
        Return anyDeleted
    End Function

    Private Shared Sub DeleteIndexedNames(ByVal workbook As IWorkbook, ByVal namePrefix As String)
        DeleteIndexedNames(workbook, namePrefix, 1)
    End Sub

    Private Shared Sub DeleteIndexedNames(ByVal workbook As IWorkbook, ByVal namePrefix As String,
                                          ByVal startIndex As Integer)
        ' Walks upward from startIndex to 99 and stops at the first index with no workbook-level
        ' name. If 01 and 03 exist but 02 does not, 03 is left for the pass below. Worksheets are
        ' Nothing here, so sheet-level names are handled by that second pass.
        For index = startIndex To 99
            If Not DeleteIndexedName(workbook, namePrefix, index, Nothing) Then
                Exit For
            End If
        Next

        ' Matches are collected first and deleted after the loop so that the Names collection is
        ' not changed while it is being enumerated.
        Dim namesToDelete As New List(Of IName)
        ' In theory you can have local names on worksheets that could have previously been deleted
        ' so we need to delete all names though then index search didn't find for these particular workbooks.
        For Each name In workbook.Names.GetEnumerable(namePrefix, namePrefix & 99)
            Dim worksheet = TryCast(name.Parent, IWorksheet)
            If worksheet IsNot Nothing Then
                ' Sheet-level names appear as "SheetName!Prefix" plus two digits. Regex.Escape
                ' keeps dots, spaces or brackets in the sheet name and prefix literal.
                Dim regexPattern As String = Regex.Escape(worksheet.Name) & "\!" & Regex.Escape(namePrefix) & "\d\d"
                If Regex.IsMatch(name.Name, regexPattern) Then
                    namesToDelete.Add(name)
                End If
            End If
        Next
        namesToDelete.ForEach(Sub(n) n.Delete())
    End Sub

    ''' <summary>
    ''' The exact lookup comes first. If that fails, the names are scanned from the last one
    ''' backwards and the first whose text ends with the given name is deleted, such as "Sheet1!X05"
    ''' for "X05". At most one name is removed, and the result says whether one was found.
    ''' </summary>
    Public Shared Function DeleteName(ByVal workbook As IWorkbook, ByVal name As String) As Boolean
        Dim workbookNames = workbook.Names
        Dim wbName = workbookNames(name)
        If wbName Is Nothing Then
            For a = workbookNames.Count - 1 To 0 Step -1
                If workbook.Names(a).Name.EndsWith(name) Then
                    wbName = workbook.Names(a)
                    Exit For
                End If
            Next
        End If
        If wbName IsNot Nothing Then
            wbName.Delete()
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function DeleteName(ByVal worksheet As IWorksheet, ByVal name As String) As Boolean
        ' Every name whose text ends with the given string is deleted, not just one. Iterating
        ' from the end keeps the lower indices valid as items are removed. The method returns True
        ' even when nothing matched.
        For a = worksheet.Names.Count - 1 To 0 Step -1
            If worksheet.Names(a).Name.EndsWith(name) Then
                worksheet.Names(a).Delete()
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Defaults to False unless the name evaluates to a Boolean.
    ''' </summary>
    Public Shared Function GetRefreshOnOpen() As Boolean
        Dim o = ExcelProviders.Application.Evaluate(RefreshOnOpenName)
        If TypeOf o Is Boolean Then
            Return CBool(o)
        End If
        Return False
    End Function

    Public Shared Function GetActivateOnOpen() As Boolean
        Dim o = ExcelProviders.Application.Evaluate(ActivateOnOpenName)
        If TypeOf o Is Boolean Then
            Return CBool(o)
        End If
        Return False
    End Function

    ''' <summary>
    ''' The stored text is parsed by member name and then returned as a RefreshMode. Text that is
    ''' not a member name throws, and a missing or non-text setting gives Full.
    ''' </summary>
    Public Shared Function GetRefreshWorkbookMode() As RefreshMode
        Dim o = ExcelProviders.Application.Evaluate(RefreshWorkbookModeName)
        If TypeOf o Is String Then
            Return CInt(System.Enum.Parse(GetType(RefreshMode), o.ToString()))
        End If
        Return RefreshMode.Full
    End Function

    Public Shared Function GetRefreshWorkbookStaleDataTime() As Integer
        Dim o = ExcelProviders.Application.Evaluate(RefreshWorkbookStaleDataTimeName)
        ' Excel numbers arrive as Double, and CInt rounds to the nearest even value, so 2.5
        ' becomes 2. A non-numeric value gives DEFAULT_REFRESHWB_TIME.
        If TypeOf o Is Double Then
            Return CInt(o)
        End If
        Return DEFAULT_REFRESHWB_TIME
    End Function

    Public Shared Function GetRefreshWorkbookStaleDataTimeUnits() As TimeUnit
        Dim o = ExcelProviders.Application.Evaluate(RefreshWorkbookStaleDataTimeUnitsName)
        If TypeOf o Is String Then
            Return CInt(System.Enum.Parse(GetType(TimeUnit), o.ToString()))
        End If
        ' Paired with the stale-time getter above, so a workbook with neither name set uses
        ' DEFAULT_REFRESHWB_TIME minutes.
        Return TimeUnit.Minute
    End Function

    Public Shared Function GetRefreshWorkbookPrompt() As Boolean
        Dim o = ExcelProviders.Application.Evaluate(RefreshWorkbookPromptName)
        If TypeOf o Is Boolean Then
            Return CBool(o)
        End If
        ' Prompting defaults to on when the setting is not a Boolean.
        Return True
    End Function

    Public Shared Function GetRefreshCellsMode() As RefreshMode
        Dim o = ExcelProviders.Application.Evaluate(RefreshCellsModeName)
        If TypeOf o Is String Then
            Return CInt(System.Enum.Parse(GetType(RefreshMode), o.ToString()))
        End If
        ' The cell-level default is Quick, unlike the workbook-level default of Full.
        Return RefreshMode.Quick
    End Function

    Public Shared Function GetRefreshIncludeLists() As Boolean
        Dim o = ExcelProviders.Application.Evaluate(RefreshIncludeListsName)
        If TypeOf o Is Boolean Then
            Return CBool(o)
        End If
        Return False
    End Function

    Public Shared Function GetRefreshCellsStaleDataTime() As Integer
        Dim o = ExcelProviders.Application.Evaluate(RefreshCellsStaleDataTimeName)
        If TypeOf o Is Double Then
            Return CInt(o)
        End If
        ' Together with the Hour default below, an unset cell stale time means one hour.
        Return 1
    End Function

    Public Shared Function GetRefreshCellsStaleDataTimeUnits() As TimeUnit
        Dim o = ExcelProviders.Application.Evaluate(RefreshCellsStaleDataTimeUnitsName)
        If TypeOf o Is String Then
            Return CInt(System.Enum.Parse(GetType(TimeUnit), o.ToString()))
        End If
        Return TimeUnit.Hour
    End Function

    ''' <summary>
    ''' Removes the workbook refresh-mode, stale-time, units and prompt names, plus every
    ''' zero-suppression trigger name. It then writes the include-lists flag.
    ''' </summary>
    Public Shared Sub SaveRefreshOptions(ByVal includeLists As Boolean)
        Dim toDeleteList As New List(Of String) From {
            RefreshWorkbookModeName,
            RefreshWorkbookStaleDataTimeName,
            RefreshWorkbookStaleDataTimeUnitsName,
            RefreshWorkbookPromptName
        }
        'bug in Excel 2019, having LIST floods the name manager.

        Dim workbookNames = ExcelProviders.Application.ActiveWorkbook.Names
        Dim toDelete = From name In workbookNames
                       Where toDeleteList.Contains(name.Name) OrElse NameManager.NameIsZeroSuppressionTrigger(name)
        ' Deletion runs from the last match down to the first, so removing an item does not shift
        ' the positions of matches still to be deleted.
        For a As Integer = toDelete.Count - 1 To 0 Step -1
            toDelete(a).Delete()
        Next
        workbookNames.Add(RefreshIncludeListsName, includeLists)
    End Sub

    ''' <summary>
    ''' Both flags are written into the active workbook. GetActivateOnOpen and GetRefreshOnOpen read
    ''' them back and treat any non-Boolean value as False.
    ''' </summary>
    Public Shared Sub SaveWorkbookSettings(ByVal activateOnOpen As Boolean, ByVal refreshOnOpen As Boolean)
        With ExcelProviders.Application.ActiveWorkbook.Names
            .Add(ActivateOnOpenName, activateOnOpen)
            .Add(RefreshOnOpenName, refreshOnOpen)
        End With
    End Sub

    Public Shared Function GetNominalRange(ByVal number As Integer) As IRange
        ' The two-digit suffix turns number 3 into "03" after the base name. Anything that does
        ' not evaluate to a range gives Nothing.
        Dim o = ExcelProviders.Application.Evaluate(_nominalRangeName & number.ToString("00"))
        If TypeOf o Is IRange Then
            Return DirectCast(o, IRange)
        End If
        Return Nothing
    End Function

    Public Shared Function GetAccountRange(ByVal number As Integer) As IRange
        Dim o = ExcelProviders.Application.Evaluate(_accountRangeName & number.ToString("00"))
        If TypeOf o Is IRange Then
            Return DirectCast(o, IRange)
        End If
        Return Nothing
    End Function

    Public Shared Function GetNomAccountSetting() As String
        ' An error value or Nothing becomes an empty string. Any other value uses ToString, so a
        ' number comes back as its text.
        Dim r = ExcelProviders.Application.Evaluate(_nomAccountSettingName)
        If TypeOf r Is IError OrElse r Is Nothing Then
            Return String.Empty
        Else
            Return r.ToString
        End If
    End Function

    Public Shared Function GetPeriodRange() As IRange
        Dim o = ExcelProviders.Application.Evaluate(_periodRangeName)
        If TypeOf o Is IRange Then
            Return DirectCast(o, IRange)
        End If
        Return Nothing
    End Function

    Public Shared Function GetBudgetRange() As IRange
        Dim o = ExcelProviders.Application.Evaluate(_budgetRangeName)
        If TypeOf o Is IRange Then
            Return DirectCast(o, IRange)
        End If
        Return Nothing
    End Function

    Public Shared Function GetNominalLength() As Integer
        Dim length As Byte
        Dim _nommLen As String
        ' The evaluated value is turned into text and parsed as a Byte. When parsing fails, length
        ' stays 0, so a non-integer, a negative number or anything above 255 returns 0.
        _nommLen = CStr(ExcelProviders.Application.Evaluate(_nomLengthName))
        Byte.TryParse(_nommLen, length)
        Return length
    End Function

    Public Shared Function GetAccountLength() As Integer
        Dim length As Byte
        Dim _accLen As String
        _accLen = CStr(ExcelProviders.Application.Evaluate(_accLengthName))
        Byte.TryParse(_accLen, length)
        Return length
    End Function

    Public Shared Function GetAutomationRange() As IRange
        ' If the stored range's last row, first column or last column differ from the sheet's used
        ' range, the range is rebuilt. It keeps its own first row and is stretched to the used
        ' range's last row and columns, then saved back under the same name. For example, stored
        ' rows 5–20 and columns 2–6 with a used range of rows 1–40 and columns 1–8 become rows
        ' 5–40 and columns 1–8.
        Dim theName = ExcelProviders.Application.ActiveWorkbook.Names(AutomationRange)
        Dim newRange As IRange = Nothing
        If theName IsNot Nothing Then
            newRange = theName.RefersToRange
            If newRange IsNot Nothing Then
                If newRange.Worksheet.UsedRange.RowLast <> newRange.RowLast OrElse
                    newRange.Worksheet.UsedRange.ColumnFirst <> newRange.ColumnFirst OrElse
                    newRange.Worksheet.UsedRange.ColumnLast <> newRange.ColumnLast Then
                    newRange = newRange.Worksheet.Range(newRange.RowFirst, newRange.Worksheet.UsedRange.RowLast,
                                                        newRange.Worksheet.UsedRange.ColumnFirst,
                                                        newRange.Worksheet.UsedRange.ColumnLast)
                    ExcelProviders.Application.ActiveWorkbook.Names.Add(AutomationRange, newRange)
                End If
            End If
        End If
        Return newRange
    End Function

    ''' <summary>
    ''' Reads the PARAM names 01, 02 and so on, up to 99, and stops at the first missing index. When
    ''' a name has no direct range, its formula text, without the leading "=" and spaces, is
    ''' evaluated instead. If that still is not a range, Nothing is added, so list positions stay
    ''' aligned with the indices. The caller owns and disposes the returned list.
    ''' </summary>
    Public Shared Function GetAutomationCellList(wb As IWorkbook) As DisposableList(Of IRange)
        Const MAX_PARAMS = 99
        Dim automationCellList = New DisposableList(Of IRange)
        For a = 1 To MAX_PARAMS
            Dim paramRange = wb.Names(PARAM & a.ToString("00"))
            If paramRange Is Nothing Then
                Exit For
            End If
            Dim pr = paramRange.RefersToRange
            If pr Is Nothing Then
                pr = TryCast(wb.Application.Evaluate(paramRange.RefersTo.
                                                     TrimStart("="c).TrimStart), IRange)
            End If
            automationCellList.Add(pr)
        Next
        Return automationCellList
    End Function

    Public Shared Sub ClearBudgetRanges(ByVal application As IApplication)
        ' Clears indices 01 to 04 of the nominal and account ranges and the single budget-setting
        ' names from the active sheet. The suffix matching in DeleteName also catches
        ' sheet-qualified names.
        For a = 1 To 4
            DeleteName(application.ActiveSheet, _nominalRangeName & a.ToString("00"))
            DeleteName(application.ActiveSheet, _accountRangeName & a.ToString("00"))
        Next
        DeleteName(application.ActiveSheet, _nomAccountSettingName)
        DeleteName(application.ActiveSheet, _budgetRangeName)
        DeleteName(application.ActiveSheet, _periodRangeName)
        DeleteName(application.ActiveSheet, _nomLengthName)
        DeleteName(application.ActiveSheet, _accLengthName)
    End Sub

End Class
End Namespace
