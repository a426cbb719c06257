Imports System.IO
Imports Fenmetia.Insight.Configuration

''' <summary>
''' The add-ins' start, host/InsightHost (Excel's and Excel-DNA's part), run as its own process with
''' the shipped configuration: the NetSuite ribbon comes with the add-in, and its uploads wait for
''' the add-in's activation, which the licence check refuses without a licence.
''' </summary>
Public Class HostTests

    ''' <summary>Runs the host with a script of commands; gives its output.</summary>
    Private Shared Function RunHost(ParamArray commands As String()) As String
        Dim root = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not Directory.Exists(Path.Combine(root.FullName, "host", "InsightHost"))
            root = root.Parent
        End While
        Dim script = Path.GetTempFileName()
        File.WriteAllLines(script, commands)
        Dim host = Path.Combine(root.FullName, "host", "InsightHost", "bin", "Debug", "net48", "InsightHost.exe")
        ' The registry values setup writes: the shipped configuration.
        Dim config = Path.Combine(root.FullName, "015_FenmetiaInsight", "config")
        RegistryManager.SetValue("ProviderFile", Path.Combine(config, "Providers.xml"))
        RegistryManager.SetValue("ConfigurationFile", Path.Combine(config, "Insight.con"))
        RegistryManager.SetValue("ConfigPath", Path.Combine(config, "Config"))
        RegistryManager.SetValue("FeatureFile", Path.Combine(config, "Features.xml"))
        Dim start As New Diagnostics.ProcessStartInfo("mono", $"""{host}"" ""{script}""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using process = Diagnostics.Process.Start(start)
            Dim errors = process.StandardError.ReadToEndAsync()
            Dim output = process.StandardOutput.ReadToEndAsync()
            If Not process.WaitForExit(120000) Then process.Kill()
            Return output.Result & errors.Result
        End Using
    End Function

    <Fact>
    Public Sub TheHost_LoadsTheNetSuiteRibbon_WhoseUploadsWaitForActivation()
        Dim output = RunHost("controls", "press BudgetUpload", "quit")

        Assert.Matches("ready: \d+ add-in\(s\), [1-9]\d* ribbon\(s\)", output)
        Assert.Contains("BudgetUpload (hidden) (disabled)", output)
        Assert.Contains("PostToNetSuite (hidden) (disabled)", output)
        Assert.Contains("The control BudgetUpload can't be pressed now.", output)
    End Sub

End Class
