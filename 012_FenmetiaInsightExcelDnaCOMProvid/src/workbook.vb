' Wraps a COM Excel workbook, passing most properties and methods straight to the late-bound COM
' object. Returned objects such as names, worksheets, connections and pivot caches come back as
' child wrappers through GetChildObject. SaveAs, ExportAsFixedFormat and SendMail pass their
' optional arguments through MissingHelper.Resolve before the COM call. Close disposes worksheet
' and names child wrappers before closing the COM workbook, so that order matters. AutoSaveOn
' reads False and ignores writes when the host lacks or rejects that property.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel
Imports ADODB

Public Class Workbook
    Inherits ExcelObject
    Implements IWorkbook

    Public Sub New(COMWorkbook As Object)
        ' A workbook created without a parent wrapper chains here with Nothing as its parent.
        Me.New(COMWorkbook, Nothing)
    End Sub

    Public Sub New(COMWorkbook As Object, parent As ExcelObject)
        MyBase.New(COMWorkbook, parent)
    End Sub

#Region "COM Object"

#Region "_Workbook"

    Public ReadOnly Property Name As String Implements IWorkbook.Name
        Get
            Return COMObject.Name
        End Get
    End Property

    Public ReadOnly Property Names As INames Implements IWorkbook.Names
        Get
            Return GetChildObject(Of Names)(COMObject.Names)
        End Get
    End Property

    Public ReadOnly Property Worksheets As IWorksheets Implements IWorkbook.Worksheets
        Get
            Return GetChildObject(Of Worksheets)(COMObject.Worksheets)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Name
    End Function

#End Region

#Region "IWorkbook"

    Public Property ShowPivotTableFieldList As Boolean Implements IWorkbook.ShowPivotTableFieldList
        Get
            Return COMObject.ShowPivotTableFieldList
        End Get
        Set
            COMObject.ShowPivotTableFieldList = Value
        End Set
    End Property

    Public Sub Activate() Implements IWorkbook.Activate
        COMObject.activate()
    End Sub

    Public Sub Close(Optional SaveChanges As Boolean = False, Optional FileName As String = Nothing, Optional RouteWorkbook As Object = Nothing) Implements IWorkbook.Close

        ' The start time is kept only to log how long the close took.
        Dim startTime = Now

        ' Child wrappers whose keys end in "Worksheet" or "Names" are disposed here while the COM
        ' workbook is still open; other child wrappers are not disposed by this method.
        For Each key In ChildObjects.Keys
            If key.EndsWith("Worksheet") OrElse key.EndsWith("Names") Then
                ChildObjects(key).Dispose()
            End If
        Next

        ' SaveChanges defaults to False, so a plain Close() does not save. FileName and
        ' RouteWorkbook are passed as given, without MissingHelper.Resolve, unlike the SaveAs
        ' arguments.
        COMObject.close(SaveChanges, FileName, RouteWorkbook)

        ' The elapsed time is formatted with "0", so it is rounded to whole seconds; for example,
        ' 2.6 seconds logs as 3. The message goes to the Verbose trace category.
        Trace.WriteLine($"Workbook closed after {Now.Subtract(startTime).TotalSeconds.ToString("0")} seconds", "Verbose")

    End Sub

    Public Function Clone() As IWorkbook Implements IWorkbook.Clone
        ' The result of MyBase.Clone is cast to Workbook, so the clone is typed as this class;
        ' CType throws if the base returns something else.
        Return CType(MyBase.Clone(), Workbook)
    End Function

    Public Sub Save() Implements IWorkbook.Save
        COMObject.save()
    End Sub

    Public Sub SaveAs(Optional Filename As String = Nothing, Optional FileFormat As xlFileFormat = xlFileFormat.xlOpenXMLWorkbook, Optional Password As String = Nothing, Optional WriteResPassword As Object = Nothing, Optional ReadOnlyRecommended As Object = Nothing, Optional CreateBackup As Object = Nothing, Optional AccessMode As xlSaveAsAccessMode = xlSaveAsAccessMode.xlNoChange, Optional ConflictResolution As Object = Nothing, Optional AddToMru As Object = Nothing, Optional TextCodepage As Object = Nothing, Optional TextVisualLayout As Object = Nothing, Optional Local As Object = Nothing) Implements IWorkbook.SaveAs
        ' Every optional argument except AccessMode goes through MissingHelper.Resolve; AccessMode
        ' defaults to xlNoChange and is passed as is. FileFormat defaults to xlOpenXMLWorkbook, so
        ' a call with only a file name saves in that format.
        COMObject.SaveAs(MissingHelper.Resolve(Filename), MissingHelper.Resolve(FileFormat), MissingHelper.Resolve(Password), MissingHelper.Resolve(WriteResPassword), MissingHelper.Resolve(ReadOnlyRecommended),
                         MissingHelper.Resolve(CreateBackup), AccessMode, MissingHelper.Resolve(ConflictResolution), MissingHelper.Resolve(AddToMru), MissingHelper.Resolve(TextCodepage), MissingHelper.Resolve(TextVisualLayout), MissingHelper.Resolve(Local))
    End Sub

    Public ReadOnly Property ActiveSlicer As ISlicer Implements IWorkbook.ActiveSlicer
        Get
            Dim childObj = COMObject.ActiveSlicer
            ' Nothing is checked first, so when there is no active slicer the property returns
            ' Nothing rather than a wrapper around an empty reference.
            If childObj Is Nothing Then Return Nothing Else Return GetChildObject(Of Slicer)(childObj)
        End Get
    End Property

    Public Property AutoSaveOn As Boolean Implements IWorkbook.AutoSaveOn
        Get
            ' Reading falls back to False when the late-bound member does not exist
            ' (MissingMemberException) or COM raises this one error code; any other COM error
            ' still propagates.
            Try
                Return COMObject.AutoSaveOn
            Catch ex As System.MissingMemberException
                Return False
            Catch ex As System.Runtime.InteropServices.COMException When ex.ErrorCode = &H800A03EC
                Return False
            End Try
        End Get
        Set
            ' Writes fail silently in the same two cases, so setting AutoSaveOn may have no
            ' effect; read it back to confirm.
            Try
                COMObject.AutoSaveOn = Value
            Catch ex As System.MissingMemberException
            Catch ex As System.Runtime.InteropServices.COMException When ex.ErrorCode = &H800A03EC
            End Try
        End Set
    End Property

    Public Property Colors(Optional index As Integer = -1) As Object Implements IWorkbook.Colors
        Set
            ' The index defaults to -1, and both the index and -1 go to MissingHelper.Resolve;
            ' setter and getter make the same call, so they address the same colour entry.
            COMObject.Colors(MissingHelper.Resolve(index, -1)) = Value
        End Set
        Get
            Return COMObject.Colors(MissingHelper.Resolve(index, -1))
        End Get
    End Property

    Public ReadOnly Property Connections As IConnections Implements IWorkbook.Connections
        Get
            Return GetChildObject(Of Connections)(COMObject.Connections)
        End Get
    End Property

    Public ReadOnly Property CustomViews As ICustomViews Implements IWorkbook.CustomViews
        Get
            Return GetChildObject(Of CustomViews)(COMObject.CustomViews)
        End Get
    End Property

    Public Sub ExportAsFixedFormat(Type As XlFixedFormatType, Filename As String, Optional Quality As XLQuality = Nothing, Optional IncludeDocProperties As Object = Nothing, Optional IgnorePrintAreas As Object = Nothing, Optional From As Object = Nothing, Optional [To] As Object = Nothing, Optional OpenAfterPublish As Object = Nothing) Implements IWorkbook.ExportAsFixedFormat
        ' Type and Quality are passed as given, while Filename and the remaining optional values
        ' go through MissingHelper.Resolve.
        COMObject.ExportAsFixedFormat(Type, MissingHelper.Resolve(Filename), Quality,
                                      MissingHelper.Resolve(IncludeDocProperties), MissingHelper.Resolve(IgnorePrintAreas),
                                      MissingHelper.Resolve(From), MissingHelper.Resolve([To]), MissingHelper.Resolve(OpenAfterPublish))
    End Sub

    Public Property DisplayDrawingObjects As XlDisplayDrawingObjects Implements IWorkbook.DisplayDrawingObjects
        Get
            Return COMObject.DisplayDrawingObjects
        End Get
        Set
            COMObject.DisplayDrawingObjects = Value
        End Set
    End Property

    Public ReadOnly Property FileFormat As xlFileFormat Implements IWorkbook.FileFormat
        Get
            Return COMObject.fileformat
        End Get
    End Property

    Public ReadOnly Property FullName As String Implements IWorkbook.FullName
        Get
            Return COMObject.FullName
        End Get
    End Property

    Public ReadOnly Property LinkSources As Array Implements IWorkbook.LinkSources
        Get
            ' Without a type, COM applies its own default link type; the overload below passes the
            ' given xlLink instead.
            Return COMObject.LinkSources
        End Get
    End Property

    Public ReadOnly Property LinkSources(Type As xlLink) As Array Implements IWorkbook.LinkSources
        Get
            Return COMObject.LinkSources(Type)
        End Get
    End Property

    Public ReadOnly Property MultiUserEditing As Boolean Implements IWorkbook.MultiUserEditing
        Get
            Return COMObject.MultiUserEditing
        End Get
    End Property

    Public ReadOnly Property Path As String Implements IWorkbook.Path
        Get
            Return COMObject.path
        End Get
    End Property

    Public ReadOnly Property PivotCaches As IPivotCaches Implements IWorkbook.PivotCaches
        Get
            Return GetChildObject(Of PivotCaches)(COMObject.PivotCaches)
        End Get
    End Property

    Public ReadOnly Property ProtectStructure As Boolean Implements IWorkbook.ProtectStructure
        Get
            Return COMObject.ProtectStructure
        End Get
    End Property

    Public ReadOnly Property ProtectWindows As Boolean Implements IWorkbook.ProtectWindows
        Get
            Return COMObject.ProtectWindows
        End Get
    End Property

    Public Property Saved As Boolean Implements IWorkbook.Saved
        Get
            Return COMObject.saved
        End Get
        Set
            COMObject.saved = Value
        End Set
    End Property

    Public Sub SendMail(Recipients As Object, Optional Subject As Object = Nothing, Optional ReturnReceipt As Boolean = False) Implements IWorkbook.SendMail
        ' Recipients and ReturnReceipt go straight to COM; only Subject passes through
        ' MissingHelper.Resolve.
        COMObject.SendMail(Recipients, MissingHelper.Resolve(Subject), ReturnReceipt)
    End Sub

    Public ReadOnly Property VBProject As IVBProject Implements IWorkbook.VBProject
        Get
            Return GetChildObject(Of VBProject)(COMObject.VBProject)
        End Get
    End Property

    ''' <summary>
    ''' Removes a handler added through the application's Hook_WorkbookDeactivate.
    ''' </summary>
    Public Sub Unhook_Deactivate(handler As IWorkbookEventHandler) Implements IWorkbook.Unhook_Deactivate
        ' Handlers live in one list on the application wrapper, not on this workbook, so removal
        ' works the same whichever workbook instance is used.
        Global.Fenmetia.Insight.ExcelDnaCOMProvider.Application.WorkbookDeactivateHandlers.Remove(handler)
    End Sub

    Public Sub RefreshAll() Implements IWorkbook.RefreshAll
        COMObject.RefreshAll()
    End Sub

    Public ReadOnly Property [ReadOnly] As Boolean Implements IWorkbook.[ReadOnly]
        Get
            Return COMObject.[ReadOnly]
        End Get
    End Property

    Public Property Final As Boolean Implements IWorkbook.Final
        Get
            Return COMObject.Final
        End Get
        Set
            COMObject.Final = Value
        End Set
    End Property

#End Region

#End Region

End Class
