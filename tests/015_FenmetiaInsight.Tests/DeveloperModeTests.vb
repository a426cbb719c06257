Imports ExcelDna.Integration

''' <summary>
''' Developer mode (the ribbon's checkbox): the configuration is reloaded and the functions built
''' again, and while it is on the configuration files are watched for changes.
''' </summary>
<Collection("AddIn")>
Public Class DeveloperModeTests

    Private Shared Function FunctionsXml(name As String) As String
        Return "<RootInfo><Functions><Function Name=""" & name & """ ConnectionNo=""1"">
  <Query><QueryText>SELECT COUNT(*) FROM customers WHERE region = @Region</QueryText></Query>
  <Parameters><Parameter Name=""Region"" DefaultValue=""North"" /></Parameters>
</Function></Functions></RootInfo>"
    End Function

    <Fact>
    Public Sub Developer_mode_rebuilds_the_functions_and_watches_the_configuration_files()
        AddIn.ActivateBehindTheLicenceCheck()
        Dim con = AddIn.WriteConfiguration(File.ReadAllText(Path.Combine(AddIn.ShippedConfiguration, "Insight.con")))
        Dim functionFile = Path.Combine(Path.GetDirectoryName(con), "Config", "Regions.function")
        File.WriteAllText(functionFile, FunctionsXml("REGIONCOUNT"))
        Dim ribbon As New InsightRibbon()

        Using guard As New DialogGuard()
            ribbon.DeveloperModeCheckBox_Action(Nothing, True)
            Try
                ExcelAsyncUtil.RunQueuedMacros(Sub(ex) Throw ex)
                Assert.True(ribbon.DeveloperModeCheckBox_Pressed(Nothing))
                Assert.Equal(2.0, CDbl(ExcelIntegration.Functions("REGIONCOUNT").DynamicInvoke("North")))

                ' A changed function file reloads the configuration and builds the functions again.
                File.WriteAllText(functionFile, FunctionsXml("REGIONCUSTOMERS"))
                Assert.True(AddIn.RunMessageLoopUntil(Function() ExcelIntegration.Functions.ContainsKey("REGIONCUSTOMERS")))
                Assert.Equal(2.0, CDbl(ExcelIntegration.Functions("REGIONCUSTOMERS").DynamicInvoke("North")))
            Finally
                ribbon.DeveloperModeCheckBox_Action(Nothing, False)
            End Try
            Assert.Empty(guard.Closed)
        End Using
    End Sub

End Class
