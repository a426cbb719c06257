Imports Fenmetia.Insight.Interfaces.Excel
Imports sp = SpreadsheetGear

''' <summary>
''' Wraps an engine shape behind IShape. Every IShape member throws NotImplementedException; the
''' constructor only stores the engine shape it is given.
''' </summary>
Public Class Shape
    Inherits ExcelObject
    Implements IShape

    ''' <summary>
    ''' Assigned only in the constructor.
    ''' </summary>
    Private _shape As sp.Shapes.IShape

    ''' <summary>
    ''' Because HasChart also throws, a caller cannot check for a chart before reading this
    ''' property; both paths end in the same exception.
    ''' </summary>
    Public ReadOnly Property Chart As IChart Implements IShape.Chart
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' Neither Cut nor Delete reads _shape, so the wrapped engine shape is left as it was when
    ''' either call raises.
    ''' </summary>
    Public Sub Cut() Implements IShape.Cut
        Throw New NotImplementedException()
    End Sub

    Public Sub Delete() Implements IShape.Delete
        Throw New NotImplementedException()
    End Sub


    ''' <summary>
    ''' Fill, Glow and Line each promise a formatting interface, but their getters raise before
    ''' consulting _shape to build one.
    ''' </summary>
    Public ReadOnly Property Fill As IFillFormat Implements IShape.Fill
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' ID matches the interface as read-only, so there is no setter here to raise.
    ''' </summary>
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

    Public ReadOnly Property HasChart As msoTriState Implements IShape.HasChart
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' The setter raises before value is used, so an assignment such as Left = 10 does not change
    ''' the engine shape's position.
    ''' </summary>
    Public Property Left As Integer Implements IShape.Left
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Integer)
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property Line As ILineFormat Implements IShape.Line
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' The Name and OnAction setters raise before looking at the incoming text, so Nothing, an
    ''' empty string or any other value is handled the same way.
    ''' </summary>
    Public Property Name As String Implements IShape.Name
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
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
    ''' Select is bracketed because it is a Visual Basic keyword, and the brackets let it be
    ''' declared as a member name.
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
    ''' TextFrame2 is a separate interface member from TextFrame, so each needs its own
    ''' implementation.
    ''' </summary>
    Public ReadOnly Property TextFrame2 As ITextFrame2 Implements IShape.TextFrame2
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property Top As Integer Implements IShape.Top
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Integer)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' This getter raises before consulting _shape, so no engine shape kind is turned into an
    ''' msoShapeType value.
    ''' </summary>
    Public ReadOnly Property Type As msoShapeType Implements IShape.Type
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' ZOrderCmd is accepted to satisfy the interface signature and is never read.
    ''' </summary>
    Public Sub ZOrder(ZOrderCmd As MsoZOrderCmd) Implements IShape.ZOrder
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Height and Width are Integer, like Left and Top, so any size passed through this interface
    ''' is a whole number.
    ''' </summary>
    Public Property Height As Integer Implements IShape.Height
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Integer)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property Width As Integer Implements IShape.Width
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Integer)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property Visible As msoTriState Implements IShape.Visible
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As msoTriState)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' Public, unlike the Friend constructors of the other wrappers here, so code outside this
    ''' assembly can wrap an engine shape directly. The argument is stored as given, including
    ''' Nothing.
    ''' </summary>
    Public Sub New(shape As sp.Shapes.IShape)
        ' Only the constructor assigns _shape, and no other member of this class reads it.
        _shape = shape
    End Sub

End Class
