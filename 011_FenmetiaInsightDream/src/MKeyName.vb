''' <summary>
''' Holds a key name and title pair, with a list type to match. The three-argument constructor
''' stores only the key name and title.
''' </summary>
Public Class MKeyName
    Public Property KeyName As String
    Public Property Title As String
    Public Sub New()
    End Sub
    Public Sub New(ByVal keyName As String, ByVal title As String, ByVal ledger As String)
        Me.KeyName = keyName
        Me.Title = title
    End Sub
End Class
Public Class MKeyNameCollection
    Inherits System.Collections.Generic.List(Of MKeyName)
    Public Sub New()
    End Sub
End Class
