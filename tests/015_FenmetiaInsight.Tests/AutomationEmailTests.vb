Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks

''' <summary>
''' The automation email test (the configuration dialog's Test button): the addresses and text
''' entered in AutomationTestEmail are sent through the email server the dialog names.
''' </summary>
<Collection("AddIn")>
Public Class AutomationEmailTests

    ''' <summary>A one-message SMTP server on 127.0.0.1; its task gives the commands and data it received.</summary>
    Private Shared Function ReceiveOneMessage(listener As TcpListener) As Task(Of String)
        ' The server runs on a pool thread so that the test thread stays free to drive the dialog.
        ' The task finishes only after QUIT or when the client closes the stream, so waiting on it
        ' waits for the whole conversation.
        Return Task.Run(Function()
                            Dim received As New Text.StringBuilder()
                            ' Only one client is accepted, and any later connection is not served.
                            Using client = listener.AcceptTcpClient(), stream = client.GetStream(),
                                  reader As New StreamReader(stream), writer As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                                ' The client waits for this 220 greeting before it sends its first
                                ' command.
                                writer.WriteLine("220 localhost")
                                Do
                                    Dim line = reader.ReadLine()
                                    ' Nothing means the client closed the connection, so the loop
                                    ' ends and the task returns what it has recorded so far.
                                    If line Is Nothing Then Exit Do
                                    received.AppendLine(line)
                                    ' The verb is the first space-separated word, upper-cased, so
                                    ' "MAIL FROM:<x>" gives "MAIL" and "data" matches "DATA".
                                    Select Case line.Split(" "c)(0).ToUpperInvariant()
                                        Case "DATA"
                                            writer.WriteLine("354 go on")
                                            ' Header and body lines are all recorded up to the
                                            ' lone "." terminator, which is why the Subject header
                                            ' can later be found in the result.
                                            Do
                                                line = reader.ReadLine()
                                                received.AppendLine(line)
                                            Loop Until line Is Nothing OrElse line = "."
                                            ' This reply, sent after the terminator, accepts the
                                            ' message.
                                            writer.WriteLine("250 queued")
                                        Case "QUIT"
                                            writer.WriteLine("221 bye")
                                            Exit Do
                                        Case Else
                                            ' EHLO, MAIL, RCPT and any other verb get a plain 250,
                                            ' which is enough for the client to go on.
                                            writer.WriteLine("250 ok")
                                    End Select
                                Loop
                            End Using
                            Return received.ToString()
                        End Function)
    End Function

    <Fact>
    Public Sub The_test_email_goes_to_the_configured_server()
        AddIn.StartExcel()
        AddIn.WriteConfiguration()
        ' Port 0 lets the system pick a free port, and the dialog is given that port from
        ' LocalEndpoint below.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Try
            ' The server starts before any click, so the connection made by Send is accepted and
            ' answered while the test thread goes on.
            Dim received = ReceiveOneMessage(listener)
            ' The guard handles every form except the configuration dialog. It fills in and sends
            ' the test-email form and closes any other form.
            Using dialog = ConfigurationDialog.Instance,
                  user As New DialogGuard(Function(f) f.Name <> "ConfigurationDialog",
                                          Sub(f)
                                              Dim email = TryCast(f, AutomationTestEmail)
                                              ' A form that is not the test email, such as a
                                              ' message box, is closed so that it does not hold up
                                              ' the click chain.
                                              If email Is Nothing Then f.Close() : Return
                                              email.EmailFromTextBox.Text = "insight@example.com"
                                              email.EmailToTextBox.Text = "north@example.com"
                                              email.EmailSubjectTextBox.Text = "Region report"
                                              email.ButtonSend.PerformClick()
                                          End Sub)
                dialog.Show()
                dialog.HostNameTextBox.Text = "127.0.0.1"
                dialog.PortNumericUpDown.Value = CType(listener.LocalEndpoint, IPEndPoint).Port
                ' SSL is off because the loopback server speaks only plain SMTP.
                dialog.EnableSSLCheckBox.Checked = False
                ' This walks up the Parent chain from the Test button to the TabPage that holds
                ' it, then selects that page before the click.
                Dim page As Control = dialog.TestAutomationButton
                Do Until TypeOf page Is TabPage
                    page = page.Parent
                Loop
                DirectCast(page.Parent, TabControl).SelectedTab = DirectCast(page, TabPage)
                dialog.TestAutomationButton.PerformClick()

                ' This waits up to 10000 ms for the conversation to end, and on a timeout the
                ' failure message lists the forms the guard closed.
                Assert.True(received.Wait(10000), String.Join(" / ", user.Closed))
                ' The RCPT recipient comes from the To box and the Subject header comes from the
                ' subject box.
                Assert.Contains("RCPT TO:<north@example.com>", received.Result)
                Assert.Contains("Subject: Region report", received.Result)
                Assert.Contains(user.Closed, Function(title) title.StartsWith("AutomationTestEmail"))
            End Using
        Finally
            ' The listener is stopped in Finally so the port is freed even when an assertion
            ' fails.
            listener.Stop()
        End Try
    End Sub

End Class
