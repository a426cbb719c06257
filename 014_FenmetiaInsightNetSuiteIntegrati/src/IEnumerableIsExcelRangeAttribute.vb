' Validates a sequence of budget upload field definitions. It passes only when every non-blank
' Value is a reference that ExcelReferenceManager recognizes.
Imports System.Collections.Generic
Imports System.ComponentModel.DataAnnotations
Imports Fenmetia.Insight.Configuration

<AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field Or AttributeTargets.Parameter, AllowMultiple:=False)>
Public Class IEnumerableIsExcelRangeAttribute
    Inherits ValidationAttribute

    Private _errorMessageTemplate As String

    Public Overrides Function IsValid(value As Object) As Boolean
        ' Keeps the first message as the template, because the loop overwrites ErrorMessage with
        ' the template formatted with an entry's name.
        If _errorMessageTemplate Is Nothing Then _errorMessageTemplate = ErrorMessage
        For Each entry As IBudgetUploadFieldDefinition In CType(value, IEnumerable(Of IBudgetUploadFieldDefinition))
            ' Formatting happens before the check, so on failure the message names the entry that
            ' failed.
            ErrorMessage = String.Format(_errorMessageTemplate, entry.Name)
            If Not String.IsNullOrWhiteSpace(entry.Value) Then
                If Not ExcelReferenceManager.ContainsReference(entry.Value) Then Return False
            End If
        Next

        Return True
    End Function
End Class
