''' <summary>
''' Wraps a glow effect: its color, and its radius and transparency as Singles.
''' </summary>
Public Interface IGlowFormat
    Inherits IExcelObject


    ReadOnly Property Color() As IColorFormat


    Property Radius() As Single


    Property Transparency() As Single


End Interface
