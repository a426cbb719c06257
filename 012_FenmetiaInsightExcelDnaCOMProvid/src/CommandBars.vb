' Wraps Office command bars at three levels: CommandBars is the top-level collection, CommandBar
' is a single bar, and CommandBarPopup is a control that owns its own nested controls. A caller
' therefore walks from bars to controls to a popup's controls, and each child is wrapped through
' GetChildObject from the COM object that its parent returns. Indexing is zero-based on this side
' and one-based in COM, so Item adds one and CommandBar.Index subtracts one, which keeps a bar's
' Index valid as its Item position.
Imports System.Collections
Imports System.Collections.Generic
Imports Fenmetia.Insight.Interfaces
Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' Inherits every control property from CommandBarControl and adds only the Controls collection for
''' its sub-items.
''' </summary>
Public Class CommandBarPopup
    Inherits CommandBarControl
    Implements ICommandBarPopup

    Public Shadows Function Clone() As ICommandBarPopup Implements ICommandBarPopup.Clone
        ' The inner cast narrows the base clone to CommandBarPopup first, so a clone of a plain
        ' control throws InvalidCastException and is never passed off as a popup.
        Return CType(CType(MyBase.Clone, CommandBarPopup), ICommandBarPopup)
    End Function

    Public Sub New(COMCommandBarPopup As Object)
        MyBase.New(COMCommandBarPopup)
    End Sub

    Public Sub New(COMCommandBarPopup As Object, parent As ExcelObject)
        MyBase.New(COMCommandBarPopup, parent)
    End Sub

    Public ReadOnly Property Controls As ICommandBarControls Implements ICommandBarPopup.Controls
        Get
            Return Me.GetChildObject(Of CommandBarControls)(Me.COMObject.Controls)
        End Get
    End Property
End Class

Public Class CommandBars
    Inherits ExcelObject
    Implements ICommandBars
    Implements IIndexEnumerable(Of ICommandBar)

    Public Shadows Function Clone() As ICommandBars Implements ICommandBars.Clone
        ' The result is cast straight to the interface, which any CommandBars instance satisfies.
        Return CType(MyBase.Clone, ICommandBars)
    End Function

    Public Sub New(COMCommandBars As Object)
        MyBase.New(COMCommandBars)
    End Sub

    Public Sub New(COMCommandBars As Object, parent As ExcelObject)
        MyBase.New(COMCommandBars, parent)
    End Sub

    ReadOnly Property Count As Integer Implements ICommandBars.Count, IIndexEnumerable(Of ICommandBar).Count
        Get
            Return Me.COMObject.Count
        End Get
    End Property

    Default ReadOnly Property Item(index As Integer) As ICommandBar Implements ICommandBars.Item, IIndexEnumerable(Of ICommandBar).Item
        Get
            ' Converts the zero-based index to COM's one-based position, so Item(0) asks COM for
            ' element 1 and Item(Count - 1) asks for the last bar.
            Return Me.GetChildObject(Of CommandBar)(Me.COMObject(index + 1))
        End Get
    End Property

    Default ReadOnly Property Item(name As String) As ICommandBar Implements ICommandBars.Item
        Get
            ' The name goes to COM unchanged, with no index shift.
            Return Me.GetChildObject(Of CommandBar)(Me.COMObject(name))
        End Get
    End Property

    ReadOnly Property ActionControl As ICommandBarControl Implements ICommandBars.ActionControl
        Get
            Return Me.GetChildObject(Of CommandBarControl)(Me.COMObject.ActionControl)
        End Get
    End Property

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        ' The non-generic enumerator delegates to the generic one, so both forms of iteration
        ' behave the same.
        Return GetEnumerator()
    End Function

    Public Function GetEnumerator() As IEnumerator(Of ICommandBar) Implements IEnumerable(Of ICommandBar).GetEnumerator
        ' The enumerator gets this collection through IIndexEnumerable, whose Count and zero-based
        ' Item are defined above, so enumeration visits the bars in the same order as indexing
        ' does.
        Return New Interfaces.Excel.IndexEnumerator(Of ICommandBar)(Me)
    End Function
End Class

Public Class CommandBar
    Inherits ExcelObject
    Implements ICommandBar

    Public Shadows Function Clone() As ICommandBar Implements ICommandBar.Clone
        Return CType(MyBase.Clone, CommandBar)
    End Function
    Public Sub New(COMCommandBar As Object)
        MyBase.New(COMCommandBar)
    End Sub

    Public Sub New(COMCommandBar As Object, parent As ExcelObject)
        MyBase.New(COMCommandBar, parent)
    End Sub

    Public Property Enabled As Boolean Implements ICommandBar.Enabled
        Get
            Return Me.COMObject.Enabled
        End Get
        Set
            Me.COMObject.Enabled = Value
        End Set
    End Property

    ReadOnly Property Index As Integer Implements ICommandBar.Index
        Get
            ' Subtracts one from COM's one-based Index to match the zero-based Item indexer: a bar
            ' that COM reports as 1 comes back as 0, and Item(0) returns that same bar.
            Return Me.COMObject.Index - 1
        End Get
    End Property

    Property Width As Integer Implements ICommandBar.Width
        Get
            Return Me.COMObject.Width
        End Get
        Set
            Me.COMObject.Width = Value
        End Set
    End Property

    ReadOnly Property Controls As ICommandBarControls Implements ICommandBar.Controls
        Get
            Return Me.GetChildObject(Of CommandBarControls)(Me.COMObject.Controls)
        End Get
    End Property

    Function FindControl(Optional type As MsoControlType = MsoControlType.msoControlButton, Optional id As Integer = -1, Optional tag As String = vbNullString, Optional visible As Boolean = False, Optional recursive As Boolean = False) As ICommandBarControl Implements ICommandBar.FindControl
        Throw New NotImplementedException("Needs Testing")
    End Function

    Property Name As String Implements ICommandBar.Name
        Get
            Return Me.COMObject.Name
        End Get
        Set
            Me.COMObject.Name = Value
        End Set
    End Property

    Property Top As Integer Implements ICommandBar.Top
        Get
            Return Me.COMObject.Top
        End Get
        Set
            Me.COMObject.Top = Value
        End Set
    End Property

    Property Left As Integer Implements ICommandBar.Left
        Get
            Return Me.COMObject.Left
        End Get
        Set
            Me.COMObject.Left = Value
        End Set
    End Property
End Class
