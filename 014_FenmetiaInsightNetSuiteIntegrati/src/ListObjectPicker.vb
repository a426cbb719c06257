' Holds view models for choosing a table, and one of its columns, from a workbook.
' TablePickerViewModel wraps plain table names and preselects the first. ListObjectPickerViewModel
' wraps each list object or pivot table in a ListObjectViewModel, which reduces it to a name and a
' column list. Setting SelectedTable rebuilds ColumnCollection from the chosen table and selects
' its first column, so the column choices follow the table. IListObjectPickerView declares the
' events a picker view raises.
Option Explicit On

Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Public Class TablePickerViewModel
    Inherits BaseViewModel
    Implements ITablePickerViewModel

    Public Sub New(ByVal tableNames As IEnumerable(Of String), ByVal name As String)
        TableCollection.AddRange(tableNames)
        ' This assigns the backing field of the read-only auto-property directly, so no change is
        ' announced. With no names, FirstOrDefault replaces the String.Empty default with Nothing.
        _SelectedTable = TableCollection.FirstOrDefault
        Me.Name = name
    End Sub

    Public ReadOnly Property TableCollection As IList(Of String) = New List(Of String) Implements ITablePickerViewModel.TableCollection
    Public ReadOnly Property SelectedTable As String = String.Empty Implements ITablePickerViewModel.SelectedTable
    Public Property Name As String Implements ITablePickerViewModel.Name

End Class


#Region "Table Picker Dialogue"

''' <summary>
''' A picker view raises a selection change carrying ListObjectEventArgs, and closes with
''' CloseEventArgs.
''' </summary>
Friend Interface IListObjectPickerView
    Inherits IDataView(Of IListObjectPickerViewModel)

    Event ChangeSelectedListObject(ByVal sender As Object, ByVal e As ListObjectEventArgs)
    Event Close(ByVal sender As Object, ByVal e As CloseEventArgs)

End Interface

Friend Class ListObjectPickerViewModel
    Inherits BaseViewModel
    Implements IListObjectPickerViewModel

    Public Sub New(ByVal listObjects As IListObjects)
        For Each listObject In listObjects
            TableCollection.Add(New ListObjectViewModel(listObject))
        Next
        ' Going through the property setter loads the first table's columns at construction. With
        ' no list objects FirstOrDefault gives Nothing, and ColumnCollection stays an empty list.
        SelectedTable = TableCollection.FirstOrDefault
    End Sub

    Public Sub New(ByVal pivotTables As IPivotTables)
        For Each pivotTable In pivotTables
            TableCollection.Add(New ListObjectViewModel(pivotTable))
        Next
        ' Same as for list objects: the first pivot table is selected and its fields become the
        ' column choices.
        SelectedTable = TableCollection.FirstOrDefault
    End Sub

    Public Property ColumnCollection As IList(Of String) Implements IListObjectPickerViewModel.ColumnCollection
        Get
            Return _columnCollection
        End Get
        Set(ByVal value As IList(Of String))
            _columnCollection = value
            OnPropertyChanged("ColumnCollection")
        End Set
    End Property
    Private _columnCollection As IList(Of String) = New List(Of String)

    Public Property SelectedColumn As String Implements IListObjectPickerViewModel.SelectedColumn
        Get
            Return _selectedColumn
        End Get
        Set(ByVal value As String)
            _selectedColumn = value
            OnPropertyChanged("SelectedColumn")
        End Set
    End Property
    Private _selectedColumn As String = String.Empty

    Public Property SelectedTable As ListObjectViewModel Implements IListObjectPickerViewModel.SelectedTable
        Get
            Return _selectedTable
        End Get
        Set(ByVal value As ListObjectViewModel)
            _selectedTable = value
            ' When Nothing is selected, the earlier ColumnCollection and SelectedColumn are kept
            ' unchanged.
            If _selectedTable IsNot Nothing Then
                ' The columns are copied into a new list, so edits to ColumnCollection do not
                ' touch the ListObjectViewModel. For example, a table with columns Account and
                ' Amount gives that list and selects Account.
                ColumnCollection = New List(Of String)(_selectedTable.Columns)
                SelectedColumn = ColumnCollection.FirstOrDefault
            End If
            OnPropertyChanged("SelectedTable")
        End Set
    End Property
    Private _selectedTable As ListObjectViewModel

    Public ReadOnly Property SheetName As String Implements IListObjectPickerViewModel.SheetName

    Public Property TableCollection As IList(Of ListObjectViewModel) Implements IListObjectPickerViewModel.TableCollection
        Get
            Return _tableCollection
        End Get
        Set(ByVal value As IList(Of ListObjectViewModel))
            _tableCollection = value
            OnPropertyChanged("TableCollection")
        End Set
    End Property
    Private _tableCollection As IList(Of ListObjectViewModel) = New List(Of ListObjectViewModel)

End Class

Friend Class ListObjectViewModel

    ''' <summary>
    ''' A list object contributes each list column name in its order in the table.
    ''' </summary>
    Public Sub New(ByVal listObject As IListObject)
        Me.Name = listObject.Name
        For Each listColumn In listObject.ListColumns
            Me.Columns.Add(listColumn.Name)
        Next
    End Sub

    ''' <summary>
    ''' A pivot table lists its row fields first and its data fields after them. For example, row
    ''' field Region and data field Sum of Amount give Region, then Sum of Amount.
    ''' </summary>
    Public Sub New(ByVal pivotTable As IPivotTable)
        Me.Name = pivotTable.Name
        For Each rowField In pivotTable.RowFields
            Me.Columns.Add(rowField.Name)
        Next
        For Each valueField In pivotTable.DataFields
            Me.Columns.Add(valueField.Name)
        Next
    End Sub

    Public ReadOnly Property Columns As IList(Of String) = New List(Of String)
    Public ReadOnly Property Name As String = String.Empty

End Class

#End Region
