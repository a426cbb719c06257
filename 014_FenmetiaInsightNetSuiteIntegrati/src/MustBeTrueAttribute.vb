' Passes only when the value converts to True. Nothing converts to False, so it fails.
Imports System.ComponentModel.DataAnnotations

<AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field Or AttributeTargets.Parameter, AllowMultiple:=False)>
Public Class MustBeTrueAttribute
    Inherits ValidationAttribute

    Public Overrides Function IsValid(value As Object) As Boolean
        Return CBool(value)
    End Function
End Class
