Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' One value handed to a function: an argument of a formula call, or a value the program makes
''' into one. A left-out argument holds Nothing or Missing.
''' </summary>
Public Class Argument
    Implements IArgument

    Public Sub New(ByVal value As Object)
        Me.Value = value
    End Sub

    Public ReadOnly Property IsMissing As Boolean Implements IArgument.IsMissing
        Get
            Return Value Is Nothing OrElse TypeOf Value Is System.Reflection.Missing
        End Get
    End Property

    Public Property Value As Object Implements IArgument.Value

    Public Overrides Function ToString() As String Implements IArgument.ToString
        If Value Is Nothing Then Return String.Empty
        Return Value.ToString()
    End Function

    Public Function Clone() As IArgument Implements IArgument.Clone
        Return New Argument(Value)
    End Function

    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        Return Clone()
    End Function

End Class
