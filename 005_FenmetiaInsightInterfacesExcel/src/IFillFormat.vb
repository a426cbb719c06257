''' <summary>
''' Wraps a fill: its fore color, transparency and visibility, and Solid.
''' </summary>
Public Interface IFillFormat
    Inherits IExcelObject


    Property ForeColor() As IColorFormat


    Sub Solid()


    Property Transparency() As Double


    Property Visible() As msoTriState


End Interface
