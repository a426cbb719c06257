Imports System.Runtime.InteropServices
Imports System.Collections.ObjectModel

''' <summary>
''' Collection object that represents all worksheets in a specified workbook.
''' </summary>
Public Interface IWorksheets
    Inherits IExcelObject
    Inherits IEnumerable(Of IWorksheet)

    ''' <summary>
    ''' Creates a new worksheet, chart, or macro sheet. The new sheet becomes the active sheet.
    ''' </summary>
    ''' <returns>The newly created worksheet.</returns>
    Function Add(Optional before As IWorksheet = Nothing, Optional after As IWorksheet = Nothing, Optional count As Integer = -1) As IWorksheet

    ''' <summary>
    ''' Copies the specified Sheets to another location in the workbook.
    ''' </summary>
    Overloads Sub Copy(Optional ByVal before As IWorksheet = Nothing, Optional ByVal after As IWorksheet = Nothing)

    ''' <summary>
    ''' Gets a count of the worksheet objects.
    ''' </summary>
    ReadOnly Property Count As Integer

    ''' <summary>
    ''' Gets a worksheet by its index.
    ''' </summary>
    Default ReadOnly Property Item(index As Integer) As IWorksheet

    ''' <summary>
    ''' Gets a worksheet by its name.
    ''' </summary>
    Default ReadOnly Property Item(name As String) As IWorksheet

    ''' <summary>
    ''' Gets a collection of sheets.
    ''' </summary>
    ''' <param name="names">The names of the sheets to retrieve.</param>
    Default ReadOnly Property Item(names As String()) As IWorksheets

    ''' <summary>
    ''' Prints the specified Sheets with the print options you specify. If no sheet is specified, the active sheet is printed.
    ''' </summary>
    Overloads Sub PrintOut(Optional ByVal from As Object = Nothing, Optional ByVal [to] As Object = Nothing, Optional ByVal copies As Object = Nothing, Optional ByVal preview As Object = Nothing, Optional ByVal printToFile As Object = Nothing, Optional ByVal collate As Object = Nothing, Optional ByVal prToFileName As Object = Nothing, Optional ByVal ignorePrintAreas As Object = Nothing)

    ''' <summary>
    ''' Selects all the worksheets in a workbook.
    ''' </summary>
    Shadows Sub [Select](Optional ByVal Replace As Boolean = True)

    ''' <summary>
    ''' Clones this collection.
    ''' </summary>
    Function Clone() As IWorksheets
End Interface
