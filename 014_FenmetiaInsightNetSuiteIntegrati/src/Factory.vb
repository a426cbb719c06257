' Turns the values of a budget upload sheet into BudgetUpload records, one per numeric cell that
' passes the checks. Both public entry points lead to the private grid walk. The walk goes column
' by column and row by row, resolves each dimension of a cell through GetValue, filters the cell
' with AllowBudgetUpload and builds the record with CreateBudgetUpload. The async form only moves
' that same walk onto a thread pool thread.
Imports System.Threading
Imports Fenmetia.Insight.Interfaces.Excel
Imports Fenmetia.Insight.NetSuite

Friend NotInheritable Class Factory

    ''' <summary>
    ''' Cancellation is observed only inside the walk, where a cancelled token faults the returned
    ''' task with OperationCanceledException; the token is not passed to Task.Run.
    ''' </summary>
    Public Shared Function CreateBudgetUploadsAsync(ByVal budgetUploadSheetValues As IBudgetUploadSheetValues, ByVal ct As CancellationToken) As Task(Of IEnumerable(Of BudgetUpload))
        Return Task.Run(Function() CreateBudgetUploads(budgetUploadSheetValues, ct))
    End Function

    Public Shared Function CreateBudgetUploads(ByVal budgetUploadSheetValues As IBudgetUploadSheetValues) As IEnumerable(Of BudgetUpload)
        ' CancellationToken.None cannot be cancelled, so the walk skips its per-cell cancellation
        ' checks.
        Return CreateBudgetUploads(budgetUploadSheetValues, CancellationToken.None)
    End Function

    ''' <summary>
    ''' Results come in column-major order: every kept row of the first kept column, then the next
    ''' column. A sheet with no qualifying cells yields an empty list rather than Nothing.
    ''' </summary>
    Private Shared Function CreateBudgetUploads(ByVal budgetUploadSheetValues As IBudgetUploadSheetValues, ByVal ct As CancellationToken) As IEnumerable(Of BudgetUpload)
        Dim result As New List(Of BudgetUpload)
        Dim offsetX As Integer = 0
        Dim offsetY As Integer = 0
        For i As Integer = 0 To budgetUploadSheetValues.ColumnHeaders.Count - 1
            ' Ignore lists hold 1-based positions, hence i + 1; for example, column index 0 is
            ' skipped when IgnoreColumnIndexes contains 1.
            If Not budgetUploadSheetValues.IgnoreColumnIndexes.Contains(i + 1) Then
                For ii As Integer = 0 To budgetUploadSheetValues.RowHeaders.Count - 1
                    If Not budgetUploadSheetValues.IgnoreRowIndexes.Contains(ii + 1) Then
                        With budgetUploadSheetValues
                            Dim account As Object = GetValue("Account", .ColumnHeaderItems, .RowHeaderItems, i - offsetX, ii - offsetY, .Accounts)
                            Dim category As Object = GetValue("Category", .ColumnHeaderItems, .RowHeaderItems, i - offsetX, ii - offsetY, .Categories)
                            Dim [class] As Object = GetValue("Class", .ColumnHeaderItems, .RowHeaderItems, i - offsetX, ii - offsetY, .Classes)
                            Dim customer As Object = GetValue("Customer", .ColumnHeaderItems, .RowHeaderItems, i - offsetX, ii - offsetY, .Customers)
                            Dim department As Object = GetValue("Department", .ColumnHeaderItems, .RowHeaderItems, i - offsetX, ii - offsetY, .Departments)
                            Dim location As Object = GetValue("Location", .ColumnHeaderItems, .RowHeaderItems, i - offsetX, ii - offsetY, .Locations)
                            Dim subsidiary As Object = GetValue("Subsidiary", .ColumnHeaderItems, .RowHeaderItems, i - offsetX, ii - offsetY, .Subsidiaries)
                            Dim period As Object = GetValue("Period", .ColumnHeaderItems, .RowHeaderItems, i - offsetX, ii - offsetY, .Periods)
                            Dim job As Object = GetValue("Job", .ColumnHeaderItems, .RowHeaderItems, i - offsetX, ii - offsetY, .Jobs)
                            Dim item As Object = GetValue("Item", .ColumnHeaderItems, .RowHeaderItems, i - offsetX, ii - offsetY, .Items)
                            Dim customSegments As New List(Of CustomSegmentDefinition)
                            ' Each custom segment is resolved like the fixed dimensions and always
                            ' gets a Budget-type definition, even when its value comes back
                            ' Nothing.
                            For Each segment As KeyValuePair(Of String, IEnumerable(Of String)) In budgetUploadSheetValues.CustomSegments
                                Dim value As Object = GetValue(segment.Key, .ColumnHeaderItems, .RowHeaderItems, i - offsetX, ii - offsetY, segment.Value)
                                Dim csd As New CustomSegmentDefinition With {.Name = segment.Key, .Value = value, .CustomFieldType = CustomFieldType.Budget}
                                customSegments.Add(csd)
                            Next
                            ' Values is indexed row first, then column, the reverse of the loop
                            ' nesting.
                            Dim valueObject As Object = .Values(ii, i)
                            ' Cells that fail the checks are dropped without any report.
                            If AllowBudgetUpload(account, category, [class], customer, department, location, period, subsidiary, budgetUploadSheetValues, valueObject) Then
                                Dim upload As BudgetUpload = CreateBudgetUpload(account, category, [class], customer, department, location, period, subsidiary, job, item, customSegments, valueObject, .IsAccountCode, budgetUploadSheetValues.SheetName)
                                result.Add(upload)
                            End If
                        End With
                    End If
                    ' Checked after every row position, including ignored ones, so a long sheet
                    ' stops within one cell of cancellation.
                    If ct.CanBeCanceled Then
                        ct.ThrowIfCancellationRequested()
                    End If
                Next
            End If
            offsetY = 0
        Next
        Return result
    End Function

    ''' <summary>
    ''' Picks which entry of a dimension's list applies to a cell, based on where the dimension name
    ''' appears. If "Period" is a column header and the cell is in column 2, Periods(2) is returned.
    ''' If the name is in neither header list, the first entry applies to every cell. Column headers
    ''' win when the name is in both, and an index past the end gives Nothing.
    ''' </summary>
    Private Shared Function GetValue(ByVal column As String, ByVal columnHeaders As IEnumerable(Of String), ByVal rowHeaders As IEnumerable(Of String), ByVal horizontalIndex As Integer, ByVal verticalIndex As Integer, ByVal values As IEnumerable) As Object
        If values Is Nothing Then Throw New ArgumentNullException("values", "Values cannot be null.")
        Dim result As Object = Nothing
        If columnHeaders.Contains(column) Then
            result = values.Cast(Of Object).ElementAtOrDefault(horizontalIndex)
        ElseIf rowHeaders.Contains(column) Then
            result = values.Cast(Of Object).ElementAtOrDefault(verticalIndex)
        Else
            result = values.Cast(Of Object).ElementAtOrDefault(0)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Nothing passes; any other value must parse as a Double, otherwise InvalidOperationException
    ''' is raised.
    ''' </summary>
    Private Shared Sub ValidateValue(ByVal value As Object)
        If Not IsNothing(value) Then
            Dim dValue As Double
            Dim isNumber As Boolean = Double.TryParse(value, dValue)
            If Not isNumber Then Throw New InvalidOperationException("Invalid Value found. Cannot upload a non numeric value.")
        End If
    End Sub

    ''' <summary>
    ''' Arguments arrive as Object and are converted to String on the call. A cell needs an account,
    ''' a period and a numeric value, plus a subsidiary when the registry reports OneWorld. A class,
    ''' customer, department or location value also blocks the cell when the sheet's list for that
    ''' dimension is empty. Category, job and item are not checked.
    ''' </summary>
    Private Shared Function AllowBudgetUpload(ByVal account As String, ByVal category As String, ByVal [class] As String, ByVal customer As String, ByVal department As String, ByVal location As String, ByVal period As String, ByVal subsidiary As String, ByVal budgetUploadSheetValues As IBudgetUploadSheetValues, ByVal value As Object) As Boolean
        If String.IsNullOrWhiteSpace(account) Or String.IsNullOrWhiteSpace(period) Or Not IsNumeric(value) Then
            Return False
        ElseIf Fenmetia.Insight.Configuration.RegistryManager.IsOneWorld AndAlso String.IsNullOrWhiteSpace(subsidiary) Then
            Return False
        ElseIf Not String.IsNullOrWhiteSpace([class]) And budgetUploadSheetValues.Classes.Count = 0 Then
            Return False
        ElseIf Not String.IsNullOrWhiteSpace(customer) And budgetUploadSheetValues.Customers.Count = 0 Then
            Return False
        ElseIf Not String.IsNullOrWhiteSpace(department) And budgetUploadSheetValues.Departments.Count = 0 Then
            Return False
        ElseIf Not String.IsNullOrWhiteSpace(location) And budgetUploadSheetValues.Locations.Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' The value has passed IsNumeric before it is converted to Double on the call. isAccountCode
    ''' only decides whether the account goes in the fourth or the fifth constructor argument; the
    ''' other one gets Nothing.
    ''' </summary>
    Private Shared Function CreateBudgetUpload(ByVal account As String, ByVal category As String, ByVal [class] As String, ByVal customer As String, ByVal department As String, ByVal location As String, ByVal period As String, ByVal subsidiary As String, ByVal job As String, ByVal item As String, ByVal customSegments As IEnumerable(Of CustomSegmentDefinition), ByVal value As Double, ByVal isAccountCode As Boolean, ByVal sheetName As String) As BudgetUpload
        If isAccountCode Then
            Return New BudgetUpload(subsidiary, category, period, Nothing, account, department, [class], customer, location, job, item, customSegments, value, sheetName)
        Else
            Return New BudgetUpload(subsidiary, category, period, account, Nothing, department, [class], customer, location, job, item, customSegments, value, sheetName)
        End If
    End Function

End Class
