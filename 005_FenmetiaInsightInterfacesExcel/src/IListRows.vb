''' <summary>
''' Represents a collection of all the ListRow objects in a ListObject.
''' </summary>
Public Interface IListRows
    Inherits IExcelObject

    ''' <summary>
    ''' Gets the number of ListRow objects in this collection.
    ''' </summary>
    ReadOnly Property Count() As Integer

End Interface
