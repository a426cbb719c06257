' Adapts the font of a SpreadsheetGear range to IFont. The Friend constructor stores the range,
' and Bold reads and writes range.Font.Bold directly, so no font state is cached here. A change
' made through one wrapper is seen by any other wrapper over the same cells. The other font
' properties, Application and Clone throw NotImplementedException.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Font
   Inherits ExcelObject
   Implements IFont

   Public Property Bold As Boolean Implements IFont.Bold
      Get
         Return _range.Font.Bold
      End Get
      Set(value As Boolean)
         ' The value is assigned to the range's font, not to one cell, so it applies to every cell
         ' the wrapped range covers.
         _range.Font.Bold = value
      End Set
   End Property

   Public Property Color As Integer Implements IFont.Color
      Get
         Throw New NotImplementedException()
      End Get
      Set(value As Integer)
         Throw New NotImplementedException()
      End Set
   End Property

   Public Property ColorIndex As Integer Implements IFont.ColorIndex
      Get
         Throw New NotImplementedException()
      End Get
      Set(value As Integer)
         Throw New NotImplementedException()
      End Set
   End Property

   Public Property Italic As Boolean Implements IFont.Italic
      Get
         Throw New NotImplementedException()
      End Get
      Set(value As Boolean)
         Throw New NotImplementedException()
      End Set
   End Property

   Public Property Name As String Implements IFont.Name
      Get
         Throw New NotImplementedException()
      End Get
      Set(value As String)
         Throw New NotImplementedException()
      End Set
   End Property

   Public Property Size As Integer Implements IFont.Size
      Get
         Throw New NotImplementedException()
      End Get
      Set(value As Integer)
         Throw New NotImplementedException()
      End Set
   End Property

   Public Property Underline As Boolean Implements IFont.Underline
      Get
         Throw New NotImplementedException()
      End Get
      Set(value As Boolean)
         Throw New NotImplementedException()
      End Set
   End Property

   ''' <summary>
   ''' Being Friend, only code in this assembly can create a Font. The range is stored without a
   ''' check, so passing Nothing fails only when Bold is first used.
   ''' </summary>
   Friend Sub New(ByVal range As SpreadsheetGear.IRange)
      _range = range
   End Sub

   Public Overrides ReadOnly Property Application As IApplication
      Get
         Throw New NotImplementedException()
      End Get
   End Property

   Public Overrides Function Clone() As Object
      Throw New NotImplementedException()
   End Function

   ' ----------------------------------------------------------------------------
   Private _range As SpreadsheetGear.IRange
End Class
