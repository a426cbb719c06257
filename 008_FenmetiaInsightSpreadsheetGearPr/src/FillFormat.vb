' Implements the fill-format interface on ExcelObject: fore color, solid fill, transparency and
' visibility. It keeps no fields and wraps no SpreadsheetGear object. Each getter, setter and
' method throws NotImplementedException, including Solid and the Application and Clone overrides,
' so no fill setting can be read or stored through this type.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class FillFormat
   Inherits ExcelObject
   Implements IFillFormat

   Public Property ForeColor As IColorFormat Implements IFillFormat.ForeColor
      Get
         Throw New NotImplementedException()
      End Get
      Set(value As IColorFormat)
         Throw New NotImplementedException()
      End Set
   End Property

   Public Sub Solid() Implements IFillFormat.Solid
      Throw New NotImplementedException()
   End Sub

   Public Property Transparency As Double Implements IFillFormat.Transparency
      Get
         Throw New NotImplementedException()
      End Get
      Set(value As Double)
         Throw New NotImplementedException()
      End Set
   End Property

   ''' <summary>
   ''' Visibility is the three-state msoTriState enum rather than a Boolean.
   ''' </summary>
   Public Property Visible As msoTriState Implements IFillFormat.Visible
      Get
         Throw New NotImplementedException()
      End Get
      Set(value As msoTriState)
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
