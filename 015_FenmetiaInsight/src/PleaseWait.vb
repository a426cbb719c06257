Imports System.Threading
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
    ''' <summary>
    ''' The "Please wait" window shown in front of Excel while long work runs. It lives on the
    ''' background UI thread (Init, called there by BackgroundUIAppContext), so it keeps painting
    ''' while Excel's thread is busy. Shows nest: each Show needs a Hide, and Hide(True) hides it
    ''' whatever the count. Before Init the calls do nothing.
    ''' </summary>
    Public Class PleaseWait
        Inherits Form

        Private Shared _instance As PleaseWait
        Private Shared _showCount As Integer

        Private Sub New()
            Dim label As New Label With {.Text = "Please wait...", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter,
                                         .Font = New Font(SystemFonts.MessageBoxFont.FontFamily, 11)}
            Controls.Add(label)
            FormBorderStyle = FormBorderStyle.FixedSingle
            ControlBox = False
            ShowInTaskbar = False
            TopMost = True
            StartPosition = FormStartPosition.Manual
            ClientSize = New Size(220, 70)
            Text = AppSettingshelpers.ProductName
        End Sub

        ''' <summary>
        ''' Creates the window on the calling thread, which must run a message loop.
        ''' </summary>
        Public Shared Sub Init()
            If _instance Is Nothing Then
                _instance = New PleaseWait()
                Dim handle = _instance.Handle
            End If
        End Sub

        Public Shared Shadows Sub Show()
            Interlocked.Increment(_showCount)
            Run(AddressOf ShowWindow, True)
        End Sub

        Public Shared Shadows Sub Hide()
            Hide(False)
        End Sub

        ''' <summary>
        ''' Hides the window once every Show has its Hide, or at once when force is True.
        ''' </summary>
        Public Shared Shadows Sub Hide(force As Boolean)
            If force Then
                Interlocked.Exchange(_showCount, 0)
            ElseIf Interlocked.Decrement(_showCount) < 0 Then
                Interlocked.Exchange(_showCount, 0)
            End If
            Run(AddressOf HideWindow, True)
        End Sub

        Public Shared Sub ShowAsync()
            Interlocked.Increment(_showCount)
            Run(AddressOf ShowWindow, False)
        End Sub

        Public Shared Sub HideAsync()
            If Interlocked.Decrement(_showCount) < 0 Then Interlocked.Exchange(_showCount, 0)
            Run(AddressOf HideWindow, False)
        End Sub

        Private Shared Sub Run(action As Action, wait As Boolean)
            Dim form = _instance
            If form Is Nothing OrElse form.IsDisposed Then Return
            If Not form.InvokeRequired Then
                action()
            ElseIf wait Then
                form.Invoke(action)
            Else
                form.BeginInvoke(action)
            End If
        End Sub

        Private Shared Sub ShowWindow()
            If _showCount <= 0 OrElse _instance.Visible Then Return
            _instance.Location = New Point(ExcelWindow.CentreX() - _instance.Width \ 2, ExcelWindow.CentreY() - _instance.Height \ 2)
            DirectCast(_instance, Form).Show()
            _instance.Refresh()
        End Sub

        Private Shared Sub HideWindow()
            If _showCount > 0 OrElse Not _instance.Visible Then Return
            DirectCast(_instance, Form).Hide()
        End Sub

    End Class
End Namespace
