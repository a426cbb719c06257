' Creates and fills a workbook's "Automation" worksheet: it inserts the sheet, tags it with a
' workbook-level name, and finds it again through that name. After creation, every helper reaches
' the sheet through the parameterless AutomationSheet property, which reads the active workbook.
' CreateAutomationSheet must therefore have run on that workbook first, or those helpers work
' against Nothing. FirstDataRow links the parts: instructions sit above that row, the header row
' and its dropdown sit on it, and value rows are written below it.
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces
Imports Fenmetia.Insight.Interfaces.Excel
Imports Fenmetia.Insight.SpreadSheetGear.Windows.Controls
Imports Fenmetia.Insight.SpreadSheetGear.Windows.Controls.BlockCell
Imports XDIF.Interfaces

Namespace Fenmetia.Insight

    ''' <summary>
    ''' Helper method used by the Automation module.
    ''' </summary>
    Friend MustInherit Class AutomationSheetHelper

        ''' <summary>
        ''' Row index of the header row. Instruction text uses rows 1 to 10 and value rows start one
        ''' row below this.
        ''' </summary>
        Friend Const FirstDataRow As Integer = 12

        ''' <summary>
        ''' Resolves the automation sheet of whichever workbook is active at the moment of the call.
        ''' </summary>
        Friend Shared ReadOnly Property AutomationSheet As IWorksheet
            Get
                Return AutomationSheet(Configuration.ExcelProviders.Application.ActiveWorkbook)
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing if the workbook is Nothing, if it lacks the automation name, or if that
        ''' name points to no worksheet.
        ''' </summary>
        Friend Shared ReadOnly Property AutomationSheet(ByVal workbook As IWorkbook) As IWorksheet
            Get
                Dim wks As IWorksheet = Nothing
                If workbook IsNot Nothing Then
                    If NameManager.ContainsAutomationSheetName(workbook) Then
                        wks = workbook.Names(NameManager.AutomationRange).RefersToWorksheet
                        If wks IsNot Nothing Then
                            'Make sure we're dealing with a name specific to the supplied workbook
                            '	Short circuit logic should mean we don't get a null reference on Parent
                            If wks.Parent.Name <> workbook.Name Then
                                wks = Nothing
                            End If
                        End If
                    End If
                End If
                Return wks
            End Get
        End Property

        Friend Shared Function CreateAutomationSheet() As String
            Return CreateAutomationSheet(Configuration.ExcelProviders.Application.ActiveWorkbook)
        End Function

        ''' <summary>
        ''' Any exception is swallowed. If InsertSheet fails the result is the empty string. If only
        ''' the name creation fails, the sheet name is still returned.
        ''' </summary>
        Friend Shared Function CreateAutomationSheet(ByVal workbook As IWorkbook) As String
            CustomContract.Requires(Of ArgumentNullException)(workbook IsNot Nothing)
            Dim ret As String = String.Empty
            Try
                ret = ExcelSheetManager.InsertSheet(workbook, "Automation", 0)
                ' The workbook name points at the new sheet's first cell, which is how the
                ' AutomationSheet property locates the sheet later.
                workbook.Names.Add(NameManager.AutomationRange, workbook.Worksheets(ret).Cells(0, 0), DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Catch ex As Exception
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' For n values, writes "Cell 1" to "Cell n" into columns 1 to n of the header row. After
        ''' the loop i equals n+1, so with 3 values "Workbook Name" lands in column 4 and "Email
        ''' Address" in column 5, with placeholder text one row below each.
        ''' </summary>
        Friend Shared Sub PopulateAutomationSheetHeaders(ByVal values As IList(Of Object), ByVal automationRanges As IList(Of IRange))
            Dim headerList As New List(Of String)
            With AutomationSheet
                Dim valCount As Integer = values.Count
                Dim i As Integer
                For i = 1 To valCount
                    .Cells(FirstDataRow, i).Value = "Cell " & i
                    headerList.Add("Cell " & i)
                Next
                .Cells(FirstDataRow, i).Value = "Workbook Name"
                .Cells(FirstDataRow, i + 1).Value = "Email Address"

                'Add an example to populate
                .Cells(FirstDataRow + 1, i).Value = "[Enter Workbook Name Here]"
                .Cells(FirstDataRow + 1, i + 1).Value = "[Enter Email Address Here]"
                PopulateAutomationSheetHeaderDropdown(headerList)
            End With
        End Sub

        Friend Shared Sub PopulateAutomationSheetHeaderDropdown(ByVal possibleValues As IEnumerable(Of String))
            ' Union removes duplicates, so a header already named "Workbook Name" is listed once.
            ' Nine fixed "Token" entries are appended after it.
            possibleValues = possibleValues.Union(New String() {"Workbook Name", "Email Address"})
            possibleValues = possibleValues.Union(Enumerable.Range(1, 9).Select(Function(item) "Token " & item))
            With AutomationSheet.Rows(FirstDataRow)
                ' Existing validation is deleted first so that repeated calls replace the header
                ' row's list rather than stack on it.
                .Validation.Delete()
                .Validation.Add(XlDVType.xlValidateList, _
                    AlertStyle.xlValidAlertWarning, xlFormatConditionOperator.xlEqual,
                    possibleValues.ToCSVString(False, Integer.MaxValue, ",", "Nothing", Nothing), Nothing)
                .Font.Bold = True
            End With
        End Sub

        Friend Shared Sub UpdateAutomationSheetHeaders(ByVal possibleValues As IEnumerable(Of String))
            ' Finds the possible headings missing from the header row and inserts each one as a
            ' new column at a position chosen by comparing it with the existing headings.
            Dim headerRange As IRange = AutomationSheet.Rows(FirstDataRow)
            Dim headerValues As IEnumerable(Of Object) = CType(headerRange.ToArrayValues, Object(,)).Cast(Of Object)()
            Dim missingHeadings As New List(Of String)
            For Each possibleValue As String In possibleValues
                If Not headerValues.Contains(possibleValue) Then
                    missingHeadings.Add(possibleValue)
                End If
            Next
            Dim colIndex As Integer = 1
            ' UsedRange.ColumnCount is read again on each pass, so the bound grows as columns are
            ' inserted. The walk ends once every missing heading is placed or the columns run out.
            While colIndex <= AutomationSheet.UsedRange.ColumnCount AndAlso missingHeadings.Any()
                Dim existingHeadingName As String = TryCast(headerRange.Cells(1, colIndex).Value, String)
                Dim newHeadingName As String = Nothing
                If existingHeadingName Is Nothing OrElse Not existingHeadingName.StartsWith("Cell") Then
                    newHeadingName = missingHeadings.First
                Else
                    ' Next to a "Cell…" heading, only a missing heading that sorts before it is
                    ' inserted. For example, "Cell 2" goes before an existing "Cell 3". This is a
                    ' string comparison, so "Cell 10" sorts before "Cell 2".
                    newHeadingName = missingHeadings.FirstOrDefault(Function(s) s < existingHeadingName)
                End If
                'If the value returned is Nothing, then this column is fine to keep
                If newHeadingName Is Nothing Then
                    colIndex = colIndex + 1
                Else
                    'If a column needs to be inserted to get the correct order, do it here
                    Dim insertCell As IRange = AutomationSheet.Range(FirstDataRow, AutomationSheet.UsedRange.RowCount, colIndex, colIndex)
                    ' Only the cells from the header row down to the used row count in this column
                    ' are shifted right. The new cell then sits one column left of insertCell.
                    insertCell.Insert(xlInsertShiftDirection.xlShiftToRight, xlInsertFormatOrigin.xlFormatFromLeftOrAbove)
                    Dim newColumn As IRange = insertCell.Cells.First.Offset(0, -1)
                    Dim newWidth As Double = newColumn.ColumnWidth
                    ' The widths are swapped so that each column keeps the width that belonged to
                    ' its content.
                    newColumn.ColumnWidth = insertCell.ColumnWidth
                    insertCell.ColumnWidth = newWidth
                    newColumn.Value = newHeadingName
                    For i As Integer = colIndex + 2 To AutomationSheet.UsedRange.ColumnCount
                        headerRange.Columns(i).AutoGrowX
                    Next
                    ' colIndex is not advanced here, so the next pass examines the same position,
                    ' which now holds the inserted heading.
                    missingHeadings.Remove(newHeadingName)
                End If
            End While
        End Sub

        ''' <summary>
        ''' Writes each column's values below the header, repeating each value
        ''' repetitionList(colIndex) times, and returns the deepest row written. If nothing is
        ''' written, it returns FirstDataRow.
        ''' </summary>
        Friend Shared Function PopulateAutomationSheetValues(ByVal cellValues As IList(Of ICollection), ByVal automationRanges As IList(Of IRange), ByVal repetitionList As IList(Of Integer)) As Integer

            'Make sure to return the highest row number used
            Dim hiRow As Integer = FirstDataRow

            For colIndex As Integer = 0 To cellValues.Count - 1

                If cellValues(colIndex) IsNot Nothing Then

                    Dim rowIndex As Integer = FirstDataRow

                    'Loop through each cell value and output it into the cell with the required
                    '	formatting.
                    Do
                        ' rowIndex is incremented before each write, so the first value lands on
                        ' FirstDataRow + 1.
                        For valIndex As Integer = 0 To cellValues(colIndex).Count - 1

                            Dim val As Object = cellValues(colIndex).Cast(Of Object)().ElementAtOrDefault(valIndex)
                            For repeat As Integer = 1 To repetitionList(colIndex)
                                rowIndex = rowIndex + 1
                                If rowIndex > hiRow Then
                                    hiRow = rowIndex
                                End If
                                If colIndex < automationRanges.Count Then
                                    ' The number format comes from the matching automation range
                                    ' only when one exists for this column index.
                                    AutomationSheet.Cells(rowIndex, colIndex + 1).NumberFormat = automationRanges(colIndex).NumberFormat
                                End If
                                AutomationSheet.Cells(rowIndex, colIndex + 1).Value = val
                            Next
                        Next
                    Loop Until rowIndex >= hiRow OrElse rowIndex = FirstDataRow

                End If

            Next
            Return hiRow

        End Function

        Friend Shared Sub PopulateAutomationSheetInstructions()
            With AutomationSheet
                .Cells(1, 1).Value = "Automation Sheet"
                .Cells(3, 1).Value = "This sheet is used to automate workbooks and worksheets as defined in the 'Define Automation' dialogue."
                .Cells(4, 1).Value = "Please complete each column below with the following information:"

                .Cells(6, 1).Value = "Cell 1..n"
                .Cells(6, 2).Value = "The combination of automation values"
                .Cells(7, 1).Value = "Workbook Name"
                .Cells(7, 2).Value = "The name given to the resulting workbook(s) (not required for printing)."
                .Cells(8, 1).Value = "Email Address"
                .Cells(8, 2).Value = "The recipient(s) email address(es), separated by semi colons (not required for printing or saving)."

                .Cells(10, 1).Value = "Where a Workbook Name or Email Address is left blank, it's value will be taken from the previous row."

                .Cells(1, 1).Font.Bold = True
                ' Bolds the three label cells in rows 6 to 8 of column 1.
                .Range(6, 8, 1, 1).Font.Bold = True
                .Cells(1, 1).Font.Size = 20
            End With
        End Sub

        Friend Shared Sub ProtectAutomationSheet()
            Dim ws As IWorksheet = AutomationSheet
            With ws
                ' This range is unlocked before protection so that users can still edit it. Cells
                ' outside it stay locked.
                .Range(1, IWorksheet_MaxRowsAndCols.MaxRowIndex(ws), 1, IWorksheet_MaxRowsAndCols.MaxColIndex(ws)).Locked = False
                ' Protects the sheet without a password. The flags follow the positional
                ' parameters of this Protect overload.
                .Protect(Nothing,
                         False,
                         True,
                         False,
                         True,
                         True,
                         True,
                         True,
                         True,
                         True,
                         True,
                         False,
                         True,
                         True,
                         True,
                         True
                     )
            End With
        End Sub

    End Class

End Namespace
