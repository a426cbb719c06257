''' <summary>
''' Values do not rise with thickness. Hairline is 1, Thin 2, Thick 4, and Medium is the large
''' negative value.
''' </summary>
Public Enum xlBorderWeight
    ''' <summary>
    ''' Hairline border.
    ''' </summary>
    xlHairline = 1
    ''' <summary>
    ''' Medium border.
    ''' </summary>
    xlMedium = -4138
    ''' <summary>
    ''' Thick border.
    ''' </summary>
    xlThick = 4
    ''' <summary>
    ''' Thin border.
    ''' </summary>
    xlThin = 2
End Enum
