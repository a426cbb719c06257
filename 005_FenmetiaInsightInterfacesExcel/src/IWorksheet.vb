Imports System.Reflection
Imports System.Runtime.InteropServices


''' <summary>
''' Declares the worksheet class object.
''' </summary>
<DefaultMember("Cells")>
Public Interface IWorksheet

    Inherits IExcelObject

#Region "Methods"

    ''' <summary>
    ''' Clones this worksheet.
    ''' </summary>
    Function Clone() As IWorksheet

    ''' <summary>
    ''' Makes the top-most worksheet the active sheet.
    ''' </summary>
    Shadows Sub Activate()

    ''' <summary>
    ''' Recalculates all formulas in the specified worksheet.
    ''' </summary>
    Sub Calculate()


    ''' <summary>
    ''' Deletes the worksheet.
    ''' </summary>
    Shadows Sub Delete()

    ''' <summary>
    ''' Returns the result of an XLM expression or user-defined function that uses a string to represent the function or
    ''' expression.
    ''' </summary>
    ''' <param name="text">THe text to be evaluated.</param>
    ''' <returns>Result of the evaluation.</returns>
    Function Evaluate(ByVal text As String) As Object

    ''' <summary>
    ''' Copies the worksheet to another location in the workbook.
    ''' </summary>
    Overloads Sub Copy(Optional ByVal before As IWorksheet = Nothing, Optional ByVal after As IWorksheet = Nothing)


    ''' <summary>
    ''' Selects the worksheet.
    ''' </summary>
    Shadows Sub [Select](Optional ByVal Replace As Boolean = True)

    ''' <summary>
    ''' Turns off the Advanced Filter.
    ''' </summary>
    ''' <exception cref="InvalidOperationException">Does not take in to account of a ShowAll request
    ''' when the AutoFilter is enabled.</exception>
    Sub ShowAllData()

    ''' <summary>
    ''' Gets the Pivot Tables for this worksheet.
    ''' </summary>
    Function PivotTables() As IPivotTables

    ''' <summary>
    ''' Protects a worksheet to prevent changes.
    ''' </summary>
    Shadows Sub Protect(Optional ByVal Password As String = Nothing,
   Optional ByVal DrawingObjects As Boolean = False,
   Optional ByVal Contents As Boolean = True,
   Optional ByVal Scenarios As Boolean = True,
   Optional ByVal UserInterfaceOnly As Boolean = False,
   Optional ByVal AllowFormattingCells As Boolean = False,
   Optional ByVal AllowFormattingColumns As Boolean = False,
   Optional ByVal AllowFormattingRows As Boolean = False,
   Optional ByVal AllowInsertingColumns As Boolean = False,
   Optional ByVal AllowInsertingRows As Boolean = False,
   Optional ByVal AllowInsertingHyperlinks As Boolean = False,
   Optional ByVal AllowDeletingColumns As Boolean = False,
   Optional ByVal AllowDeletingRows As Boolean = False,
   Optional ByVal AllowSorting As Boolean = False,
   Optional ByVal AllowFiltering As Boolean = False,
   Optional ByVal AllowUsingPivotTables As Boolean = False)

    ''' <summary>
    ''' Pastes the specified data from the Clipboard to the worksheet.
    ''' </summary>
    ''' <param name="Destination">The destination of the paste.</param>
    ''' <param name="Link">The link to the source.</param>
    ''' <remarks>To paste from the Clipboard, you must have copied the data from the worksheet to the Clipboard by using the Copy or Cut command.</remarks>
    Sub Paste(Optional ByVal Destination As Object = Nothing, Optional ByVal Link As Boolean = False)

    ''' <summary>
    ''' Prints the worksheet with the print options you specify.
    ''' </summary>
    Sub PrintOut(Optional ByVal from As Object = Nothing, Optional ByVal [to] As Object = Nothing, Optional ByVal copies As Object = Nothing, Optional ByVal preview As Object = Nothing, Optional ByVal printToFile As Object = Nothing, Optional ByVal collate As Object = Nothing, Optional ByVal prToFileName As Object = Nothing, Optional ByVal ignorePrintAreas As Object = Nothing)

    ''' <summary>
    ''' Allows unprotection of the worksheet by a password
    ''' </summary>
    ''' <param name="Password">String: The password to use to unprotect the worksheet.</param>
    Sub Unprotect(Optional ByVal Password As String = Nothing)

    ''' <summary>
    ''' Gets a single embedded chart or a collection of all embedded charts on the worksheet.
    ''' </summary>
    ''' <param name="index">The name or number of the chart.</param>
    Function ChartObjects(Optional ByVal index As Object = Nothing) As IChartObjects

    ''' <summary>
    ''' Adds a handler for the deactivation of this worksheet.
    ''' </summary>
    Sub Hook_Deactivate(ByVal handler As EventHandler)


#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets the AutoFilter object of the worksheet.
    ''' </summary>
    ReadOnly Property AutoFilter As IAutoFilter

    ''' <summary>
    ''' Bool property is true if the user has turned the AutoFilter on.
    ''' </summary>
    Property AutoFilterMode As Boolean

    ''' <summary>
    ''' Gets the buttons on the worksheet.
    ''' </summary>
    ReadOnly Property Buttons As IButtons

    ''' <summary>
    ''' Gets the code name of the worksheet.
    ''' </summary>
    ReadOnly Property CodeName As String

    ''' <summary>
    ''' Gets a cell or the cells of the worksheet.
    ''' </summary>
    ''' <param name="rowIndex">Row reference.</param>
    ''' <param name="columnIndex">Column reference.</param>
    ReadOnly Property Cells(Optional ByVal rowIndex As Integer = 0, Optional ByVal columnIndex As Integer = 0) As IRange

    ''' <summary>
    ''' Gets a range that represents a column or the columns of the worksheet.
    ''' </summary>
    ReadOnly Property Columns(Optional ByVal index As Integer = 0) As IRange

    ''' <summary>
    ''' Gets or sets a value that indicates whether the worksheet is recalculated when necessary.
    ''' </summary>
    Property EnableCalculation As Boolean

    ''' <summary>
    ''' Gets a value indicating whether the worksheet is in filter mode.
    ''' </summary>
    ReadOnly Property FilterMode As Boolean

    ''' <summary>
    ''' Gets the hyperlinks of the worksheet.
    ''' </summary>
    ReadOnly Property Hyperlinks As IHyperlinks

    ''' <summary>
    ''' Gets the index number of the worksheet within the collection.
    ''' </summary>
    ReadOnly Property Index As Integer

    ''' <summary>
    ''' Gets or sets the name of the worksheet.
    ''' </summary>
    Property Name As String

    ''' <summary>
    ''' Gets the names that are specific to the worksheet.
    ''' </summary>
    ReadOnly Property Names As INames

    ''' <summary>
    ''' Gets the shapes on the worksheet.
    ''' </summary>
    ReadOnly Property Shapes As IShapes

    ''' <summary>
    ''' Gets or sets the standard height of all the rows in the worksheet, in points.
    ''' </summary>
    Property StandardHeight As Double

    ''' <summary>
    ''' Gets or sets the standard width of all the columns in the worksheet.
    ''' </summary>
    Property StandardWidth As Double

    ''' <summary>
    ''' Gets the OLE objects on the worksheet.
    ''' </summary>
    ReadOnly Property OLEObjects As IOLEObjects

    ''' <summary>
    ''' Gets the page setup of the worksheet.
    ''' </summary>
    ReadOnly Property PageSetup As IPageSetup

    ''' <summary>
    ''' Gets the workbook that contains the worksheet.
    ''' </summary>
    ReadOnly Property Parent As IWorkbook

    ''' <summary>
    ''' Gets a value that indicates whether the contents of the worksheet are protected.
    ''' </summary>
    ReadOnly Property ProtectContents As Boolean

    ''' <summary>
    ''' Gets the list objects on the worksheet.
    ''' </summary>
    ReadOnly Property ListObjects As IListObjects

    ''' <summary>
    ''' Gets the range between two cells.
    ''' </summary>
    ReadOnly Property Range(ByVal cell1 As IRange, ByVal cell2 As IRange) As IRange

    ''' <summary>
    ''' Gets the range by its reference.
    ''' </summary>
    ReadOnly Property Range(ByVal reference As String) As IRange

    ''' <summary>
    ''' Gets the cell at the given row and column.
    ''' </summary>
    ReadOnly Property Range(ByVal row As Integer, ByVal column As Integer) As IRange

    ''' <summary>
    ''' Gets the range between the given rows and columns.
    ''' </summary>
    ReadOnly Property Range(ByVal rowFirst As Integer, ByVal rowLast As Integer, ByVal columnFirst As Integer, ByVal columnLast As Integer) As IRange

    ''' <summary>
    ''' Gets a range that represents a row or the rows of the worksheet.
    ''' </summary>
    ReadOnly Property Rows(Optional ByVal index As Integer = 0) As IRange

    ''' <summary>
    ''' Gets the used range of the worksheet.
    ''' </summary>
    ReadOnly Property UsedRange As IRange

    ''' <summary>
    ''' Gets or sets the visibility of the worksheet.
    ''' </summary>
    Property Visible As xlSheetVisibility


#End Region

End Interface
