''' <summary>
''' Carries the exception reported by LicenseCheckError, and only code in the same assembly can
''' create one.
''' </summary>
Public Class LicenseErrorEventArgs
    Inherits EventArgs

    Private _ex As Exception

    Public ReadOnly Property Exception As Exception
        Get
            Return _ex
        End Get
    End Property

    Friend Sub New(ByVal ex As Exception)
        _ex = ex
    End Sub

End Class
