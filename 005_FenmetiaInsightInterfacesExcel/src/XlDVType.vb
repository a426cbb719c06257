''' <summary>
''' Defines values that specify the type of data validation constraint in a range of cells.
''' </summary>
Public Enum XlDVType
    ''' <summary>
    ''' The constraint comes from a custom rule rather than a range. Values 0 to 7 are each used
    ''' once.
    ''' </summary>
    xlValidateCustom = 7
    ''' <summary>
    ''' Value must be on or between two dates
    ''' </summary>
    xlValidateDate = 4
    ''' <summary>
    ''' Value must be on or selected from a specified list
    ''' </summary>
    xlValidateList = 3
    ''' <summary>
    ''' Value must be a number within a certain range
    ''' </summary>
    xlValidateDecimal = 2
    ''' <summary>
    ''' Specifies any value
    ''' </summary>
    xlValidateInputOnly = 0
    ''' <summary>
    ''' The length of the entered text must fall within a range.
    ''' </summary>
    xlValidateTextLength = 6
    ''' <summary>
    ''' Value must be on or between two times
    ''' </summary>
    xlValidateTime = 5
    ''' <summary>
    ''' Value must be a whole number within a certain range.
    ''' </summary>
    xlValidateWholeNumber = 1
End Enum
