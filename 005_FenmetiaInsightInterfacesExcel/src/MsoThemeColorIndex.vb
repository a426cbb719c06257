''' <summary>
''' The theme colors.
''' </summary>
Public Enum MsoThemeColorIndex
    ''' <summary>
    ''' msoThemeColorMixed, -2, stands apart from the run 0 to 10; 0 means no theme color is used.
    ''' </summary>
    msoThemeColorMixed = -2
    msoNotThemeColor = 0
    msoThemeColorDark1 = 1
    msoThemeColorLight1 = 2
    msoThemeColorDark2 = 3
    msoThemeColorLight2 = 4
    msoThemeColorAccent1 = 5
    msoThemeColorAccent2 = 6
    msoThemeColorAccent3 = 7
    msoThemeColorAccent4 = 8
    msoThemeColorAccent5 = 9
    msoThemeColorAccent6 = 10
End Enum
