''' <summary>
''' Value is 2 and series axis is 3, not in listed order. An unset field, 0, matches no member.
''' </summary>
Public Enum xlAxisType
    ''' <summary>
    ''' Category axis.
    ''' </summary>
    xlCategory = 1
    ''' <summary>
    ''' Category axis in a 3-D chart.
    ''' </summary>
    xlSeriesAxis = 3
    ''' <summary>
    ''' Value axis.
    ''' </summary>
    xlValue = 2
End Enum
