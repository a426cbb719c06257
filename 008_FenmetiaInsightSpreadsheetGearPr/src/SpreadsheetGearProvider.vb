' Wraps SpreadsheetGear engine objects behind the Fenmetia Insight Excel interfaces, so callers
' work against an Excel-shaped API. Each wrapper keeps read-only references to engine objects, and
' most properties build a fresh wrapper on every read, for example a new Range, Names or
' Worksheets. Name keeps the workbook or worksheet that owns it and uses that object's type to
' pick the parent wrapper and the workbook set for its Application. Workbook builds one
' Application from its engine workbook set and routes activation through it. Areas presents an
' engine area collection as an indexed, enumerable list of Range wrappers.
Imports SpreadsheetGear

Partial Public Class Name
    Inherits ExcelObject
    Implements Interfaces.Excel.IName

    ''' <summary>
    ''' The engine name every working member forwards to, so two wrappers over the same engine name
    ''' read and change the same state.
    ''' </summary>
    Private ReadOnly _name As SpreadsheetGear.IName
    ''' <summary>The engine workbook or worksheet the name belongs to.</summary>
    Private ReadOnly _parent As Object

    Public Property Index As Integer Implements Interfaces.Excel.IName.Index
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal Index As Integer)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' Both Clone members return a new wrapper over the same engine name and parent, so the clone
    ''' and the original act on one underlying name.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Return IName_Clone()
    End Function

    Private Function IName_Clone() As Interfaces.Excel.IName Implements Interfaces.Excel.IName.Clone
        Return New Name(_name, _parent)
    End Function

    ''' <summary>
    ''' Removal happens in the engine; this wrapper keeps its reference to the engine name
    ''' afterwards.
    ''' </summary>
    Public Sub Delete() Implements Interfaces.Excel.IName.Delete
        _name.Delete()
    End Sub

    Public ReadOnly Property Name As String Implements Interfaces.Excel.IName.Name
        Get
            Return _name.Name
        End Get
    End Property

    Public ReadOnly Property Parent As Object Implements Interfaces.Excel.IName.Parent
        Get
            ' A new Workbook or Worksheet wrapper is built on each read. The constructor check
            ' ensures that a parent which is not a workbook is a worksheet, so the DirectCast in
            ' the Else branch holds.
            If Me.ParentIsWorkbook Then
                Return New Workbook(DirectCast(_parent, SpreadsheetGear.IWorkbook))
            Else
                Return New Worksheet(DirectCast(_parent, SpreadsheetGear.IWorksheet))
            End If
        End Get
    End Property

    Public Property RefersTo As String Implements Interfaces.Excel.IName.RefersTo
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property RefersToLocal As String Implements Interfaces.Excel.IName.RefersToLocal
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property RefersToRange As Interfaces.Excel.IRange Implements Interfaces.Excel.IName.RefersToRange
        Get
            ' The engine's referred range is wrapped in a new Range on each read.
            Return New Range(_name.RefersToRange)
        End Get
    End Property

    ''' <summary>
    ''' Value maps onto the engine's RefersTo text, so reading returns the name's definition and
    ''' writing replaces what the name points to.
    ''' </summary>
    Public Property Value As String Implements Interfaces.Excel.IName.Value
        Get
            Return _name.RefersTo
        End Get
        Set(ByVal value As String)
            _name.RefersTo = value
        End Set
    End Property

    Public ReadOnly Property Visible As Boolean Implements Interfaces.Excel.IName.Visible
        Get
            Throw New NotImplementedException
        End Get
    End Property

    ''' <summary>
    ''' Both fields are stored before the check because the type tests read _parent. A parent that
    ''' is neither type, including Nothing (TypeOf on Nothing gives False), raises ArgumentException
    ''' naming "parent". The name argument itself is not checked.
    ''' </summary>
    Friend Sub New(ByVal name As SpreadsheetGear.IName, ByVal parent As Object)
        _name = name
        _parent = parent
        ' Validate that we're handed a workbook or a worksheet... 
        If Not (Me.ParentIsWorkbook OrElse Me.ParentIsWorksheet) Then
            Throw New ArgumentException("Parent must be a worksheet or a workbook", "parent")
        End If

    End Sub
    ''' <summary>
    ''' True for any object implementing the engine workbook interface and False for Nothing;
    ''' ParentIsWorksheet below works the same way for worksheets.
    ''' </summary>
    Private Function ParentIsWorkbook() As Boolean
        Return TypeOf Me._parent Is SpreadsheetGear.IWorkbook
    End Function
    Private Function ParentIsWorksheet() As Boolean
        Return TypeOf Me._parent Is SpreadsheetGear.IWorksheet
    End Function

    ''' <summary>
    ''' A new Application is built on each read from the parent's workbook set. The two branches
    ''' differ only in the cast needed to reach WorkbookSet. Because of the constructor check and
    ''' the read-only _parent, the last branch is not reached.
    ''' </summary>
    Public Overrides ReadOnly Property Application As Interfaces.Excel.IApplication
        Get
            If ParentIsWorkbook() Then
                Return New Application(DirectCast(_parent, SpreadsheetGear.IWorkbook).WorkbookSet)
            ElseIf ParentIsWorksheet() Then
                Return New Application(DirectCast(_parent, SpreadsheetGear.IWorksheet).WorkbookSet)
            Else
                Throw New NotImplementedException
            End If
        End Get
    End Property

End Class

Partial Public Class Workbook
    Inherits ExcelObject
    Implements Fenmetia.Insight.Interfaces.Excel.IWorkbook

    ''' <summary>
    ''' The engine workbook that all working members forward to.
    ''' </summary>
    Private ReadOnly _workbook As SpreadsheetGear.IWorkbook
    ''' <summary>
    ''' Built once per wrapper from the engine workbook set, so repeated Application reads on one
    ''' Workbook return the same instance, unlike Name and Areas, which build a new one each time.
    ''' </summary>
    Private ReadOnly _application As Application

    Public Property DisplayDrawingObjects As Interfaces.Excel.xlDisplayDrawingObjects Implements Interfaces.Excel.IWorkbook.DisplayDrawingObjects
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As Interfaces.Excel.xlDisplayDrawingObjects)
            Throw New NotImplementedException
        End Set
    End Property

    Public ReadOnly Property ActiveSlicer As Interfaces.Excel.ISlicer Implements Interfaces.Excel.IWorkbook.ActiveSlicer
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property AutoSaveOn As Boolean Implements Interfaces.Excel.IWorkbook.AutoSaveOn
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As Boolean)
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property LinkSources As Array Implements Interfaces.Excel.IWorkbook.LinkSources
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Public ReadOnly Property LinkSources(ByVal Type As Interfaces.Excel.xlLink) As Array Implements Interfaces.Excel.IWorkbook.LinkSources
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property VBProject As Interfaces.Excel.IVBProject Implements Interfaces.Excel.IWorkbook.VBProject
        Get
            Throw New NotImplementedException()
        End Get
    End Property


    ''' <summary>
    ''' The engine workbook, not this wrapper, is handed to the Application, which holds the
    ''' active-workbook choice for the set.
    ''' </summary>
    Public Sub Activate() Implements Interfaces.Excel.IWorkbook.Activate
        _application.SetActiveWorkbook(Me._workbook)
    End Sub


    Public Overrides Function Clone() As Object
        Return IWorkbook_Clone()
    End Function

    ''' <summary>
    ''' The clone wraps the same engine workbook but goes through the one-argument constructor, so
    ''' it gets its own Application instance instead of sharing the original's.
    ''' </summary>
    Private Function IWorkbook_Clone() As Fenmetia.Insight.Interfaces.Excel.IWorkbook Implements Fenmetia.Insight.Interfaces.Excel.IWorkbook.Clone
        Return New Workbook(_workbook)
    End Function

    ''' <summary>
    ''' FileName and RouteWorkbook must both be Nothing; passing either raises an exception before
    ''' anything is saved or closed. Saving runs before Close so changes are written while the
    ''' workbook is still open. With SaveChanges False, unsaved changes are dropped.
    ''' </summary>
    Public Sub Close(Optional ByVal SaveChanges As Boolean = False, Optional ByVal FileName As String = Nothing, Optional ByVal RouteWorkbook As Object = Nothing) Implements Interfaces.Excel.IWorkbook.Close
        If FileName IsNot Nothing OrElse RouteWorkbook IsNot Nothing Then
            Throw New NotImplementedException
        End If
        If SaveChanges Then
            _workbook.Save()
        End If
        _workbook.Close()
    End Sub

    Public Property Colors(Optional ByVal index As Integer = -1) As Object Implements Interfaces.Excel.IWorkbook.Colors
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal value As Object)
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property Connections As Interfaces.Excel.IConnections Implements Interfaces.Excel.IWorkbook.Connections
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property CustomViews As Interfaces.Excel.ICustomViews Implements Interfaces.Excel.IWorkbook.CustomViews
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Sub ExportAsFixedFormat(ByVal Type As Interfaces.Excel.XlFixedFormatType, ByVal Filename As String, Optional Quality As Interfaces.Excel.XLQuality = Interfaces.Excel.XLQuality.xlQualityStandard, Optional IncludeDocProperties As Object = Nothing, Optional IgnorePrintAreas As Object = Nothing, Optional From As Object = Nothing, Optional [To] As Object = Nothing, Optional OpenAfterPublish As Object = Nothing) Implements Interfaces.Excel.IWorkbook.ExportAsFixedFormat
        Throw New NotImplementedException
    End Sub

    Public ReadOnly Property FileFormat As Interfaces.Excel.xlFileFormat Implements Interfaces.Excel.IWorkbook.FileFormat
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property FullName As String Implements Interfaces.Excel.IWorkbook.FullName
        Get
            ' Comes from the engine, which may hold a value set by the two-argument constructor.
            Return _workbook.FullName
        End Get
    End Property

    Public ReadOnly Property MultiUserEditing As Boolean Implements Interfaces.Excel.IWorkbook.MultiUserEditing
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property Name As String Implements Interfaces.Excel.IWorkbook.Name
        Get
            Return _workbook.Name
        End Get
    End Property

    Public ReadOnly Property Names As Interfaces.Excel.INames Implements Interfaces.Excel.IWorkbook.Names
        Get
            ' A new Names wrapper over the engine workbook is built on each read.
            Return New Names(_workbook)
        End Get
    End Property

    Public ReadOnly Property Path As String Implements Interfaces.Excel.IWorkbook.Path
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Public ReadOnly Property PivotCaches As Interfaces.Excel.IPivotCaches Implements Interfaces.Excel.IWorkbook.PivotCaches
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property ProtectStructure As Boolean Implements Interfaces.Excel.IWorkbook.ProtectStructure
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property ProtectWindows As Boolean Implements Interfaces.Excel.IWorkbook.ProtectWindows
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Sub Save() Implements Interfaces.Excel.IWorkbook.Save
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Only Filename, FileFormat and Password are used; the other parameters are accepted and
    ''' ignored. A Password of Nothing or "" picks the engine overload without a password, so an
    ''' empty string means no password at all. FileFormat is translated through
    ''' SpreadsheetGearHelper.GetSpreadsheetGearFileFormat before reaching the engine.
    ''' </summary>
    Public Sub SaveAs(Optional ByVal Filename As String = Nothing, Optional ByVal FileFormat As Interfaces.Excel.xlFileFormat = Interfaces.Excel.xlFileFormat.xlWorkbookDefault, Optional ByVal Password As String = Nothing, Optional ByVal WriteResPassword As Object = Nothing, Optional ByVal ReadOnlyRecommended As Object = Nothing, Optional ByVal CreateBackup As Object = Nothing, Optional ByVal AccessMode As Interfaces.Excel.xlSaveAsAccessMode = Interfaces.Excel.xlSaveAsAccessMode.xlNoChange, Optional ByVal ConflictResolution As Object = Nothing, Optional ByVal AddToMru As Object = Nothing, Optional ByVal TextCodepage As Object = Nothing, Optional ByVal TextVisualLayout As Object = Nothing, Optional ByVal Local As Object = Nothing) Implements Interfaces.Excel.IWorkbook.SaveAs
        If String.IsNullOrEmpty(Password) Then
            _workbook.SaveAs(Filename, SpreadsheetGearHelper.GetSpreadsheetGearFileFormat(FileFormat))
        Else
            _workbook.SaveAs(Filename, SpreadsheetGearHelper.GetSpreadsheetGearFileFormat(FileFormat), Password)
        End If
    End Sub

    ''' <summary>
    ''' Saved is the inverse of the engine's IsModified flag. For example, setting Saved to True
    ''' sets IsModified to False, and an unmodified workbook reads back Saved = True.
    ''' </summary>
    Public Property Saved As Boolean Implements Interfaces.Excel.IWorkbook.Saved
        Get
            Return Not _workbook.IsModified
        End Get
        Set(ByVal value As Boolean)
            _workbook.IsModified = Not value
        End Set
    End Property

    Public Sub SendMail(ByVal Recipients As Object, Optional ByVal Subject As Object = Nothing, Optional ByVal ReturnReceipt As Boolean = False) Implements Interfaces.Excel.IWorkbook.SendMail
        Throw New NotImplementedException()
    End Sub

    Public ReadOnly Property Worksheets As Interfaces.Excel.IWorksheets Implements Interfaces.Excel.IWorkbook.Worksheets
        Get
            ' A new Worksheets wrapper over the engine collection is built on each read.
            Return New Worksheets(_workbook.Worksheets)
        End Get
    End Property

    ''' <summary>
    ''' Adds a new workbook to the given set and overwrites its FullName with the supplied name. The
    ''' Application is built from the same set, so the new workbook and its Application share one
    ''' workbook set.
    ''' </summary>
    Friend Sub New(ByVal workbookset As SpreadsheetGear.IWorkbookSet, ByVal name As String)
        _workbook = workbookset.Workbooks.Add
        _workbook.FullName = name
        _application = New Application(workbookset)
    End Sub

    ''' <summary>
    ''' The Nothing check has to come before workbook.WorkbookSet is read, which would otherwise
    ''' fail with a null reference rather than a named argument error.
    ''' </summary>
    Friend Sub New(ByVal workbook As SpreadsheetGear.IWorkbook)
        If workbook Is Nothing Then
            Throw New ArgumentNullException("workbook")
        End If
        _workbook = workbook
        _application = New Application(workbook.WorkbookSet)
    End Sub

    Public Property ShowPivotTableFieldList As Boolean Implements Interfaces.Excel.IWorkbook.ShowPivotTableFieldList
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As Boolean)
            Throw New NotImplementedException
        End Set
    End Property

    Public Sub RefreshAll() Implements Interfaces.Excel.IWorkbook.RefreshAll
        Throw New NotImplementedException
    End Sub

    Public Sub Unhook_Deactivate(ByVal handler As Interfaces.Excel.IWorkbookEventHandler) Implements Interfaces.Excel.IWorkbook.Unhook_Deactivate
        Throw New NotImplementedException
    End Sub
    ''' <summary>
    ''' Reports False regardless of the engine workbook's state.
    ''' </summary>
    Public ReadOnly Property [ReadOnly] As Boolean Implements Interfaces.Excel.IWorkbook.ReadOnly
        Get
            Return False
        End Get
    End Property

    Public Property Final As Boolean Implements Interfaces.Excel.IWorkbook.Final
        Get
            ' Reports False regardless of the engine workbook's state.
            Return False
        End Get
        Set(ByVal value As Boolean)
            Throw New NotImplementedException
        End Set
    End Property


    ''' <summary>
    ''' Returns the instance stored by the constructor rather than building a new one.
    ''' </summary>
    Public Overrides ReadOnly Property Application As Interfaces.Excel.IApplication
        Get
            Return _application
        End Get
    End Property
End Class


Partial Public Class Areas
    Inherits ExcelObject
    Implements Interfaces.Excel.IAreas
    Implements Interfaces.Excel.IIndexEnumerable(Of Interfaces.Excel.IRange)

    ''' <summary>
    ''' The engine area collection; each area is exposed as a Range wrapper.
    ''' </summary>
    Private ReadOnly _areas As SpreadsheetGear.IAreas

    Friend Sub New(ByVal areas As SpreadsheetGear.IAreas)
        _areas = areas
    End Sub

    Public Overrides ReadOnly Property Application As Interfaces.Excel.IApplication
        Get
            ' A new Application is built from the collection's workbook set on each read.
            Return New Application(_areas.WorkbookSet)
        End Get
    End Property

    ''' <summary>
    ''' One property serves both interfaces, so the index-based enumerator and callers of
    ''' IAreas.Count see the same count.
    ''' </summary>
    Public ReadOnly Property Count As Integer Implements Interfaces.Excel.IAreas.Count, Interfaces.Excel.IIndexEnumerable(Of Interfaces.Excel.IRange).Count
        Get
            Return _areas.Count
        End Get
    End Property

    Public ReadOnly Property Item(ByVal index As Integer) As Interfaces.Excel.IRange Implements Interfaces.Excel.IAreas.Item, Interfaces.Excel.IIndexEnumerable(Of Interfaces.Excel.IRange).Item
        Get
            ' The index goes straight to the engine, so its base and its bounds checking are the
            ' engine's. Each read builds a new Range.
            Return New Range(_areas.Item(index))
        End Get
    End Property

    Public Overrides Function Clone() As Object
        Return New Areas(_areas)
    End Function

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Interfaces.Excel.IRange) Implements System.Collections.Generic.IEnumerable(Of Interfaces.Excel.IRange).GetEnumerator
        ' The enumerator is given this object, which supplies it through IIndexEnumerable with the
        ' Count and Item defined above.
        Return New Interfaces.Excel.IndexEnumerator(Of Interfaces.Excel.IRange)(Me)
    End Function

    Private Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' The non-generic enumeration delegates to the generic one, so both follow the same order.
        Return Me.GetEnumerator
    End Function

    ''' <summary>
    ''' Nothing is released here because the engine collection is owned by its parent, not by this
    ''' wrapper; the method only records that disposal happened.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' can't dispose of a collection, it does not belong to the collection's parent.
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements System.IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub

End Class
