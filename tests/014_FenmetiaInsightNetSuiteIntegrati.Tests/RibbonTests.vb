Imports System.Collections.Concurrent
Imports System.IO
Imports System.Windows.Forms
Imports ExcelDna.Integration.CustomUI
Imports Fenmetia.Insight.Configuration

''' <summary>
''' The ribbon the host loads with the add-in: its XML (GetCustomUI) names callbacks that
''' NetSuiteRibbon holds, and the control the custom segment load invalidates; and its own steps
''' when the add-in has tested its connections and is activated.
''' </summary>
Public Class RibbonTests

    <Fact>
    Public Sub CustomUI_NamesOnlyTheRibbonsCallbacks_AndTheBudgetUploadSettingsControl()
        Using host As New Host()
            Dim ui = XDocument.Parse(New NetSuiteRibbon().GetCustomUI("Microsoft.Excel.Workbook"))

            Dim callbacks = ui.Descendants().Attributes().Where(Function(a) a.Name.LocalName.StartsWith("on") OrElse a.Name.LocalName.StartsWith("get")).Select(Function(a) a.Value).Distinct().ToList()
            Assert.Contains("BudgetUploadSettings_Action", callbacks)
            Assert.All(callbacks, Sub(name) Assert.NotNull(GetType(NetSuiteRibbon).GetMethod(name)))
            Assert.Contains(ui.Descendants(), Function(e) e.Attribute("id")?.Value = "BudgetUploadSettings")
        End Using
    End Sub

    <Fact>
    Public Sub ConnectionsTested_TakesTheDataCentreUrls_IssuesAndKeepsAToken_AndActivationLoadsTheCustomSegments()
        Using host As New Host(Host.ConfiguredPort)
            Dim connection = RibbonHost.NetSuiteConnection()
            Dim ui As New RibbonHost.RibbonUI()
            Call New NetSuiteRibbon().Ribbon_Loaded(ui)

            ' Connections tested: the account's data centre (asked at the configured web service) and a new token.
            NetSuiteRibbon.Insight_AddIn_ConnectionsTested(EventArgs.Empty)

            Assert.Equal({host.Server.BaseUrl, host.Server.BaseUrl}, {connection.Parameters("NetSuiteUrl").UserValue.Value, connection.Parameters("NetSuiteWebServiceUrl").UserValue.Value})
            Dim token = CStr(connection.Parameters("NetSuiteTokenId").UserValue.Value)
            Assert.False(String.IsNullOrEmpty(token))
            Assert.Null(New NetSuiteWebService(New NetSuiteCredentialManager(connection).WebServicesCredentials).GetTokenInfo().Error)
            ' Tested again: the token kept in the user's settings is checked and stays.
            NetSuiteRibbon.Insight_AddIn_ConnectionsTested(EventArgs.Empty)
            Assert.Equal(token, CStr(connection.Parameters("NetSuiteTokenId").UserValue.Value))
            ' A kept token NetSuite no longer takes (its secret wrong) is replaced by a new one.
            Dim settings As New UserSettingsService(RegistryManager.ConfigurationFile)
            settings.Load()
            settings.AddConnectionSetting(1, "NetSuiteTokenSecret", "revoked", EncryptionAlgorithm.Rijndael)
            settings.Save()
            NetSuiteRibbon.Insight_AddIn_ConnectionsTested(EventArgs.Empty)
            Assert.NotEqual(token, CStr(connection.Parameters("NetSuiteTokenId").UserValue.Value))
            Assert.Null(New NetSuiteWebService(New NetSuiteCredentialManager(connection).WebServicesCredentials).GetTokenInfo().Error)

            ' Activated: the budget custom segments load in the background, then the ranges button is asked again.
            NetSuiteRibbon.InsightAddIn_Activated(EventArgs.Empty)
            Dim started = Date.Now
            While Not ui.Invalidated.Contains("BudgetUploadSettings") AndAlso Date.Now < started.AddSeconds(30)
                Threading.Thread.Sleep(50)
            End While
            Dim region As CustomSegmentInfo = Nothing
            Assert.True(CustomSegmentManager.TryGetCustomSegment("Region", region))
            Assert.Equal({"North", "South"}, region.CustomRecordValues.Keys.OrderBy(Function(k) k))
            Assert.True(New NetSuiteRibbon().EnableMappingControl(Nothing))
        End Using
    End Sub

    ''' <summary>The texts a form shows (its title first).</summary>
    Private Shared Function Texts(control As Control) As IEnumerable(Of String)
        Return {control.Text}.Concat(control.Controls.Cast(Of Control).SelectMany(AddressOf Texts)).Where(Function(t) Not String.IsNullOrWhiteSpace(t))
    End Function

    <Fact>
    Public Sub BudgetUpload_PressedOnTheRibbon_UploadsTheChosenSheet_AndWritesTheSummary()
        Using host As New Host(Host.ConfiguredPort)
            Dim ribbon = RibbonHost.Start()
            BudgetTests.DefineRanges(host, BudgetTests.BudgetSheet(host, "North", {"6000", 10, 11}), "$A$2")

            ' The user: ticks the sheet and presses Upload, confirms the account; any other form is noted and closed.
            Dim others As New List(Of String), seen As New HashSet(Of Form)
            Dim started = Date.Now
            Using user As New Timer With {.Interval = 100}
                AddHandler user.Tick,
                    Sub()
                        For Each form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible AndAlso Not seen.Contains(f)).ToList()
                            seen.Add(form)
                            If form.Controls.Find("SheetsDataGridView", True).Any() Then
                                Dim grid = DirectCast(form.Controls.Find("SheetsDataGridView", True).Single(), DataGridView)
                                grid.Rows.Cast(Of DataGridViewRow).Single(Function(r) CStr(r.Cells("SheetName").Value) = "North").Cells("Selected").Value = True
                                ' Clicked from the form's message loop, not inside this tick (a timer does not tick inside its own tick).
                                form.BeginInvoke(New Action(AddressOf DirectCast(form.Controls.Find("ButtonUpload", True).Single(), Button).PerformClick))
                            ElseIf form.Text = "Budget Upload Confirmation" Then
                                form.BeginInvoke(New Action(AddressOf form.Controls.OfType(Of Button).Single(Function(b) b.Text = "OK").PerformClick))
                            ElseIf Not TypeOf form.Controls(0) Is Global.Fenmetia.Insight.ProgressUserControl Then
                                others.Add(String.Join(" | ", Texts(form)))
                                form.Close()
                            End If
                        Next
                        If Date.Now > started.AddSeconds(60) Then Application.OpenForms.Cast(Of Form).ToList().ForEach(Sub(f) f.Close())
                    End Sub
                user.Start()
                RibbonHost.Press(ribbon, "BudgetUpload")
            End Using

            Assert.True(others.Count = 0, String.Join(vbLf, others))
            Dim budget = host.Records("Budget").Single(Function(b) Host.Field(b, "internalId") <> "1")
            Assert.Equal({"2", "10", "11"}, {Host.RefId(budget, "account"), Host.Field(budget, "periodAmount1"), Host.Field(budget, "periodAmount2")})
            Assert.Equal("Budget Upload Summary", host.Application.ActiveSheet.Name)
        End Using
    End Sub

End Class
