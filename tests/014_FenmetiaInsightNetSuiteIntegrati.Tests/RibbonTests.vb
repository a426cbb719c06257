''' <summary>
''' The ribbon the host loads with the add-in: its XML (GetCustomUI) names callbacks that
''' NetSuiteRibbon holds, and the control the custom segment load invalidates.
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

End Class
