''' <summary>
''' Wraps chart error bars: their border and their end-cap style.
''' </summary>
Public Interface IErrorBars
    Inherits IExcelObject


    ReadOnly Property Border() As IBorder


    Property EndStyle() As xlEndStyleCap


End Interface
