' Validation attribute that accepts blank values and rejects any value whose text contains a
' comma.
Imports System.ComponentModel.DataAnnotations

<AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field Or AttributeTargets.Parameter, AllowMultiple:=False)>
Public Class IsExcelRangeValidAttribute
    Inherits ValidationAttribute

    Public Overrides Function IsValid(value As Object) As Boolean

        ' Nothing, empty and whitespace-only values all pass.
        If String.IsNullOrWhiteSpace(value) Then
            Return True
        End If

        Return Not value.ToString().Contains(",")

    End Function


End Class
