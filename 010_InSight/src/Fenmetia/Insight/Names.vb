' Adds a name lookup to INames and a caching wrapper around it. Contains takes the owning
' worksheet or workbook name from Parent. It then accepts a name that matches either as written or
' after the owner, leading quotes and a bang are stripped. LazyNamesCollection forwards calls to
' the wrapped INames but keeps Application, Parent, Count and each item fetched by index or by
' name. Add and RemoveAt reset the count and the index cache so that later reads go back to the
' wrapped collection.
Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

Public Module INames_Contains

    <Extension>
    Public Function Contains(target As INames, nameDefinition As String) As Boolean
        Dim parentName = String.Empty
        Dim parent As Object = target.Parent
        If TypeOf parent Is IWorksheet Then
            parentName = CType(parent, IWorksheet).Name
        ElseIf TypeOf parent Is IWorkbook Then
            parentName = CType(parent, IWorkbook).Name
        End If
        Return Contains(target, nameDefinition, parentName)
    End Function

    <Extension>
    Public Function Contains(target As INames, nameDefinition As String, parentName As String) As Boolean
        For Each name In target
            Dim n = name.Name
            ' Replace removes every occurrence of parentName, not only the prefix. Example: with
            ' parentName Sheet1, the name 'Sheet1'!Total becomes ''!Total, then !Total after the
            ' quote trim, then Total after the bang trim, so it matches Total.
            If n = nameDefinition OrElse n.Replace(parentName, "").TrimStart("'"c).TrimStart("!"c) = nameDefinition Then
                Return True
            End If
        Next
        Return False
    End Function

End Module

''' <summary>
''' Caches reads of a wrapped INames and owns it, since disposing this wrapper disposes the wrapped
''' collection.
''' </summary>
Friend Class LazyNamesCollection
    Implements INames
    Implements IIndexEnumerable(Of IName)

    Friend Sub New(names As INames)
        _names = names
    End Sub

    Private ReadOnly _names As INames
    Private _application As IApplication
    Private _indexDictionary As New Dictionary(Of Integer, IName)
    ''' <summary>
    ''' Add overwrites an entry and RemoveAt drops the removed one; all other entries are kept.
    ''' </summary>
    Private _nameDictionary As New Dictionary(Of String, IName)
    Private _parent As Object
    ''' <summary>
    ''' -1 marks the count as unknown, so the next Count read fetches it from the wrapped
    ''' collection.
    ''' </summary>
    Private _count As Integer = -1

    Friend ReadOnly Property Application As IApplication Implements IExcelObject.Application
        Get
            Dim a = _application
            ' A Nothing result is not cached, so the wrapped collection is asked again on the next
            ' read.
            If a Is Nothing Then
                a = _names.Application
                _application = a
            End If
            Return a
        End Get
    End Property

    Friend Function Add(name As String, Optional refersTo As Object = Nothing, Optional visible As Boolean = True, Optional macroType As Object = Nothing, Optional shortcutKey As Object = Nothing, Optional category As Object = Nothing, Optional nameLocal As Object = Nothing, Optional refersToLocal As Object = Nothing, Optional categoryLocal As Object = Nothing, Optional refersToR1C1 As Object = Nothing, Optional refersToR1C1Local As Object = Nothing) As IName Implements INames.Add
        Dim item = _names.Add(name, refersTo, visible, macroType, shortcutKey, category, nameLocal, refersToLocal, categoryLocal, refersToR1C1, refersToR1C1Local)
        _nameDictionary(name) = item
        ' An existing name is replaced rather than added, so the count and the index cache are read
        ' again from the wrapped collection.
        _count = -1
        _indexDictionary.Clear()
        Return item
    End Function

    Friend Function Clone() As INames Implements INames.Clone
        ' The clone gets a fresh wrapper with empty caches.
        Return New LazyNamesCollection(_names.Clone)
    End Function


    Friend ReadOnly Property Count As Integer Implements INames.Count
        Get
            If _count = -1 Then _count = _names.Count
            Return _count
        End Get
    End Property

    Default Friend ReadOnly Property Item(index As Integer) As IName Implements INames.Item
        Get
            ' The first read of an index fetches from the wrapped collection. Later reads of that
            ' index return the cached item, even if the collection was changed outside this
            ' wrapper.
            If Not _indexDictionary.ContainsKey(index) Then _indexDictionary.Add(index, _names.Item(index))
            Return _indexDictionary.Item(index)
        End Get
    End Property

    Default Friend ReadOnly Property Item(name As String) As IName Implements INames.Item
        Get
            If Not _nameDictionary.ContainsKey(name) Then _nameDictionary.Add(name, _names.Item(name))
            Return _nameDictionary.Item(name)
        End Get
    End Property

    Friend ReadOnly Property Parent As Object Implements INames.Parent
        Get
            Dim p = _parent
            If p Is Nothing Then
                p = _names.Parent
                _parent = p
            End If
            Return p
        End Get
    End Property

    Friend Sub RemoveAt(index As Integer) Implements INames.RemoveAt
        ' The item is read before removal so that its name is still available for clearing the
        ' name cache.
        Dim item = _names.Item(index)
        _indexDictionary.Clear()
        _nameDictionary.Remove(item.Name)
        _names.RemoveAt(index)
        _count = -1
    End Sub

    Friend Function GetEnumerator() As IEnumerator(Of IName) Implements IEnumerable(Of IName).GetEnumerator
        ' Enumeration is given this wrapper rather than the wrapped collection's own enumerator.
        Return New IndexEnumerator(Of IName)(Me)
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Private Function Clone_Object() As Object Implements ICloneable.Clone
        Return Clone()
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                _names.Dispose()
            End If
        End If
        ' This is set even when disposing is False, so a later Dispose(True) does not dispose the
        ' wrapped collection.
        Me.disposedValue = True
    End Sub

    Friend Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Idisposable Support - Ambiguity Breaker"
    ''' <summary>
    ''' The explicit IIndexEnumerable members forward to the cached Count and Item, so both
    ''' interfaces share one cache.
    ''' </summary>
    Private Overloads ReadOnly Property Count_1 As Integer Implements IIndexEnumerable(Of IName).Count
        Get
            Return Count
        End Get
    End Property

    Private Overloads ReadOnly Property Item_1(index As Integer) As IName Implements IIndexEnumerable(Of IName).Item
        Get
            Return Item(index)
        End Get
    End Property

    ''' <summary>
    ''' Forwards keepItems straight to the wrapped collection without touching disposedValue or the
    ''' caches.
    ''' </summary>
    Private Overloads Sub Dispose_2(keepItems As Boolean) Implements IExcelEnumerable(Of IName).Dispose
        _names.Dispose(keepItems)
    End Sub
#End Region

End Class

End Namespace
