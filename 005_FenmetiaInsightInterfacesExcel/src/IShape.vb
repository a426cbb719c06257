Imports Fenmetia.Insight.Interfaces.Excel.Text
''' <summary>
''' Interface which represents the Shape class.
''' </summary>
Public Interface IShape
    Inherits IExcelObject

#Region "Methods"


    ''' <summary>
    ''' Cuts the shape to the clipboard.
    ''' </summary>
    Sub Cut()

    ''' <summary>
    ''' Deletes the shape
    ''' </summary>
    Sub Delete()

    ''' <summary>
    ''' Selects the specified shape.
    ''' </summary>
    Sub [Select]()

    ''' <summary>
    ''' Moves the specified shape to the front of the z order or to the back of the z order..
    ''' </summary>
    ''' <param name="ZOrderCmd">Specifies where to move the shape relative to the other shapes.</param>
    Sub ZOrder(ZOrderCmd As MsoZOrderCmd)

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets the Chart object.
    ''' </summary>
    ReadOnly Property Chart As IChart

    ''' <summary>
    ''' Gets the fill formatting of the shape.
    ''' </summary>
    ReadOnly Property Fill As IFillFormat

    ''' <summary>
    ''' Gets the glow format of the shape
    ''' </summary>
    ReadOnly Property Glow As IGlowFormat

    ''' <summary>
    ''' Gets whether shape contains a chart.
    ''' </summary>
    ReadOnly Property HasChart As MsoTriState

    ''' <summary>
    ''' Gets or sets the top.
    ''' </summary>
    Property Top As Integer


    ''' <summary>
    ''' Gets or sets a the height of the shape.
    ''' </summary>
    Property Height As Integer

    ''' <summary>
    ''' Gets Shape ID.
    ''' </summary>
    ReadOnly Property ID As Integer

    ''' <summary>
    ''' Gets or sets the left value.
    ''' </summary>
    Property Left As Integer

    ''' <summary>
    ''' Gets the LineFormat object to define the format of lines or arrows.
    ''' </summary>
    ReadOnly Property Line As ILineFormat

    ''' <summary>
    ''' Gets or sets the name value.
    ''' </summary>
    Property Name As String

    ''' <summary>
    ''' Gets or sets a macro that runs when the object is clicked.
    ''' </summary>
    Property OnAction As String


    ''' <summary>
    ''' Gets the frame and text attached to the line.
    ''' </summary>
    ReadOnly Property TextFrame As ITextFrame

    ''' <summary>
    ''' Gets the frame and text attached to the line.
    ''' </summary>
    ReadOnly Property TextFrame2 As ITextFrame2

    ''' <summary>
    ''' Gets a value defining the Shape Type.
    ''' </summary>
    ReadOnly Property Type As MsoShapeType


    ''' <summary>
    ''' Gets or sets visibility of the object.
    ''' </summary>
    Property Visible As MsoTriState


    ''' <summary>
    ''' Gets or sets the current width of the shape.
    ''' </summary>
    Property Width As Integer
#End Region
End Interface
