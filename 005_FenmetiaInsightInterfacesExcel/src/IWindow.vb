Imports Fenmetia.Insight.Interfaces.Enumerations

''' <summary>
''' Declares the <see cref="IWindow"/> interface.
''' </summary>
Public Interface IWindow
    Inherits IExcelObject

#Region "Methods"

    ''' <summary>
    ''' Activates an object.
    ''' </summary>
    Shadows Sub Activate()

    ''' <summary>
    ''' Opens a new window on the specified workbook.
    ''' </summary>
    Sub NewWindow()

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets or sets a value that determines whether formulas are displayed instead of their results.
    ''' </summary>
    Property DisplayFormulas As Boolean

    ''' <summary>
    ''' Gets or sets a value that determines whether gridlines are displayed in the window. Read/write Boolean.
    ''' </summary>
    Property DisplayGridlines As Boolean

    ''' <summary>
    ''' Gets or sets a value that determines whether the row and column headings are displayed in the window or on the printed
    ''' page.
    ''' </summary>
    Property DisplayHeadings As Boolean

    ''' <summary>
    ''' Gets or sets a value (in points) that specifies the height of the window on the screen.
    ''' </summary>
    Property Height As Double

    ''' <summary>
    ''' Gets or sets a value that specifies the distance (in points) between the left edge of the window (including the window
    ''' borders) and the left edge of the screen.
    ''' </summary>
    Property Left As Double

    ''' <summary>
    ''' Gets or sets the name of the Visual Basic subroutine that's run whenever the specified window is activated.
    ''' </summary>
    Property OnWindow As String

    ''' <summary>
    ''' Gets or sets the horizontal distance (in columns) scrolled to the right in the specified document window.
    ''' </summary>
    Property ScrollColumn As Long

    ''' <summary>
    ''' Gets or sets the vertical distance (in rows) that's scrolled down in the specified document window.
    ''' </summary>
    Property ScrollRow As Long

    ''' <summary>
    ''' Gets or sets the distance (in points) between the top edge of the window (including the window borders and the ribbon) and the top edge of the screen.
    ''' </summary>
    Property Top As Double

    ''' <summary>
    ''' Gets the collection of the selected sheets
    ''' </summary>
    ReadOnly Property SelectedSheets As IWorksheets

    ''' <summary>
    ''' Gets or sets whether the area of the worksheet that you can currently see is frozen
    ''' </summary>
    Property FreezePanes As Boolean

    ''' <summary>
    ''' Gets the range of cells visible in the specified window
    ''' </summary>
    ReadOnly Property VisibleRange As IRange

    ''' <summary>
    ''' Gets or sets the width of the window in points.
    ''' </summary>
    Property Width As Double

    ''' <summary>
    ''' Gets or sets the window state
    ''' </summary>
    Property WindowState As XlWindowState

    ''' <summary>
    ''' Gets the native handle of the window.
    ''' </summary>
    ReadOnly Property Handle As IntPtr


#End Region

End Interface
