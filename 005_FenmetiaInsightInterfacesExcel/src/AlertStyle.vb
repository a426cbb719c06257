''' <summary>
''' The style of a data validation alert, with Excel's XlDVAlertStyle values.
''' </summary>
Public Enum AlertStyle
    xlValidAlertStop = 1
    xlValidAlertWarning = 2
    xlValidAlertInformation = 3
End Enum
