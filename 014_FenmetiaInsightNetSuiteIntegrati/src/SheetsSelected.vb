' Validation attribute that passes only when the value is a sequence of BudgetUploadSheet with at
' least one sheet marked Selected; any other type, including Nothing, fails.
Imports System.ComponentModel.DataAnnotations

<AttributeUsage(AttributeTargets.Field Or AttributeTargets.Parameter Or AttributeTargets.Property,
                AllowMultiple:=False)>
Public Class SheetsSelected
    Inherits ValidationAttribute


#Region " Overridden Methods "

    Public Overrides Function IsValid(value As Object) As Boolean
        Dim sheetsSelected = False
        If TypeOf (value) Is IEnumerable(Of BudgetUploadSheet) Then
            Dim sheets = CType(value, IEnumerable(Of BudgetUploadSheet))
            sheetsSelected = sheets.Count(Function(sheet) sheet.Selected) > 0
        End If
        Return sheetsSelected
    End Function


#End Region

End Class
