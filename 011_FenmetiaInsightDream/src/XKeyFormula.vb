''' <summary>
''' Links a key name and key value to a numbered formula, with a formula action and a compare
''' string. They can be set one by one or through the five-argument constructor.
''' </summary>
Public Class XKeyFormula
    Public Property KeyName As String
    Public Property KeyValue As String
    Public Property FormulaNo As Integer
    Public Property FormulaAction As String
    Public Property CompareString As String
    Sub New()

    End Sub
    Sub New(keyName As String, KeyValue As String, FormulaNo As Integer, FormulaAction As String, CompareString As String)
        Me.KeyName = keyName
        Me.KeyValue = KeyValue
        Me.FormulaNo = FormulaNo
        Me.FormulaAction = FormulaAction
        Me.CompareString = CompareString
    End Sub
End Class
