''' <summary>
''' Represents a worksheet table built from data returned from an external data source, such as a database or Web data source.
''' </summary>
Public Interface IQueryTable
    Inherits IExcelObject

#Region "Methods"

    ''' <summary>
    ''' Refreshes external data in the query table and return status.
    ''' </summary>
    Function Refresh(Optional BackgroundQuery As Boolean = Nothing) As Boolean

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets or sets a value that determines whether to automatically adjust the column widths to fit the 
    ''' data every time the QueryTable object is updated.
    ''' </summary>
    Property AdjustColumnWidth As Boolean

    ''' <summary>
    ''' Gets or sets a value that determines whether the query returns control to Visual Basic immediately upon execution, 
    ''' or completes the query process before returning control.
    ''' </summary>
    Property BackgroundQuery As Boolean

    ''' <summary>
    ''' Gets or sets the command string that determines how the query is executed, based on the value of the CommandType property.
    ''' </summary>
    Property CommandText As String

    ''' <summary>
    ''' Gets or sets a value that determines how the command string is interpreted.
    ''' </summary>
    Property CommandType As xlCmdType

    ''' <summary>
    ''' Gets or sets a Boolean value that determines whether to fill formulas to the right of the table query when more columns are returned during a refresh operation.
    ''' </summary>
    Property FillAdjacentFormulas As Boolean

    ''' <summary>
    ''' Gets or sets a Boolean value that determines whether to preserve column sorting, filtering, and layout when the table query is refreshed or when the report is changed.
    ''' </summary>
    Property PreserveColumnInfo As Boolean

    ''' <summary>
    ''' Gets or sets a Boolean value that determines whether any formatting applied to the table query is retained when it is refreshed.
    ''' </summary>
    Property PreserveFormatting As Boolean

    ''' <summary>
    ''' Gets or sets a Boolean value that determines whether to automatically refresh the table query when the file is opened.
    ''' </summary>
    Property RefreshOnFileOpen As Boolean

    ''' <summary>
    ''' Gets or sets the interval at which to automatically refresh the external data for a table query, in minutes.
    ''' </summary>
    Property RefreshPeriod As Integer

    ''' <summary>
    ''' Gets or sets a value that determines how new rows and columns are added to the table query.
    ''' </summary>
    Property RefreshStyle As xlCellInsertionMode

    ''' <summary>
    ''' Gets or sets a Boolean value that determines whether to insert sequential row numbers in the 
    ''' first column of the query table during a refresh operation.
    ''' </summary>
    Property RowNumbers As Boolean

    ''' <summary>
    ''' Gets or sets a value that determines whether data for the table query is saved with the workbook.
    ''' </summary>
    Property SaveData As Boolean


#End Region

End Interface
