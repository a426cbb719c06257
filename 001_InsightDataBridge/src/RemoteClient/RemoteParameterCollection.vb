' Holds a command's parameters in a lazily created List(Of RemoteParameter) and exposes both the
' untyped DbParameterCollection members and strongly typed overloads. Untyped members cast their
' argument to RemoteParameter and forward to the typed ones, so a value of any other type fails
' with InvalidCastException. Lookups by name scan the list for the first parameter whose
' ParameterName matches, and a result of -1 from that scan means no match.
Imports System.Data.Common

Namespace RemoteClient
Public Class RemoteParameterCollection
  Inherits DbParameterCollection
  Implements IEnumerable(Of RemoteParameter)

  ''' <summary>
  ''' Only code in this assembly can create a collection, for example RemoteCommand when its
  ''' Parameters property is first read.
  ''' </summary>
  Friend Sub New()
  End Sub

#Region "Inner List"

  Private _innerList As List(Of RemoteParameter)
  Private ReadOnly Property InnerList() As List(Of RemoteParameter)
    Get
      If _innerList Is Nothing Then _innerList = New List(Of RemoteParameter)
      Return _innerList
    End Get
  End Property

#End Region

#Region "Add"

  Public Overloads Function Add(value As RemoteParameter) As RemoteParameter
    InnerList.Add(value)
    Return value
  End Function

  ''' <summary>
  ''' Returns the index the value now holds, which is always the last position because Add appends.
  ''' With one parameter already present, adding another returns 1.
  ''' </summary>
  Public Overrides Function Add(value As Object) As Integer
    Add(CType(value, RemoteParameter))
    Return Count - 1
  End Function

  Public Overloads Sub AddRange(values As RemoteParameter())
    InnerList.AddRange(values)
  End Sub

  ''' <summary>
  ''' Elements are added one at a time, so if one fails the cast, the elements before it stay in the
  ''' collection.
  ''' </summary>
  Public Overrides Sub AddRange(values As [Array])
    For Each o As Object In values
      Add(o)
    Next
  End Sub

#End Region

#Region "Clear"

  Public Overrides Sub Clear()
    InnerList.Clear()
  End Sub

#End Region

#Region "Contains"

  Public Overloads Function Contains(value As RemoteParameter) As Boolean
    Return IndexOf(value) <> -1
  End Function

  Public Overrides Function Contains(value As Object) As Boolean
    Return IndexOf(value) <> -1
  End Function

  Public Overrides Function Contains(value As String) As Boolean
    Return IndexOf(value) <> -1
  End Function


#End Region

#Region "Copy To"

  Public Overrides Sub CopyTo(array As [Array], index As Integer)
    CType(InnerList, ICollection).CopyTo(array, index)
  End Sub

#End Region

#Region "IndexOf"

  Public Overloads Function IndexOf(value As RemoteParameter) As Integer
    Return InnerList.IndexOf(value)
  End Function

  ''' <summary>
  ''' Matching uses the list's own equality test, so a different parameter object with the same name
  ''' is not found here; the name overload handles that case.
  ''' </summary>
  Public Overrides Function IndexOf(value As Object) As Integer
    Return IndexOf(CType(value, RemoteParameter))
  End Function

  Public Overrides Function IndexOf(parameterName As String) As Integer
    Return InnerList.FindIndex(Function(item As RemoteParameter) item.ParameterName = parameterName)
  End Function

#End Region

#Region "Insert"

  Public Overloads Sub Insert(index As Integer, value As RemoteParameter)
    InnerList.Insert(index, value)
  End Sub

  Public Overrides Sub Insert(index As Integer, value As Object)
    Insert(index, CType(value, RemoteParameter))
  End Sub

#End Region

  Public Overrides ReadOnly Property Count() As Integer
    Get
      Return InnerList.Count
    End Get
  End Property

#Region "Remove"

  ''' <summary>
  ''' Removing a parameter that is not present is silently ignored, and RemoveAt by name behaves the
  ''' same way for an unknown name.
  ''' </summary>
  Public Overloads Sub Remove(value As RemoteParameter)
    Dim index As Integer = IndexOf(value)
    If Not (index = -1) Then RemoveAt(index)
  End Sub

  Public Overrides Sub Remove(value As Object)
    Remove(CType(value, RemoteParameter))
  End Sub

  Public Overrides Sub RemoveAt(index As Integer)
    InnerList.RemoveAt(index)
  End Sub

  Public Overrides Sub RemoveAt(parameterName As String)
    Dim index As Integer = IndexOf(parameterName)
    If Not (index = -1) Then RemoveAt(index)
  End Sub

#End Region

  ''' <summary>
  ''' These flags report the backing List, which is not fixed-size, not read-only and not
  ''' synchronized.
  ''' </summary>
  Public Overrides ReadOnly Property IsFixedSize() As Boolean
    Get
      Return CType(InnerList, IList).IsFixedSize
    End Get
  End Property

  Public Overrides ReadOnly Property IsReadOnly() As Boolean
    Get
      Return CType(InnerList, IList).IsReadOnly
    End Get
  End Property

  Public Overrides ReadOnly Property IsSynchronized() As Boolean
    Get
      Return CType(InnerList, ICollection).IsSynchronized
    End Get
  End Property

#Region "SetParameter"

  Protected Overrides Function GetParameter(index As Integer) As DbParameter
    Return InnerList(index)
  End Function

  ''' <summary>
  ''' An unknown name yields index -1, which the list indexer rejects with
  ''' ArgumentOutOfRangeException rather than returning Nothing.
  ''' </summary>
  Protected Overrides Function GetParameter(parameterName As String) As DbParameter
    Dim index As Integer = IndexOf(parameterName)
    Return GetParameter(index)
  End Function

#End Region

  Public Overrides ReadOnly Property SyncRoot() As Object
    Get
      Return CType(InnerList, ICollection).SyncRoot
    End Get
  End Property

  Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
    InnerList(index) = CType(value, RemoteParameter)
  End Sub

  ''' <summary>
  ''' As with GetParameter, an unknown name gives index -1, and the list indexer rejects it with
  ''' ArgumentOutOfRangeException instead of adding a new parameter.
  ''' </summary>
  Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
    Dim index As Integer = IndexOf(parameterName)
    SetParameter(index, value)
  End Sub

  ''' <summary>
  ''' Both enumerators walk the backing List directly, so changing the collection during enumeration
  ''' makes the next MoveNext throw InvalidOperationException.
  ''' </summary>
  Private Function GetTypedEnumerator() As IEnumerator(Of RemoteParameter) Implements IEnumerable(Of RemoteParameter).GetEnumerator
    Return InnerList.GetEnumerator()
  End Function

  Public Overrides Function GetEnumerator() As IEnumerator
    Return InnerList.GetEnumerator()
  End Function

End Class
End Namespace
