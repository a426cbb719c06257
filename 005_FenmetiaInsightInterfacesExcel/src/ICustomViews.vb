''' <summary>
''' Declares a saved custom view that can be shown or deleted, and its collection. The collection's
''' Add keeps print and row/column settings by default, and its Item looks a view up by index or by
''' name.
''' </summary>
Public Interface ICustomView
    Inherits IExcelObject


    Sub Delete()


    ReadOnly Property Name() As String


    Sub Show()


End Interface


Public Interface ICustomViews
    Inherits IExcelObject, IEnumerable(Of ICustomView)

    Function Add(ByVal ViewName As String, Optional ByVal PrintSettings As Boolean = True, Optional ByVal RowColSettings As Boolean = True) As ICustomView

    ReadOnly Property Count() As Integer
    Default ReadOnly Property Item(ByVal index As Integer) As ICustomView
    Default ReadOnly Property Item(ByVal name As String) As ICustomView


End Interface
