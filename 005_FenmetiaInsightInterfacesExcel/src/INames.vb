''' <summary>
''' Declares a defined name and the collection of names. Each name reports its index, parent and
''' visibility, and carries its reference as RefersTo and RefersToLocal, with RefersToRange for a
''' range target. INames builds on IExcelEnumerable, so it also offers Dispose(keepItems). Items are
''' reached by index or by name, added with Add, where only the name is required, and removed with
''' RemoveAt or with the item's own Delete.
''' </summary>
Public Interface IName
    Inherits IExcelObject

    ReadOnly Property Index() As Integer

    ReadOnly Property Name() As String

    ReadOnly Property Parent() As Object

    Property RefersTo() As String

    Property RefersToLocal() As String

    ReadOnly Property RefersToRange() As IRange

    Property Value() As String

    ReadOnly Property Visible() As Boolean

    Overloads Function Clone() As IName

    Sub Delete()

End Interface

Public Interface INames
    Inherits IExcelEnumerable(Of IName)

    ReadOnly Property Count() As Integer

    ReadOnly Property Parent() As Object

    Default ReadOnly Property Item(ByVal index As Integer) As IName

    Default ReadOnly Property Item(ByVal name As String) As IName

    Function Add(ByVal name As String, Optional ByVal refersTo As Object = Nothing, Optional ByVal visible As Boolean = True, Optional ByVal macroType As Object = Nothing, Optional ByVal shortcutKey As Object = Nothing, Optional ByVal category As Object = Nothing, Optional ByVal nameLocal As Object = Nothing, Optional ByVal refersToLocal As Object = Nothing, Optional ByVal categoryLocal As Object = Nothing, Optional ByVal refersToR1C1 As Object = Nothing, Optional ByVal refersToR1C1Local As Object = Nothing) As IName

    Overloads Function Clone() As INames

    Sub RemoveAt(ByVal index As Integer)

End Interface
