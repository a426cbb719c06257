Imports System.Reflection

''' <summary>
''' Represents a Workbook. The base Excel class.
''' </summary>
<DefaultMember("Colors")>
Public Interface IWorkbook
    Inherits IExcelObject
#Region "Methods"

    ''' <summary>
    ''' Clones this object
    ''' </summary>
    Function Clone() As IWorkbook

    ''' <summary>
    ''' Activates the object.
    ''' </summary>
    Overloads Sub Activate()

    ''' <summary>
    ''' Publishes this workbook to a file.
    ''' </summary>
    ''' <param name="Type">Type</param>
    ''' <param name="Filename">Filename</param>
    ''' <param name="Quality">Quality</param>
    ''' <param name="IncludeDocProperties">IncludeDocProperties</param>
    ''' <param name="IgnorePrintAreas">IgnorePrintAreas</param>
    ''' <param name="From">From</param>
    ''' <param name="To">To</param>
    ''' <param name="OpenAfterPublish">OpenAfterPublish</param>
    Sub ExportAsFixedFormat(ByVal Type As XlFixedFormatType, ByVal Filename As String, Optional ByVal Quality As XLQuality = XLQuality.xlQualityStandard, Optional ByVal IncludeDocProperties As Object = Nothing, Optional ByVal IgnorePrintAreas As Object = Nothing, Optional ByVal From As Object = Nothing, Optional ByVal [To] As Object = Nothing, Optional ByVal OpenAfterPublish As Object = Nothing)

    ''' <summary>
    ''' Saves changes to the workbook.
    ''' </summary>
    Sub Save()

    ''' <summary>
    ''' Saves changes to the workbook in a different file.
    ''' </summary>
    ''' <param name="Filename">Filename</param>
    ''' <param name="FileFormat">FileFormat</param>
    ''' <param name="Password">Password</param>
    ''' <param name="WriteResPassword">WriteResPassword</param>
    ''' <param name="ReadOnlyRecommended">ReadOnlyRecommended</param>
    ''' <param name="CreateBackup">CreateBackup</param>
    ''' <param name="AccessMode">AccessMode</param>
    ''' <param name="ConflictResolution">ConflictResolution</param>
    ''' <param name="AddToMru">AddToMru</param>
    ''' <param name="TextCodepage">TextCodepage</param>
    ''' <param name="TextVisualLayout">TextVisualLayout</param>
    ''' <param name="Local">Local</param>
    Sub SaveAs(Optional ByVal Filename As String = Nothing, Optional ByVal FileFormat As XlFileFormat = XlFileFormat.xlOpenXMLWorkbook, Optional ByVal Password As String = Nothing, Optional ByVal WriteResPassword As Object = Nothing, Optional ByVal ReadOnlyRecommended As Object = Nothing, Optional ByVal CreateBackup As Object = Nothing, Optional ByVal AccessMode As XlSaveAsAccessMode = XlSaveAsAccessMode.xlNoChange, Optional ByVal ConflictResolution As Object = Nothing, Optional ByVal AddToMru As Object = Nothing, Optional ByVal TextCodepage As Object = Nothing, Optional ByVal TextVisualLayout As Object = Nothing, Optional ByVal Local As Object = Nothing)

    ''' <summary>
    ''' Sends the active workbook to recipients in an email message.
    ''' </summary>
    ''' <param name="Recipients">Recipients</param>
    ''' <param name="Subject">Subject</param>
    ''' <param name="ReturnReceipt">ReturnReceipt</param>
    Sub SendMail(ByVal Recipients As Object, Optional ByVal Subject As Object = Nothing, Optional ByVal ReturnReceipt As Boolean = False)

    ''' <summary>
    ''' Closes a <see cref="IWorkbook"/> object.
    ''' </summary>
    ''' <param name="SaveChanges">SaveChanges</param>
    ''' <param name="FileName">Filename</param>
    ''' <param name="RouteWorkbook">RouteWorkbook</param>
    Overloads Sub Close(Optional ByVal SaveChanges As Boolean = False, Optional ByVal FileName As String = Nothing, Optional ByVal RouteWorkbook As Object = Nothing)

    ''' <summary>
    ''' Refreshes all external data sources in the specified workbook, except OLE DB queries. 
    ''' Excel queries the sources and returns the most recent data. If it includes a macro to fill a
    ''' PivotTable, or has an OLE DB query to an external data source (such as an SQL server), the macro
    ''' or query is executed and returns its most current data.
    ''' </summary>
    Sub RefreshAll()

    ''' <summary>
    ''' Removes a handler for the deactivation of this workbook.
    ''' </summary>
    Sub Unhook_Deactivate(ByVal handler As IWorkbookEventHandler)

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets or sets a value that indicates whether AutoSave is enabled.
    ''' </summary>
    Property AutoSaveOn As Boolean

    ''' <summary>
    ''' Gets or sets colors in the palette for the workbook.
    ''' </summary>
    ''' <param name="index">The color number in the palette.</param>
    Property Colors(Optional ByVal index As Integer = -1) As Object

    ''' <summary>
    ''' Gets a <see cref="IConnections"/> object that represents all connections in a workbook.
    ''' </summary>
    ReadOnly Property Connections As IConnections

    ''' <summary>
    ''' Gets a <see cref="ICustomViews"/> object that represents all custom view settings for worksheets in this workbook.
    ''' </summary>
    ReadOnly Property CustomViews As ICustomViews

    ''' <summary>
    ''' Gets or sets a value that determines where and how worksheet objects are displayed in the workbook.
    ''' </summary>
    Property DisplayDrawingObjects As XlDisplayDrawingObjects

    ''' <summary>
    ''' Gets or sets a value that determines whether the workbook is marked as final. When a workbook is marked as final, the Mark as Final icon appears in the status bar.
    ''' </summary>
    Property Final As Boolean

    ''' <summary>
    ''' Gets a value that indicates whether the workbook is shared and multiuser editing is enabled.
    ''' </summary>
    ReadOnly Property MultiUserEditing As Boolean

    ''' <summary>
    ''' Gets a <see cref="INames"/> object that represents all defined names for the workbook.
    ''' </summary>
    ReadOnly Property Names As INames

    ''' <summary>
    ''' Gets the case-sensitive name of the workbook.
    ''' </summary>
    ReadOnly Property Name As String

    ''' <summary>
    ''' Gets the full path for the object without the trailing path separator (the file name is also included).
    ''' </summary>
    ReadOnly Property FullName As String

    ''' <summary>
    ''' Gets the format that was used when the workbook was last saved.
    ''' </summary>
    ReadOnly Property FileFormat As XlFileFormat

    ''' <summary>
    ''' Gets or sets a value that indicates whether this workbook has changed since it was last saved.
    ''' </summary>
    Property Saved As Boolean

    ''' <summary>
    ''' Gets a <see cref="IWorksheets"/> object that represents all the worksheets in the specified workbook.
    ''' </summary>
    ReadOnly Property Worksheets As IWorksheets

    ''' <summary>
    ''' Gets path or file path for the object, excluding the final path separator.
    ''' </summary>
    ReadOnly Property Path As String

    ''' <summary>
    ''' Gets a collection of PivotCache objects.
    ''' </summary>
    ReadOnly Property PivotCaches As IPivotCaches

    ''' <summary>
    ''' Gets the project in <see cref="IVBProject"/> that dictates all of the actual modules held within this workbook.
    ''' </summary>
    ReadOnly Property VBProject As IVBProject

    ''' <summary>
    ''' Gets whether the structure of the workbook is protected so user cannot add or delete sheets.
    ''' </summary>
    ReadOnly Property ProtectStructure As Boolean

    ''' <summary>
    ''' Gets whether the windows of the workbook are protected. Read only.
    ''' </summary>
    ReadOnly Property ProtectWindows As Boolean

    ''' <summary>
    ''' Gets whether the workbook was opened as read-only.
    ''' </summary>
    ReadOnly Property [ReadOnly] As Boolean

    ''' <summary>
    ''' Gets or sets whether the Insert PivotTable Fields List command is enabled for all cells in the workbook.
    ''' </summary>
    Property ShowPivotTableFieldList As Boolean
    ''' <summary>
    ''' Gets the selected slicer from the PivotTable report.
    ''' </summary>
    ReadOnly Property ActiveSlicer As ISlicer

    ''' <summary>
    ''' Returns an array containing the file names of all linked documents in the active workbook or returns Empty if no links exist.
    ''' </summary>
    ReadOnly Property LinkSources As Array

    ''' <summary>
    ''' Returns an array containing the file names of all linked documents of a given type in the active workbook or returns Empty if no links exist.
    ''' </summary>
    ReadOnly Property LinkSources(ByVal Type As XlLink) As Array

#End Region

End Interface
