' Blank values pass, including Nothing, because CStr(Nothing) gives Nothing. Any other string must
' be a reference that ExcelReferenceManager recognizes.
Imports System.ComponentModel.DataAnnotations
Imports Fenmetia.Insight.Configuration

''' <remarks>Validator does not check for correct range size or dimensionality</remarks>
<AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field Or AttributeTargets.Parameter, AllowMultiple:=False)>
Public Class IsExcelRangeAttribute
    Inherits ValidationAttribute

    Public Overrides Function IsValid(value As Object) As Boolean
        Return If(String.IsNullOrWhiteSpace(CStr(value)), True, ExcelReferenceManager.ContainsReference(CStr(value)))
    End Function
End Class
