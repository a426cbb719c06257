''' <summary>
''' The sort order. NotSet, 0, leaves the order out; xlManual is manual order of pivot items.
''' </summary>
Public Enum xlSortOrder
    NotSet = 0
    xlAscending = 1
    xlDescending = 2
    xlManual = -4135
End Enum
