''' <summary>
''' Provides declaration of a connection to an external data source from a workbook.
''' </summary>
Public Interface IWorkbookConnection
    Inherits IExcelObject

#Region "Methods"

    ''' <summary>
    ''' Deletes a Connection object.
    ''' </summary>
    Sub Delete()

    ''' <summary>
    ''' Refreshes the data in the workbook from the external data source.
    ''' </summary>
    Sub Refresh()
#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets or sets the name of the connection.
    ''' </summary>
    Property Name As String

#End Region

End Interface
