' Implements the line-format interface over ExcelObject: fore color, weight and transparency. It
' holds no state and no wrapped library object. Every property accessor, together with the
' Application and Clone overrides, throws NotImplementedException, so no line setting can be read
' or stored through this type.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class LineFormat
   Inherits ExcelObject
   Implements ILineFormat

   Public Property ForeColor As IColorFormat Implements ILineFormat.ForeColor
      Get
         Throw New NotImplementedException()
      End Get
      Set(value As IColorFormat)
         Throw New NotImplementedException()
      End Set
   End Property

   Public Property Weight As Double Implements ILineFormat.Weight
      Get
         Throw New NotImplementedException()
      End Get
      Set(value As Double)
         Throw New NotImplementedException()
      End Set
   End Property

   ''' <summary>
   ''' Transparency is a Double, the same type as FillFormat.Transparency.
   ''' </summary>
   Public Property Transparency As Double Implements ILineFormat.Transparency
      Get
         Throw New NotImplementedException()
      End Get
      Set(value As Double)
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
