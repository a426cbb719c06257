' Builds plain-text diagnostic blocks describing a connection, the product and Excel versions, and
' the current context. Each public block is a header line followed by body lines that PrefixLines
' indents by two spaces. Environment lookups return "?" on any exception, so one unavailable value
' does not stop the context text from being built.
Imports System.IO
Imports Microsoft.VisualBasic.Devices
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
Public Class TraceHelper

    Private Shared Function GetAvailableMemory() As String
        Try
            Dim ci As New ComputerInfo
            Return MemoryHelpers.GetMemoryDescription(CType(ci.AvailablePhysicalMemory, Int64))
        Catch
            Return "?"
        End Try
    End Function

    Private Shared Function GetConfigurationFileName() As String
        Try
            Return Path.GetFileName(RegistryManager.ConfigurationFile)
        Catch
            Return "?"
        End Try
    End Function

    Private Shared Function GetWorkBookName() As String
        Try
            Return ExcelProviders.Application.ActiveWorkbook.Name
        Catch
            Return "?"
        End Try
    End Function

    Private Shared Function PrefixLines(ByVal text As String, ByVal prefix As String) As String
        ' Splitting on both the CR and LF characters with RemoveEmptyEntries stops CRLF pairs from
        ' producing blank lines, but it also drops genuine blank lines and the trailing newline:
        ' "a\r\nb\r\n" with "  " becomes "  a\r\n  b".
        Dim lines As String() = text.Split(Environment.NewLine.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
        Return String.Join(Environment.NewLine, lines.Select(Function(ByVal ln As String) String.Format("{0}{1}", prefix, ln)))
    End Function

#Region " Connection Info "

    Public Shared Function GetConnectionInfoText(ByVal target As Connection) As String

        ' Description, timeout and max records always appear; the user name, server, database and
        ' provider lines appear only when set.
        Dim result As String = String.Format("Description: {0}{1}", target.Description, Environment.NewLine)
        If Not String.IsNullOrEmpty(target.UserName) Then
            result &= String.Format("UserName: {0}{1}", target.UserName, Environment.NewLine)
        End If
        If Not String.IsNullOrEmpty(target.Server) Then
            result &= String.Format("Server: {0}{1}", target.Server, Environment.NewLine)
        End If
        If Not String.IsNullOrEmpty(target.Database) Then
            result &= String.Format("Database: {0}{1}", target.Database, Environment.NewLine)
        End If
        If target.DataProvider IsNot Nothing Then
            result &= String.Format("DataProvider: {0}{1}", target.DataProvider.Description, Environment.NewLine)
        End If
        result &= String.Format("Query Timeout: {0}{1}", target.CommandTimeout, Environment.NewLine)
        result &= String.Format("Max Records: {0}{1}", target.MaxRecords, Environment.NewLine)

        ' A Nothing Parameters collection makes the condition Nothing, which If treats as False,
        ' so no parameter lines are written.
        If target.Parameters?.Any(Function(p) p.IsVisible) Then
            ' Visible parameters are gathered into a separate collection before their user values
            ' are defaulted and evaluated; parameters still missing a value are left out.
            Dim params As New ParameterCollection
            params.AddRange(target.Parameters.Where(Function(p) p.IsVisible).DeepClone(), False)
            params.DefaultUserValues(True, True)
            params.EvaluateUserValues(target.DataProvider?.ParameterPrefix)
            For Each param In params
                If Not param.UserValue.IsMissing Then
                    result &= String.Format("Parameter {0}: {1}{2}", param.Name, param.UserValue.Value, Environment.NewLine)
                End If
            Next
        End If

        result = PrefixLines(result, "  ")
        ' The header naming the connection number stays unindented; the body ends without a
        ' trailing newline because PrefixLines drops it.
        Return String.Format("Connection Information for Connection {0}:{1}", target.ConnectionNo, Environment.NewLine) & String.Format("{0}", result)

    End Function

#End Region

#Region " Version Info "

    Public Shared Function GetVersionInfo(includeHeader As Boolean) As String
        ' ToString(3) keeps major, minor and build; the date prints as the day, short month name
        ' and four-digit year.
        Return If(includeHeader, $"Version Information:{Environment.NewLine}", "") &
               $"{AppSettingshelpers.ProductName}: {Globals.ApplicationInformation.Version.ToString(3)} ({Globals.ApplicationInformation.Version.ToDate():d MMM yyyy}){Environment.NewLine}" &
               $"Microsoft Excel: {Globals.ApplicationInformation.ExcelVersion} ({Globals.ApplicationInformation.Bitness})"
    End Function

#End Region

#Region " Context Info "

    Public Shared Function GetContextInformationText() As String
        ' The version block is taken without its own header so it sits under the single Context
        ' Information header.
        Dim result As String =
        $"{GetVersionInfo(False)}{Environment.NewLine}" &
        $"Workbook Name: {GetWorkBookName()}{Environment.NewLine}" &
        $"Config File: {GetConfigurationFileName()}{Environment.NewLine}" &
        $"Available RAM: {GetAvailableMemory()}"
        result = PrefixLines(result, "  ")
        Return String.Format("Context Information:{0}", Environment.NewLine) & String.Format("{0}", result)
    End Function

#End Region

End Class
End Namespace
