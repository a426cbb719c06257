''' <summary>
''' True is -1, the same value Visual Basic gives CInt(True). False is 0.
''' </summary>
Public Enum msoTriState
    ''' <summary>
    ''' The specified value is True.
    ''' </summary>
    msoTrue = -1
    ''' <summary>
    ''' The specified value is False.
    ''' </summary>
    msoFalse = 0
End Enum
