Namespace Fenmetia.Insight
''' <summary>
''' Provides access to an <see cref="System.Exception"/> that caused an event to be raised.
''' </summary>
Public Class ErrorEventArgs
  Inherits EventArgs

  Private _ex As Exception

  ''' <summary>
  ''' A fatal or non-fatal <see cref="System.Exception"/> that caused an event to be raised.
  ''' </summary>
  Public ReadOnly Property Exception As Exception
    Get
      Return _ex
    End Get
  End Property

  ''' <summary>
  ''' Constructs a new instance of <see cref="ErrorEventArgs"/> from the specified <paramref name="ex">Exception</paramref>.
  ''' </summary>
  Sub New(ex As Exception)
    ' Stored as given and Nothing is not rejected, so handlers must allow a null Exception.
    _ex = ex
  End Sub

End Class
End Namespace
