Namespace Fenmetia.Insight
    ''' <summary>
    ''' The addresses and text of the test email that AutomationTestEmail edits.
    ''' </summary>
    Public Class TestEmail
        Public Property From As String
        Public Property [To] As String
        Public Property Subject As String
        Public Property Body As String
    End Class
End Namespace
