''' <summary>
''' Holds a key name and its descriptive fields as strings: ledger, S7 ledger, state, one-to-one
''' flag and title. They can be set one by one or all at once through the six-argument constructor.
''' </summary>
Public Class XKey
    Public Property KeyName As String
    Public Property KeyLedger As String
    Public Property S7KeyLedger As String
    Public Property KeyState As String
    Public Property KeyOneToOne As String
    Public Property Title As String

    Sub New()

    End Sub
    Sub New(keyName As String, keyLedger As String, s7KeyLedger As String, keyState As String, keyOneToOne As String, title As String)
        Me.KeyName = keyName
        Me.KeyLedger = keyLedger
        Me.S7KeyLedger = s7KeyLedger
        Me.KeyState = keyState
        Me.KeyOneToOne = keyOneToOne
        Me.Title = title
    End Sub
End Class
