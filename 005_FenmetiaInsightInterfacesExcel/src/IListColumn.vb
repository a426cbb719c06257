''' <summary>
''' Represents a single column of an Excel ListObject (table).
''' </summary>
Public Interface IListColumn
    Inherits IExcelObject

    ''' <summary>
    ''' Gets the complete range of the list column data area below the header, if it exists.
    ''' </summary>
    ''' <returns>The range not including the header of a list column.</returns>
    ReadOnly Property DataBodyRange() As IRange

    ''' <summary>
    ''' Gets the column index of this ListColumn object within the parent <c>ListColumns</c> collection.
    ''' </summary>
    ''' <returns>A 1-based index value</returns>
    ReadOnly Property Index() As Integer

    ''' <summary>
    '''  Gets or sets the name of a ListColumn object.
    ''' </summary>
    ''' <returns>The name of the column.</returns>
    Property Name() As String

    ''' <summary>
    ''' Gets a Range object that represents both the data and the header in the given column in a list.
    ''' </summary>
    ''' <returns>The complete range of a list column that includes the header and the data in that column.</returns>
    ReadOnly Property Range() As IRange

End Interface
