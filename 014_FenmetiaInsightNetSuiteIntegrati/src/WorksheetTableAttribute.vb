' Checks that a string names a table or pivot table known to the ITableService that the validation
' context supplies. A blank name is reported as missing, and an unknown name as invalid.
Imports System.ComponentModel.DataAnnotations

<AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field Or AttributeTargets.Parameter, AllowMultiple:=False)>
Public Class WorksheetTableAttribute
    Inherits ValidationAttribute

    Public Overrides ReadOnly Property RequiresValidationContext As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function IsValid(value As Object, validationContext As ValidationContext) As ValidationResult
        Dim service As ITableService = validationContext.GetService(GetType(ITableService))

        ' With no registered service, no check runs and the value passes, even when it is blank.
        If service IsNot Nothing Then
            Dim tableNames = service.GetTables()
            Dim pivotTables = service.GetPivotTables()
            Dim allTables = tableNames.Union(pivotTables)

            If String.IsNullOrWhiteSpace(CStr(value)) Then
                Return New ValidationResult($"{validationContext.DisplayName} is missing")
            End If

            ' The default string comparer decides the match, so the case must agree exactly with a
            ' listed name.
            If Not allTables.Contains(DirectCast(value, String)) Then
                Return New ValidationResult($"{value} is invalid")
            End If
        End If

        Return ValidationResult.Success
    End Function
End Class
