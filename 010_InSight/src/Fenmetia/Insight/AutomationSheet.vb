Namespace Fenmetia.Insight

    ''' <summary>
    ''' A sheet chosen for automation, as NameManager saves and reads it.
    ''' </summary>
    Public Class AutomationSheet

        Public Sub New(name As String, outputType As SheetAutomationType, outputName As String)
            Me.Name = name
            Me.OutputType = outputType
            Me.OutputName = outputName
        End Sub

        Public Property Name As String
        Public Property OutputType As SheetAutomationType
        Public Property OutputName As String

    End Class

End Namespace
