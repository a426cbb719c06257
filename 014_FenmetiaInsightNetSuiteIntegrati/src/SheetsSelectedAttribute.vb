' Passes only when the value is a sequence of BudgetUploadSheet in which at least one sheet is
' Selected.
Imports System.Collections.Generic
Imports System.ComponentModel.DataAnnotations

<AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field Or AttributeTargets.Parameter, AllowMultiple:=False)>
Public Class SheetsSelectedAttribute
    Inherits ValidationAttribute

    Public Overrides Function IsValid(value As Object) As Boolean
        Dim result As Boolean = False

        ' Nothing, or any other type, fails this test, so result stays False.
        If TypeOf value Is IEnumerable(Of BudgetUploadSheet) Then
            With CType(value, IEnumerable(Of BudgetUploadSheet))
                result = .Count(Function(sheet) sheet.Selected) > 0
            End With
        End If

        Return result
    End Function
End Class
