''' <summary>
''' Wraps the data validation of a cell range. Add and Delete set up and clear the rule, and the
''' properties read it back, mostly as plain values from COM.
''' </summary>
Public Class Validation
    Inherits ExcelObject
    Implements Interfaces.Excel.IValidation

    Public Sub New(COMValidation As Object, parent As ExcelObject)
        MyBase.New(COMValidation, parent)
    End Sub

    Public Sub Add(type As Interfaces.Excel.XlDVType, Optional alertstyle As Interfaces.Excel.AlertStyle = Interfaces.Excel.AlertStyle.xlValidAlertWarning, Optional [operator] As Interfaces.Excel.xlFormatConditionOperator = Interfaces.Excel.xlFormatConditionOperator.xlEqual, Optional formula1 As Object = Nothing, Optional formula2 As Object = Nothing) Implements Interfaces.Excel.IValidation.Add
        ' Arguments go to COM in Excel's order: type, alert style, operator, formula1, formula2.
        ' Omitted formulas arrive as Nothing and go through MissingHelper.Resolve, while the alert
        ' style and operator default to warning and equal. Excel raises an error when Add meets a
        ' range that already has validation, so an existing rule must be cleared with Delete
        ' first.
        COMObject.Add(type, alertstyle, [operator], MissingHelper.Resolve(formula1), MissingHelper.Resolve(formula2))
    End Sub

    Public ReadOnly Property AlertStyle As Integer Implements Interfaces.Excel.IValidation.AlertStyle
        Get
            ' Returned as Integer rather than as the AlertStyle enum that Add accepts.
            Return COMObject.alertStyle
        End Get
    End Property

    Public Sub Delete() Implements Interfaces.Excel.IValidation.Delete
        COMObject.Delete()
    End Sub

    Public ReadOnly Property Formula1 As String Implements Interfaces.Excel.IValidation.Formula1
        Get
            Return COMObject.Formula1
        End Get
    End Property

    Public ReadOnly Property Formula2 As String Implements Interfaces.Excel.IValidation.Formula2
        Get
            Return COMObject.Formula2
        End Get
    End Property

    Public ReadOnly Property Parent As Object Implements Interfaces.Excel.IValidation.Parent
        Get
            ' Unlike the wrapped children elsewhere, Parent hands back the raw COM object.
            Return COMObject.Parent
        End Get
    End Property

    Public ReadOnly Property Type As Integer Implements Interfaces.Excel.IValidation.Type
        Get
            Return COMObject.type
        End Get
    End Property

    Public Property InCellDropDown As Boolean Implements Interfaces.Excel.IValidation.InCellDropDown
        Get
            Return COMObject.InCellDropDown
        End Get
        Set(value As Boolean)
            COMObject.InCellDropDown = value
        End Set
    End Property

End Class
