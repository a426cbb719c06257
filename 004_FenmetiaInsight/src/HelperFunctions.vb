' Finds a ".con" file among the process's command-line arguments and loads it into the
' configuration manager, after clearing the connection and license information. A shared flag puts
' off this reload until the next call to ReloadConnectionFileIfRequired. The license checker sets
' that flag when it terminates and calls the method when it starts.
Imports Fenmetia.Insight.Configuration
Imports System.IO

Public Class HelperFunctions
    Public Shared Property ReloadRequired As Boolean = False
    Public Shared Property ConnectionFilePath As String = Nothing
    Public Shared Sub ReloadConnectionFileIfRequired()
        If ReloadRequired Then
            ' The flag stays set when no connection file was found, so a later call tries again.
            ReloadRequired = Not ReloadConnectionFile()
        End If
    End Sub
    ''' <summary>Reload connection file info and load files</summary>
    ''' <returns>TRUE - connection file is found and loaded. FALSE - no connection file</returns>
    Public Shared Function ReloadConnectionFile() As Boolean
        ' Both collections are cleared before the search, so they stay empty when no file is
        ' found.
        ConfigurationManager.Instance.ConnectionInfos.Clear()
        ConfigurationManager.Instance.LicenseInfos.Clear()
        ' The first matching argument wins. If none matches, ConnectionFilePath keeps its earlier
        ' value, and a file found on an earlier call is loaded again.
        For Each arg In Environment.GetCommandLineArgs()
            If File.Exists(arg) AndAlso Path.GetExtension(arg) = ".con" Then
                ConnectionFilePath = arg
                Exit For
            End If
        Next
        If Not String.IsNullOrWhiteSpace(ConnectionFilePath) Then
            ConfigurationManager.Instance.LoadFile(New ConfigurationFile(ConnectionFilePath))
            ReloadConnectionFile = True
        Else
            ReloadConnectionFile = False
        End If
    End Function
End Class
