Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
    ''' <summary>
    ''' A form that hosts one ExtendedUserControl of type T (its first control) in front of Excel, and
    ''' takes the size the control asks for.
    ''' </summary>
    Public Class InsightForm(Of T As ExtendedUserControl)
        Inherits Form

        Private ReadOnly _application As IApplication

        Public Sub New(application As IApplication)
            _application = application
            Dim child = Activator.CreateInstance(Of T)()
            ChildControl = child
            SuspendLayout()
            AutoScaleMode = AutoScaleMode.Font
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            ShowInTaskbar = False
            ClientSize = child.Size
            child.Dock = DockStyle.Fill
            Controls.Add(child)
            ResumeLayout(False)
        End Sub

        Public ReadOnly Property ChildControl As T

        Public ReadOnly Property Application As IApplication
            Get
                Return _application
            End Get
        End Property

        Public Sub ChildControl_ResizeHost(sender As Object, e As ExtendedUserControl.SizeEventArgs)
            ClientSize = e.Size
            MinimumSize = Size
        End Sub

    End Class
End Namespace
