''' <summary>
''' Declares the interface that is a part of the validation of the sheet data.
''' </summary>
Public Interface IValidation
    Inherits IExcelObject

#Region "Methods"


    ''' <summary>
    ''' Adds data validation to the object.
    ''' </summary>
    Sub Add(ByVal type As XlDVType,
Optional ByVal alertstyle As AlertStyle = Global.Fenmetia.Insight.Interfaces.Excel.AlertStyle.xlValidAlertWarning,
Optional ByVal [operator] As XlFormatConditionOperator = XlFormatConditionOperator.xlEqual,
Optional formula1 As Object = Nothing,
Optional formula2 As Object = Nothing)

    ''' <summary>
    ''' Removes the data validation rule for the object.
    ''' </summary>
    Shadows Sub Delete()


#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets the associated AlertStyle value for this Validation object.
    ''' </summary>
    ReadOnly Property AlertStyle As Integer

    ''' <summary>
    ''' Gets the formula that is first in the Data Validity comparison.
    ''' </summary>
    ReadOnly Property Formula1 As String

    ''' <summary>
    ''' Gets the formula that is second in the Data Validity comparison.
    ''' </summary>
    ReadOnly Property Formula2 As String

    ''' <summary>
    ''' Gets or sets a value that indicates whether to display the drop-down arrow for the Range object. If True, the drop-down arrow is displayed.
    ''' </summary>
    Property InCellDropDown As Boolean

    ''' <summary>
    ''' Gets the type of the validation object.
    ''' </summary>
    ReadOnly Property Type As Integer

    ''' <summary>
    ''' Gets the parent object of the validation.
    ''' </summary>
    ReadOnly Property Parent As Object


#End Region

End Interface
