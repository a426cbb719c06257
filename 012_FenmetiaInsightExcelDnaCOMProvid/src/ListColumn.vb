Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' Represents a column in a ListObject object.
''' </summary>
Public Class ListColumn
    Inherits ExcelObject
    Implements IListColumn

    ''' <summary>
    ''' Creates a new ListColumn object
    ''' </summary>
    Public Sub New(COMListColumn As Object, parent As ExcelObject)
        MyBase.New(COMListColumn, parent)
    End Sub

    ''' <summary>
    ''' Returns a Range object that represents the range of data body cells in the column—all of the column except the header row.
    ''' </summary>
    Public ReadOnly Property DataBodyRange As IRange Implements IListColumn.DataBodyRange
        Get
            ' This excludes the header row, so it covers fewer cells than Range for the same
            ' column.
            Return GetChildObject(Of Range)(COMObject.DataBodyRange)
        End Get
    End Property

    ''' <summary>
    ''' Returns the numeric position of this ListColumn within the ListObject.Columns collection.
    ''' </summary>
    Public ReadOnly Property Index As Integer Implements IListColumn.Index
        Get
            ' This is the one-based COM position, so it is one more than the index used with
            ' ListColumns.Item(Integer). A column with Index 3 is Item(2).
            Return CInt(COMObject.Index)
        End Get
    End Property

    ''' <summary>
    ''' Returns or sets the name of a ListColumn.
    ''' </summary>
    Public Property Name As String Implements IListColumn.Name
        Get
            Return COMObject.Name
        End Get
        Set(value As String)
            COMObject.Name = value
        End Set
    End Property

    ''' <summary>
    ''' Returns a Range object that represents the entire column, including any header and data-body or totals-row cells.
    ''' </summary>
    Public ReadOnly Property Range As IRange Implements IListColumn.Range
        Get
            ' Unlike DataBodyRange, this range also includes the header row and any totals
            ' row.
            Return GetChildObject(Of Range)(COMObject.Range)
        End Get
    End Property
End Class
