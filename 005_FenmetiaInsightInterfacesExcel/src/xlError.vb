''' <summary>
''' The error values of a cell, with the codes Excel gives CVErr.
''' </summary>
Public Enum xlError
    xlErrDiv0 = 2007
    xlErrNA = 2042
    xlErrName = 2029
    xlErrNull = 2000
    xlErrNum = 2036
    xlErrRef = 2023
    xlErrValue = 2015
End Enum
