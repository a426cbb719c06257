' ExcelObject's constructor throws this when the parent's depth already exceeds 1000. The
' constructors follow the standard Exception set, and the parameterless one supplies a default
' message stating that limit.
Imports System.Runtime.Serialization

Public Class NestDepthException
    Inherits Exception
    Public Sub New()
        MyBase.New("Unable to create object as it would be too deeply nested, maximum nest depth is " & 1000 & ". Refactor the code to create the object in different way.")
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class
