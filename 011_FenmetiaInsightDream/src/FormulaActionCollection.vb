''' <summary>
''' Holds a fixed list of two formula actions, A for Add and R for Remove. Each is a read-only pair
''' of a short code and display text, set once in the FormulaAction constructor.
''' </summary>
Public Class FormulaActionCollection
    Inherits Generic.List(Of FormulaAction)
    Public Sub New()
        Me.Add(New FormulaAction("A", "Add"))
        Me.Add(New FormulaAction("R", "Remove"))
    End Sub
End Class
Public Class FormulaAction
    Private _action As String
    Private _description As String
    Public Sub New(ByVal action As String, ByVal description As String)
        _action = action
        _description = description
    End Sub
    Public ReadOnly Property Action As String
        Get
            Return _action
        End Get
    End Property
    Public ReadOnly Property Description As String
        Get
            Return _description
        End Get
    End Property
End Class
