' Validation attribute that passes only when CBool converts the value to True; Nothing converts to
' False and fails.
Imports System.ComponentModel.DataAnnotations

<AttributeUsage(
    AttributeTargets.Field Or AttributeTargets.Parameter Or
    AttributeTargets.Property, AllowMultiple:=False)>
Public Class MustBeTrue
    Inherits ValidationAttribute

#Region " Overridden Methods "

    Public Overrides Function IsValid(value As Object) As Boolean
        Return CBool(value)
    End Function

#End Region

End Class
