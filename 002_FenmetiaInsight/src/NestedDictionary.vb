' Stores values in a tree of nested dictionaries, where the path string and then each cache key
' select one level and the value sits under the entry "Result" at the deepest level. The public
' AddItem overloads take a shared lock and turn the path and keys into one queue. The private
' AddItem then uses one key and one data type per level and recurses into the child. The data type
' also decides whether the new child matches string keys case-insensitively. Clear walks the tree
' depth-first and empties every level.
#Region " Imports "

Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Data
Imports System.Linq
Imports Fenmetia.Insight.Interfaces.Excel

#End Region

<Serializable()>
Public Class NestedDictionary

    #Region " Constructors "

    ''' <summary>
    ''' With caseSensitive False the HybridDictionary compares string keys case-insensitively;
    ''' either way it starts sized for 10 entries.
    ''' </summary>
    Protected Sub New(ByVal caseSensitive As Boolean)
        MyBase.New()

        _IsDirty = False
        If caseSensitive Then
            _childDictionary = New HybridDictionary(10)
        Else
            _childDictionary = New HybridDictionary(10, True)
        End If
    End Sub

    #End Region

    #Region " Methods "

    Public Overridable Sub Clear()
        ClearChildItems(_childDictionary)
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Nested levels are emptied before their parent, so every dictionary in the subtree ends up
    ''' empty.
    ''' </summary>
    Private Sub ClearChildItems(ByVal dictionary As IDictionary)
        For Each key In dictionary.Keys
            Dim value = dictionary.Item(key)
            If TypeOf value Is NestedDictionary Then
                ClearChildItems(CType(value, NestedDictionary).ChildDictionary)
            End If
        Next
        ' Clearing only after the loop keeps the key enumeration valid, since the loop changes
        ' only child dictionaries.
        dictionary.Clear()
    End Sub

    #End Region

    #Region " Properties "

    Protected ReadOnly Property ChildDictionary() As IDictionary
        Get
            Return _childDictionary
        End Get
    End Property

    #End Region

    #Region " Cache Related "

    Private _childDictionary As IDictionary
    Private _IsDirty As Boolean
    Private _CacheEntries As Integer
    Private _CacheNodes As Integer

    Protected Property IsDirty() As Boolean
        Get
            Return _IsDirty
        End Get
        Set(ByVal value As Boolean)
            _IsDirty = value
        End Set
    End Property

    Protected Property CacheEntries() As Integer
        Get
            Return _CacheEntries
        End Get
        Set(ByVal value As Integer)
            _CacheEntries = value
        End Set
    End Property

    Protected Property CacheNodes() As Integer
        Get
            Return _CacheNodes
        End Get
        Set(ByVal value As Integer)
            _CacheNodes = value
        End Set
    End Property

    ''' <summary>
    ''' Copies any enumerable into a List(Of Object) so the IList overload can use CopyTo.
    ''' </summary>
    Public Sub AddItem(ByVal path As String, ByVal cacheKeys As IEnumerable, ByVal dataTypes As IList(Of DataType), ByVal value As Object, ByVal caseSensitive As Boolean)
        Dim list As New List(Of Object)(cacheKeys.Cast(Of Object))
        AddItem(path, list, dataTypes, value, caseSensitive)
    End Sub

    Public Sub AddItem(ByVal path As String, ByVal cacheKeys As IList(Of Object), ByVal dataTypes As IList(Of DataType), ByVal value As Object, ByVal caseSensitive As Boolean)
        IsDirty = True
        ' slock is Shared, so adds on all instances are serialised by one lock.
        SyncLock slock
            ' One extra slot holds the path: path "P" with keys {1, "a"} gives the key queue P, 1,
            ' "a".
            Dim queue(0 To cacheKeys.Count) As Object
            queue(0) = path
            cacheKeys.CopyTo(queue, 1)

            ' Data types are taken one per level alongside the keys, so the first data type
            ' applies to the path level.
            Dim dataTypeQueue = New Queue(Of DataType)(dataTypes)
            AddItem(New Queue(Of Object)(queue), dataTypeQueue, value, caseSensitive)
        End SyncLock
    End Sub

    Private Sub AddItem(ByVal keys As Queue(Of Object), ByVal dataTypes As Queue(Of DataType), ByVal value As Object, ByVal caseSensitive As Boolean)
        If keys.Any Then
            Dim key = keys.Dequeue()
            Dim item = FindKey(key)

            Dim dt As DataType
            If dataTypes.Any Then
                dt = dataTypes.Dequeue()
            Else
                ' When the data types run out, the type is inferred from the stored value, not the
                ' key; String is tested first, so a numeric-looking string stays dt_string.
                If TypeOf value Is String Then
                    dt = DataType.dt_string
                ElseIf TypeOf value Is Date Then
                    dt = DataType.dt_date
                ElseIf TypeOf value Is Boolean Then
                    dt = DataType.dt_boolean
                ElseIf IsNumeric(value) Then
                    dt = DataType.dt_number
                Else
                    dt = DataType.dt_nothing
                End If
            End If

            If item Is Nothing Then
                item = key
                ' The new child compares its keys case-insensitively only when caseSensitive is
                ' False and this level is dt_string.
                Dim stringListKeys As Boolean = (caseSensitive = True OrElse dt <> DataType.dt_string)
                _childDictionary.Add(item, New NestedDictionary(stringListKeys))
            End If
            CType(_childDictionary(item), NestedDictionary).AddItem(keys, dataTypes, value, caseSensitive)
        Else
            ' "Result" is the leaf entry, so adding the same path again overwrites the earlier
            ' value.
            If _childDictionary.Contains("Result") Then
                _childDictionary("Result") = value
            Else
                _childDictionary.Add("Result", value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' An exact match is tried first, then the key's string form, so key 5 finds an existing "5"
    ''' entry; Nothing means neither exists.
    ''' </summary>
    Private Function FindKey(ByVal key As Object) As Object
        Dim item As Object = Nothing
        If ChildDictionaryContainsKey(key) Then
            item = key
        ElseIf ChildDictionaryContainsStringKey(key) Then ' For string lists
            item = key.ToString
        End If
        Return item
    End Function

    Private Function ChildDictionaryContainsKey(ByVal key As Object) As Boolean
        Return _childDictionary.Contains(key)
    End Function

    Private Function ChildDictionaryContainsStringKey(ByVal key As Object) As Boolean
        Return _childDictionary.Contains(key.ToString)
    End Function

    Friend Const NOTFOUNDRESULT As String = "#NOTFOUND!"
    Private Shared slock As New Object

    #End Region

End Class
