''' <summary>
''' Builds a one-time snapshot of a worksheet when constructed. It maps each table (list object)
''' name to its column names and each pivot table name to its visible field names, with every column
''' list sorted alphabetically. All later queries answer from these two dictionaries and never read
''' the sheet again, so tables added or renamed afterwards are not seen. Name lookups are
''' case-sensitive, and an unknown name returns an empty list instead of failing. A repeated name
''' within one collection makes construction throw. GetService returns this instance only when asked
''' for exactly ITableService, and Nothing for any other type.
''' </summary>
Public Class ExcelTableService

    Implements ITableService

    Private ReadOnly Sheet As Interfaces.Excel.IWorksheet
    Private ReadOnly TableCollection As New Dictionary(Of String, IEnumerable(Of String))
    Private ReadOnly PivotTableCollection As New Dictionary(Of String, IEnumerable(Of String))

    Public Sub New(sheet As Interfaces.Excel.IWorksheet)

        Me.Sheet = sheet

        ' Tables
        For Each listObject As Interfaces.Excel.IListObject In Me.Sheet.ListObjects.OrderBy(Function(lo) lo.Name)

            Dim tableColumnNames As List(Of String) = listObject.ListColumns.Select(Function(lc) lc.Name).OrderBy(Function(n) n).ToList
            Me.TableCollection.Add(listObject.Name, tableColumnNames)

        Next

        ' Pivot Tables
        For Each pivotTable As Interfaces.Excel.IPivotTable In Me.Sheet.PivotTables.OrderBy(Function(pt) pt.Name)

            Dim pivotColumnNames As List(Of String) = pivotTable.VisibleFields.Select(Function(vf) vf.Name).OrderBy(Function(n) n).ToList
            Me.PivotTableCollection.Add(pivotTable.Name, pivotColumnNames)

        Next

    End Sub

    Public Function GetPivotTableColumns(tableName As String) As IEnumerable(Of String) Implements ITableService.GetPivotTableColumns

        Dim returnValue As IEnumerable(Of String) = New List(Of String)

        If (Me.PivotTableCollection.ContainsKey(tableName)) Then
            returnValue = Me.PivotTableCollection(tableName)
        End If

        Return returnValue

    End Function

    Public Function GetPivotTables() As IEnumerable(Of String) Implements ITableService.GetPivotTables

        Return Me.PivotTableCollection.Keys

    End Function

    Public Function GetTableColumns(tableName As String) As IEnumerable(Of String) Implements ITableService.GetTableColumns

        Dim returnValue As IEnumerable(Of String) = New List(Of String)

        If (Me.TableCollection.ContainsKey(tableName)) Then
            returnValue = Me.TableCollection(tableName)
        End If

        Return returnValue

    End Function

    Public Function GetTables() As IEnumerable(Of String) Implements ITableService.GetTables

        Return Me.TableCollection.Keys

    End Function

    Public Overloads Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService

        If GetType(ITableService) = serviceType Then
            Return Me
        End If

        Return Nothing

    End Function

End Class
