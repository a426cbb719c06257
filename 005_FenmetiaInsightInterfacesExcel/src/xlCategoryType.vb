''' <summary>
''' Automatic uses a negative value that must stay as written. No member is 0, so an unset field
''' matches none.
''' </summary>
Public Enum xlCategoryType
    ''' <summary>
    ''' The axis type is chosen by Microsoft Excel.
    ''' </summary>
    xlAutomaticScale = -4105
    ''' <summary>
    ''' A text axis; the spacing between each group of values is equal.
    ''' </summary>
    xlCategoryScale = 2
    ''' <summary>
    ''' A time axis; the spacing between each consecutive value is equal.
    ''' </summary>
    xlTimeScale = 3
End Enum
