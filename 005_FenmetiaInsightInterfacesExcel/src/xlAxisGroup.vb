''' <summary>
''' Primary is 1 and secondary is 2. An unset field, 0, matches neither.
''' </summary>
Public Enum xlAxisGroup
    ''' <summary>
    ''' Primary axis group.
    ''' </summary>
    xlPrimary = 1
    ''' <summary>
    ''' Secondary axis group.
    ''' </summary>
    xlSecondary = 2
End Enum
