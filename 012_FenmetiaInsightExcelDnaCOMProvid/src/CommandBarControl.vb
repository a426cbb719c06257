' Exposes one Office command bar control through the ICommandBarControl interface by passing each
' property read, property write and method call straight to the wrapped COM object held by the
' ExcelObject base. Member access on COMObject is late bound, so names and arguments are resolved
' at run time and a mismatch shows up as a run-time error, not a compile error. Nothing is cached
' here, so every value is read fresh from COM on each access.
Imports Fenmetia.Insight.Interfaces
Imports Fenmetia.Insight.Interfaces.Excel

Public Class CommandBarControl
    Inherits ExcelObject
    Implements ICommandBarControl

    ''' <summary>
    ''' Shadows the base Clone so callers get the interface type; the CType expects the base clone
    ''' to be a CommandBarControl or a subclass such as CommandBarPopup, and throws
    ''' InvalidCastException otherwise.
    ''' </summary>
    Public Shadows Function Clone() As ICommandBarControl Implements ICommandBarControl.Clone
        Return CType(MyBase.Clone, CommandBarControl)
    End Function

    Public Sub New(COMCommandBarControl As Object)
        MyBase.New(COMCommandBarControl)
    End Sub

    ''' <summary>
    ''' Passes the owning wrapper on to the base, while the single-argument form supplies no parent.
    ''' </summary>
    Public Sub New(COMCommandBarControl As Object, parent As ExcelObject)
        MyBase.New(COMCommandBarControl, parent)
    End Sub

    Public Property BeginGroup As Boolean Implements ICommandBarControl.BeginGroup
        Get
            Return Me.COMObject.BeginGroup
        End Get
        Set
            Me.COMObject.BeginGroup = Value
        End Set
    End Property

    Public Property Caption As String Implements ICommandBarControl.Caption
        Get
            Return Me.COMObject.Caption
        End Get
        Set
            Me.COMObject.Caption = Value
        End Set
    End Property

    Public Sub Delete(Optional temporary As Object = Nothing) Implements ICommandBarControl.Delete
        ' The optional argument is forwarded as given, so an omitted value reaches COM as Nothing
        ' rather than being left out of the call.
        Me.COMObject.Delete(temporary)
    End Sub

    Public Property DescriptionText As String Implements ICommandBarControl.DescriptionText
        Get
            Return Me.COMObject.DescriptionText
        End Get
        Set
            Me.COMObject.DescriptionText = Value
        End Set
    End Property

    Public Property Enabled As Boolean Implements ICommandBarControl.Enabled
        Get
            Return Me.COMObject.Enabled
        End Get
        Set
            Me.COMObject.Enabled = Value
        End Set
    End Property

    Public Sub Execute() Implements ICommandBarControl.Execute
        Me.COMObject.Execute
    End Sub

    Public ReadOnly Property Id As Integer Implements ICommandBarControl.Id
        Get
            Return Me.COMObject.Id
        End Get
    End Property

    Public Property OnAction As String Implements ICommandBarControl.OnAction
        Get
            Return Me.COMObject.OnAction
        End Get
        Set
            Me.COMObject.OnAction = Value
        End Set
    End Property

    Public Property TooltipText As String Implements ICommandBarControl.TooltipText
        Get
            Return Me.COMObject.TooltipText
        End Get
        Set
            Me.COMObject.TooltipText = Value
        End Set
    End Property

    Public Property Tag As String Implements ICommandBarControl.Tag
        Get
            Return Me.COMObject.Tag
        End Get
        Set
            Me.COMObject.Tag = Value
        End Set
    End Property

    Public ReadOnly Property Type As MsoControlType Implements ICommandBarControl.Type
        Get
            ' The COM value is converted to MsoControlType without a range check, so a numeric
            ' code outside the enumeration still comes through unchanged.
            Return CType(Me.COMObject.Type, MsoControlType)
        End Get
    End Property

    Public Property Visible As Boolean Implements ICommandBarControl.Visible
        Get
            Return Me.COMObject.Visible
        End Get
        Set
            Me.COMObject.Visible = Value
        End Set
    End Property

    Public Property Parameter As String Implements ICommandBarControl.Parameter
        Get
            Return Me.COMObject.Parameter
        End Get
        Set
            Me.COMObject.Parameter = Value
        End Set
    End Property
End Class
