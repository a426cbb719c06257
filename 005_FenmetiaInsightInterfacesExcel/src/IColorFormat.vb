' Wraps a color: RGB as a Long, brightness, tint and shade, and a theme color index.
Imports Microsoft.Office.Core

Public Interface IColorFormat
    Inherits IExcelObject


    Property Brightness() As Single


    Property RGB() As Long


    Property TintAndShade() As Single


    Property ObjectThemeColor() As MsoThemeColorIndex


End Interface
