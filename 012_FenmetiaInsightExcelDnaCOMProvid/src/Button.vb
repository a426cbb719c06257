' Wraps one Excel worksheet button behind IButton, forwarding each property and method to the COM
' button given to the constructor. Position and size (Left, Top, Width, Height) are read and
' written directly on Excel's object, in points. Characters and Font return wrappers made by
' GetChildObject with this button as parent, so formatting changes through them act on the same
' Excel button.
Imports Fenmetia.Insight.Interfaces.Excel


Public Class Button
    Inherits ExcelObject
    Implements Fenmetia.Insight.Interfaces.Excel.IButton

    Sub New(COMButton As Object, parent As ExcelObject)
        MyBase.New(COMButton, parent)
    End Sub

    Public ReadOnly Property Characters As ICharacters Implements IButton.Characters
        Get
            Return GetChildObject(Of Characters)(COMObject.Characters)
        End Get
    End Property

    ''' <summary>
    ''' Removes the button from the sheet; this wrapper keeps its COM reference after the call.
    ''' </summary>
    Public Sub Delete() Implements IButton.Delete
        COMObject.Delete()
    End Sub

    Public ReadOnly Property Font As IFont Implements IButton.Font
        Get
            Return GetChildObject(Of Font)(COMObject.Font)
        End Get
    End Property

    Public Property Visible As Boolean Implements IButton.Visible
        Get
            Return COMObject.Visible
        End Get
        Set(value As Boolean)
            COMObject.Visible = value
        End Set
    End Property

    Public Property Height As Double Implements IButton.Height
        Get
            Return COMObject.Height
        End Get
        Set(value As Double)
            COMObject.Height = value
        End Set
    End Property

    Public Property Left As Double Implements IButton.Left
        Get
            Return COMObject.Left
        End Get
        Set(value As Double)
            COMObject.Left = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the name of the macro Excel runs when the button is clicked.
    ''' </summary>
    Public Property OnAction As String Implements IButton.OnAction
        Get
            Return COMObject.OnAction
        End Get
        Set(value As String)
            COMObject.OnAction = value
        End Set
    End Property

    Public Property Top As Double Implements IButton.Top
        Get
            Return COMObject.Top
        End Get
        Set(value As Double)
            COMObject.Top = value
        End Set
    End Property

    Public Property Width As Double Implements IButton.Width
        Get
            Return COMObject.Width
        End Get
        Set(value As Double)
            COMObject.Width = value
        End Set
    End Property

End Class
