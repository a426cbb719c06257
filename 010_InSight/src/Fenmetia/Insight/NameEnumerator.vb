' Walks a names collection from the first name at or after startName, up to and including the last
' name that compares no greater than endName. NameComparer is used for both the start lookup and
' the stop test, so the collection must already be sorted in that comparer's order. Reset re-reads
' the count and builds a fresh comparer before walking again.
Namespace Fenmetia.Insight
Public Class NameEnumerator
    Implements System.Collections.Generic.IEnumerator(Of Interfaces.Excel.IName)

  Dim _startIndex As Integer
  Public Sub New(names As Interfaces.Excel.INames,
                 ByVal startName As String,
                 ByVal endName As String)
    ' endName becomes the stop name, and the start index comes from the binary search.
    Me.New(names, endName, BinarySearch(names, startName))
  End Sub

  Private Sub New(names As Interfaces.Excel.INames,
                  terminateName As String,
                  startIndex As Integer)
    _startIndex = startIndex
    _list = names
    _terminateName = terminateName
    Reset()
  End Sub

  ''' <summary>
  ''' Returns the index of a matching name, or else the index where the name would be inserted. On
  ''' duplicates it returns whichever equal entry it reaches first. For [A, C, E], searching D
  ''' returns 2 (E), searching B returns 1 (C), and searching F returns 3, which equals Count, so
  ''' the first MoveNext fails. An empty collection returns 0.
  ''' </summary>
  Private Shared Function BinarySearch(names As Interfaces.Excel.INames, name As String) As Integer

    Dim lo As Integer
    Dim hi As Integer
    Dim mid As Integer

    lo = 0
    hi = names.Count - 1

    If hi < 0 Then
      Return 0
    End If

    Dim comparer As New NameComparer(names)

    ' Perform a binary search over the list
    mid = 0
    While lo <= hi

      mid = lo + (hi - lo) \ 2
      Dim n As Interfaces.Excel.IName = names(mid)

      Dim r As Integer = comparer.Compare(n, name)
      If r = 0 Then
        Exit While
      ElseIf r > 0 Then
        hi = mid - 1
      ElseIf r < 0 Then
        lo = mid + 1
        ' The last probe was below the target, so the insertion point is one past mid.
        If lo > hi Then
          mid += 1
        End If
      End If
    End While

    Return mid

  End Function

  Private _list As Interfaces.Excel.INames
  Private _index As Integer
  Private _current As Interfaces.Excel.IName
  Private _count As Integer
  Private _comparer As NameComparer
  Private _terminateName As String

  Public ReadOnly Property Current As Interfaces.Excel.IName Implements System.Collections.Generic.IEnumerator(Of Interfaces.Excel.IName).Current
    Get
      If _current Is Nothing Then Throw New InvalidOperationException
      Return _current
    End Get
  End Property
  Private ReadOnly Property ICurrent As Object Implements System.Collections.IEnumerator.Current
    Get
      Return Current
    End Get
  End Property

  Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
    _index += 1
    If _index >= _count Then
      Return False
    Else
      _current = _list(_index)

      ' A name equal to the stop name is still yielded. The first name greater than it ends the
      ' walk.
      Dim i = _comparer.Compare(_current, _terminateName)
      If i > 0 Then
        Return False
      Else
        Return True
      End If

    End If
  End Function

  Public Sub Reset() Implements System.Collections.IEnumerator.Reset
    ' Starting one before the start index makes the first MoveNext land on it. Clearing _current
    ' makes Current throw until then.
    _index = _startIndex - 1
    _current = Nothing
    _count = _list.Count
    _comparer = New NameComparer(_list)
  End Sub

  ''' <summary>
  ''' Holds nothing that needs releasing.
  ''' </summary>
  Private Sub Dispose() Implements System.IDisposable.Dispose
  End Sub

End Class
End Namespace
