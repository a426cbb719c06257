''' <summary>
''' Declares the collection of slicers of a pivot table. Items count from 0.
''' </summary>
Public Interface ISlicers
    Inherits IExcelEnumerable(Of ISlicer), IIndexEnumerable(Of ISlicer)

End Interface
