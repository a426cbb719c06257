''' <summary>
''' The kind of link of a workbook.
''' </summary>
Public Enum XlLink
    xlExcelLinks = 1
    xlOLELinks = 2
    xlPublishers = 5
    xlSubscribers = 6
End Enum
