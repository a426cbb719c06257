''' <summary>
''' Done is 0, so an unset field reads as finished, not pending.
''' </summary>
Public Enum xlCalculationState
    ''' <summary>
    ''' Calculation is underway.
    ''' </summary>
    xlCalculating = 1
    ''' <summary>
    ''' Calculation is complete.
    ''' </summary>
    xlDone = 0
    ''' <summary>
    ''' Calculation is about to start.
    ''' </summary>
    xlPending = 2
End Enum
