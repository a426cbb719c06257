''' <summary>
''' The file format a workbook is saved in.
''' </summary>
Public Enum XlFileFormat
    xlCurrentPlatformText = -4158
    xlCSV = 6
    xlTextWindows = 20
    xlTextMSDOS = 21
    xlCSVWindows = 23
    xlCSVMSDOS = 24
    xlTextPrinter = 36
    xlUnicodeText = 42
    xlExcel9795 = 43
    xlXMLSpreadsheet = 46
    xlExcel12 = 50
    xlOpenXMLWorkbook = 51
    xlWorkbookDefault = 51
    xlOpenXMLWorkbookMacroEnabled = 52
    xlExcel8 = 56
End Enum
