''' <summary>
''' The configuration dialog over the .con file the registry names (the ribbon's Configure).
''' </summary>
<Collection("AddIn")>
Public Class ConfigurationDialogTests

    Private Shared Function LoadFile(fileName As String) As RootInfo
        Dim file As New ConfigurationFile(fileName, False)
        file.Load()
        Return file.RootInfo
    End Function

    <Fact>
    Public Sub Configure_saves_a_new_connection_and_the_add_in_takes_it_up()
        AddIn.StartExcel()
        Dim con = AddIn.WriteConfiguration()
        Dim shownFile As String = Nothing

        Using user As New DialogGuard(Function(f) TypeOf f Is ConfigurationDialog,
                                      Sub(f)
                                          Dim dialog = DirectCast(f, ConfigurationDialog)
                                          shownFile = dialog.ConnectionFileNameTextBox.Text
                                          dialog.NewButton.PerformClick()
                                          dialog.Desc.Text = "Second"
                                          dialog.OKButton.PerformClick()
                                      End Sub)
            Call New InsightRibbon().ConfigureButton_Action(Nothing)
        End Using

        Assert.Equal(con, shownFile)
        Dim connections = LoadFile(con).Connections
        Assert.Equal({1, 2}, connections.Select(Function(c) c.ConnectionNo))
        Assert.Equal("Second", connections(1).Description)
        Assert.Equal("PostgreSQL", connections(1).DataProviderName)
        Assert.Equal({1, 2}, ConnectionManager.Connections.Select(Function(c) c.ConnectionNo).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub A_password_protected_file_keeps_its_connections_encrypted()
        AddIn.StartExcel()
        Dim con = AddIn.WriteConfiguration()

        Using dialog = ConfigurationDialog.Instance
            dialog.Show()
            dialog.PasswordProtectCheckbox.Checked = True
            dialog.PasswordTextBox.Text = "secret"
            dialog.ConfirmTextBox.Text = "secret"
            dialog.OKButton.PerformClick()
        End Using

        Dim saved = LoadFile(con)
        Assert.Null(saved.Connections)
        Assert.Equal(1, saved.EncryptedConnections.GetData("secret").Single().ConnectionNo)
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

End Class
