Public Class SheetMappingRenameEventArgs
    Inherits EventArgs
    Private _NewName As String
    Private _IsValid As Boolean 'gets set by the listener.

    ''' <summary>
    ''' A rename is rejected unless a listener sets IsValid to True.
    ''' </summary>
    Public Sub New(newName As String)
        Me.IsValid = False
        Me._NewName = newName
    End Sub

    ''' <summary>
    ''' Gets the new proposed name.
    ''' </summary>
    Public ReadOnly Property NewName As String
        Get
            Return Me._NewName
        End Get
    End Property

    ''' <summary>
    ''' Used to say if the rename is valid.
    ''' </summary>
    Public Property IsValid As Boolean
        Get
            Return Me._IsValid
        End Get
        Set(value As Boolean)
            Me._IsValid = value
        End Set
    End Property

End Class
