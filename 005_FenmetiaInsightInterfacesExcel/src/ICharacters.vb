''' <summary>
''' Wraps a run of characters, exposing its text and its font.
''' </summary>
Public Interface ICharacters
    Inherits IExcelObject


    Property Font() As IFont


    Property Text() As String


End Interface
