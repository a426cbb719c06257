' Turns Nothing, or a value equal to missingValue, into Missing.Value so optional COM arguments
' are omitted; other values pass through unchanged.
Imports System.Reflection

Friend Class MissingHelper

    Public Shared Function Resolve(ByVal item As Object) As Object
        Return MissingHelper.Resolve(item, Nothing)
    End Function

    Public Shared Function Resolve(ByVal item As Object, ByVal missingValue As Object) As Object
        If item Is Nothing OrElse item.Equals(missingValue) Then
            Return System.Reflection.Missing.Value
        End If
        Return item
    End Function
End Class
