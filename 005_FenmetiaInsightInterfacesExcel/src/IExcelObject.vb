''' <summary>
''' Base of most wrappers: disposable, cloneable and linked back to its IApplication.
''' IExcelEnumerable adds Dispose(keepItems) to enumerable wrappers.
''' </summary>
Public Interface IExcelObject
    Inherits IDisposable, ICloneable

    ReadOnly Property Application() As IApplication

End Interface

Public Interface IExcelEnumerable(Of T As IExcelObject)
    Inherits IExcelObject, IEnumerable(Of T)

    Overloads Sub Dispose(ByVal keepItems As Boolean)

End Interface
