Imports System.Text.RegularExpressions
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
''' <summary>
''' Base class for all Insight list types.
''' </summary>
Public MustInherit Class DataObject
    Implements IDisposable

    Private Const FunctionText As String = "[Enter function into first cell]"
    ''' <summary>
    ''' A sheet already carrying this name is reused as the temp sheet and later deleted.
    ''' </summary>
    Public Const TempWorksheetName As String = "xdifFormatTemporaryWorksheet"

    ''' <summary>
    ''' True only while CopyFormulas runs. The Finally there resets it even when the copy fails.
    ''' </summary>
    Public Shared Property IsFillingFormulas As Boolean

    ''' <summary>
    ''' Raised before the object is updated.
    ''' </summary>
    Protected Event Updating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
    Protected Event Updated(ByVal sender As Object, ByVal e As System.EventArgs)

    Private disposedValue As Boolean

    Friend Enum FillFormulasType As Integer
        NoFill = 0
        Region = 1
        EntireRowCol = 2
    End Enum

    ''' <summary>
    ''' DataRow and DataColumn are in data terms; for a Table a data row is a sheet column.
    ''' </summary>
    Private Enum GrowShrinkMode As Integer
        DataRow = 0
        DataColumn = 1
    End Enum

#Region " Methods "

    ''' <summary>
    ''' Table formulas are copied across, List and SortedList formulas down. Every exception is
    ''' caught here, including the one for an unsupported objectType. The caller gets no error, and
    ''' cells pasted before a failure stay pasted.
    ''' </summary>
    Protected Shared Sub CopyFormulas(ByVal fillRange As IRange, ByVal excludeRange As IRange, ByVal firstIndex As Integer, ByVal objectType As XDIFObjectType, ByVal ignoreRows As IEnumerable(Of Integer))
        Try

            IsFillingFormulas = True

            Select Case objectType
                Case XDIFObjectType.Table, XDIFObjectType.HeaderColumnList
                    CopyFormulasHorizontal(fillRange, excludeRange, firstIndex)
                Case XDIFObjectType.List, XDIFObjectType.SortedList, XDIFObjectType.HeaderRowList
                    CopyFormulasVertical(fillRange, excludeRange, firstIndex, ignoreRows)
                Case Else
                    Throw New ArgumentException("ObjectType not supported", "objectType")

            End Select

        Catch ex As Exception
            ' Don't do anything.
        Finally
            IsFillingFormulas = False
        End Try
    End Sub

    ''' <summary>
    ''' For each formula cell in column firstIndex of fillRange, pastes its formula into itself and
    ''' the cells to its right. Example: firstIndex 2 and a 5-column excludeRange give a destination
    ''' 4 cells wide, from the formula cell to 3 columns right.
    ''' </summary>
    Private Shared Sub CopyFormulasHorizontal(ByVal fillRange As IRange, ByVal excludeRange As IRange, ByVal firstIndex As Integer)
        ' The firstIndex parameter is assumed to be the index of the column to grab the formula from, 
        ' and paste it to the same row (firstIndex + 1).

        Dim excludeRangeFirstRow As Integer = excludeRange.RowFirst
        Dim excludeRangeLastRow As Integer = excludeRange.RowLast


        ' Loop through each row in the last column and autofill them
        For c As Integer = 1 To fillRange.Columns(firstIndex).RowCount
            Dim lastColumnCell As IRange = fillRange.Columns(firstIndex).Cells(c, 1)
            Dim sourceCell As IRange = lastColumnCell.Offset(0, 1)
            ' A row is filled only when sourceCell, the cell right of the formula cell, lies
            ' outside excludeRange.
            If sourceCell.RowLast > excludeRangeLastRow OrElse sourceCell.RowFirst < excludeRangeFirstRow OrElse ExcelProviders.Application.Intersect(sourceCell, excludeRange) Is Nothing Then
                If Not String.IsNullOrEmpty(lastColumnCell.FormulaString()) Then
                    Dim destinationCell As IRange = ExcelProviders.Application.Range(lastColumnCell, sourceCell.Offset(0, excludeRange.Cells.ColumnCount - (firstIndex + 1)))
                    lastColumnCell.Copy()
                    destinationCell.PasteSpecial(xlPasteType.xlPasteFormulas, xlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
                    ' Ends copy mode after each paste so it does not carry into the next row.
                    ExcelProviders.Application.CutCopyMode = False
                End If
            End If
            ExcelStateManager.Sleep()
        Next c
    End Sub
    ''' <summary>
    ''' Works column by column on row firstIndex of fillRange, copying that cell's formula down.
    ''' Without ignoreRows the span is excludeRange's row count − firstIndex + 1 cells. Example: 10
    ''' rows and firstIndex 1 give 10 cells.
    ''' </summary>
    Private Shared Sub CopyFormulasVertical(ByVal fillRange As IRange, ByVal excludeRange As IRange, ByVal firstIndex As Integer, ByVal ignoreRows As IEnumerable(Of Integer))
        ' This function always handles one column at a time. It takes the last cell in the column as the source
        ' and pastes the formulas from the source to every cell in the column going down to the last row.

        Dim excludeRangeFirstColumn As Integer = excludeRange.ColumnFirst
        Dim excludeRangeLastColumn As Integer = excludeRange.ColumnLast

        ' Loop through each row in the last column and autofill them
        For c As Integer = 1 To fillRange.Rows(firstIndex).ColumnCount
            ' After a cancel the remaining columns are skipped, but the loop still runs and sleeps
            ' to the end.
            If Not ExcelStateManager.HasUserCancelled() Then
                Dim destinationCell As IRange = fillRange.Rows(firstIndex).Cells(c)
                Dim sourceCell As IRange = destinationCell.Offset(1, 0)
                ' ignoreRows hold zero-based offsets, offset i being fillRange row i + 1. The
                ' column is pasted in separate spans that skip those rows. Example: {4, 7} on 10
                ' rows gives rows 2–4, 6–7 and 9–10, leaving rows 5 and 8 untouched. Offsets are
                ' used in the order given, and adjacent offsets yield no span between them.
                If ignoreRows IsNot Nothing AndAlso ignoreRows.Any Then
                    Dim ranges As New List(Of IRange)
                    Dim startat As Integer = 0
                    For Each i As Integer In ignoreRows
                        If startat < (i - 1) Then
                            Dim rangeToFill As IRange = ExcelProviders.Application.Range(fillRange.Cells((startat + 2), c), fillRange.Cells(i, c))
                            ranges.Add(rangeToFill)
                        End If
                        startat = i
                    Next

                    Dim lastRange As IRange = ExcelProviders.Application.Range(fillRange.Cells((startat + 2), c), fillRange.Cells(fillRange.RowCount, c))
                    ranges.Add(lastRange)

                    For Each span As IRange In ranges
                        destinationCell = span.Rows(firstIndex).Cells(c)
                        sourceCell = destinationCell.Offset(1, 0)
                        If (span.Cells.Count > 1 AndAlso sourceCell.ColumnLast > excludeRangeLastColumn) OrElse sourceCell.ColumnFirst < excludeRangeFirstColumn OrElse ExcelProviders.Application.Intersect(sourceCell, excludeRange) Is Nothing Then
                            If Not String.IsNullOrEmpty(destinationCell.FormulaString()) Then
                                destinationCell.Copy()
                                span.PasteSpecial(xlPasteType.xlPasteFormulas, xlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
                                ExcelProviders.Application.CutCopyMode = False
                            End If
                        End If
                    Next
                Else
                    Dim span As IRange = ExcelProviders.Application.Range(destinationCell, sourceCell.Offset(excludeRange.Cells.RowCount - (firstIndex + 1), 0))

                    If (span.Cells.Count > 1 AndAlso sourceCell.ColumnLast > excludeRangeLastColumn) OrElse sourceCell.ColumnFirst < excludeRangeFirstColumn OrElse ExcelProviders.Application.Intersect(sourceCell, excludeRange) Is Nothing Then
                        If Not String.IsNullOrEmpty(destinationCell.FormulaString()) Then
                            destinationCell.Copy()
                            span.PasteSpecial(xlPasteType.xlPasteFormulas, xlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
                            ExcelProviders.Application.CutCopyMode = False
                        End If
                    End If
                End If
            End If

            ExcelStateManager.Sleep()
        Next c
    End Sub


    ''' <summary>
    ''' Also unprotects a protected sheet if the workbook is not protected.
    ''' </summary>
    ''' <param name="worksheet"></param>
    ''' <returns>True if named ranges matching this object were found and deleted; false otherwise.</returns>
    Public MustOverride Function Delete(ByVal worksheet As IWorksheet, Optional ByVal clearData As Boolean = True) As Boolean

    ''' <summary>
    ''' Main Build function
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public MustOverride Function Build() As IRange

    ''' <summary>
    ''' Formats the result table with color and borders.
    ''' </summary>
    ''' <remarks></remarks>
    Public MustOverride Sub ApplyStyle()

    ''' <summary>
    ''' Performs cleanup actions on objects collected after an insertion of an object that overwrites another object.
    ''' </summary>
    ''' <returns>Always False.</returns>
    ''' <remarks>Found only in the DataObject</remarks>
    <Obsolete> _
    Public Function CleanUp() As Boolean
        Dim workerNames As New NameManager(UniqueId, Application)
        Dim target As IRange = workerNames.GetDestinationRange()
        Dim objectType As XDIFObjectType = workerNames.GetObjectType()
        Select Case objectType
            Case XDIFObjectType.List, XDIFObjectType.SortedList, XDIFObjectType.Table
                ' Nothing
            Case XDIFObjectType.EmptyList
                ' Only an EmptyList without a validation source is deleted, through the object
                ' found at its destination. Other types are left alone.
                If DataValidationHelper.GetValidationSource(target) Is Nothing Then
                    Dim dataobject As DataObject = RangeHelpers.GetDataObject(target)
                    If dataobject IsNot Nothing Then
                        dataobject.Delete(target.Worksheet, True)
                    End If
                End If
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Removes any ListObjects associated with this data object from the worksheet.
    ''' </summary>
    Protected Friend Sub RemoveAssociatedListObjects()
        ' SingleOrDefault throws InvalidOperationException if more than one ListObject on the
        ' sheet has this name.
        Dim existingListObject As IListObject = Worksheet.ListObjects.Where(Function(item) item.Name = Global.Fenmetia.Insight.NameManager.XDIFPrefix & UniqueId).SingleOrDefault()
        If Object.ReferenceEquals(existingListObject, Nothing) = False Then
            existingListObject.Unlist()
        End If
    End Sub

#End Region

#Region " Shared Methods "

    ''' <summary>
    ''' Handles filling the target range with the data, paging as needed to accomodate the size of the data set.
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="fillData"></param>
    ''' <returns>True if any columns were omitted.</returns>
    ''' <remarks></remarks>
    Public Shared Function FillRange(ByVal target As IRange, ByVal fillData As System.Data.DataTable, ByVal selectItems As SelectItemCollection, ByVal xdifObject As XDIFObjectBase, ByVal objectType As XDIFObjectType, ByVal hasHeader As Boolean, ByVal hasFooter As Boolean, ByVal args As IEnumerable(Of IArgument), ByVal rawValues As IEnumerable(Of String), ByVal dataProvider As DataProvider, ByVal connection As Configuration.Connection) As Boolean
        'Need to have list for each query item, with a flag indicating whether to supress column when there is a problm.

        If target Is Nothing Then
            Throw New ArgumentNullException("target")
        End If
        If fillData Is Nothing Then
            Throw New ArgumentNullException("fillData")
        End If
        If xdifObject Is Nothing Then
            Throw New ArgumentNullException("xdifObject")
        End If
        If dataProvider Is Nothing Then
            Throw New ArgumentNullException("dataProvider")
        End If
        If connection Is Nothing Then
            Throw New ArgumentNullException("connection")
        End If

        ' ret holds the result of the last step that runs: footer, else data, else header. Earlier
        ' results are replaced, not combined. With no rows, SetData is skipped and the body is
        ' left as it is.
        Dim ret As Boolean = True

        Dim parameters As New ParameterCollection
        ' Without args the steps get an empty ParameterCollection. With args, rawValues Nothing
        ' means user values come from the arguments alone.
        If args IsNot Nothing Then

            parameters = New ParameterCollection(xdifObject, xdifObject.Parameters)
            parameters.DefaultUserValues()

            If rawValues Is Nothing Then
                parameters.SetUserValues(args)
            Else
                parameters.SetValuesForFillRange(args, rawValues)
            End If

            If connection IsNot Nothing Then
                parameters.AddRange(connection.Parameters)
            End If

            If dataProvider IsNot Nothing Then
                parameters.EvaluateUserValues(dataProvider.ParameterPrefix)
            End If

        End If

        If hasHeader Then
            ret = SetHeader(target, selectItems, objectType, parameters, connection)
        End If

        If fillData.Rows.Count > 0 Then
            ret = SetData(target, fillData, selectItems, xdifObject, objectType, hasHeader, parameters, dataProvider, connection)
        End If

        If hasFooter Then
            ret = SetFooter(target, selectItems, hasHeader, parameters, connection)
        End If

        Return ret
    End Function

    Protected Shared Function SetCultureFormats(ByVal data As Object) As Object
        Return SetCultureFormats(data, DataType.dtFromValue)
    End Function

    ''' <summary>
    ''' Converts values to text that Excel reads the same in any locale. Dates use the invariant
    ''' pattern MM/dd/yyyy, with 24-hour HH:mm:ss added for dtDateTime. Doubles use a period and no
    ''' grouping, so 1234.5 becomes "1234.5". Other types, such as Integer, Decimal and DBNull, pass
    ''' through unchanged.
    ''' </summary>
    Protected Shared Function SetCultureFormats(ByVal data As Object, ByVal dataType As DataType) As Object

        Dim ret As Object = data
        If TypeOf data Is DateTime Then
            Dim format As String = System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat.ShortDatePattern
            If dataType = DataType.dtDateTime Then
                format += " HH:mm:ss"
            End If
            ret = (CType(data, DateTime)).ToString(format)

        ElseIf TypeOf data Is Double Then
            ret = (CType(data, Double)).ToString(System.Globalization.CultureInfo.InvariantCulture.NumberFormat)

        ElseIf TypeOf data Is String Then
            ' The leading apostrophe makes Excel keep the string as text. Otherwise "00123" would
            ' become the number 123 and "=x" would become a formula.
            ret = "'" + CType(data, String)

        End If

        Return ret

    End Function

    ''' <summary>
    ''' colIndex and rowIndex are zero-based, while sheet ranges are 1-based. A Table is transposed:
    ''' query columns run down the sheet and data rows run across. allowForHeader skips the first
    ''' sheet row, or first column for a Table. Example: a list with header, colIndex 2, rowIndex 0
    ''' gives column 3, row 2 of target.
    ''' </summary>
    Private Shared Function GetNextCell(ByVal target As IRange, ByVal colIndex As Integer, ByVal rowIndex As Integer, ByVal objectType As XDIFObjectType, ByVal allowForHeader As Boolean) As IRange

        Dim ret As IRange

        'Put the cell according the the current column index and row index
        ' Remember that ColIndex is zero-based, and target is 1-based
        If objectType = XDIFObjectType.Table Then
            If allowForHeader Then
                ret = target.Rows(colIndex + 1).Columns(rowIndex + 2)
            Else
                ret = target.Rows(colIndex + 1).Columns(rowIndex + 1)
            End If
        Else
            If allowForHeader Then
                ret = target.Columns(colIndex + 1).Rows(rowIndex + 2)
            Else
                ret = target.Columns(colIndex + 1).Rows(rowIndex + 1)
            End If
        End If

        Return ret
    End Function

    Private Shared Function GetPasteCellByColumn(ByVal target As IRange, ByVal colIndex As Integer, ByVal objectType As XDIFObjectType) As IRange
        Return GetPasteCellByColumn(target, colIndex, objectType, False)
    End Function

    ''' <summary>
    ''' Returns the first cell of a query column: the header cell when allowForHeader is False, the
    ''' first data cell when True.
    ''' </summary>
    Private Shared Function GetPasteCellByColumn(ByVal target As IRange, ByVal colIndex As Integer, ByVal objectType As XDIFObjectType, ByVal allowForHeader As Boolean) As IRange
        Dim ret As IRange
        'Put the cell according the the current column index and row index
        ' Remember that ColIndex is zero-based, and target is 1-based
        If objectType = XDIFObjectType.Table Then
            If allowForHeader Then
                ret = target.Rows(colIndex + 1).Columns(2)
            Else
                ret = target.Rows(colIndex + 1).Cells(1)
            End If
        Else
            If allowForHeader Then
                ret = target.Columns(colIndex + 1).Rows(2)
            Else
                ret = target.Columns(colIndex + 1).Cells(1)
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' The column name is tried first, then the alias. When neither exists, the DataRow indexer
    ''' throws ArgumentException, which callers catch to mark the item invalid.
    ''' </summary>
    Private Shared Function GetDataFromDataTableByColumn(ByVal fillData As System.Data.DataTable, ByVal column As DBColumn, ByVal rowIndex As Integer) As Object
        Dim ret As Object
        If fillData.Columns.Contains(column.Name) Then
            ret = GetDataFromDataTableByName(fillData, column.Name, rowIndex)
        Else
            ret = GetDataFromDataTableByName(fillData, column.Alias, rowIndex)
        End If
        Return ret
    End Function

    Private Shared Function GetDataFromDataTableByName(ByVal fillData As System.Data.DataTable, ByVal name As String, ByVal rowIndex As Integer) As Object
        Return SetCultureFormats(fillData.Rows(rowIndex)(name))
    End Function

    ''' <summary>
    ''' Special columns are counted in colIndex but are absent from fillData. Example: colIndex 3
    ''' with one special column reads fillData column 2.
    ''' </summary>
    Private Shared Function GetDataFromDataTable(ByVal fillData As System.Data.DataTable, ByVal colIndex As Integer, ByVal rowIndex As Integer, ByVal specialColumnCount As Integer) As Object
        Return SetCultureFormats(fillData.Rows(rowIndex)(colIndex - specialColumnCount))
    End Function

    Private Shared Function GetResolvedTableData(ByVal fillData As System.Data.DataTable, ByVal selectitem As SelectItem, ByVal colIndex As Integer, ByVal rowIndex As Integer, ByVal objectParameters As ParameterCollection, ByVal dataProvider As DataProvider, ByVal indexBasedFormatStrings As Dictionary(Of Integer, String)) As Object
        Dim ret As Object

        Dim columnName As String = selectitem.Column.Name
        Dim formulaText As String = selectitem.Column.Formula

        If String.IsNullOrWhiteSpace(formulaText) Then
            ret = GetDataFromDataTableByName(fillData, columnName, rowIndex)
        Else
            ret = ResolveFormatString(formulaText, fillData, selectitem, colIndex, rowIndex, objectParameters, dataProvider, indexBasedFormatStrings)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' The index-based format string is built once per colIndex and cached, so every later row
    ''' reuses it. The cache is keyed only by column index, so each fill needs a new dictionary;
    ''' otherwise strings from another column set are reused.
    ''' </summary>
    Friend Shared Function ResolveFormatString(ByVal formatString As String, ByVal fillData As System.Data.DataTable, ByVal selectItem As SelectItem, ByVal colIndex As Integer, ByVal rowIndex As Integer, ByVal objectParameters As ParameterCollection, ByVal dataProvider As DataProvider, ByVal indexBasedFormatStrings As Dictionary(Of Integer, String)) As Object

        If Not indexBasedFormatStrings.ContainsKey(colIndex) Then
            Dim indexBasedFormatString As String = FormatStringManager.GetIndexBasedFormatString(selectItem.Column, fillData, objectParameters, dataProvider, formatString)
            indexBasedFormatStrings.Add(colIndex, indexBasedFormatString)
        End If
        Dim columnDataType As DataType = DataType.dtFromValue
        If selectItem.Column IsNot Nothing Then
            columnDataType = selectItem.Column.DataType
        End If
        Return FormatStringManager.ResolveIndexBasedFormatString(indexBasedFormatStrings(colIndex), fillData, rowIndex, objectParameters, columnDataType)
    End Function

    ''' <summary>
    ''' Sets an entire column of data
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="fillData"></param>
    ''' <param name="selectItemCollection"></param>
    ''' <param name="colIndex"></param>
    ''' <param name="objectType"></param>
    ''' <param name="hasHeader"></param>
    ''' <returns>The number of cells that could not be set.</returns>
    ''' <remarks></remarks>
    Private Shared Function SetDataByCell(ByVal target As IRange, ByVal fillData As System.Data.DataTable, ByVal selectItemCollection As SelectItemCollection, ByVal colIndex As Integer, ByVal objectType As XDIFObjectType, ByVal hasHeader As Boolean, ByVal objectParameters As ParameterCollection, ByVal dataProvider As DataProvider, ByVal indexBasedFormatStrings As Dictionary(Of Integer, String)) As Integer

        ' Returns the number of cells whose write failed. SortedList and DisplayTable resolve
        ' column formulas; other types read the raw value.
        Dim numFailures As Integer = 0

        Dim selectItem As SelectItem = selectItemCollection(colIndex)
        Dim pasteTarget As IRange
        Dim starttime As DateTime = Now

        For rowIndex As Integer = 0 To fillData.Rows.Count - 1
            pasteTarget = GetNextCell(target, colIndex, rowIndex, objectType, hasHeader)

            If selectItem.Type = QueryItemType.QueryColumn Then
                Dim dataObject As Object = Nothing

                Select Case objectType
                    Case XDIFObjectType.SortedList, XDIFObjectType.DisplayTable
                        dataObject = GetResolvedTableData(fillData, selectItem, colIndex, rowIndex, objectParameters, dataProvider, indexBasedFormatStrings)

                    Case Else
                        If selectItem.IsValid Then
                            Try
                                dataObject = GetDataFromDataTableByColumn(fillData, selectItem.Column, rowIndex)
                            Catch
                                ' After a failed read the item is marked invalid. This row gets
                                ' Nothing, and every later row gets the marker text below.
                                selectItem.IsValid = False
                            End Try
                        Else
                            dataObject = "#NAME?"""
                        End If

                End Select

                If pasteTarget.TrySetValueX(dataObject) = False Then
                    numFailures += 1
                End If

            ElseIf selectItem.Type = QueryItemType.Formula Then

                Dim resolvedFormula As String = selectItemCollection.GetResolvedFormula(selectItem.Formula, target, objectType, hasHeader, rowIndex, False)
                ' The unresolved placeholder is written only on the first data row, so the rest of
                ' the column stays empty.
                If resolvedFormula <> "[Enter formula here]" OrElse rowIndex < 1 Then
                    If pasteTarget.TrySetValueX(resolvedFormula) = False Then
                        numFailures += 1
                    End If
                End If
            End If

            ' The cancel check is timed from when this column started.
            If ExcelStateManager.HasUserCancelled(starttime) Then Exit For
        Next rowIndex

        Return numFailures
    End Function

    ''' <summary>
    ''' Evaluate runs once per column, and the verdict is cached by column index in the two lists.
    ''' The first row's text therefore decides for the whole column.
    ''' </summary>
    Private Shared Function IsValidFormula(ByVal formulaText As String, ByVal columnIndex As Integer, ByVal application As IApplication, ByVal validFormulaColumns As IList(Of Integer), ByVal invalidFormulaColumns As IList(Of Integer)) As Boolean
        If invalidFormulaColumns.Contains(columnIndex) Then
            Return False
        ElseIf validFormulaColumns.Contains(columnIndex) Then
            Return True
        Else
            Dim result As Object = application.Evaluate(formulaText)
            ' A limited list of errors should cause the fill operation to treat the "result"
            ' as valid text. Other errors that can occur in valid formulas should be allowed to be evaluated
            ' by the target workbook.
            If IsNumeric(result) AndAlso {xlError.xlErrName, xlError.xlErrRef}.Cast(Of Integer)().Contains(CInt(result)) Then
                invalidFormulaColumns.Add(columnIndex)
                Return False
            Else
                validFormulaColumns.Add(columnIndex)
                Return True
            End If
        End If

    End Function

    Public Shared Function GetResolvedTextFromDataTable(ByVal fillData As System.Data.DataTable, ByVal target As IRange, ByVal selectItems As SelectItemCollection, _
                                                       ByVal objectType As XDIFObjectType, ByVal colIndex As Integer, ByVal rowIndex As Integer, ByVal objectParameters As ParameterCollection, ByVal dataProvider As DataProvider, ByVal hasHeader As Boolean, ByVal validFormulaColumns As IList(Of Integer), ByVal invalidFormulaColumns As IList(Of Integer), ByVal indexBasedFormatStrings As Dictionary(Of Integer, String)) As String

        Dim selectItem As SelectItem = selectItems(colIndex)
        Dim ret As String = ""

        If selectItem.Type <> QueryItemType.SpecialColumn Then

            Dim dataobject As Object = Nothing
            Select Case objectType
                Case XDIFObjectType.DisplayTable
                    dataobject = GetResolvedTableData(fillData, selectItem, colIndex, rowIndex, objectParameters, dataProvider, indexBasedFormatStrings)

                    If dataobject IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(dataobject.ToString) Then
                        dataobject = selectItems.GetResolvedFormula(dataobject.ToString, target, objectType, hasHeader, rowIndex, True)
                    End If

                Case XDIFObjectType.SortedList
                    dataobject = GetResolvedTableData(fillData, selectItem, colIndex, rowIndex, objectParameters, dataProvider, indexBasedFormatStrings)

                Case Else
                    If selectItem.IsValid Then
                        Try
                            dataobject = GetDataFromDataTableByColumn(fillData, selectItem.Column, rowIndex)
                        Catch
                            selectItem.IsValid = False
                        End Try
                    Else
                        dataobject = "#NAME?"""
                    End If
            End Select

            If Not String.IsNullOrWhiteSpace(selectItem.Column.Formula) Then
                If Not IsValidFormula(dataobject.ToString, colIndex, target.Application, validFormulaColumns, invalidFormulaColumns) Then
                    ' Formulas that evaluate to #NAME? or #REF! get a leading apostrophe so Excel
                    ' shows them as text instead of an error.
                    dataobject = "'" & dataobject.ToString
                End If
            End If

            ret = FormatText(dataobject.ToString)

        End If

        Return ret

    End Function

    ''' <summary>
    ''' Returns a zero-based array of data rows × query columns. With no rows the first dimension is
    ''' empty (upper bound −1). The formula verdict lists are shared by all columns, but only within
    ''' this call.
    ''' </summary>
    Public Shared Function FillArrayFromDataTable(ByVal target As IRange, ByVal fillData As System.Data.DataTable, ByVal selectItems As SelectItemCollection, _
                                                  ByVal objectType As XDIFObjectType, ByVal objectParameters As ParameterCollection, ByVal dataProvider As DataProvider, ByVal hasHeader As Boolean, ByVal indexBasedFormatStrings As Dictionary(Of Integer, String)) As Object(,)

        Dim rowcount As Integer = fillData.Rows.Count - 1
        Dim data(rowcount, selectItems.Count - 1) As Object
        Dim validFormulaColumns As New List(Of Integer)
        Dim invalidFormulaColumns As New List(Of Integer)
        Dim formulaCount As Integer = 0
        For c As Integer = 0 To selectItems.Count - 1
            Dim selectItem As SelectItem = selectItems(c)
            If selectItem.Type = QueryItemType.Formula Or selectItem.Type = QueryItemType.SpecialColumn Then formulaCount += 1
            For r As Integer = 0 To rowcount
                data(r, c) = GetResolvedTextFromDataTable(fillData, target, selectItems, objectType, c, r, objectParameters, dataProvider, hasHeader, validFormulaColumns, invalidFormulaColumns, indexBasedFormatStrings)
            Next r
        Next c

        Return data

    End Function

    ''' <summary>
    ''' Pastes one query column through the clipboard. Values are joined with tabs for a Table (one
    ''' sheet row) or with line breaks otherwise (one sheet column), and Excel splits them into
    ''' cells on paste. Whatever the user had on the clipboard is replaced and then cleared.
    ''' </summary>
    Public Shared Sub SetDataByColumn(ByVal target As IRange, ByVal fillData As System.Data.DataTable, ByVal selectItems As SelectItemCollection, ByVal colIndex As Integer, ByVal specialColumnCount As Integer, ByVal objectType As XDIFObjectType, ByVal hasHeader As Boolean, ByVal objectParameters As ParameterCollection, ByVal dataProvider As DataProvider)

        Dim pastetarget As IRange = GetPasteCellByColumn(target, colIndex, objectType, hasHeader)
        Dim selectItem As SelectItem = selectItems(colIndex)
        Dim data As New Text.StringBuilder
        Dim indexBasedFormatStrings As New Dictionary(Of Integer, String)

        For rowIndex As Integer = 0 To fillData.Rows.Count - 1

            If selectItem.Type = QueryItemType.QueryColumn Then
                Dim dataObject As Object = Nothing

                Select Case objectType
                    Case XDIFObjectType.SortedList, XDIFObjectType.DisplayTable
                        dataObject = GetResolvedTableData(fillData, selectItem, colIndex, rowIndex, objectParameters, dataProvider, indexBasedFormatStrings)
                    Case Else
                        If selectItem.IsValid Then
                            Try
                                dataObject = GetDataFromDataTableByColumn(fillData, selectItem.Column, rowIndex)
                            Catch
                                selectItem.IsValid = False
                            End Try
                        Else
                            dataObject = "#NAME?"""
                        End If
                End Select

                ' FormatText removes embedded tabs and line breaks, which would otherwise split
                ' one value across cells on paste.
                data.Append(FormatText(Convert.ToString(dataObject)))

            ElseIf selectItem.Type = QueryItemType.Formula Then

                Dim resolvedFormula As String = selectItems.GetResolvedFormula(selectItem.Formula, target, objectType, hasHeader, rowIndex, False)
                If resolvedFormula <> "[Enter formula here]" OrElse rowIndex < 1 Then
                    data.Append(resolvedFormula)
                End If
            End If

            If objectType = XDIFObjectType.Table Then
                data.Append(vbTab)
            Else
                data.AppendLine()
            End If

        Next rowIndex

        ' Special columns and all-blank text are not pasted, so their cells keep what they had.
        If Not selectItem.Type = QueryItemType.SpecialColumn AndAlso Not String.IsNullOrWhiteSpace(data.ToString) Then
            ' Windows Forms clipboard calls need an STA thread.
            System.Windows.Forms.Clipboard.SetText(data.ToString)
            pastetarget.Select()
            IWorksheet_Paste.PasteX(ExcelProviders.Application.ActiveSheet)
            System.Windows.Forms.Clipboard.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Sets the footer values for the table
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="selectItems"></param>
    ''' <param name="parameters"></param>
    ''' <param name="connection"></param>
    ''' <param name="hasHeaders"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' This has some flaws: it checks for and lets user's valued protected sheets be saved
    ''' but will overwrite any aggregate functions automatically added by excel. So beware!
    ''' </remarks>
    Public Shared Function SetFooter(ByVal target As IRange, ByVal selectItems As SelectItemCollection, ByVal hasHeaders As Boolean, ByVal parameters As ParameterCollection, ByVal connection As Configuration.Connection) As Boolean

        ' The footer is the last sheet row of target in every column. Items without ShowFooter get
        ' an empty formula, which clears that footer cell.
        Dim ret As Boolean = True

        Dim numRows As Integer = target.RowCount
        For colIndex As Integer = 0 To selectItems.Count - 1
            Dim pasteCell As IRange = target.Columns(colIndex + 1).Cells(numRows)

            Dim selectItem As SelectItem = selectItems(colIndex)

            If selectItem.Type <> QueryItemType.SpecialColumn Then
                Dim footerFormula As String = ""

                If selectItem.Column.ShowFooter Then
                    Dim columnAggregate As ColumnAggregate = ColumnAggregate.NoSelectedAggregate

                    Dim grandTotalFormula As String = String.Empty

                    [Enum].TryParse(selectItem.Group, columnAggregate)

                    grandTotalFormula = FormatStringManager.ReplaceParameterTokens(selectItem.Column.GrandTotalFormula, parameters, connection)

                    If columnAggregate <> ColumnAggregate.NoSelectedAggregate Then
                        Dim cellRangeStr As String = GetCellFormulaRangeAddress(target, colIndex, hasHeaders)
                        Select Case columnAggregate
                            Case ColumnAggregate.Count
                                ' With three or fewer target rows the count is COUNTA, which
                                ' counts non-empty cells. Above that it is ROWS, which counts
                                ' every row of the span, blank or not. Header, one data row and
                                ' footer make three.
                                If numRows <= 3 Then
                                    footerFormula = "=COUNTA(" & cellRangeStr & ")"
                                Else
                                    footerFormula = "=ROWS(" & cellRangeStr & ")"
                                End If
                            Case ColumnAggregate.Sum
                                footerFormula = "=SUM(" & cellRangeStr & ")"

                            Case ColumnAggregate.NoSelectedAggregate
                                pasteCell.Formula = grandTotalFormula
                            Case Else
                                Throw New NotImplementedException()
                        End Select
                    Else
                        ' Check for formula
                        If Not String.IsNullOrWhiteSpace(grandTotalFormula) AndAlso grandTotalFormula.StartsWith("=") Then
                            ' A grand total formula is resolved as a DisplayTable against data row
                            ' index numRows − 2. Text that does not start with "=" is written as
                            ' it is.
                            footerFormula = selectItems.GetResolvedFormula(grandTotalFormula, target, XDIFObjectType.DisplayTable, hasHeaders, numRows - 2, False)
                        Else
                            footerFormula = grandTotalFormula
                        End If
                    End If
                End If

                Try
                    pasteCell.Formula = footerFormula
                Catch ex As Exception
                    ' On a protected sheet a rejected footer is skipped. On an unprotected sheet
                    ' the error propagates.
                    If pasteCell.Worksheet.ProtectContents Then
                        ' Nothing to do; if there are any problems with a footer formula, you get what you pay for.
                    Else
                        Throw
                    End If
                End Try
            End If
        Next colIndex

        Return ret

    End Function

    ''' <summary>
    ''' Sets the header row values for the table
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="selectItems"></param>
    ''' <param name="objectType"></param>
    ''' <param name="parameters"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SetHeader(ByVal target As IRange, ByVal selectItems As SelectItemCollection, ByVal objectType As XDIFObjectType, ByVal parameters As ParameterCollection, ByVal connection As Configuration.Connection) As Boolean
        ' Writes each header into the first cell of its query column; only query columns and
        ' formulas get one. Text Excel will not take as it is gets retried with a leading
        ' apostrophe. ret turns False only if that retry fails.
        Dim ret As Boolean = True
        For colIndex As Integer = 0 To selectItems.Count - 1
            Dim itemTarget As IRange = GetPasteCellByColumn(target, colIndex, objectType)
            Dim selectItem As SelectItem = selectItems(colIndex)
            Dim headerText As String = FormatStringManager.ReplaceParameterTokens(selectItem.ColumnAlias, parameters, connection, False, """"c)
            If {QueryItemType.QueryColumn, QueryItemType.Formula}.Contains(selectItem.Type) Then
                If selectItem.Column.ShowHeader Then
                    ' If the header text cannot be set as is, enclose the value in a single quote
                    ' to override Excel's special formatting.
                    If Not itemTarget.TrySetValueX(headerText, False) Then
                        ret = ret And itemTarget.TrySetValueX("'" & headerText)
                    End If
                End If
            End If
        Next colIndex

        Return ret
    End Function


    ''' <summary>
    ''' Performs the operation actually filling the data table into the worksheet..
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="fillData"></param>
    ''' <param name="selectItems"></param>
    ''' <param name="hasHeader"></param>
    ''' <returns>True if all data was successfully set; false otherwise.</returns>
    ''' <remarks></remarks>
    Public Shared Function SetData(ByVal target As IRange, ByVal fillData As System.Data.DataTable, ByVal selectItems As SelectItemCollection, ByVal xdifObject As XDIFObjectBase, ByVal objectType As XDIFObjectType, ByVal hasHeader As Boolean, ByVal parameters As ParameterCollection, ByVal dataProvider As DataProvider, ByVal connection As Configuration.Connection) As Boolean
        ' Unprotected sheets are filled with one assignment of a 2-D array. Protected sheets go
        ' cell by cell, so locked cells fail one at a time and are counted. Only the cell-by-cell
        ' path counts failures.
        Dim ret As Boolean = True

        Dim starttime As DateTime = Now
        Dim currentSheet As String = ExcelProviders.Application.ActiveSheet.Name
        If target.Worksheet.Name <> currentSheet Then target.Worksheet.Activate()

        Dim sheetProtected As Boolean = target.Worksheet.ProtectContents

        Dim totalFails As Integer = 0 'holds the total number of failed cells
        Dim indexBasedFormatStrings As New Dictionary(Of Integer, String)
        If Not sheetProtected Then
            Dim array As Object(,) = FillArrayFromDataTable(target, fillData, selectItems, objectType, parameters, dataProvider, hasHeader, indexBasedFormatStrings)

            If objectType = XDIFObjectType.Table Then
                ' The array is data rows × query columns. A Table lays query columns along sheet
                ' rows, so it is transposed first.
                array = ObjectArray_Transpose.Transpose(array)
            End If

            ' When many cell formulas are assigned as a range, Excel may refuse with
            ' "Excel cannot enter a formula into a range". That exception is caught here,
            ' the formulas are converted to text and the values are set instead.
            ' Any other type of exception is not caught.
            Dim fillRange As IRange = GetBodyRange(target, objectType, hasHeader)

            Try
                ' Every COMException from this assignment takes the text fallback, not only the
                ' message above. In the fallback, each string starting with "=" is written as
                ' text, not as a formula.
                fillRange.Formula2 = array
            Catch ex As System.Runtime.InteropServices.COMException
                array = ConvertFormulasToText(array)
                fillRange.Value = array
            End Try
        Else
            For colIndex As Integer = 0 To selectItems.Count - 1
                Dim selectItem As SelectItem = selectItems(colIndex)
                totalFails += SetDataByCell(target, fillData, selectItems, colIndex, objectType, hasHeader, parameters, dataProvider, indexBasedFormatStrings)
                If ExcelStateManager.HasUserCancelled(starttime) Then Exit For
            Next colIndex
        End If

        Dim totalCells As Integer = selectItems.Count * fillData.Rows.Count
        If totalFails > 0 Then
            ' Get out, there was an error.
            ret = False
            ' An exception is raised only when every cell failed. Example: 4 query columns × 25
            ' rows is 100 cells; 100 failures throw, while 99 return False.
            If totalFails >= totalCells Then
                Dim expr As String = "Could not set the value of any cells."
                If target.Worksheet.ProtectContents Then
                    expr &= " The cells may be locked."
                End If
                Throw New InsightException(expr)
            End If
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Prepends an apostrophe to each cell formula in the value array
    ''' </summary>
    ''' <param name="values"></param>
    ''' <returns></returns>
    Private Shared Function ConvertFormulasToText(ByVal values As Object(,)) As Object(,)
        ' Prefixes every string starting with "=" with an apostrophe so Excel keeps it as text.
        ' The array is changed in place and returned.
        With values

            Dim upperBound1 As Integer = .GetUpperBound(0)
            Dim upperBound2 As Integer = .GetUpperBound(1)
            ' Travel down the row
            For i As Integer = 0 To upperBound1
                ' At every row travel across the columns and turn formulas into text
                For j As Integer = 0 To upperBound2
                    If .GetValue(i, j) IsNot Nothing AndAlso (.GetValue(i, j).ToString().StartsWith("=")) Then
                        ' Prepend a single quote character
                        .SetValue(.GetValue(i, j).ToString().Insert(0, "'"), i, j)
                    End If
                Next
            Next
        End With
        Return values
    End Function

    ''' <summary>
    ''' Without a header the body is the whole target. Example: a list A1:D11 with header gives
    ''' A2:D11; a Table drops its first column instead.
    ''' </summary>
    Private Shared Function GetBodyRange(ByVal target As IRange, ByVal objectType As XDIFObjectType, ByVal hasHeaders As Boolean) As IRange

        Dim ret As IRange = target
        If hasHeaders Then

            If objectType = XDIFObjectType.Table Then
                ret = target.Application.Range(target.Columns(2).Cells(1), target.Cells(target.Cells.Count))
            Else
                ret = target.Application.Range(target.Rows(2).Cells(1), target.Cells(target.Cells.Count))
            End If

        End If

        Return ret

    End Function

    Protected Friend Overridable Function FillRange(ByVal fillData As System.Data.DataTable, ByVal includeColumnHeaders As Boolean, ByVal includeFooter As Boolean) As Boolean

        Dim selectItems As New SelectItemCollection(Me.ResultColumns.GetVisibleSelectItems)
        Dim userValues As ICollection(Of String) = UserValuesManager.FullyQualifyReferences(Me.UserValues, Me.StartingCell.Worksheet.Name)
        Return FillRange(Me.DestinationRange, fillData, selectItems, XDIFObject, ObjectType, includeColumnHeaders, includeFooter, Me.Arguments, userValues, Connection.DataProvider, Connection)

    End Function

    ''' <summary>
    ''' Removes any unwanted characters from the text.
    ''' </summary>
    ''' <param name="text">The original string;</param>
    ''' <returns>String without special characters.</returns>
    ''' <remarks></remarks>
    Private Shared Function FormatText(ByVal text As String) As String
        ' CRLF is replaced before LF so a Windows line break becomes one space, not two. A lone CR
        ' is kept.
        text = text.Replace(vbCrLf, " ")
        text = text.Replace(vbCrLf, " ")
        text = text.Replace(vbLf, " ")
        text = text.Replace(vbTab, " ")
        Return text
    End Function

    ''' <summary>
    ''' Adds reserved columns to a data table before it's filled.
    ''' </summary>
    ''' <param name="filldata">The datatable to add the columns to</param>
    ''' <param name="dbcolumns">The resulting columns from the query</param>
    ''' <param name="specialColumns">The columns to add as special</param>
    ''' <param name="skippedColumns">[ByRef] Returns any column indexes that were not added</param>
    ''' <returns>The datatable with new columns appended</returns>
    ''' <remarks></remarks>
    Protected Shared Function AddFunctionColumns(ByVal filldata As System.Data.DataTable, ByVal dbcolumns As IEnumerable(Of IDBColumn), ByVal specialColumns As IEnumerable(Of Integer), ByRef skippedColumns As List(Of Integer)) As System.Data.DataTable

        ' Works on a copy, so the caller's table is unchanged. Each new column goes to its index
        ' minus the reserved columns skipped so far. Example: {1, 3} with item 1 reserved records
        ' 1 as skipped and places item 3 at ordinal 2. skippedColumns must not be Nothing, and
        ' SetOrdinal throws if the ordinal passes the column count.
        Dim ret As System.Data.DataTable = filldata.Copy

        For Each index As Integer In specialColumns
            If dbcolumns(index).Alias <> "[Reserved Space]" Then
                Dim NewColumn As DataColumn = ret.Columns.Add()
                Dim numCurrentColumns As Integer = index - skippedColumns.Count
                NewColumn.SetOrdinal(numCurrentColumns)
                NewColumn.Caption = dbcolumns(index).Alias
            Else
                skippedColumns.Add(index)
            End If
        Next

        Return ret

    End Function
    ''' <summary>
    ''' Returns the XLHAlign enumeration that corresponds to the given HorizontalAlignment .
    ''' </summary>
    ''' <param name="horizontalAlignment">The HorizontalAlignment enumeration value to convert.</param>
    ''' <returns>The XLHAlign enumeration value that matches.</returns>
    ''' <remarks>Yes, there are two clashing enumerations. Yes, they're named the same.</remarks>
    Protected Friend Shared Function GetXLHorizontalAlignment(ByVal horizontalAlignment As HorizontalAlign) As xlHAlign

        Dim ret As xlHAlign = xlHAlign.xlHAlignGeneral

        Select Case horizontalAlignment
            Case Configuration.HorizontalAlign.Center
                ret = xlHAlign.xlHAlignCenter
            Case Configuration.HorizontalAlign.Distributed
                ' Distributed maps to center-across-selection and Justify to General. Any value
                ' not listed throws ArgumentException.
                ret = xlHAlign.xlHAlignCenterAcrossSelection
            Case Configuration.HorizontalAlign.Left
                ret = xlHAlign.xlHAlignLeft
            Case Configuration.HorizontalAlign.Right
                ret = xlHAlign.xlHAlignRight
            Case Configuration.HorizontalAlign.Justify
                ret = xlHAlign.xlHAlignGeneral
            Case Configuration.HorizontalAlign.Fill
                ret = xlHAlign.xlHAlignFill
            Case Configuration.HorizontalAlign.General, Configuration.HorizontalAlign.NoStyle
                ret = xlHAlign.xlHAlignGeneral
            Case Else
                Throw New ArgumentException("Horizontal alignment not supported.", "horizontalAlignment")
        End Select

        Return ret

    End Function
    ''' <summary>
    ''' Returns the XLVAlign enumeration that corresponds to the given VerticalAlignment.
    ''' </summary>
    ''' <param name="VerticalAlignment">The VerticalAlignment enumeration value to convert.</param>
    ''' <returns>The XLVAlign enumeration value that matches.</returns>
    ''' <remarks>Yes, there are two clashing enumerations. Yes, they're named the same.</remarks>
    Protected Friend Shared Function GetXLVerticalAlignment(ByVal VerticalAlignment As VerticalAlign) As xlVAlign

        Dim ret As xlVAlign = xlVAlign.xlVAlignBottom

        Select Case VerticalAlignment
            Case Configuration.VerticalAlign.Bottom, Configuration.VerticalAlign.NoStyle
                ret = xlVAlign.xlVAlignBottom
            Case Configuration.VerticalAlign.Center
                ret = xlVAlign.xlVAlignCenter
            Case Configuration.VerticalAlign.Distributed
                ' Distributed maps to xlVAlignJustify.
                ret = xlVAlign.xlVAlignJustify
            Case Configuration.VerticalAlign.Top
                ret = xlVAlign.xlVAlignTop
            Case Else
                Throw New ArgumentException("Vertical alignment not supported.", "VerticalAlignment")
        End Select

        Return ret

    End Function

#End Region

#Region "Build"

    ''' <summary>
    ''' Returns the absolute A1 address of a column's body, ending one cell above the column's last
    ''' cell, which holds the footer. Example: column B of a target B1:B12 with header gives
    ''' "$B$2:$B$11".
    ''' </summary>
    Private Shared Function GetCellFormulaRangeAddress(ByVal target As IRange, ByVal columnIndex As Integer, ByVal includeColumnHeader As Boolean) As String
        Dim targetWorksheet As IWorksheet = target.Worksheet
        Dim columnRange As IRange = target.Columns(columnIndex + 1)
        Dim firstRange As IRange
        If includeColumnHeader Then
            firstRange = columnRange.Cells(2)
        Else
            firstRange = columnRange.Cells(1)
        End If
        Dim lastCellOfColumn As IRange = columnRange.Cells(columnRange.Cells.Count - 1)
        Return targetWorksheet.Range(firstRange, lastCellOfColumn).Address(True, True, xlReferenceStyle.xlA1)
    End Function

    ''' <summary>
    ''' Adds the temp sheet to the target's workbook if it is missing. A very hidden sheet does not
    ''' appear in Excel's Unhide list.
    ''' </summary>
    Private Shared Function GetTemporaryWorksheet(ByVal target As IRange) As IWorksheet
        Dim ret As IWorksheet

        ' Use as intermediary paste destination so the formulas referencing
        ' named ranges don't have the name deleted.
        If ExcelSheetManager.AllSheetNames(target.Worksheet.Parent).Contains(TempWorksheetName) Then
            ret = target.Worksheet.Parent.Worksheets(TempWorksheetName)
        Else
            ret = target.Worksheet.Parent.Worksheets.Add()
            ret.Name = TempWorksheetName
        End If

        If ExcelSheetManager.ShowInsightSheets Then
            ret.Visible = xlSheetVisibility.xlSheetVisible
        Else
            ret.Visible = xlSheetVisibility.xlSheetVeryHidden
        End If

        Return ret
    End Function

    ''' <summary>
    ''' A custom view is saved before the filter is cleared, but only when target lies outside the
    ''' autofilter range. Callers Show and then Delete it to bring the filter back. When target
    ''' overlaps the filter, the filter is cleared and not restored.
    ''' </summary>
    Private Shared Function UnfilterAndGetCustomView(ByVal target As IRange) As ICustomView

        'This is to remove autofiltering that will cause problems with resizing the range.
        Dim ret As ICustomView = Nothing

        If target.Worksheet.FilterMode Then
            If ExcelProviders.Application.Intersect(target, target.Worksheet.AutoFilter.Range) Is Nothing Then
                ret = target.Worksheet.Parent.CustomViews.Add("xdifCustomView", False, True)
            End If
            target.Worksheet.ShowAllData()
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Fixes Formulas in moved region that are referencing cells inside.
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="lastIndex"></param>
    ''' <remarks></remarks>
    Private Sub fixDependants(ByVal target As IRange, ByVal lastIndex As Integer)
        ' Rewrites formulas outside the object whose range reference starts and ends on target's
        ' first sheet row (first column for a Table), stretching the end to lastIndex. Every
        ' cell's dependents are enumerated, so the cost grows with the object's size. A cancel
        ' skips the remaining cells.
        Dim start As DateTime = Now
        ' Finds any formulas that point to cells inside of the shifted range and fixes their
        ' address. This is slow.
        Dim rangeRegex As String = ""
        Dim oldLast As String = ""
        Dim newLast As String = ""
        Select Case ObjectType
            Case XDIFObjectType.Table, XDIFObjectType.HeaderColumnList
                ' The table is transposed.
                oldLast = ExcelReferenceManager.GetColumnString(target.Column)
                newLast = ExcelReferenceManager.GetColumnString(lastIndex)
                rangeRegex = "(\$?" & oldLast & "\$?\d+):(\$?" & oldLast & "\$?\d+)"
            Case XDIFObjectType.List, XDIFObjectType.SortedList, XDIFObjectType.HeaderRowList
                oldLast = target.Row.ToString
                newLast = lastIndex.ToString
                ' Example: with target starting on row 12 and lastIndex 15, "=SUM($B$12:$E$12)" in
                ' a cell outside the object becomes "=SUM($B$12:$E$15)".
                rangeRegex = "(\$?[A-z]{1,3}\$?" & oldLast & "):(\$?[A-z]{1,3}\$?" & oldLast & ")"
            Case Else
                Throw New NotSupportedException
        End Select

        ' Get the full col/row and test for dependencies. This is needed to account for dependencies that run outside of the object's range.
        target = Me.Application.Intersect(target, target.Worksheet.UsedRange)
        ' If target does not overlap the sheet's used range, there is nothing to scan.
        If target Is Nothing Then Exit Sub

        For Each cell As IRange In target.Cells
            If Not ExcelStateManager.HasUserCancelled([start]) Then
                For Each dep As IRange In cell.AllDependentsX()
                    ' Dependents inside target are skipped, so references within the block itself
                    ' are left unchanged. Those on other sheets are outside it (Intersect fails across sheets).
                    If Regex.IsMatch(dep.FormulaString(), rangeRegex) AndAlso (dep.Worksheet.Name <> target.Worksheet.Name OrElse Me.Application.Intersect(dep, target) Is Nothing) Then
                        For Each rngMatch As Match In Regex.Matches(dep.FormulaString(), rangeRegex)
                            dep.Formula = dep.FormulaString().Replace(rngMatch.Groups(0).Value, rngMatch.Groups(1).Value & ":" & rngMatch.Groups(2).Value.Replace(oldLast, newLast))
                        Next
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Called when change in data requires that the calculated range be resized.
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="fillData"></param>
    ''' <param name="includeColumnHeaders"></param>
    ''' <param name="includeFooter"></param>
    ''' <returns>Number of rows as requested by the size of the data.</returns>
    ''' <param name="extraRows">Additional amount row to be added or subtacted from result.  Used for special treatment like deletion of autofill cells.</param>
    ''' <remarks></remarks>
    Protected Function ResizeRange(ByVal target As IRange, ByVal fillData As System.Data.DataTable, ByVal includeColumnHeaders As Boolean, ByVal includeFooter As Boolean, ByVal objectType As Configuration.XDIFObjectType, ByVal updateMode As UpdateMode, ByVal targetColumnCount As Integer, Optional ByVal extraRows As Integer = 0, Optional ByVal dontAddRows As Boolean = False) As Integer

        ' Returns heightDiff: data rows added (positive) or removed (negative), and 0 when
        ' dontAddRows is set. Height and width are counted in data terms, so for a Table the
        ' sheet's columns are the height and its rows are the width.
        If target Is Nothing Then
            Throw New ArgumentNullException("target")
        End If
        If fillData Is Nothing Then
            Throw New ArgumentNullException("fillData")
        End If

        ' Compute body height in cells
        Dim targetBodyHeight, targetBodyWidth As Integer

        Select Case objectType
            Case XDIFObjectType.Table, XDIFObjectType.HeaderColumnList
                targetBodyHeight = DestinationRange.ColumnCount
                targetBodyWidth = DestinationRange.RowCount
            Case XDIFObjectType.List, XDIFObjectType.SortedList, XDIFObjectType.HeaderRowList
                targetBodyHeight = DestinationRange.RowCount
                targetBodyWidth = DestinationRange.ColumnCount
            Case XDIFObjectType.EmptyList
                targetBodyHeight = target.RowCount
                targetBodyWidth = target.ColumnCount
            Case Else
                Throw New ArgumentException("Object Type not valid", "objectType")
        End Select
        ' Header and footer are subtracted so only body rows are compared with the data. Example:
        ' a list spanning 12 sheet rows with both header and footer has a body of 10.
        If includeColumnHeaders Then targetBodyHeight -= 1
        If includeFooter Then targetBodyHeight -= 1

        Dim heightDiff As Integer
        ' With dontAddRows, extraRows becomes the body height and heightDiff stays 0. No rows are
        ' grown or shrunk; only columns and the region are adjusted.
        If dontAddRows Then
            'If we don't want to add rows we will specify target body height.
            targetBodyHeight = extraRows
        Else
            ' Example: a body of 10 and 25 data rows gives +15, and 4 rows gives −6. extraRows is
            ' added after that.
            heightDiff = fillData.Rows.Count - targetBodyHeight
            ' An empty result still keeps one body row, so the target height is 1. A body of 10
            ' with no rows gives −9.
            If fillData.Rows.Count = 0 Then
                heightDiff = 1 - targetBodyHeight
            End If
            heightDiff += extraRows
        End If


        If heightDiff < 0 Then
            ' The third argument is True only for an empty result. In shift mode that makes
            ' shrinkRange blank the values of the one row it keeps.
            shrinkRange(target, Math.Abs(heightDiff), fillData.Rows.Count = 0, GrowShrinkMode.DataRow, updateMode)
        ElseIf heightDiff > 0 Then
            growRange(target, heightDiff, GrowShrinkMode.DataRow, updateMode)
        End If

        ' Resize columns if requested.
        Dim columnDiff As Integer = targetColumnCount - targetBodyWidth

        ' Columns are resized in Overwrite mode whatever updateMode is. growRange and shrinkRange
        ' reject column changes in any other mode. EmptyList never changes width.
        Select Case objectType
            Case XDIFObjectType.Table, XDIFObjectType.List, XDIFObjectType.SortedList, XDIFObjectType.HeaderRowList, XDIFObjectType.HeaderColumnList
                If columnDiff > 0 Then
                    growRange(target, columnDiff, GrowShrinkMode.DataColumn, UpdateMode.Overwrite)
                ElseIf columnDiff < 0 Then
                    shrinkRange(target, Math.Abs(columnDiff), False, GrowShrinkMode.DataColumn, UpdateMode.Overwrite)
                End If
            Case XDIFObjectType.EmptyList
                'Do nothing
            Case Else
                Throw New NotSupportedException
        End Select

        ' This runs only in Overwrite mode, for a one-row body, or with dontAddRows. A Table swaps
        ' the two differences because its data rows are sheet columns. SortedList and EmptyList
        ' regions are not adjusted here.
        If updateMode = UpdateMode.Overwrite OrElse targetBodyHeight = 1 OrElse dontAddRows Then
            ' Adjust destination region for overwrite mode and for single or empty list.
            Select Case objectType
                Case XDIFObjectType.Table, XDIFObjectType.HeaderColumnList
                    ' Rows of data on table are columns on the sheet
                    DestinationRegion = DestinationRegion.Worksheet.Range(DestinationRegion.RowFirst, DestinationRegion.RowLast + columnDiff, DestinationRegion.ColumnFirst, DestinationRegion.ColumnLast + heightDiff)
                Case XDIFObjectType.List, XDIFObjectType.HeaderRowList
                    ' Rows of data on list are rows on the sheet
                    DestinationRegion = DestinationRegion.Worksheet.Range(DestinationRegion.RowFirst, DestinationRegion.RowLast + heightDiff, DestinationRegion.ColumnFirst, DestinationRegion.ColumnLast + columnDiff)
            End Select
        End If

        Return heightDiff
    End Function

    ''' <summary>
    ''' Adds growAmount data rows, or data columns in Overwrite mode only. Overwrite just widens
    ''' DestinationRange over existing cells. ShiftUpDownLeftRight inserts sheet cells so content
    ''' beyond the object moves out of the way. A growAmount below 1 throws.
    ''' </summary>
    Private Sub growRange(ByVal target As IRange, ByVal growAmount As Integer, ByVal growShrinkMode As GrowShrinkMode, ByVal updateMode As UpdateMode)

        If growShrinkMode = GrowShrinkMode.DataColumn AndAlso updateMode <> UpdateMode.Overwrite Then
            Throw New NotSupportedException("Adding columns to an object is not supported except in overwrite mode")
        End If

        If growAmount < 1 Then
            Throw New ArgumentException("growAmount must be greater than or equal to 1", "growAmount")
        End If

        Dim moveOutOfTheWayRange As IRange = Nothing

        ' 1. Deal with autofilters if necessary.
        Dim myCustomView As ICustomView = UnfilterAndGetCustomView(target)

        Select Case updateMode
            Case UpdateMode.ShiftUpDownLeftRight

                Dim secondstepworksheet As IWorksheet = GetTemporaryWorksheet(target)

                Select Case ObjectType
                    Case XDIFObjectType.Table, XDIFObjectType.HeaderColumnList

                        ' Move the data area to the right.
                        Dim firstStepAllFormulasRange As IRange = target.Worksheet.Range(target.Columns(target.ColumnCount + growAmount), target.Columns(target.ColumnCount))
                        ' lastColumnRange follows its cells when the insert shifts them right. The
                        ' address taken from it next keeps the original location, and the later
                        ' steps rely on that difference.
                        Dim lastColumnRange As IRange = target.Worksheet.Range(target.RowFirst, target.RowLast, target.ColumnLast, target.ColumnLast)
                        ' Get the *original* address for the right column.
                        Dim firstStepTargetAddress As String = lastColumnRange.Address(True, True, xlReferenceStyle.xlA1)
                        Dim lastColumnsFormulasRangeAddress As String = String.Empty

                        ' Intersection between destination range and the last column of the target range.
                        lastColumnsFormulasRangeAddress = Application.Intersect(DestinationRange, lastColumnRange).Address(True, True, xlReferenceStyle.xlA1)

                        If DestinationRange.ColumnCount = 1 Then
                            'this handles how to deal with a one column data body.
                            target.Copy()
                        End If

                        Dim columnHeadersInsertFlagTable As Boolean

                        ' A table or a list laid out across (a header column list) has its
                        ' records in columns.
                        If If(TryCast(Me, DataList)?.InsertColumnHeaders, CType(Me, DataTable).InsertColumnHeaders) AndAlso DestinationRange.ColumnCount = 2 Then
                            columnHeadersInsertFlagTable = True
                        End If

                        ' 2. Shift the last column to the right.
                        firstStepAllFormulasRange.Insert(xlInsertShiftDirection.xlShiftToRight, xlInsertFormatOrigin.xlFormatFromLeftOrAbove)

                        If DestinationRange.ColumnCount = 1 Then
                            'this handles how to deal with a one column data body. There is one specific condition where the source of the destination range is extended the wrong way on a one column data body. So, we backpedal and handle it here.
                            DestinationRange = DestinationRange.Worksheet.Range(lastColumnsFormulasRangeAddress & ":" & DestinationRange.Address(True, True, xlReferenceStyle.xlA1))
                            columnHeadersInsertFlagTable = True
                        End If

                        ExcelStateManager.Sleep()

                        ' 3. Move the original column into the temp worksheet.
                        Dim lastColumnAddress As String = lastColumnRange.Address(True, True, xlReferenceStyle.xlA1)
                        Dim secondStepAllFormulasRange As IRange = target.Worksheet.Range(firstStepTargetAddress)
                        moveOutOfTheWayRange = secondstepworksheet.Range(1, secondStepAllFormulasRange.RowCount, 1, secondStepAllFormulasRange.ColumnCount)
                        secondStepAllFormulasRange.Copy(moveOutOfTheWayRange)
                        lastColumnRange.Cut(secondStepAllFormulasRange)

                        ' 4. Delete the column to fill the gap.
                        target.Worksheet.Range(lastColumnAddress).Delete(xlDeleteShiftDirection.xlShiftToLeft)
                        ' 5. Move that column back to the original location.
                        Dim secondStepSouthRange As IRange = target.Worksheet.Range(target.RowFirst, target.RowLast, target.ColumnLast, target.ColumnLast)
                        lastColumnRange.Copy(secondStepSouthRange)

                        moveOutOfTheWayRange.Copy()
                        lastColumnRange.PasteSpecial(xlPasteType.xlPasteFormats, xlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
                        Application.CutCopyMode = False

                        ' 6. Fix the formulas that depend on the moved cells.
                        If columnHeadersInsertFlagTable = True Then
                            ' Dependent formulas are rewritten only when the flags above are set:
                            ' a one-column body, or a two-column body with inserted headers.
                            Dim dependantOrigin As IRange = IRange_CurrentRegion.CurrentRegionX(DestinationRange.Worksheet.Range(firstStepTargetAddress), ObjectType, AboveLeftCells, BelowRightCells, False, _
                                              New xlDirection() {xlDirection.xlUp, xlDirection.xlDown}, True)
                            Me.fixDependants(dependantOrigin, target.Worksheet.Range(lastColumnAddress).Column - 1)
                        End If

                    Case XDIFObjectType.EmptyList
                        target.Worksheet.Range(target.Rows(target.RowCount + growAmount), target.Rows(target.RowCount)).Insert(xlInsertShiftDirection.xlShiftDown, xlInsertFormatOrigin.xlFormatFromLeftOrAbove)

                    Case XDIFObjectType.List, XDIFObjectType.SortedList, XDIFObjectType.HeaderRowList

                        ' The last row is moved out of the way into the temp worksheet, the range is
                        ' expanded down by the number requested, and the row is moved back to the bottom
                        ' with its original formats.

                        Dim bottomRowsRange As IRange = target.Worksheet.Range(target.Rows(target.RowCount + growAmount), target.Rows(target.RowCount))
                        Dim secondStepBottomRange As IRange = target.Worksheet.Range(target.RowLast, target.RowLast, target.ColumnFirst, target.ColumnLast)

                        ' Get the *original* address for the last row.
                        Dim firstStepBottomRangeAddress As String
                        ' The address is captured before the insert. The range object then follows
                        ' its cells as they shift, while this string still names the original
                        ' position; the steps below depend on the two differing.
                        firstStepBottomRangeAddress = secondStepBottomRange.Address(True, True, xlReferenceStyle.xlA1)
                        Dim firstStepBottomFormulasRangeAddress As String
                        firstStepBottomFormulasRangeAddress = String.Empty

                        If ObjectType <> XDIFObjectType.EmptyList Then
                            firstStepBottomFormulasRangeAddress = Application.Intersect(DestinationRange, secondStepBottomRange).Address(True, True, xlReferenceStyle.xlA1)
                        End If

                        If (ObjectType = XDIFObjectType.List OrElse ObjectType = XDIFObjectType.HeaderRowList) AndAlso DestinationRange.RowCount = 1 Then
                            'this handles how to deal with a one row data body.
                            target.Copy()
                        End If

                        Dim columnHeadersInsertFlag As Boolean

                        If ObjectType = XDIFObjectType.SortedList Then
                            ' SortedList requires this object to be a DataTable, and List requires
                            ' a DataList; otherwise CType throws.
                            If CType(Me, DataTable).InsertColumnHeaders And DestinationRange.RowCount = 2 Then
                                columnHeadersInsertFlag = True
                            End If
                        ElseIf (ObjectType = XDIFObjectType.List OrElse ObjectType = XDIFObjectType.HeaderRowList) AndAlso (CType(Me, DataList).InsertColumnHeaders And DestinationRange.RowCount = 2) Then
                            columnHeadersInsertFlag = True
                        End If

                        ' 2. Shift the last row down.
                        bottomRowsRange.Insert(xlInsertShiftDirection.xlShiftDown, xlInsertFormatOrigin.xlFormatFromRightOrBelow)

                        If DestinationRange.RowCount = 1 Then
                            'this handles how to deal with a one row data body. There is one specific condition where the source of the destination range is extended the wrong way on a one row data body. So, we backpedal and handle it here.
                            DestinationRange = DestinationRange.Worksheet.Range(firstStepBottomFormulasRangeAddress & ":" & DestinationRange.Address(True, True, xlReferenceStyle.xlA1))
                            columnHeadersInsertFlag = True
                        End If

                        ExcelStateManager.Sleep()

                        ' 3. Move the original row into the temp worksheet.
                        Dim firstStepBottomSecondRangeAddress As String = secondStepBottomRange.Address(True, True, xlReferenceStyle.xlA1)
                        Dim secondStepAllFormulasRange As IRange = target.Worksheet.Range(firstStepBottomRangeAddress)
                        moveOutOfTheWayRange = secondstepworksheet.Range(1, secondStepAllFormulasRange.RowCount, 1, secondStepAllFormulasRange.ColumnCount)
                        secondStepAllFormulasRange.Copy(moveOutOfTheWayRange)
                        secondStepBottomRange.Cut(secondStepAllFormulasRange)

                        ' 4. Delete the row to fill the gap.
                        target.Worksheet.Range(firstStepBottomSecondRangeAddress).Delete(xlDeleteShiftDirection.xlShiftUp)
                        ' 5. Move that row back to the original location.
                        Dim secondStepSouthRange As IRange = target.Worksheet.Range(target.RowLast, target.RowLast, target.ColumnFirst, target.ColumnLast)
                        secondStepBottomRange.Copy(secondStepSouthRange)
                        moveOutOfTheWayRange.Copy()
                        secondStepBottomRange.PasteSpecial(xlPasteType.xlPasteFormats, xlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
                        Application.CutCopyMode = False

                        ' 6. Fix the formulas that depend on the moved cells.
                        If columnHeadersInsertFlag Then
                            Dim hasColumnHeaders As Boolean = False
                            If TypeOf Me Is DataTable Then
                                hasColumnHeaders = CType(Me, DataTable).InsertColumnHeaders
                            ElseIf TypeOf Me Is DataList Then
                                hasColumnHeaders = CType(Me, DataList).InsertColumnHeaders
                            End If
                            Dim dependantOrigin As IRange = IRange_CurrentRegion.CurrentRegionX(DestinationRange.Worksheet.Range(firstStepBottomRangeAddress), ObjectType, AboveLeftCells, BelowRightCells, hasColumnHeaders, _
                                                    New xlDirection() {xlDirection.xlToLeft, xlDirection.xlToRight}, True)
                            ' Below the header (hasColumnHeaders) is the one row the dependent formulas refer to.
                            Me.fixDependants(If(hasColumnHeaders, dependantOrigin.Offset(1, 0), dependantOrigin), target.Worksheet.Range(firstStepBottomSecondRangeAddress).Row - 1)
                        End If
                End Select

                ' Only ShiftUpDownLeftRight reaches this; the Overwrite branch never creates the
                ' temp sheet.
                ExcelSheetManager.DeleteSheet(secondstepworksheet)

            Case UpdateMode.Overwrite

                ' Table data rows and non-table data columns both map to sheet columns, so both
                ' widen DestinationRange to the right. The other cases extend it downward and also
                ' reset DestinationRegion.
                If ObjectType = Configuration.XDIFObjectType.Table And growShrinkMode = GrowShrinkMode.DataRow OrElse ObjectType <> Configuration.XDIFObjectType.Table And growShrinkMode = GrowShrinkMode.DataColumn Then
                    DestinationRange = DestinationRange.Worksheet.Range(DestinationRange.RowFirst, DestinationRange.RowLast, DestinationRange.ColumnFirst, DestinationRange.ColumnLast + growAmount)
                Else
                    DestinationRange = DestinationRange.Worksheet.Range(DestinationRange.RowFirst, DestinationRange.RowLast + growAmount, DestinationRange.ColumnFirst, DestinationRange.ColumnLast)
                    DestinationRegion = DestinationRange
                End If

            Case UpdateMode.EntireRowCol
                Throw New NotSupportedException()
        End Select

        ' Show any autofilters that were hidden.
        If myCustomView IsNot Nothing Then
            ' Restores the filter state saved before the grow, then removes the temporary view so
            ' it does not stay in the workbook.
            myCustomView.Show()
            myCustomView.Delete()
        End If
        ExcelStateManager.Sleep()
    End Sub

    ''' <summary>
    ''' Removes shrinkAmount data rows, or data columns in Overwrite mode only. Shift mode deletes
    ''' sheet cells, so content below or to the right moves up or left. Overwrite only clears cells
    ''' and shrinks DestinationRange. Removing columns is refused on a workbook with protected
    ''' structure.
    ''' </summary>
    Private Sub shrinkRange(ByVal target As IRange, ByVal shrinkAmount As Integer, ByVal toEmptyRange As Boolean, ByVal growShrinkMode As GrowShrinkMode, ByVal updateMode As UpdateMode)

        If growShrinkMode = GrowShrinkMode.DataColumn AndAlso updateMode <> UpdateMode.Overwrite Then
            Throw New NotSupportedException("Removing columns from an object is not supported except in overwrite mode")
        End If

        If shrinkAmount < 1 Then
            Throw New ArgumentException("shrinkAmount must be greater than or equal to 1", "shrinkAmount")
        End If

        If growShrinkMode = GrowShrinkMode.DataColumn AndAlso Me.Application.ActiveWorkbook.ProtectStructure Then
            Throw New InvalidOperationException("This operation cannot be performed on protected workbooks.")
        End If

        'Set up a temporary sheet to work in the scope of.
        Dim secondStepWorksheet As IWorksheet = GetTemporaryWorksheet(target)
        Dim moveOutOfTheWayRange As IRange = Nothing

        ' 1. Deal with autofilters if necessary.
        Dim myCustomView As ICustomView = UnfilterAndGetCustomView(target)

        Select Case updateMode
            Case UpdateMode.ShiftUpDownLeftRight
                Try
                    ' - Move the last row (or column) into the temp worksheet.
                    ' - Destroy the requested number of cells up from the bottom (or left over) in the target range.
                    ' - Then, finally, paste the saved row (or column) back.
                    Select Case Me.ObjectType
                        Case XDIFObjectType.Table, XDIFObjectType.HeaderColumnList
                            '1. Move the columns needed out of the way.
                            Dim rngFastfillToCut As IRange = target.Columns(target.ColumnCount)
                            moveOutOfTheWayRange = secondStepWorksheet.Range(secondStepWorksheet.Cells(1, 0), secondStepWorksheet.Cells(target.RowCount, 1))
                            rngFastfillToCut.Copy()
                            moveOutOfTheWayRange.PasteSpecial(xlPasteType.xlPasteFormats, xlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
                            Application.CutCopyMode = False

                            '2. Actually remove the requested number of cells.
                            target.Worksheet.Range(target.Columns(target.ColumnCount - shrinkAmount + 1), target.Columns(target.ColumnCount)).Delete(xlDeleteShiftDirection.xlShiftToLeft)
                        Case XDIFObjectType.List, XDIFObjectType.SortedList, XDIFObjectType.HeaderRowList
                            '1. Move the rows needed out of the way.
                            Dim rngFastfillToCut As IRange = target.Rows(target.RowCount)
                            ' Example: a 12-row target shrunk by 3 saves row 12's formats in the
                            ' temp sheet and deletes target rows 10 to 12. The Finally block then
                            ' pastes those formats onto the row that is last at that point.
                            moveOutOfTheWayRange = secondStepWorksheet.Range(secondStepWorksheet.Cells(1, 0), secondStepWorksheet.Cells(1, target.ColumnCount))
                            rngFastfillToCut.Copy()
                            ' Only formats are saved and restored. Values and formulas of the
                            ' deleted last row are not brought back.
                            moveOutOfTheWayRange.PasteSpecial(xlPasteType.xlPasteFormats, xlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
                            Application.CutCopyMode = False

                            '2. Actually remove the requested number of cells.
                            target.Worksheet.Range(target.Rows(target.RowCount - shrinkAmount + 1), target.Rows(target.RowCount)).Delete(xlDeleteShiftDirection.xlShiftUp)

                        Case XDIFObjectType.EmptyList
                            target.Worksheet.Range(target.Rows(target.RowCount - shrinkAmount + 1), target.Rows(target.RowCount)).Delete(xlDeleteShiftDirection.xlShiftUp)
                    End Select

                Catch ex As AccessViolationException
                    ' After an access violation the restore paste is skipped and the exception is
                    ' rethrown. The temp sheet is still deleted in Finally.
                    CorruptedState = True
                    Throw
                Finally
                    If CorruptedState = False Then
                        ' Paste the saved row (or column) back.
                        If (Me.ObjectType = XDIFObjectType.List Or Me.ObjectType = XDIFObjectType.SortedList Or Me.ObjectType = XDIFObjectType.HeaderRowList) Then
                            moveOutOfTheWayRange.Copy()
                            target.Rows(target.RowCount).PasteSpecial(xlPasteType.xlPasteFormats, xlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
                            Application.CutCopyMode = False
                            ' An empty result keeps one row. Its formats are restored and its
                            ' values blanked, so no old data stays visible.
                            If toEmptyRange Then
                                For c As Integer = 1 To Me.DestinationRange.ColumnCount
                                    Me.DestinationRange.Cells(target.RowCount, c).Value = Nothing
                                Next c
                            End If
                        ElseIf Me.ObjectType = XDIFObjectType.Table OrElse Me.ObjectType = XDIFObjectType.HeaderColumnList Then
                            moveOutOfTheWayRange.Copy()
                            target.Columns(target.ColumnCount).PasteSpecial(xlPasteType.xlPasteFormats, xlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
                            Application.CutCopyMode = False
                            If toEmptyRange Then
                                For c As Integer = 1 To Me.DestinationRange.RowCount
                                    Me.DestinationRange.Cells(c, target.ColumnCount).Value = Nothing
                                Next c
                            End If
                        End If
                    End If

                    ' Delete temporary worksheet.
                    ExcelSheetManager.DeleteSheet(secondStepWorksheet)
                End Try

            Case UpdateMode.Overwrite
                ' Just change the range

                If Me.ObjectType = XDIFObjectType.Table And growShrinkMode = GrowShrinkMode.DataRow OrElse Me.ObjectType <> XDIFObjectType.Table And growShrinkMode = GrowShrinkMode.DataColumn Then
                    ClearCells(target.Worksheet.Range(DestinationRange.RowFirst, DestinationRange.RowLast, DestinationRange.ColumnLast - shrinkAmount + 1, DestinationRange.ColumnLast))
                    DestinationRange = target.Worksheet.Range(DestinationRange.RowFirst, DestinationRange.RowLast, DestinationRange.ColumnFirst, DestinationRange.ColumnLast - shrinkAmount)
                Else
                    ' Clean out any stuff left and right of the range
                    If target.ColumnFirst < Me.DestinationRange.ColumnFirst Then
                        ' Cells of target that lie outside DestinationRange on the removed rows
                        ' are cleared too, the left and right sides separately.
                        ClearCells(target.Worksheet.Range(target.RowLast - shrinkAmount + 1, target.RowLast, target.ColumnFirst, DestinationRange.ColumnFirst - 1))
                    End If

                    If target.ColumnLast > Me.DestinationRange.ColumnLast Then
                        ClearCells(target.Worksheet.Range(target.RowLast - shrinkAmount + 1, target.RowLast, DestinationRange.ColumnLast + 1, target.ColumnLast))
                    End If

                    ' Example: DestinationRange rows 2 to 20 shrunk by 5 clears rows 16 to 20 and
                    ' then spans rows 2 to 15. Cells below are not moved.
                    ClearCells(target.Worksheet.Range(DestinationRange.RowLast + 1 - shrinkAmount, DestinationRange.RowLast, DestinationRange.ColumnFirst, DestinationRange.ColumnLast))


                    'We will ALWAYS have the end of the shrinkage less than the original last row; so autofill can take shape properly.
                    DestinationRange = target.Worksheet.Range(DestinationRange.RowFirst, DestinationRange.RowLast - shrinkAmount, DestinationRange.ColumnFirst, DestinationRange.ColumnLast)

                End If

                ' Delete temporary worksheet.
                ExcelSheetManager.DeleteSheet(secondStepWorksheet)

            Case UpdateMode.EntireRowCol
                Throw New NotImplementedException
        End Select

        'Show the autofilters.
        If myCustomView IsNot Nothing Then
            myCustomView.Show()
            myCustomView.Delete()
        End If

    End Sub

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Creates a new DataObject. 
    ''' </summary>
    ''' <param name="uniqueId">Required. The unique ID for this list; the unique ID will be used as the name for the range containing all created content, and will be used as the name for named ranges to added by this class.</param>
    ''' <param name="application">Required: An Excel.Application object containing information on the Excel instance.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal uniqueId As String, ByVal application As IApplication)
        _uniqueId = uniqueId
        _application = application
    End Sub

    ''' <summary>
    ''' Creates a new DataObject. 
    ''' </summary>
    ''' <param name="range">Required: An Excel.Range object specifing the starting cell of the list.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal range As IRange)
        ' The tick count gives a numeric ID, which NewRange relies on when it adds 1.
        ' DestinationRange starts as the single starting cell.
        Me.New(DateTime.Now.Ticks.ToString(), range.Application)
        Me.StartingCell = range
        Me.DestinationRange = Me.StartingCell
    End Sub

    ''' <summary>
    ''' Creates a new DataObject. 
    ''' </summary>
    ''' <param name="range">Required: An Excel.Range object specifing the starting cell of the list.</param>
    ''' <param name="objectType">The type of view that will be built.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal range As IRange, ByVal objectType As Configuration.XDIFObjectType)
        Me.New(range)
        Me._objectType = objectType
    End Sub

#End Region

#Region " Properties "

    Private ReadOnly _application As IApplication
    Protected ReadOnly Property Application() As IApplication
        Get
            Return Me._application
        End Get
    End Property

    Private _nameManager As NameManager
    Protected ReadOnly Property NameManager As NameManager
        Get
            ' Stays Nothing while UniqueId is empty or there is no Worksheet. Members that use
            ' NameManager then throw NullReferenceException.
            If Me._nameManager Is Nothing AndAlso Not String.IsNullOrEmpty(Me._uniqueId) AndAlso Me.Worksheet IsNot Nothing Then
                Me._nameManager = New NameManager(Me.UniqueId, Me.Worksheet)
            End If
            Return Me._nameManager
        End Get
    End Property

    ''' <summary>
    ''' THIS WILL HOPEFULLY BE DEPRECATED SOON; YOU SHOULD BE USING DestinationRange, PREFERABLY ONLY if it was provided from the Name.
    ''' </summary>
    ''' <remarks></remarks>
    Private _destinationRegion As IRange
    Protected Property DestinationRegion As IRange
        Get
            ' Cached after the first read. With no saved destination name the region is
            ' DestinationRange itself; otherwise it is the current region grown by the above/left
            ' and below/right cell counts.
            If Me._destinationRegion Is Nothing AndAlso Me.DestinationRange IsNot Nothing Then
                ' Find the current region, which tells you the outer extents.
                ' Be sure to just keep the current region as the destination region.
                If NameManager.GetDestinationName Is Nothing Then
                    Me._destinationRegion = Me.DestinationRange
                Else
                    Me._destinationRegion = IRange_CurrentRegion.CurrentRegionX(Me.DestinationRange, Me.ObjectType, Me.AboveLeftCells, Me.BelowRightCells, False)
                End If
            End If
            Return Me._destinationRegion
        End Get
        Set(ByVal value As IRange)
            Me._destinationRegion = value
        End Set
    End Property

    Public Shared ReadOnly Property ForceShowNames As Boolean
        Get
            Dim showNames As Boolean
            ' Read from the app settings on every access. A missing or unparsable value gives
            ' False.
            Boolean.TryParse(System.Configuration.ConfigurationManager.AppSettings("ForceShowNames"), showNames)
            Return showNames
        End Get
    End Property

    Private _refreshErrorsoccurred As Boolean
    Public Property RefreshErrorsoccurred() As Boolean
        Get
            Return _refreshErrorsoccurred
        End Get
        Protected Set(ByVal value As Boolean)
            _refreshErrorsoccurred = value
        End Set
    End Property

    Private _uniqueId As String
    Public ReadOnly Property UniqueId As String
        Get
            Return Me._uniqueId
        End Get
    End Property

    Protected _executionResult As Object
    Protected ReadOnly Property ExecutionResult As Object
        Get
            Return Me._executionResult
        End Get
    End Property

    Private _connection As Connection
    Protected ReadOnly Property Connection() As Connection
        Get
            ' Looked up once and kept. The private field is set only here, so later changes to
            ' Arguments do not change the connection.
            If Me._connection Is Nothing AndAlso Me.XDIFObject IsNot Nothing Then
                Me._connection = ConnectionManager.GetConnection(Me.XDIFObject, Me.Arguments)
            End If
            Return Me._connection
        End Get
    End Property

    Private _XDIFObject As XDIFObjectBase
    Public Property XDIFObject() As Configuration.XDIFObjectBase
        Get
            ' Loaded from the workbook names when unset. Setting Nothing makes the next read
            ' reload it.
            If Me._XDIFObject Is Nothing Then
                Me._XDIFObject = Me.NameManager.GetSourceObject
            End If
            Return Me._XDIFObject

        End Get
        Set(ByVal value As Configuration.XDIFObjectBase)
            Me._XDIFObject = value
        End Set
    End Property

    Private _userDefinedName As String
    Public Property UserDefinedName As String
        Get
            If _userDefinedName Is Nothing Then
                _userDefinedName = NameManager.GetUserDefinedName()
            End If
            Return _userDefinedName
        End Get
        Protected Set(ByVal value As String)
            _userDefinedName = value
        End Set
    End Property

    Private _objectType As XDIFObjectType
    Public Property ObjectType() As XDIFObjectType
        Get
            ' Unknown means not yet loaded; the type then comes from the workbook names.
            If Me._objectType = XDIFObjectType.Unknown Then
                Me._objectType = Me.NameManager.GetObjectType()
            End If
            Return Me._objectType
        End Get
        Set(ByVal value As XDIFObjectType)
            Me._objectType = value
        End Set
    End Property

#Region "Destination"

    Private _destinationRange As IRange
    ''' <summary>
    ''' Gets the range that represents the upper left corner of the result set and the amount of rows in that result set.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DestinationRange As IRange
        Get
            Return Me._destinationRange
        End Get
        Friend Set(ByVal value As IRange)
            Me._destinationRange = value
        End Set
    End Property

    Private _worksheet As IWorksheet

    Public ReadOnly Property Worksheet As IWorksheet
        Get
            If Me.DestinationRange IsNot Nothing AndAlso Me._worksheet Is Nothing Then
                ' A clone of the sheet is cached on first access and disposed with this object. It
                ' keeps pointing to that sheet even if DestinationRange later moves.
                Me._worksheet = Me.DestinationRange.Worksheet.Clone
            End If

            Return Me._worksheet
        End Get
    End Property

#End Region

    Private _userValues As IEnumerable(Of String)
    Public Overridable Property UserValues() As IEnumerable(Of String)
        Get
            If Me._userValues Is Nothing Then
                'and add all the user values we can retrieve
                Me._userValues = Me.NameManager.GetUnresolvedUserValues(False)
            End If
            Return Me._userValues
        End Get
        Set(ByVal value As IEnumerable(Of String))
            ' Setting UserValues also rebuilds Arguments. SetUserValues sets both without a
            ' rebuild, so its caller must keep them in step.
            Me._userValues = value
            Me._arguments = Me._application.CreateArgumentCollection(Me.UserValues)
        End Set
    End Property

    Private _arguments As IList(Of IArgument)

    Public Property Arguments() As IList(Of IArgument)
        Get
            If Me._arguments Is Nothing Then
                Me._arguments = Me._application.CreateArgumentCollection(Me.UserValues)
            End If
            Return Me._arguments
        End Get
        Protected Set(ByVal value As IList(Of IArgument))
            Me._arguments = value
        End Set
    End Property

    Private _aboveLeftCells As Integer = Integer.MinValue
    Protected ReadOnly Property AboveLeftCells As Integer
        Get
            ' Integer.MinValue means not read yet; −1 means the option is off.
            If _aboveLeftCells = Integer.MinValue Then
                If NameManager.GetAboveLeft Then
                    _aboveLeftCells = NameManager.GetAboveLeftCells
                Else
                    _aboveLeftCells = -1
                End If
            End If

            Return Me._aboveLeftCells
        End Get
    End Property

    Private _belowRightCells As Integer = Integer.MinValue
    Protected ReadOnly Property BelowRightCells As Integer
        Get
            If _belowRightCells = Integer.MinValue Then
                If NameManager.GetBelowRight Then
                    _belowRightCells = NameManager.GetBelowRightCells
                Else
                    _belowRightCells = -1
                End If
            End If
            Return Me._belowRightCells
        End Get
    End Property

    Private _CorruptedState As Boolean

    ''' <summary>
    ''' Set after an access violation during a shrink. While it is True, shrinkRange skips restoring
    ''' the saved formats.
    ''' </summary>
    Protected Property CorruptedState As Boolean
        Get
            Return Me._CorruptedState
        End Get
        Set(ByVal value As Boolean)
            Me._CorruptedState = value
        End Set
    End Property

    Private _StartingCell As IRange
    ''' <summary>
    ''' Gets the range where a DataObject was dropped.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Property StartingCell As IRange
        Get
            Return Me._StartingCell
        End Get
        Set(ByVal value As IRange)
            Me._StartingCell = value
        End Set
    End Property

    Private _isNew As Boolean
    Public Property IsNew() As Boolean
        Get
            Return Me._isNew
        End Get
        Protected Set(ByVal value As Boolean)
            Me._isNew = value
        End Set
    End Property

    Private _BuildStartedAt As DateTime

    Protected Property BuildStartedAt As DateTime
        Get
            Return Me._BuildStartedAt
        End Get
        Set(ByVal value As DateTime)
            Me._BuildStartedAt = value
        End Set
    End Property

    Private _ExecutedRequest As ExecuteRequest(Of XDIFObjectBase)
    Protected Property ExecutedRequest As ExecuteRequest(Of XDIFObjectBase)
        Get
            Return Me._ExecutedRequest
        End Get
        Set(ByVal value As ExecuteRequest(Of XDIFObjectBase))
            Me._ExecutedRequest = value
        End Set
    End Property

    Protected ReadOnly Property ExecutedQuery As Query
        Get
            ' Throws NullReferenceException until ExecuteQuery has set ExecutedRequest.
            Return Me.ExecutedRequest.RuntimeQuery
        End Get
    End Property


#Region "XDIF Widget"

    ''' <summary>
    ''' Indicates whether the underlying data source for this DataObject allows the user to edit parameters (such as user or runtime) in the query
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property AllowQueryEditing As Boolean
        Get
            Dim ret As Boolean = False

            ' True if the base DataList/Table was also flagged AllowQueryEditing as well.
            If Me.XDIFObject.IsQueryEditPossible Then
                If Me.Connection IsNot Nothing AndAlso Me.Connection.AllowQueryEditing AndAlso Me.XDIFObject.SupportsConnection(Me.Connection) Then
                    If Me.Connection.DataProvider.SupportsQueryBuilder OrElse Me.XDIFObject.ResultQuery.UsedTables IsNot Nothing Then
                        ret = True
                    End If
                End If
            End If

            Return ret
        End Get
    End Property

#End Region

#End Region


#Region " Events "

    ''' <summary>
    ''' Raises the Updating event.
    ''' </summary>
    ''' <param name="e">A <see cref=" System.ComponentModel.CancelEventArgs"/> object that contains the event data.</param>
    ''' <remarks>If the Updating operation is requested by a global operation (for example, refresh all), all list operations should be aborted.</remarks>
    Protected Overridable Sub OnUpdating(ByVal e As System.ComponentModel.CancelEventArgs)
        RaiseEvent Updating(Me, e)
    End Sub

    ''' <summary>
    ''' Raises the Updated event.
    ''' </summary>
    ''' <param name="e">An <see cref="System.EventArgs"/> object that contains the event data.</param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnUpdated(ByVal e As System.EventArgs)
        RaiseEvent Updated(Me, e)
    End Sub

#End Region

#Region " Methods "

    Public Overridable Sub Clear()
        ClearCells(Me.DestinationRange)
    End Sub

    Public Sub DeleteUserValueNames(ByVal worksheet As IWorksheet)

        Dim names As IList(Of IName) = NameManager.GetUserValueNames(worksheet, Me.UniqueId)

        'and remove them
        For Each name As IName In names
            name.Delete()
        Next

    End Sub

    ''' <summary>
    ''' Save temporary arguments into the current range.
    ''' </summary>
    ''' <param name="worksheet"></param>
    ''' <remarks></remarks>
    Public Overridable Sub SaveUserValues(ByVal worksheet As IWorksheet)

        'Now add the correct names
        Dim userValueIndex As Integer = 0
        ' The nth user value pairs with the nth visible parameter, so values must not outnumber
        ' visible parameters. String values go through SaveLongString; range values are saved as
        ' names referring to the range.
        For Each rawUserValue As String In Me.UserValues
            Dim userValue As Object = GetObjectValue(rawUserValue)
            Dim parameterName As String = Me.XDIFObject.VisibleParameters(userValueIndex).Name

            'add user value name
            Dim longValue As String = TryCast(userValue, String)
            If longValue IsNot Nothing Then
                Me.NameManager.SaveLongString(Me.NameManager.UserValuesName(userValueIndex), longValue, ForceShowNames)
            Else
                worksheet.Names.Add(Me.NameManager.UserValuesName(userValueIndex), userValue, ForceShowNames)
            End If

            'add parameter name
            worksheet.Names.Add(Me.NameManager.ParameterNamesName(userValueIndex), parameterName, ForceShowNames)
            userValueIndex += 1
        Next
    End Sub

    ''' <summary>
    ''' Save a unique ID that this object has been tagged with.
    ''' </summary>
    ''' <remarks>This must be called from the target worksheet</remarks>
    Public Sub SaveUserDefinedName(ByVal UserDefinedName As String)

        Dim names As INames = Me.DestinationRange.Worksheet.Names

        ' An empty argument keeps any existing user-defined name and only creates a new one when
        ' none exists.
        If String.IsNullOrWhiteSpace(UserDefinedName) Then
            ' Create new name, but only if there isn't one already.
            If String.IsNullOrWhiteSpace(NameManager.GetUserDefinedName) Then
                names.Add(NameManager.UserDefinedNameName, NameManager.GetNewUserDefinedName, ForceShowNames)
            End If
        Else
            names.Add(NameManager.UserDefinedNameName, UserDefinedName, ForceShowNames)
        End If

        names = Nothing

    End Sub

    ''' <summary>
    ''' Name the current range containing a DataObject that was placed in Excel according to the system convention.
    ''' </summary>
    ''' <remarks>This must be called from the target worksheet</remarks>
    Public Overridable Sub SaveDefinition()

        Dim names As INames = Me.DestinationRange.Worksheet.Names

        'add destination name
        names.Add(Me.NameManager.DestinationRangeName, Me.DestinationRange, ForceShowNames)

        'add object type name
        names.Add(Me.NameManager.ObjectTypeName, Me.ObjectType.ToString(), ForceShowNames)

        'add source object name
        Dim friendlyName As String = NameManager.GetNameFriendlyString(Me.XDIFObject.Name)
        names.Add(Me.NameManager.SourceObjectName, friendlyName, ForceShowNames)

        'add refresh count name
        If _executionResult IsNot Nothing AndAlso TypeOf (_executionResult) Is System.Data.DataTable Then
            ' The row count is saved only when the last execution returned a
            ' System.Data.DataTable.
            names.Add(NameManager.DataRowCountName, CType(_executionResult, System.Data.DataTable).Rows.Count, ForceShowNames)
        End If

        names = Nothing

        ' Add the current global names
        NameManager.AddS7WorkbookNames(Me.DestinationRange.Worksheet.Parent)

        ' Add a trigger for cell changes
        TriggerHelper.AddOrUpdateTriggers(Me.DestinationRange.Worksheet.Parent, Me.NameManager, Me.UserValues, Me.DestinationRange)

    End Sub

    Private _resultColumns As SelectItemCollection
    Public Overridable ReadOnly Property ResultColumns As SelectItemCollection
        Get
            ' Rebuilt from ExecutionResult on every read. Before a query has run, it returns
            ' whatever was last built, or Nothing.
            If ExecutionResult IsNot Nothing Then
                _resultColumns = SelectItem.GetSelectItemsFromExecutionResult(CType(ExecutionResult, System.Data.DataTable))
            End If
            Return _resultColumns
        End Get
    End Property

    ''' <summary>
    ''' Add a placeholder to signal that a list, which is empty, can be inserted into.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Shared Function CreateListPlaceholder(ByVal target As IRange, ByVal showEmptyText As Boolean) As Boolean

        ' Validation is removed from the whole target. With showEmptyText the top-left cell gets
        ' "[Empty List]". Otherwise only the top-left and bottom-right cells are cleared, with
        ' TryClearX returning 0 when nothing failed.
        Dim topLeft As IRange = target.Cells(1)
        Dim bottomRight As IRange = target.Cells(target.RowCount, target.ColumnCount)
        Dim ret As Boolean = False

        ' Remove validation
        target.Validation.Delete()

        If showEmptyText Then
            ' Add term into the topleft cell and not clear.
            ret = topLeft.TrySetValueX("[Empty List]")
        Else
            ret = topLeft.TryClearX(Integer.MaxValue, True) = 0
            ret = ret And bottomRight.TryClearX(Integer.MaxValue, True) = 0
        End If

        ExcelStateManager.Sleep()
        Return ret
    End Function

    ''' <summary>
    ''' Default behaviour for clear is to not alter exending cells.
    ''' </summary>
    ''' <param name="range"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub ClearCells(ByVal range As IRange)
        ClearCells(range, False)
    End Sub

    Friend Sub ClearCells(ByVal range As IRange, ByVal autoFormat As Boolean)
        ' Protected sheets and merged cells go through TryClearX, since ClearContents fails on
        ' locked cells or part of a merged area. Any cell left uncleared sets
        ' RefreshErrorsoccurred.
        If range.Worksheet.ProtectContents OrElse range.ContainsMergedCellsX() = True Then
            If range.TryClearX(Integer.MaxValue, autoFormat) <> 0 Then
                RefreshErrorsoccurred = True
            End If
        Else
            With range
                .ClearContents()
                ' autoFormat also resets the number format to General and clears bold and borders.
                If autoFormat Then
                    .NumberFormat = "General"
                    .Font.Bold = False
                    .Borders.LineStyle = xlLineStyle.xlLineStyleNone
                End If
            End With
        End If
        ExcelStateManager.Sleep()
    End Sub

    Protected Shared Function rangeIsMultiDimensional(ByVal target As IRange) As Boolean
        Return target.RowCount > 1 And target.ColumnCount > 1
    End Function

    Protected Shared Function rangeIsHorizontal(ByVal target As IRange) As Boolean
        Return target.RowCount = 1
    End Function

    ''' <summary>
    ''' Save all the arguments into the current worksheet.
    ''' </summary>
    ''' <param name="worksheet"></param>
    ''' <remarks></remarks>
    Public Overridable Sub SaveOptions(ByVal worksheet As IWorksheet, ByVal options As ArgumentsDialogOptions)

        Dim names As INames = worksheet.Names
        names.Add(Me.NameManager.AboveLeftName, options.AboveLeft, ForceShowNames)
        names.Add(Me.NameManager.AboveLeftCellsName, options.AboveLeftCells, ForceShowNames)
        names.Add(Me.NameManager.BelowRightName, options.BelowRight, ForceShowNames)
        names.Add(Me.NameManager.BelowRightCellsName, options.BelowRightCells, ForceShowNames)
        names.Add(Me.NameManager.RefreshModeName, options.RefreshMode.ToString, ForceShowNames)

    End Sub

    ''' <summary>
    ''' Saves arguments into the current target and worksheet according to the system convention for further refresh.
    ''' </summary>
    Public Sub SaveOptionsAndUserValues(ByVal worksheet As IWorksheet, ByVal options As ArgumentsDialogOptions)
        SaveOptions(worksheet, options)
        SaveUserValues(worksheet)
    End Sub

    ''' <summary>
    ''' Returns true if this range can be used as a starting cell for the DataObject; false otherwise.
    ''' </summary>
    Public Function IsValidStartingCell() As Boolean
        ' Any exception from validation gives False, not only InsightException.
        Try
            ValidateDestination(Me.StartingCell)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Validates the <paramref name="target"/> is an appropriate destination for the object; 
    ''' throws an <see cref="InsightException"/> with a detailed description of why not, if 
    ''' not.
    ''' </summary>
    Protected Sub ValidateDestination(ByVal target As IRange)
        If target Is Nothing Then
            Throw New Configuration.InsightException(Configuration.ResourceHelper.GetString("Messages\ListsAndTables", "No_Cell_To_Insert_Into"))
        End If

        Dim destinationName As IName = DestinationRangeHelpers.GetDestinationRangeName(target)
        If destinationName IsNot Nothing Then
            ' The existing object is selected and screen updating turned on so the user can see it
            ' behind the message.
            destinationName.RefersToRange.Select()
            target.Application.ScreenUpdating = True
            Throw New Configuration.InsightException(Configuration.ResourceHelper.GetString("Messages\ListsAndTables", "Cannot_Insert_Into_Existing_List") _
                & vbCrLf & vbCrLf _
                & Configuration.ResourceHelper.GetString("Messages\ListsAndTables", "Cannot_Insert_Into_Existing_List_Solutions"))
        End If

        ' test that we can write to this range
        target.WriteTest(Me.ObjectType)
    End Sub

    ''' <summary>
    ''' Uses the existing set of arguments to pull data from the source list and place that in the target list.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ExecuteQuery()
        ExecuteQuery(Nothing, Nothing, Nothing)
    End Sub

    Public Overridable Sub ExecuteQuery(ByVal selectItems As SelectItemCollection, ByVal sortItems As SortItemCollection, ByVal filterDefintions As FilterItemCollection)

        ' Get runtime query text.
        If XDIFObject.ResultQueryText Is Nothing Then
            Throw New InvalidOperationException("Error getting data for " & Me.XDIFObject.Description & ": No query text specified.")
        End If
        ' Use QI pipeline to get data.
        Dim request As New ExecuteRequest(Of XDIFObjectBase)(Me.XDIFObject, Me.Arguments, Me.Connection)
        ' The result is stored as ExecutionResult, and ResultColumns is derived from it on the
        ' next read.
        Me._executionResult = Globals.DataEngine.GetDataTable(request)

        Me.ExecutedRequest = request

    End Sub

    Friend Shared Function GetObjectValue(ByVal value As String) As Object

        ' Empty or Nothing returns at once without evaluating. Text that evaluates to a range
        ' comes back as that range; anything else, including text Excel cannot evaluate, comes
        ' back unchanged.
        If String.IsNullOrEmpty(value) Then Return value

        Dim expr As Object = ExcelProviders.Application.Evaluate(value)

        If TypeOf expr Is IRange Then
            Return expr
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' The range a new object fills from its starting cell: one row per record (one for the
    ''' empty-result message when there is none), plus the header and footer rows, by one
    ''' column per shown column. A Table lays the records across columns instead.
    ''' </summary>
    Public Shared Function CreateShape(startingCell As IRange, table As System.Data.DataTable, xdifObject As XDIFObjectBase, objectType As XDIFObjectType, hasHeader As Boolean, autoColumns As Boolean, hasFooter As Boolean) As IRange
        If startingCell Is Nothing Then Throw New ArgumentNullException("startingCell")
        If table Is Nothing Then Throw New ArgumentNullException("table")
        Dim recordCount As Integer = Math.Max(table.Rows.Count, 1)
        If hasHeader Then recordCount += 1
        If hasFooter Then recordCount += 1
        ' Generated columns follow the result; configured ones show only when visible.
        Dim columnCount As Integer = table.Columns.Count
        If Not autoColumns Then
            Dim columns As IEnumerable(Of Column) = If(TryCast(xdifObject, DrillDown)?.Columns, TryCast(xdifObject, Table)?.Columns)
            If columns IsNot Nothing AndAlso columns.Any() Then columnCount = columns.Count(Function(column) column.Visible)
        End If
        columnCount = Math.Max(columnCount, 1)
        Dim top As IRange = startingCell.Cells(1, 1)
        If objectType = XDIFObjectType.Table Then
            Return startingCell.Worksheet.Range(top.RowFirst, top.RowFirst + columnCount - 1, top.ColumnFirst, top.ColumnFirst + recordCount - 1)
        End If
        Return startingCell.Worksheet.Range(top.RowFirst, top.RowFirst + recordCount - 1, top.ColumnFirst, top.ColumnFirst + columnCount - 1)
    End Function

    Protected Function FooterRequired() As Boolean
        If Me.ResultColumns Is Nothing Then Return False
        ' A footer is needed when a column that shows a footer has an aggregate or a grand total
        ' formula.
        Return Me.ResultColumns.Any(Function(item) item.Column.ShowFooter AndAlso (item.IsAggregate OrElse Not String.IsNullOrWhiteSpace(item.Column.GrandTotalFormula)))
    End Function

    Protected Function HeaderRequired() As Boolean
        If Me.ResultColumns Is Nothing Then Return False
        Return Me.ResultColumns.Any(Function(item) item.Column.ShowHeader)
    End Function

    Public Function HasFiltering() As Boolean
        Return Me.DestinationRange.HasFiltering()
    End Function

    Public Sub ValidateConnectionDefinition()
        ' Reading Connection forces the lookup, so a bad connection definition throws here.
        Dim cxn As Connection = Me.Connection
    End Sub

    ''' <summary>
    ''' Change the object to new values, for copy paste.
    ''' </summary>
    ''' <remarks>BuildHelpers is the helper driving all this stuff. It really should refactor
    ''' all these into the class DataObject.</remarks>
    Protected Sub NewRange(ByVal range As IRange)
        Me.StartingCell = range
        ' CLng throws if UniqueId is not numeric. The name manager is dropped so it is rebuilt for
        ' the new ID.
        Me._uniqueId = (CLng(Me.UniqueId) + 1).ToString()
        Me._nameManager = Nothing
        Me.IsNew = True
    End Sub

    ''' <summary>
    ''' Set the user values, for refreshes.
    ''' </summary>
    Public Sub SetUserValues(ByVal uservalues As IEnumerable(Of String), ByVal arguments As IList(Of IArgument))
        Me._userValues = uservalues
        Me._arguments = arguments
    End Sub

#Region "IDisposable Support"

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only the cloned worksheet is released. disposedValue is set even when disposing is
        ' False.
        If Not Me.disposedValue Then
            If disposing Then
                If Me._worksheet IsNot Nothing Then
                    CType(Me._worksheet, IDisposable).Dispose()
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#End Region

End Class
End Namespace
