''' <summary>
''' Quotes an exception's message inside "NetSuite reported the error" text and keeps the original
''' as InnerException. Unless showLogMessage is False, it appends two newlines and a hint to check
''' the Web Services usage log; the one-argument constructor includes the hint.
''' </summary>
Public Class NetSuiteWebServicesException
    Inherits Exception

    Public Sub New(ex As Exception)
        Me.New(ex, True)
    End Sub

    Public Sub New(ex As Exception, showLogMessage As Boolean)
        Me.New(ex.Message, ex, showLogMessage)
    End Sub

    Public Sub New(message As String, innerException As Exception, showLogMessage As Boolean)
        MyBase.New(String.Format("NetSuite reported the error: '{0}'{1}", message, If(showLogMessage, $"{System.Environment.NewLine}{System.Environment.NewLine}Please check your NetSuite Web Services usage log for more information.", "")), innerException)
    End Sub

End Class
