''' <summary>
''' International settings the application reports.
''' </summary>
Public Enum XlApplicationInternational
    xlListSeparator = 5
    xlColumnSeparator = 14
    xlRowSeparator = 15
End Enum
