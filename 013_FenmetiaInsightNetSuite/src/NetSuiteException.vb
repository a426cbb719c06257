''' <summary>
''' Serializable exception whose message starts with the localized NetSuite error resource text,
''' either joined to a detail by " - " or wrapping an inner exception.
''' </summary>
<Serializable> _
Public Class NetSuiteException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(My.Resources.Messages.NetSuite_Error + " - " + message)
    End Sub
    Public Sub New(inner As Exception)
        MyBase.New(My.Resources.Messages.NetSuite_Error, inner)
    End Sub
End Class
