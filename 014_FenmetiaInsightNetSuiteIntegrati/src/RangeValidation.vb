' Three validation attributes for Excel reference inputs, and blank values pass all of them. A
' single value must either contain no comma or be recognised by
' ExcelReferenceManager.ContainsReference. A collection of field definitions is checked item by
' item, and its error message names the field being checked.
Imports System.ComponentModel.DataAnnotations
Imports Fenmetia.Insight.Configuration

<AttributeUsage(AttributeTargets.Field Or AttributeTargets.Parameter Or AttributeTargets.Property, AllowMultiple:=False)>
Public Class IsExcelRangeValid
    Inherits ValidationAttribute

#Region " Overridden Methods "

    Public Overrides Function IsValid(value As Object) As Boolean
        Return String.IsNullOrWhiteSpace(value) OrElse Not value.ToString().Contains(",")
    End Function
#End Region

End Class
<AttributeUsage(AttributeTargets.Field Or AttributeTargets.Parameter Or AttributeTargets.Property, AllowMultiple:=False)>
Public Class IEnumerableIsExcelRange
    Inherits ValidationAttribute

#Region " Overridden Methods "

    ''' <summary>
    ''' Keeps ErrorMessage as first seen and uses it as a format template with the field name as
    ''' {0}, because ErrorMessage is overwritten for each field.
    ''' </summary>
    Private _errorMessageTemplate As String

    Public Overrides Function IsValid(value As Object) As Boolean
        Dim outputFields = CType(value, IEnumerable(Of IBudgetUploadFieldDefinition))
        For Each fieldDefinition In outputFields
            If _errorMessageTemplate Is Nothing Then _errorMessageTemplate = Me.ErrorMessage
            ' The message is set before the test, so a failure reports that field: template "{0}
            ' is invalid" with Name "Total" gives "Total is invalid".
            Me.ErrorMessage = String.Format(_errorMessageTemplate, fieldDefinition.Name)
            If Not String.IsNullOrWhiteSpace(fieldDefinition.Value) Then
                If Not ExcelReferenceManager.ContainsReference(fieldDefinition.Value) Then Return False
            End If
        Next
        Return True
    End Function
#End Region

End Class
<AttributeUsage(AttributeTargets.Field Or AttributeTargets.Parameter Or AttributeTargets.Property, AllowMultiple:=False)>
Public Class IsExcelRange
    Inherits ValidationAttribute

#Region " Overridden Methods "

    Public Overrides Function IsValid(value As Object) As Boolean
        Return String.IsNullOrWhiteSpace(value) OrElse ExcelReferenceManager.ContainsReference(value)
    End Function
#End Region

End Class
