Imports System.Collections.Generic
Imports System.ComponentModel.DataAnnotations
Imports Fenmetia.Insight.Configuration

<AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field Or AttributeTargets.Parameter, AllowMultiple:=False)>
Public Class IEnumerableIsExcelRangeAttribute
    Inherits ValidationAttribute

    Public Overrides Function IsValid(value As Object) As Boolean
        For Each entry As IBudgetUploadFieldDefinition In CType(value, IEnumerable(Of IBudgetUploadFieldDefinition))
            ' Formatting with the current entry's name makes a failure report the field that
            ' was looked up.
            ErrorMessage = String.Format(ErrorMessage, entry.Name)
            If Not String.IsNullOrWhiteSpace(entry.Value) Then
                Return ExcelReferenceManager.ContainsReference(entry.Value)
            End If
        Next

        ' An empty sequence, or one whose values are all blank, counts as valid.
        Return True
    End Function
End Class
