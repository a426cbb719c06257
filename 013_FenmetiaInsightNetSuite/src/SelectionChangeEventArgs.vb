''' <summary>
''' Carries one address string to selection-change handlers; it is set in the constructor and
''' read-only afterward.
''' </summary>
Public Class SelectionChangeEventArgs
    Inherits System.EventArgs

    Private _address As String

    Public ReadOnly Property Address As String
        Get
            Return _address
        End Get
    End Property

    Public Sub New(address As String)

        _address = address

    End Sub
End Class
