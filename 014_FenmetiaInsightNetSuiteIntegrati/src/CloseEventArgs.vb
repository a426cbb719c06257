''' <summary>
''' Event data carrying one Save flag, set only in the constructor and read-only afterward.
''' </summary>
Public Class CloseEventArgs
    Inherits EventArgs

    Private _Save As Boolean

    Public Sub New(save As Boolean)
        Me._Save = save
    End Sub

    Public ReadOnly Property Save As Boolean
        Get
            Return Me._Save
        End Get
    End Property
End Class
