''' <summary>
''' Holds a key name, key value and title for one ledger and account, set one by one or through the
''' five-argument constructor.
''' </summary>
Public Class DAcctKey
    Public Property Ledger As String
    Public Property Account As String
    Public Property KeyName As String
    Public Property KeyValue As String
    Public Property Title As String
    Sub New()

    End Sub
    Sub New(ledger As String, account As String, keyName As String, keyValue As String, title As String)
        Me.Ledger = ledger
        Me.Account = account
        Me.KeyName = keyName
        Me.KeyValue = keyValue
        Me.Title = title
    End Sub
End Class
