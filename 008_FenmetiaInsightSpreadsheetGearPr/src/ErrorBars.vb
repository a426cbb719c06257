' Implements the error-bar interface on top of ExcelObject, with a border and an end-cap style. It
' holds no state and no wrapped library object. Every member, including the Application and Clone
' overrides, throws NotImplementedException.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class ErrorBars
   Inherits ExcelObject
   Implements IErrorBars

   Public Overrides ReadOnly Property Application As IApplication
      Get
         Throw New System.NotImplementedException()
      End Get
   End Property

   Public Overrides Function Clone() As Object
      Throw New System.NotImplementedException()
   End Function

   Public ReadOnly Property Border As IBorder Implements IErrorBars.Border
      Get
         Throw New NotImplementedException()
      End Get
   End Property

   Public Property EndStyle As xlEndStyleCap Implements IErrorBars.EndStyle
      Get
         Throw New NotImplementedException()
      End Get
      Set(value As xlEndStyleCap)
         Throw New NotImplementedException()
      End Set
   End Property
End Class
