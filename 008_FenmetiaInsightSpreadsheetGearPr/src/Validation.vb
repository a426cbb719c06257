' Implements the cell data-validation interface over ExcelObject: Add, Delete, the formula and
' type readers, Parent and InCellDropDown. It keeps no fields and wraps no library validation
' object. Each member throws NotImplementedException, so reading or changing validation through
' this type always raises that exception.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Validation
   Inherits ExcelObject
   Implements IValidation

   ''' <summary>
   ''' The defaults are those of IValidation.Add. This body throws before reading any
   ''' argument, so the defaults have no effect here.
   ''' </summary>
   Public Sub Add(type As XlDVType, Optional alertstyle As AlertStyle = Global.Fenmetia.Insight.Interfaces.Excel.AlertStyle.xlValidAlertWarning, Optional [operator] As xlFormatConditionOperator = xlFormatConditionOperator.xlEqual, Optional formula1 As Object = Nothing, Optional formula2 As Object = Nothing) Implements IValidation.Add
      Throw New NotImplementedException()
   End Sub

   ''' <summary>
   ''' AlertStyle and Type are exposed as Integer, not as the AlertStyle and XlDVType enums that
   ''' Add takes.
   ''' </summary>
   Public ReadOnly Property AlertStyle As Integer Implements IValidation.AlertStyle
      Get
         Throw New NotImplementedException()
      End Get
   End Property

   Public Sub Delete() Implements IValidation.Delete
      Throw New NotImplementedException()
   End Sub

   ''' <summary>
   ''' Formula1 and Formula2 are read back as String, while Add takes them as Object, so the type a
   ''' caller passes in differs from the type it would read.
   ''' </summary>
   Public ReadOnly Property Formula1 As String Implements IValidation.Formula1
      Get
         Throw New NotImplementedException()
      End Get
   End Property

   Public ReadOnly Property Formula2 As String Implements IValidation.Formula2
      Get
         Throw New NotImplementedException()
      End Get
   End Property

   ''' <summary>
   ''' Parent is typed Object, as in Names, so a caller has to test its runtime type.
   ''' </summary>
   Public ReadOnly Property Parent As Object Implements IValidation.Parent
      Get
         Throw New NotImplementedException()
      End Get
   End Property

   Public ReadOnly Property Type As Integer Implements IValidation.Type
      Get
         Throw New NotImplementedException()
      End Get
   End Property

   ''' <summary>
   ''' InCellDropDown is the one property of this class that has a setter.
   ''' </summary>
   Public Property InCellDropDown As Boolean Implements IValidation.InCellDropDown
      Get
         Throw New NotImplementedException()
      End Get
      Set(value As Boolean)
         Throw New NotImplementedException()
      End Set
   End Property

   Public Overrides ReadOnly Property Application As IApplication
      Get
         Throw New NotImplementedException()
      End Get
   End Property

   Public Overrides Function Clone() As Object
      Throw New NotImplementedException()
   End Function
End Class
