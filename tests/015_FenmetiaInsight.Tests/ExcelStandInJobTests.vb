Imports System.Net
Imports System.Net.Sockets
Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' Ribbon jobs that reach parts of Excel beyond cells: the workbook's data connections (worksheet
''' refresh in automation), the "Cell" right-click bar, the Insert Function dialog and Excel's
''' range input box (Define Automation Ranges).
''' </summary>
<Collection("AddIn")>
Public Class ExcelStandInJobTests

    ''' <summary>The user answers Excel's range input box with the given reference; other forms are closed.</summary>
    Private Shared Function User(reference As String) As DialogGuard
        ' Every form the guard meets goes through this handler, so the input box is answered and
        ' any other form is closed at once instead of waiting for a user.
        Return New DialogGuard(act:=Sub(f)
                                        Dim box = TryCast(f, Excel.InputBoxForm)
                                        ' A form that is not Excel's range input box is closed and
                                        ' the handler returns before the box's controls are
                                        ' touched.
                                        If box Is Nothing Then f.Close() : Return
                                        ' The reference is typed exactly as given, for example
                                        ' "$C$2:$C$3", and OK submits it as a user's click would.
                                        box.EditBox.Text = reference
                                        box.OKButton.PerformClick()
                                    End Sub)
    End Function

    <Fact>
    Public Sub Define_automation_ranges_takes_the_range_the_user_enters()
        AddIn.ActivateBehindTheLicenceCheck()
        Dim book = ExcelProviders.Application.Workbooks.Add()
        Dim sheet As IWorksheet = book.Worksheets(0)
        sheet.Range("B2").Select()
        ' With "$C$2:$C$3" answered, the only form closed is the input box, which the guard
        ' records under the title "InputBox: Input".
        Using user = ExcelStandInJobTests.User("$C$2:$C$3")
            SharedCallbacks.DefineAutomationRanges()
            Assert.Equal({"InputBox: Input"}, user.Closed)
        End Using
        ' The cell list is disposable, so it is read inside a Using block.
        Using cells = NameManager.GetAutomationCellList(book)
            ' The arguments ask for absolute row and column in A1 style without the book or sheet
            ' prefix, so the two cells read "$C$2" and "$C$3".
            Assert.Equal({"$C$2", "$C$3"}, cells.Select(Function(c) c.Address(True, True, XlReferenceStyle.xlA1, False, Nothing)))
        End Using
        ' Defining the ranges also leaves an automation sheet in the book.
        Assert.NotNull(AutomationSheetHelper.AutomationSheet(book))
    End Sub

    ''' <summary>A one-message SMTP server on 127.0.0.1; its task gives what it received.</summary>
    Private Shared Function ReceiveOneMessage(listener As TcpListener) As Threading.Tasks.Task(Of String)
        ' The server runs on a pool thread, because the add-in's send runs on the test's thread;
        ' AcceptTcpClient blocks until that client connects.
        Return Threading.Tasks.Task.Run(Function()
                                  Dim received As New Text.StringBuilder()
                                  Using client = listener.AcceptTcpClient(), stream = client.GetStream(),
                                        reader As New StreamReader(stream), writer As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                                      ' The greeting goes first because an SMTP client waits for
                                      ' it before sending its first command.
                                      writer.WriteLine("220 localhost")
                                      Dim line = reader.ReadLine()
                                      Do Until line Is Nothing
                                          received.AppendLine(line)
                                          Dim command = line.Split(" "c)(0).ToUpperInvariant()
                                          If command = "DATA" Then
                                              writer.WriteLine("354 go on")
                                              ' After DATA every line up to a lone "." or the end
                                              ' of the stream is the message itself, headers
                                              ' included, so the Subject line lands in the
                                              ' received text too.
                                              Do
                                                  line = reader.ReadLine()
                                                  received.AppendLine(line)
                                              Loop Until line Is Nothing OrElse line = "."
                                          End If
                                          ' Each command but QUIT, the end of DATA included, is
                                          ' answered 250; QUIT gets 221 and ends the conversation.
                                          writer.WriteLine(If(command = "QUIT", "221 bye", "250 ok"))
                                          If command = "QUIT" Then Exit Do
                                          line = reader.ReadLine()
                                      Loop
                                  End Using
                                  ' The result holds every line the client sent, in order, which
                                  ' the test searches with Contains.
                                  Return received.ToString()
                              End Function)
    End Function

    <Fact>
    Public Sub Automation_email_refreshes_and_sends_each_row_to_its_address()
        AddIn.ActivateBehindTheLicenceCheck()
        Dim book = ExcelProviders.Application.Workbooks.Add()
        Dim sheet As IWorksheet = book.Worksheets(0)
        sheet.Range("B2").Select()
        Using user = ExcelStandInJobTests.User("$B$2")
            SharedCallbacks.DefineAutomationRanges()
        End Using
        Dim automation = AutomationSheetHelper.AutomationSheet(book)
        ' The row's first column holds "North" and its third the address; the test expects the
        ' mail sent to that address and "{1}" in the subject filled with "North".
        automation.Cells(AutomationSheetHelper.FirstDataRow + 1, 1).Value = "North"
        automation.Cells(AutomationSheetHelper.FirstDataRow + 1, 3).Value = "north@example.com"
        AutomationTracker.EmailFromAddress = "insight@example.com"
        AutomationTracker.EmailSubject = "Report for {1}"
        ' Port 0 lets the system pick a free port; after Start, LocalEndpoint reports the port
        ' that was picked.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' The configured SMTP settings are kept and restored in Finally, so later tests see them
        ' unchanged.
        Dim settings = ConfigurationManager.Instance.SMTPSettings
        Try
            ' A fresh collection holding a single server entry points the send at the local
            ' listener.
            ConfigurationManager.Instance.SMTPSettings = New ConfigurationNodeCollection(Of SMTPSettingsInfo)()
            ConfigurationManager.Instance.SMTPSettings.Add(New SMTPSettingsInfo With {.Server = "127.0.0.1", .Port = CType(listener.LocalEndpoint, IPEndPoint).Port})
            Dim received = ReceiveOneMessage(listener)
            Using guard As New DialogGuard()
                SharedCallbacks.AutomationEmail()
                ' The wait is at most ten seconds; on a timeout the failure message lists the
                ' titles of the dialogs closed meanwhile.
                Assert.True(received.Wait(10000), String.Join(" / ", guard.Closed))
                Assert.Empty(guard.Closed)
            End Using
            Assert.Contains("RCPT TO:<north@example.com>", received.Result)
            Assert.Contains("Subject: Report for North", received.Result)
        Finally
            ConfigurationManager.Instance.SMTPSettings = settings
            listener.Stop()
        End Try
    End Sub

    Private Const FunctionsXml As String = "<RootInfo><Functions>
  <Function Name=""REGIONBALANCE"" ConnectionNo=""1"">
    <Query><QueryText>SELECT SUM(balance) FROM customers WHERE region = @Region</QueryText></Query>
    <Parameters><Parameter Name=""Region"" DefaultValue=""North"" /></Parameters>
    <DrillDowns><DrillDown Name=""RegionCustomers"" Caption=""Customers"" Visible=""True"" ConnectionNo=""1"" AutoGenerateColumns=""true"">
      <DrillDownQuery><QueryText>SELECT name, balance FROM customers WHERE region = @Region ORDER BY name</QueryText></DrillDownQuery>
    </DrillDown></DrillDowns>
  </Function>
</Functions></RootInfo>"

    <Fact>
    Public Sub A_right_click_offers_drill_down_enabled_on_a_function_cell_only()
        ' The returned Excel object is the one whose command bars, right-clicks and shown dialogs
        ' the test inspects.
        Dim excel = AddIn.StartExcel()
        AddIn.ActivateBehindTheLicenceCheck()
        AddIn.UseConfigurationFile("Regions.function", FunctionsXml)
        Dim sheet As IWorksheet = ExcelProviders.Application.Workbooks.Add().Worksheets(0)
        sheet.Range("A1").Formula = "=REGIONBALANCE(""North"")"
        ' The drill-down entries of the "Cell" bar, each as whether it is enabled.
        Dim drillDowns = Function() excel.CommandBars("Cell").Controls.Cast(Of Excel.CommandBarControl)().
                             Where(Function(c) c.OnAction = "XDIFDrilldown").Select(Function(c) c.Enabled).ToList()

        Using guard As New DialogGuard()
            sheet.Range("A1").Select()
            excel.RightClick(excel.ActiveSheet.Range("A1"))
            ' After two right-clicks on the function cell exactly one drill-down entry is
            ' expected, so right-clicking again does not add a second entry.
            excel.RightClick(excel.ActiveSheet.Range("A1"))
            Assert.Equal({True}, drillDowns())

            ' On B1, which holds no function, the single entry remains but is disabled.
            sheet.Range("B1").Select()
            excel.RightClick(excel.ActiveSheet.Range("B1"))
            Assert.Equal({False}, drillDowns())
            Assert.Empty(guard.Closed)
        End Using
    End Sub

    <Fact>
    Public Sub Drill_down_on_a_cell_without_a_function_does_nothing()
        Dim excel = AddIn.StartExcel()
        AddIn.ActivateBehindTheLicenceCheck()
        Dim book = ExcelProviders.Application.Workbooks.Add()
        Dim sheet As IWorksheet = book.Worksheets(0)
        sheet.Range("A1").Value = 5.0
        ' The entry's OnAction names XDIFDrilldown, so registering MenuItems.XDIFDrilldown under
        ' that name makes Execute run it.
        excel.RegisterMacro("XDIFDrilldown", New Func(Of Integer)(AddressOf MenuItems.XDIFDrilldown))
        sheet.Range("A1").Select()
        excel.RightClick(excel.ActiveSheet.Range("A1"))
        Dim entry = excel.CommandBars("Cell").Controls.Cast(Of Excel.CommandBarControl)().First(Function(c) c.OnAction = "XDIFDrilldown")

        Using guard As New DialogGuard()
            ' Record.Exception gives Nothing when the call throws nothing; together with no dialog
            ' and a single worksheet, this shows the command did nothing.
            Assert.Null(Record.Exception(Sub() entry.Execute()))
            Assert.Empty(guard.Closed)
        End Using
        Assert.Equal(1, book.Worksheets.Count)
    End Sub

    <Fact>
    Public Sub Insert_function_opens_the_function_wizard_on_the_function_in_the_active_cell()
        Dim excel = AddIn.StartExcel()
        AddIn.ActivateBehindTheLicenceCheck()
        Dim sheet As IWorksheet = ExcelProviders.Application.Workbooks.Add().Worksheets(0)
        sheet.Range("C3").Select()
        ' The count is taken first, so the later check proves the command showed exactly one
        ' dialog.
        Dim shown = excel.Dialogs.Shown.Count

        Using guard As New DialogGuard()
            MenuItems.XDIFInsertFunction("REGIONBALANCE")
            Assert.Empty(guard.Closed)
        End Using
        Assert.Equal(shown + 1, excel.Dialogs.Shown.Count)
        ' Item1 of the last shown entry is the dialog's number, compared with the function
        ' wizard's.
        Assert.Equal(CInt(xlBuiltInDialog.xlDialogFunctionWizard), excel.Dialogs.Shown.Last().Item1)
        ' The function is written into the active cell C3 with empty arguments for the wizard to
        ' fill.
        Assert.Equal("=REGIONBALANCE()", sheet.Range("C3").Formula)
    End Sub

End Class
