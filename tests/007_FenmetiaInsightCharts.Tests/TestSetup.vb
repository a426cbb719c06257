''' <summary>
''' What activation sets up before the chart jobs run: the Excel provider over the in-process Excel
''' and the application information. Dialogs opened by a command are answered from a timer, as a
''' user would answer them; message boxes are closed as they open and their texts kept. (011's
''' tests compile this file too.)
''' </summary>
Partial Friend Module TestSetup

    Private _application As IApplication
    Private ReadOnly _messages As New List(Of String)
    Private _watcher As Timer

    ''' <summary>The Excel the add-in runs in.</summary>
    Public ReadOnly Property Application As IApplication
        Get
            If _application Is Nothing Then
                Dim excel = DirectCast(CreateObject("Excel.Application"), Excel.ApplicationClass)
                ' The macro the add-in runs to see that Excel is ready, registered as Excel-DNA does.
                excel.RegisterMacro("ExcelCallBackTest", New Action(AddressOf Fenmetia.Insight.MenuItems.ExcelCallBackTest))
                _application = New ExcelDnaCOMProvider.Application(excel, True)
                Globals.ApplicationInformation = New ApplicationInfo(New Version(4, 0, 0, 0), "64-bit", Nothing, String.Empty, _application)
                WatchMessages()
            End If
            ExcelProviders.Application = _application
            Return _application
        End Get
    End Property

    ''' <summary>
    ''' Runs answer on the first form of type T that opens (from the modal loop of the command that
    ''' opened it), once.
    ''' </summary>
    Public Sub WhenOpen(Of T As Form)(answer As Action(Of T))
        WhenFound(Function() System.Windows.Forms.Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible), Sub(f) answer(DirectCast(f, T)))
    End Sub

    ''' <summary>
    ''' Runs answer on the first dialog with this title that opens (an input or message box),
    ''' once.
    ''' </summary>
    Public Sub WhenOpen(title As String, answer As Action(Of Form))
        WhenFound(Function() System.Windows.Forms.Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.Text = title), answer)
    End Sub

    Private Sub WhenFound(find As Func(Of Form), answer As Action(Of Form))
        Dim timer As New Timer() With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   Dim form = find()
                                   If form Is Nothing Then Return
                                   timer.Stop()
                                   timer.Dispose()
                                   Try
                                       answer(form)
                                   Catch ex As Exception
                                       ' A failed answer leaves no dialog open: the test sees the failure.
                                       _messages.Add("Answer failed: " & ex.ToString())
                                       form.Close()
                                   End Try
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>Presses the button of a dialog whose text starts with text (ignoring access keys).</summary>
    Public Sub Press(dialog As Form, text As String)
        AllControls(dialog).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "").StartsWith(text, StringComparison.OrdinalIgnoreCase)).PerformClick()
    End Sub

    ''' <summary>The texts of the message boxes shown since the last call.</summary>
    Public Function Messages() As List(Of String)
        Dim shown = New List(Of String)(_messages)
        _messages.Clear()
        Return shown
    End Function

    Private Sub WatchMessages()
        _watcher = New Timer() With {.Interval = 50}
        AddHandler _watcher.Tick, Sub()
                                      For Each box In System.Windows.Forms.Application.OpenForms.OfType(Of XDIFMsgBox)().Where(Function(f) f.Visible).ToList()
                                          _messages.Add(String.Join(" ", AllControls(box).OfType(Of Label)().Select(Function(l) l.Text)))
                                          box.Close()
                                      Next
                                  End Sub
        _watcher.Start()
    End Sub

    Private Function AllControls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

End Module
