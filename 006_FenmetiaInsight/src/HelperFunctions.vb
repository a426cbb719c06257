Imports System.IO
Imports System.ServiceModel
Imports System.ServiceModel.Description

Public Class HelperFunctions

    Public Shared Property ReloadRequired As Boolean = False
    Public Shared Property ConnectionFilePath As String = Nothing

    Public Shared Sub OpenServiceChannels()
        ' The hosts are opened on a task and the caller blocks on Wait, so both services are
        ' listening before this returns. An exception from Open resurfaces from Wait.
        Task.Factory.StartNew(Sub()
                                  ' Start the Credentials Service
                                  Dim credServiceBinding As New NetNamedPipeBinding
                                  Dim credServiceUri As New Uri("net.pipe://localhost/Credentials")
                                  Dim credServiceHost As New ServiceHost(GetType(CredentialsService), credServiceUri)
                                  ' Fault messages sent to clients carry full exception details.
                                  CType(credServiceHost.Description.Behaviors(GetType(ServiceDebugBehavior)), ServiceDebugBehavior).IncludeExceptionDetailInFaults = True
                                  ' Endpoints named in the program's configuration take the named pipe's place.
                                  If credServiceHost.Description.Endpoints.Count = 0 Then credServiceHost.AddServiceEndpoint(GetType(Configuration.ICredentialsService), credServiceBinding, credServiceUri)
                                  credServiceHost.Open()

                                  Dim licServiceUri As New Uri("net.pipe://localhost/Licensing")
                                  Dim licServiceHost As New ServiceHost(GetType(LicenceService), licServiceUri)
                                  CType(licServiceHost.Description.Behaviors(GetType(ServiceDebugBehavior)), ServiceDebugBehavior).IncludeExceptionDetailInFaults = True
                                  ' The licensing host reuses the same named-pipe binding under
                                  ' its own address.
                                  If licServiceHost.Description.Endpoints.Count = 0 Then licServiceHost.AddServiceEndpoint(GetType(Configuration.ILicenceService), credServiceBinding, licServiceUri)
                                  licServiceHost.Open()
                              End Sub).Wait()

    End Sub

    Public Shared Sub ReloadConnectionFileIfRequired()
        If ReloadRequired Then
            ' A failed reload leaves the flag set, so the next call tries again; only a success
            ' clears it.
            ReloadRequired = Not ReloadConnectionFile()
        End If
    End Sub

    Public Shared Function ReloadConnectionFile() As Boolean
        ' Reset the connection file and licence info
        Configuration.ConfigurationManager.Instance.ConnectionInfos.Clear()
        Configuration.ConfigurationManager.Instance.LicenseInfos.Clear()

        ' The first argument naming an existing ".con" file wins. For example, the arguments
        ' "app.exe a.txt b.con c.con", with all files present, pick b.con.
        For Each s In Environment.GetCommandLineArgs()
            If File.Exists(s) AndAlso Path.GetExtension(s) = ".con" Then
                ConnectionFilePath = s
                Exit For
            End If
        Next

        ' With no matching argument, a path found by an earlier call is still used, so the reload
        ' succeeds as long as any run has found one.
        If Not String.IsNullOrWhiteSpace(ConnectionFilePath) Then
            Configuration.ConfigurationManager.Instance.LoadFile(New Configuration.ConfigurationFile(ConnectionFilePath), False)
            Return True
        End If

        Return False
    End Function
End Class
