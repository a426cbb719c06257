Imports System.IO
Imports Fenmetia.Insight.Interfaces.Excel
Imports NetSuiteStandIn

' One test at a time: the Excel provider and NetSuiteWebService's sign-in are process-wide.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the ribbon's jobs run on, as the add-in sets it up: the in-process Excel (the stand-in
''' that CreateObject("Excel.Application") gives) through the 012 provider, registered as
''' ExcelProviders.Application, with a new workbook; and the NetSuite stand-in on a loopback port
''' with the credentials a connection gives (NetSuiteCredentialManager's output).
''' </summary>
Public NotInheritable Class Host
    Implements IDisposable

    Public ReadOnly Application As IApplication
    Public ReadOnly Workbook As IWorkbook
    Public ReadOnly Server As NetSuiteServer

    ''' <summary>Starts the stand-in on <paramref name="port"/> (a free one by default).</summary>
    Public Sub New(Optional port As Integer = 0)
        Dim excel = CreateObject("Excel.Application")
        ExcelDna.Integration.ExcelDnaUtil.Application = excel
        ' The add-in's macro the ribbon's commands run to see that Excel is ready (Excel-DNA registers it).
        excel.RegisterMacro("ExcelCallBackTest", New Action(AddressOf Global.Fenmetia.Insight.MenuItems.ExcelCallBackTest))
        Application = New Global.Fenmetia.Insight.ExcelDnaCOMProvider.Application(excel, True)
        Global.Fenmetia.Insight.Configuration.ExcelProviders.Application = Application
        Global.Fenmetia.Insight.Configuration.ExcelProviders.SpreadsheetGearApplication = New Global.Fenmetia.Insight.SpreadsheetGearProvider.Application()
        Global.Fenmetia.Insight.Globals.ApplicationInformation = New Global.Fenmetia.Insight.ApplicationInfo(New Version(1, 0, 0, 0), "64-bit", Nothing, "", Nothing)
        Workbook = Application.Workbooks.Add()
        Server = New NetSuiteServer(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed.xml"))
        Server.Start(port)
    End Sub

    ''' <summary>
    ''' The port of the web service the calls made before sign-in go to (013's setting
    ''' Insight_NetSuite_Netsuite_WebServices_NetSuiteService, in this project's App.config).
    ''' </summary>
    Public Shared ReadOnly Property ConfiguredPort As Integer
        Get
            Dim section = DirectCast(Global.System.Configuration.ConfigurationManager.GetSection("applicationSettings/Fenmetia.Insight.NetSuite.My.MySettings"), Global.System.Configuration.ClientSettingsSection)
            Return New Uri(section.Settings.Get("Insight_NetSuite_Netsuite_WebServices_NetSuiteService").Value.ValueXml.InnerText).Port
        End Get
    End Property

    Public Function Credential() As NetSuiteWebServiceCredential
        Return New NetSuiteWebServiceCredential(Server.BaseUrl, Server.BaseUrl, "jane.smith@example.com", "Passw0rd!", "TSTDRV1234", "3",
                                                "insight-consumer-key", "insight-consumer-secret", "insight-token-id", "insight-token-secret", Nothing)
    End Function

    Public Function Service() As NetSuiteWebService
        Return New NetSuiteWebService(Credential())
    End Function

    ''' <summary>A sheet of the workbook named <paramref name="name"/>, filled row by row from A1.</summary>
    Public Function Sheet(name As String, ParamArray rows As Object()()) As IWorksheet
        Dim target As IWorksheet = If(Workbook.Worksheets.Count = 1 AndAlso Workbook.Worksheets(0).Name.StartsWith("Sheet"), Workbook.Worksheets(0), Workbook.Worksheets.Add())
        target.Name = name
        For r = 0 To rows.Length - 1
            For c = 0 To rows(r).Length - 1
                If rows(r)(c) IsNot Nothing Then target.Cells(r + 1, c + 1).Value = rows(r)(c)
            Next
        Next
        target.Activate()
        Return target
    End Function

    Public Function Records(kind As String) As IList(Of XElement)
        Return Server.Records(kind)
    End Function

    Public Shared Function RefId(record As XElement, name As String) As String
        Return record.Elements().FirstOrDefault(Function(e) e.Name.LocalName = name)?.Attribute("internalId")?.Value
    End Function

    Public Shared Function Field(record As XElement, name As String) As String
        Return If(record.Attribute(name)?.Value, record.Elements().FirstOrDefault(Function(e) e.Name.LocalName = name)?.Value)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
        Application.Dispose()
    End Sub
End Class
