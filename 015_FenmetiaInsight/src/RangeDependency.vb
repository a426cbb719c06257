' Pairs one source cell address with the list of addresses that depend on it, all as strings. The
' constructor stores the given list itself rather than a copy, so the caller and this object share
' it and edits through either are seen by both.
Namespace Fenmetia.Insight

  Public NotInheritable Class RangeDependency

    Private _cellString As String
    Private _dependentCellsString As List(Of String) = New List(Of String)

    Public Property cellString As String
      Get
        Return _cellString
      End Get
      Set(ByVal value As String)
        _cellString = value
      End Set
    End Property

    Public ReadOnly Property dependentCellsString As List(Of String)
      Get
        Return _dependentCellsString
      End Get
    End Property

    Public Sub New(ByVal sourceCell As String, ByVal dependentCellsList As List(Of String))

      cellString = sourceCell
      _dependentCellsString = dependentCellsList

    End Sub

  End Class

End Namespace
