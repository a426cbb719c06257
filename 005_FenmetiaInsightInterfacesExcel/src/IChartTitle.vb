''' <summary>
''' Wraps a chart title: its caption as Object, its text as String, and its font.
''' </summary>
Public Interface IChartTitle
    Inherits IExcelObject


    Property Caption() As Object


    ReadOnly Property Font() As IFont


    Property Text() As String


End Interface
