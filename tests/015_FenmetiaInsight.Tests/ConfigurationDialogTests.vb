''' <summary>
''' The configuration dialog over the .con file the registry names (the ribbon's Configure).
''' </summary>
<Collection("AddIn")>
Public Class ConfigurationDialogTests

    ''' <summary>
    ''' The file is loaded and its RootInfo returned, so assertions read exactly what was saved to
    ''' disk.
    ''' </summary>
    Private Shared Function LoadFile(fileName As String) As RootInfo
        Dim file As New ConfigurationFile(fileName, False)
        file.Load()
        Return file.RootInfo
    End Function

    <Fact>
    Public Sub Configure_saves_a_new_connection_and_the_add_in_takes_it_up()
        AddIn.StartExcel()
        ' The path returned is the .con file written for the test, and its default content holds
        ' connection 1.
        Dim con = AddIn.WriteConfiguration()
        Dim shownFile As String = Nothing

        ' The guard acts only on the configuration dialog. It records the file name shown, adds a
        ' connection, gives it a description and presses OK.
        Using user As New DialogGuard(Function(f) TypeOf f Is ConfigurationDialog,
                                      Sub(f)
                                          Dim dialog = DirectCast(f, ConfigurationDialog)
                                          shownFile = dialog.ConnectionFileNameTextBox.Text
                                          dialog.NewButton.PerformClick()
                                          dialog.Desc.Text = "Second"
                                          dialog.OKButton.PerformClick()
                                      End Sub)
            ' Configure shows the dialog and the guard drives it until OK closes it.
            Call New InsightRibbon().ConfigureButton_Action(Nothing)
        End Using

        ' The dialog must show the file the configuration names.
        Assert.Equal(con, shownFile)
        Dim connections = LoadFile(con).Connections
        Assert.Equal({1, 2}, connections.Select(Function(c) c.ConnectionNo))
        Assert.Equal("Second", connections(1).Description)
        Assert.Equal("PostgreSQL", connections(1).DataProviderName)
        ' The add-in's own connections also hold 1 and 2 after OK, and they are sorted because
        ' their order is not relied on.
        Assert.Equal({1, 2}, ConnectionManager.Connections.Select(Function(c) c.ConnectionNo).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub A_password_protected_file_keeps_its_connections_encrypted()
        AddIn.StartExcel()
        Dim con = AddIn.WriteConfiguration()

        ' No guard is used, because a matching password and confirmation should raise no message
        ' box.
        Using dialog = ConfigurationDialog.Instance
            dialog.Show()
            dialog.PasswordProtectCheckbox.Checked = True
            dialog.PasswordTextBox.Text = "secret"
            dialog.ConfirmTextBox.Text = "secret"
            dialog.OKButton.PerformClick()
        End Using

        Dim saved = LoadFile(con)
        ' Protecting the file removes the plain Connections list and keeps the connections only
        ' under EncryptedConnections, which the password opens.
        Assert.Null(saved.Connections)
        Assert.Equal(1, saved.EncryptedConnections.GetData("secret").Single().ConnectionNo)
        ' Reopening reads the protection flag back and still shows the one connection.
        Using reopened = ConfigurationDialog.Instance
            reopened.Show()
            Assert.True(reopened.PasswordProtectCheckbox.Checked)
            Assert.Equal(1, reopened.ConnectionsBindingSource.Count)
        End Using
    End Sub

    <Fact>
    Public Sub A_password_unlike_its_confirmation_is_refused_and_nothing_saved()
        AddIn.StartExcel()
        Dim con = AddIn.WriteConfiguration()
        Dim before = File.ReadAllText(con)

        ' The guard catches every form other than the dialog, so the mismatch must raise exactly
        ' one message while the dialog stays open and the file is left byte for byte as before.
        Using guard As New DialogGuard(Function(f) f.Name <> "ConfigurationDialog"), dialog = ConfigurationDialog.Instance
            dialog.Show()
            dialog.PasswordProtectCheckbox.Checked = True
            dialog.PasswordTextBox.Text = "secret"
            dialog.ConfirmTextBox.Text = "other"
            dialog.OKButton.PerformClick()

            Assert.Single(guard.Closed)
            Assert.True(dialog.Visible)
        End Using
        Assert.Equal(before, File.ReadAllText(con))
    End Sub

    ''' <summary>
    ''' Two connections, numbered 1 and 2, give the number checks something to clash with.
    ''' </summary>
    Private Const TwoConnections As String = "<RootInfo><Connections>
    <Connection ConnectionNo=""1"" DataProviderName=""PostgreSQL"" Description=""One"" Server=""127.0.0.1"" Database=""insight"" />
    <Connection ConnectionNo=""2"" DataProviderName=""PostgreSQL"" Description=""Two"" Server=""127.0.0.1"" Database=""insight"" />
  </Connections></RootInfo>"

    ''' <summary>The user's answer to a message box: presses its button with that text.</summary>
    Private Shared Function Answer(text As String) As Action(Of Form)
        ' "&" is removed so that a mnemonic caption such as "&Yes" matches "Yes", and First throws
        ' if no button has the text.
        Return Sub(f) f.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = text).PerformClick()
    End Function

    Private Shared Function Numbers(dialog As ConfigurationDialog) As IEnumerable(Of Integer)
        ' ToList takes a snapshot of the numbers as they stand in the binding source.
        Return dialog.ConnectionsBindingSource.Cast(Of ConnectionInfo)().Select(Function(c) c.ConnectionNo).ToList()
    End Function

    <Fact>
    Public Sub New_gives_the_next_free_number_and_selects_it()
        AddIn.StartExcel()
        ' An empty RootInfo has no connections, so the first New gives 1 and the second gives 2.
        AddIn.WriteConfiguration("<RootInfo />")

        Using dialog = ConfigurationDialog.Instance
            dialog.Show()
            dialog.NewButton.PerformClick()
            dialog.NewButton.PerformClick()

            Assert.Equal({1, 2}, Numbers(dialog))
            ' The newest connection becomes the current one.
            Assert.Equal(2, DirectCast(dialog.ConnectionsBindingSource.Current, ConnectionInfo).ConnectionNo)
        End Using
    End Sub

    <Fact>
    Public Sub A_duplicate_or_out_of_range_number_is_refused_on_Leave_and_a_free_one_taken()
        AddIn.StartExcel()
        AddIn.WriteConfiguration(TwoConnections)

        Using guard As New DialogGuard(Function(f) f.Name <> "ConfigurationDialog"), dialog = ConfigurationDialog.Instance
            dialog.Show()
            ' Moving focus in and out fires Leave. "2" clashes with connection 2 and "0" is out of
            ' range, each raising one message, while "5" is taken, so the numbers end as {2, 5}.
            For Each typed In {"2", "0", "5"}
                dialog.ActiveControl = dialog.ConnectionNo
                dialog.ConnectionNo.Text = typed
                dialog.ActiveControl = dialog.Desc
            Next

            Assert.Equal(2, guard.Closed.Count)
            Assert.Equal({2, 5}, Numbers(dialog))
        End Using
    End Sub

    <Fact>
    Public Sub Delete_asks_and_removes_only_on_yes()
        AddIn.StartExcel()
        AddIn.WriteConfiguration(TwoConnections)

        Using dialog = ConfigurationDialog.Instance
            dialog.Show()
            ' "No" leaves both connections in place, and "Yes" removes the current one, connection
            ' 1, which leaves {2}.
            Using New DialogGuard(Function(f) f.Name <> "ConfigurationDialog", Answer("No"))
                dialog.DeleteButton.PerformClick()
            End Using
            Assert.Equal({1, 2}, Numbers(dialog))
            Using New DialogGuard(Function(f) f.Name <> "ConfigurationDialog", Answer("Yes"))
                dialog.DeleteButton.PerformClick()
            End Using
            Assert.Equal({2}, Numbers(dialog))
        End Using
    End Sub

    <Fact>
    Public Sub Test_Connection_before_activation_tests_the_connection_as_shown()
        AddIn.StartExcel()
        AddIn.WriteConfiguration(File.ReadAllText(Path.Combine(AddIn.ShippedConfiguration, "Insight.con")))
        ' As before activation: nothing of the configuration is loaded.
        ConfigurationManager.Instance.Clear()
        Dim messages As New List(Of String)

        ' For each other form, the guard gathers the text of every MessageLabel and then closes
        ' the form.
        Using guard As New DialogGuard(Function(f) f.Name <> "ConfigurationDialog",
                                       Sub(f)
                                           messages.Add(String.Join(" ", f.Controls.Find("MessageLabel", True).Select(Function(c) c.Text)))
                                           f.Close()
                                       End Sub), dialog = ConfigurationDialog.Instance
            dialog.Show()
            ' The first test uses the values shown. The Database edit is made between focus moves
            ' so that Leave commits it before the second test.
            dialog.TestButton.PerformClick()
            dialog.ActiveControl = dialog.Database
            dialog.Database.Text = "nosuchdb"
            dialog.ActiveControl = dialog.TestButton
            dialog.TestButton.PerformClick()

            ' The first result comes in a form other than XDIFMsgBox, and the second message
            ' carries the server's error about the changed database.
            Assert.False(guard.Closed(0).StartsWith("XDIFMsgBox"))
            Assert.Contains("""nosuchdb"" does not exist", messages(1))
        End Using
    End Sub

    <Fact>
    Public Sub The_password_boxes_follow_Password_Protect()
        AddIn.StartExcel()
        AddIn.WriteConfiguration()

        Using dialog = ConfigurationDialog.Instance
            dialog.Show()
            ' Both boxes stay disabled until Password Protect is checked, and unchecking it again
            ' also clears their text.
            Assert.False(dialog.PasswordTextBox.Enabled OrElse dialog.ConfirmTextBox.Enabled)
            dialog.PasswordProtectCheckbox.Checked = True
            Assert.True(dialog.PasswordTextBox.Enabled AndAlso dialog.ConfirmTextBox.Enabled)
            dialog.PasswordTextBox.Text = "secret"
            dialog.ConfirmTextBox.Text = "secret"
            dialog.PasswordProtectCheckbox.Checked = False
            Assert.False(dialog.PasswordTextBox.Enabled OrElse dialog.ConfirmTextBox.Enabled)
            Assert.Equal("", dialog.PasswordTextBox.Text & dialog.ConfirmTextBox.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Close_asks_to_save_a_change_and_saves_on_yes()
        AddIn.StartExcel()
        Dim con = AddIn.WriteConfiguration()

        ' There are two passes. Closing unchanged closes only the dialog, a count of 1. Closing
        ' after a change also brings up the save prompt, which is answered Yes, a count of 2.
        For Each change In {Nothing, "Changed"}
            ' Only act is given, and it tells the dialog apart from the save prompt by its type.
            Using user As New DialogGuard(act:=Sub(f)
                                                   Dim dialog = TryCast(f, ConfigurationDialog)
                                                   If dialog Is Nothing Then
                                                       Answer("Yes")(f)
                                                   Else
                                                       If change IsNot Nothing Then dialog.Desc.Text = change
                                                       dialog.CloseButton.PerformClick()
                                                   End If
                                               End Sub)
                Call New InsightRibbon().ConfigureButton_Action(Nothing)
                Assert.Equal(If(change Is Nothing, 1, 2), user.Closed.Count)
            End Using
        Next
        ' Only the second pass changed the description, so the saved file holds "Changed".
        Assert.Equal("Changed", LoadFile(con).Connections.Single().Description)
    End Sub

    <Fact>
    Public Sub Features_tab_merges_the_feature_file_and_OK_saves_the_choice_for_the_next_activation()
        ' After this activation the Visualisation feature starts out visible.
        AddIn.ActivateBehindTheLicenceCheck()
        Assert.True(Integration.CheckVisibility("Visualisation"))
        Dim con = AddIn.WriteConfiguration(File.ReadAllText(Path.Combine(AddIn.ShippedConfiguration, "Insight.con")))

        Using user As New DialogGuard(Function(f) TypeOf f Is ConfigurationDialog,
                                      Sub(f)
                                          Dim dialog = DirectCast(f, ConfigurationDialog)
                                          ' The checkbox captioned "Visualisations" controls the
                                          ' feature named "Visualisation".
                                          dialog.FeaturesFlowLayoutPanel.Controls.OfType(Of CheckBox)().Single(Function(b) b.Text = "Visualisations").Checked = False
                                          dialog.OKButton.PerformClick()
                                      End Sub)
            Call New InsightRibbon().ConfigureButton_Action(Nothing)
        End Using
        ' The next activation's loading.
        ConfigurationManager.Load()
        InsightAddIn.ResetManagers()

        Dim feature = LoadFile(con).Features.Single()
        ' The feature is saved with the name Visualisation, IsVisible False and no description.
        Assert.Equal({"Visualisation", "False", Nothing}, {feature.Name, feature.IsVisible.ToString(), feature.Description})
        ' After the reload the feature must be hidden, so the choice made in the dialog carries
        ' over to the next activation.
        Assert.False(Integration.CheckVisibility("Visualisation"))
    End Sub

End Class
