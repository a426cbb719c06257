' Reads a budget grid from the active Excel workbook through named ranges for periods, budget
' codes, nominals and accounts, and flattens it into one item per budget code, nominal/account
' pair and period. GetImportItems checks the ranges, chooses whether nominals or accounts run
' along the grid, and gathers labels through getPeriodList and getStringList. It then reads each
' value cell by its offset from the period and start ranges. BuildImport takes those items, stops
' on Nothing or a protected workbook, and writes them as a six-column text table on a new sheet.
' The Excel state manager is restored in a Finally block whatever happens.
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Public Class BudgetImport

    ''' <summary>
    ''' Returns Nothing after showing a message when the period range, nominal range,
    ''' nominal/account setting or budget range is missing, or when any period cell is malformed.
    ''' The account range is optional.
    ''' </summary>
    Public Shared Function GetImportItems() As IList(Of BudgetImportItem)
        Dim vPeriodRange As IRange = NameManager.GetPeriodRange
        Dim vBudgetRange As IRange = NameManager.GetBudgetRange
        Dim vNomAccount As String = NameManager.GetNomAccountSetting
        Dim vNomRange As IRange = NameManager.GetNominalRange(1)
        Dim vAccRange As IRange = NameManager.GetAccountRange(1)
        If vPeriodRange Is Nothing OrElse vNomRange Is Nothing OrElse String.IsNullOrEmpty(vNomAccount) Then
            XDIFMsgBox.ShowMsg("There are missing ranges in this Workbook.  To define the Budget Ranges select Define Budget Ranges from the Accounts menu.")
            Return Nothing
        End If
        If vBudgetRange Is Nothing Then
            XDIFMsgBox.ShowMsg("There seems to be a problem with the Budget Range, please redefine the Budget Range.")
            Return Nothing
        End If

        Dim vStartRange As IRange
        Dim vOutRange As IRange
        ' "N" makes nominals the range walked alongside the periods. Otherwise accounts take that
        ' role and nominals become the outer list.
        ' Without an account range, nominals are the only range that can be walked.
        If vAccRange Is Nothing Then vNomAccount = "N"
        If vNomAccount = "N" Then
            vStartRange = vNomRange
            vOutRange = vAccRange
        Else
            vStartRange = vAccRange
            vOutRange = vNomRange
        End If
        Dim vNomLen As Integer = NameManager.GetNominalLength()
        Dim vAccLen As Integer = NameManager.GetAccountLength()
        Dim vItems As New List(Of BudgetImportItem)
        ' A single blank or dotless period cell makes the whole list Nothing, so no partial import
        ' is built.
        Dim vPeriodList As IList(Of String) = getPeriodList(vPeriodRange)
        If vPeriodList Is Nothing Then
            XDIFMsgBox.ShowMsg("There seems to be a problem with the Period Range, please redefine the Period Range.")
            Return Nothing
        End If
        Dim vStartList As IList(Of String) = getStringList(vStartRange)
        ' With no account range, vOutRange is Nothing and getStringList returns one empty string,
        ' so the outer loop runs once and every item gets an empty account.
        Dim vOutList As IList(Of String) = getStringList(vOutRange)
        Dim vBudgetCodeList As IList(Of String) = getStringList(vBudgetRange)
        ' The loops nest as budget codes, outer items, start items, then periods, so 2 codes, 3
        ' accounts, 4 nominals and 12 periods give at most 288 items.
        For Each vBudgetCode As String In vBudgetCodeList
            For Each vOutItem As String In vOutList
                ' The position within the start list is the cell offset from the start range's
                ' first row or column; it grows only after all periods for that item are read.
                Dim vStartOffset As Integer = 0
                For Each vStartItem As String In vStartList
                    Dim vNom As String
                    Dim vAcc As String
                    If vNomAccount = "N" Then
                        vNom = vStartItem
                        vAcc = vOutItem
                    Else
                        vNom = vOutItem
                        vAcc = vStartItem
                    End If
                    For Each vPeriod As String In vPeriodList
                        Dim vIdx As Integer = vPeriodList.IndexOf(vPeriod)
                        ' A label such as "7.12" gives YearCode "7" and Period "12"; only the text
                        ' before the first dot and the text between the first and second dots are
                        ' kept.
                        Dim vYear As String = vPeriod.Split(".")(0)

                        Dim vRange As IRange
                        Dim vPeriodYear As String = vPeriod.Split(".")(1)
                        ' A one-row period range means periods run across columns and start items
                        ' down rows. Example: periods from column 5, nominals from row 6; the
                        ' third nominal (offset 2) and second period (index 1) read row 8, column
                        ' 6. Otherwise the axes swap.
                        If vPeriodRange.RowFirst = vPeriodRange.RowLast Then
                            vRange = ExcelProviders.Application.Cells(vStartRange.RowFirst + vStartOffset, vPeriodRange.ColumnFirst + vIdx)
                        Else
                            vRange = ExcelProviders.Application.Cells(vPeriodRange.RowFirst + vIdx, vStartRange.ColumnFirst + vStartOffset)
                        End If
                        ' Cells in hidden rows or columns produce no item.
                        If vRange.EntireRow.Hidden OrElse vRange.EntireColumn.Hidden Then
                            Continue For
                        End If
                        ' Nominals shorter than the configured length are skipped; an empty
                        ' account is allowed, but a non-empty one shorter than the account length
                        ' is skipped.
                        If vNom.Length < vNomLen Then Continue For
                        If Not String.IsNullOrEmpty(vAcc) AndAlso vAcc.Length < vAccLen Then Continue For
                        Dim vItem As New BudgetImportItem
                        With vItem
                            .BudgetCode = vBudgetCode
                            .Nominal = vNom
                            .Account = vAcc
                            .YearCode = vYear
                            .Period = vPeriodYear
                            Dim vVal As Object = UserValuesManager.HandleExcelEmpty(DataType.String, vRange.Value(XlRangeValueDataType.xlRangeValueDefault))
                            ' Numeric cells become two-decimal strings in the current culture, so
                            ' 1234.5 becomes "1234.50"; other values pass through as returned.
                            If IsNumeric(vVal) Then
                                vVal = CDbl(vVal).ToString("0.00")
                            End If
                            .Value = vVal
                        End With
                        vItems.Add(vItem)
                    Next
                    vStartOffset = vStartOffset + 1
                Next
            Next
        Next
        Return vItems
    End Function

    ''' <summary>
    ''' Cells are read column by column and top to bottom within each column. That order gives each
    ''' period the index GetImportItems uses to find its cell.
    ''' </summary>
    Private Shared Function getPeriodList(periodRange As IRange) As IList(Of String)
        Dim vPeriodList As New List(Of String)
        For vCol As Integer = periodRange.ColumnFirst To periodRange.ColumnLast
            For vRow As Integer = periodRange.RowFirst To periodRange.RowLast
                Dim vPeriod As String = CStr(ExcelProviders.Application.Cells(vRow, vCol).Value(XlRangeValueDataType.xlRangeValueDefault))
                If String.IsNullOrWhiteSpace(vPeriod) OrElse Not vPeriod.Contains(".") OrElse vPeriod.Split(".").Length < 2 Then
                    Return Nothing
                End If
                vPeriodList.Add(vPeriod)
            Next
        Next
        Return vPeriodList
    End Function
    ''' <summary>
    ''' Values are collected in the same column-then-row order, with empty cells passed through
    ''' HandleExcelEmpty first. A Nothing range yields one empty string, so callers still loop once.
    ''' </summary>
    Private Shared Function getStringList(range As IRange) As IList(Of String)
        Dim vStrList As New List(Of String)
        If range Is Nothing Then
            vStrList.Add(String.Empty)
            Return vStrList
        End If
        For vCol As Integer = range.ColumnFirst To range.ColumnLast
            For vRow As Integer = range.RowFirst To range.RowLast
                Dim vVal As Object = _
                    ExcelProviders.Application.Cells(vRow, vCol).Value(XlRangeValueDataType.xlRangeValueDefault)
                vVal = UserValuesManager.HandleExcelEmpty(DataType.String, vVal)
                vStrList.Add(vVal.ToString)
            Next
        Next
        Return vStrList
    End Function

    Public Shared Sub BuildImport()
        Dim vImportItems As IList(Of BudgetImportItem) = GetImportItems()
        ' GetImportItems has already shown a message when it returns Nothing.
        If vImportItems Is Nothing Then Return
        ' The check runs before any sheet is inserted, so a protected workbook is left untouched.
        If ExcelProviders.Application.ActiveWorkbook.ProtectWindows OrElse ExcelProviders.Application.ActiveWorkbook.ProtectStructure Then
            XDIFMsgBox.ShowMsg("Cannot build import sheet as this workbook is protected. To remove protection use the Unprotect Workbook command. You may be prompted for a password.")
            Exit Sub
        End If

        Dim vMgr As New ExcelStateManager
        Try
            ' Every step from here, including a failure, runs inside the Try, so the Finally block
            ' always restores the state.
            vMgr.SetToManual()
            ExcelSheetManager.InsertSheet("Import Sheet")
            Dim vTable As New Fenmetia.Insight.Configuration.Table(New TableInfo())
            Dim vTab As New System.Data.DataTable
            vTab.Columns.Add("Budget Code")
            vTab.Columns.Add("Nominal")
            vTab.Columns.Add("Account")
            vTab.Columns.Add("Year")
            vTab.Columns.Add("Period")
            vTab.Columns.Add("Value")
            For Each vItem As BudgetImportItem In vImportItems
                Dim vIdx As Integer = vImportItems.IndexOf(vItem)
                Dim vBudgetCode As Object = UserValuesManager.HandleNull(DataType.String, vItem.BudgetCode)
                Dim vNom As Object = UserValuesManager.HandleNull(DataType.String, vItem.Nominal)
                Dim vAcc As Object = UserValuesManager.HandleNull(DataType.String, vItem.Account)
                Dim vYear As Object = UserValuesManager.HandleNull(DataType.String, vItem.YearCode)
                Dim vPeriod As Object = UserValuesManager.HandleNull(DataType.String, vItem.Period)
                Dim vValue As Object = UserValuesManager.HandleNull(DataType.String, vItem.Value)
                ' The value order must match the six columns added above.
                vTab.Rows.Add({vBudgetCode, vNom, vAcc, vYear, vPeriod, vValue})
            Next
            Dim vRange As IRange = DataObject.CreateShape(
                ExcelProviders.Application.ActiveCell, vTab, vTable, XDIFObjectType.Util, True, True, False)
            vRange.Rows(1).Font.Bold = True
            ' The text format is applied before FillRange writes the data, so codes and values are
            ' stored as text rather than re-parsed by Excel.
            vRange.NumberFormat = "@"
            Dim vConnection As Connection = ConnectionManager.Connections.FirstOrDefault
            ' The first registered connection supplies the data provider for the fill.
            DataObject.FillRange(vRange, vTab, SelectItem.GetSelectItemsFromExecutionResult(vTab), vTable, XDIFObjectType.Util,
                 True, False, Nothing, Nothing, vConnection.DataProvider, vConnection)
            vRange.EntireColumn.AutoFit()
        Finally
            vMgr.RestoreFromManual()
        End Try
    End Sub
End Class
''' <summary>
''' Holds one import row. Value is either the two-decimal string or the cell value as
''' HandleExcelEmpty returned it.
''' </summary>
Public Class BudgetImportItem
    Friend Property BudgetCode As String
    Friend Property Nominal As String
    Friend Property Account As String
    Friend Property YearCode As String
    Friend Property Period As String
    Friend Property Value As Object
End Class
