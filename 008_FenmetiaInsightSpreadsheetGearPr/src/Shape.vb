' Wraps a single SpreadsheetGear drawing shape behind IShape. The constructor stores the library
' shape in a private field. Every property, method and override throws NotImplementedException,
' including the accessors that return format objects: Fill, Line, Glow, TextFrame and TextFrame2.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class Shape
   Inherits ExcelObject
   Implements IShape

   ''' <summary>
   ''' Unlike Font and the collection wrappers, whose constructors are Friend, this constructor is
   ''' Public, so code outside the assembly can wrap a library shape directly. Nothing is accepted
   ''' without a check.
   ''' </summary>
   Public Sub New(ByVal shape As SpreadsheetGear.Shapes.IShape)
      _shape = shape
   End Sub

   Public ReadOnly Property Chart As IChart Implements IShape.Chart
      Get
         Throw New System.NotImplementedException()
      End Get
   End Property

   ''' <summary>
   ''' Cut and Delete are separate IShape members. Both throw immediately and leave the wrapped
   ''' shape untouched.
   ''' </summary>
   Public Sub Cut() Implements IShape.Cut
      Throw New System.NotImplementedException()
   End Sub

   Public Sub Delete() Implements IShape.Delete
      Throw New System.NotImplementedException()
   End Sub

   Public ReadOnly Property Fill As IFillFormat Implements IShape.Fill
      Get
         Throw New NotImplementedException()
      End Get
   End Property

   Public ReadOnly Property ID As Integer Implements IShape.ID
      Get
         Throw New NotImplementedException()
      End Get
   End Property

   Public ReadOnly Property Glow As IGlowFormat Implements IShape.Glow
      Get
         Throw New NotImplementedException()
      End Get
   End Property

   ''' <summary>
   ''' HasChart is a tri-state enum rather than a Boolean, as Visible is below.
   ''' </summary>
   Public ReadOnly Property HasChart As msoTriState Implements IShape.HasChart
      Get
         Throw New NotImplementedException()
      End Get
   End Property

   ''' <summary>
   ''' Left, Top, Height and Width are Integer here, while Point uses Double for its position, so
   ''' values moved between the two types need a conversion.
   ''' </summary>
   Public Property Left As Integer Implements IShape.Left
      Get
         Throw New System.NotImplementedException()
      End Get
      Set(ByVal value As Integer)
         Throw New System.NotImplementedException
      End Set
   End Property

   Public ReadOnly Property Line As ILineFormat Implements IShape.Line
      Get
         Throw New NotImplementedException()
      End Get
   End Property

   Public Property Name As String Implements IShape.Name
      Get
         Throw New NotImplementedException
      End Get
      Set(ByVal value As String)
         Throw New NotImplementedException
      End Set
   End Property

   Public Property OnAction As String Implements IShape.OnAction
      Get
         Throw New NotImplementedException()
      End Get
      Set(value As String)
         Throw New NotImplementedException()
      End Set
   End Property

   ''' <summary>
   ''' The brackets are needed because Select is a VB keyword.
   ''' </summary>
   Public Sub [Select]() Implements IShape.Select
      Throw New NotImplementedException()
   End Sub

   Public ReadOnly Property TextFrame As ITextFrame Implements IShape.TextFrame
      Get
         Throw New NotImplementedException()
      End Get
   End Property

   ''' <summary>
   ''' TextFrame and TextFrame2 are distinct interface members with different return types.
   ''' </summary>
   Public ReadOnly Property TextFrame2 As ITextFrame2 Implements IShape.TextFrame2
      Get
         Throw New NotImplementedException()
      End Get
   End Property

   Public Property Top As Integer Implements IShape.Top
      Get
         Throw New System.NotImplementedException()
      End Get
      Set(ByVal value As Integer)
         Throw New System.NotImplementedException
      End Set
   End Property

   ''' <summary>
   ''' Type and ID are read-only, while the position and size properties are read-write.
   ''' </summary>
   Public ReadOnly Property Type As msoShapeType Implements IShape.Type
      Get
         Throw New NotImplementedException
      End Get
   End Property

   Public Property Height As Integer Implements IShape.Height
      Get
         Throw New NotImplementedException
      End Get
      Set(ByVal value As Integer)
         Throw New NotImplementedException
      End Set
   End Property

   Public Property Width As Integer Implements IShape.Width
      Get
         Throw New NotImplementedException
      End Get
      Set(ByVal value As Integer)
         Throw New NotImplementedException
      End Set
   End Property

   Public Property Visible As msoTriState Implements IShape.Visible
      Get
         Throw New System.NotImplementedException()
      End Get
      Set(ByVal value As msoTriState)
         Throw New System.NotImplementedException
      End Set
   End Property

   ''' <summary>
   ''' The z-order command arrives as an MsoZOrderCmd value, but the body throws before reading it.
   ''' </summary>
   Public Sub ZOrder(ByVal ZOrderCmd As MsoZOrderCmd) Implements IShape.ZOrder
      Throw New System.NotImplementedException()
   End Sub

   Public Overrides ReadOnly Property Application As IApplication
      Get
         Throw New System.NotImplementedException()
      End Get
   End Property

   Public Overrides Function Clone() As Object
      Throw New NotImplementedException()
   End Function

   ' ----------------------------------------------------------------------------------------
   Private _shape As SpreadsheetGear.Shapes.IShape
End Class
