''' <summary>
''' Represents a collection of ListColumn objects.
''' </summary>
Public Interface IListColumns
    Inherits IExcelObject, IEnumerable(Of IListColumn)

    ''' <summary>
    ''' Gets the collection's item count
    ''' </summary>
    ''' <value>The number of items of the collection.</value>
    ReadOnly Property Count() As Integer

    ''' <summary>
    ''' Gets an item of the collection
    ''' </summary>
    ''' <param name="index">The index may be either a String containing the Name or an Integer value containing the ordinal index.</param>
    ''' <value>The item value.</value>
    Default ReadOnly Property Item(index As Object) As IListColumn

    ''' <summary>
    ''' Adds a new column to the list.
    ''' </summary>
    Function Add(Optional position As Object = Nothing) As IListColumn

End Interface
