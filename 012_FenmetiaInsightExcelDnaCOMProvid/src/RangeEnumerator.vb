Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' Walks the cells of a range through its one-index Item, which counts row by row within the
''' range's width, from the given first index (1 for Excel's ranges).
''' </summary>
Public Class RangeEnumerator
  Implements IEnumerator(Of IRange)

  Private ReadOnly _range As IRange
  Private ReadOnly _firstIndex As Integer
  Private _index As Integer

  Public Sub New(range As IRange, firstIndex As Integer)
    _range = range
    _firstIndex = firstIndex
    _index = firstIndex - 1
  End Sub

  Public ReadOnly Property Current As IRange Implements IEnumerator(Of IRange).Current
    Get
      Return _range.Item(_index)
    End Get
  End Property

  Private ReadOnly Property CurrentObject As Object Implements IEnumerator.Current
    Get
      Return Current
    End Get
  End Property

  Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
    Dim last As Integer = _firstIndex + _range.Count - 1
    If _index <= last Then _index += 1
    Return _index <= last
  End Function

  Public Sub Reset() Implements IEnumerator.Reset
    _index = _firstIndex - 1
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
  End Sub

End Class
