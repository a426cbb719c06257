''' <summary>
''' One item of an index: the index (key) name, the item value and its title, as read from the
''' items table. IndexMaintenance also makes one for the placeholder item of a one-to-one index.
''' </summary>
Public Class DKeyValue
    Public Property KeyName As String
    Public Property KeyValue As String
    Public Property Title As String

    Sub New()

    End Sub
    Sub New(keyName As String, keyValue As String, title As String)
        Me.KeyName = keyName
        Me.KeyValue = keyValue
        Me.Title = title
    End Sub
End Class
