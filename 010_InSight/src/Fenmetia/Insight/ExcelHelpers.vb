Imports System.Reflection
Imports System.Diagnostics
Imports Fenmetia.Insight.Interfaces.Excel
Imports Fenmetia.Insight.Configuration
Imports System.Text.RegularExpressions

Namespace Fenmetia.Insight
''' <summary>
''' Provides utility functions for working with Excel.
''' </summary>
''' <remarks></remarks>
Public Class ExcelHelpers

    ''' <summary>
    ''' The 2010 ribbon namespace is swapped for the 2007 one when the reported version is below 14.
    ''' </summary>
    Private Const Excel2010Ribbon As String = "http://schemas.microsoft.com/office/2009/07/customui"
    Private Const Excel2007Ribbon As String = "http://schemas.microsoft.com/office/2006/01/customui"
    Private Const CustomUIResolveErrorMessage As String = "Error resolving CustomUI XML: "

    ''' <summary>
    ''' The Universal Date Format.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const UniversalExcelDateFormat As String = "m/d/yyyy"

    ''' <summary>
    ''' Gets the version of Excel getting run.
    ''' </summary>
    ''' <param name="application">The Excel Application, in interfaced form.</param>
    ''' <remarks></remarks>
    Public Shared Function GetExcelVersion(ByVal application As IApplication) As Double

        'GET EXCEL VERSION
        If _excelVersion Is Nothing Then
            ' Letters are stripped so that a version string with letters in it can still convert
            ' to a number.
            Dim version As String = application.Version
            version = Regex.Replace(version, "[a-z]", "", RegexOptions.IgnoreCase)

            ' The result is cached for the whole process after the first call, so later calls
            ' ignore their application argument.
            _excelVersion = version.ToDouble()
        End If
        Return _excelVersion.Value
    End Function
    Private Shared _excelVersion As Double?

    ''' <summary>
    '''Gets the version of the Excel Application, in assembly format.
    ''' </summary>
    ''' <param name="application">The Excel Application, in interfaced form.</param>
    ''' <remarks></remarks>
    Public Shared Function GetExcelAssemblyVersion(ByVal application As IApplication) As Version
        ' Cached after the first call. Letters are not stripped here, so Version and Build must
        ' both be numeric. For example, "16.0" and build 4266 give 16.0.4266.
        If _excelAssemblyVersion Is Nothing Then
            Dim str As String = _
                    String.Format("{0}.{1}", _
                    application.Version, _
                    application.Build)
            _excelAssemblyVersion = New Version(str)
        End If
        Return _excelAssemblyVersion
    End Function
    Private Shared _excelAssemblyVersion As Version = Nothing

    ''' <summary>
    ''' Returns tyhe default date format for the current culture.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function GetDefaultDateFormat() As String
        ' Uses the culture of the calling thread, not any workbook setting.
        Return System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern
    End Function

    ''' <summary>
    ''' Inserts the product name into the custom UI XML
    ''' </summary>
    ''' <param name="customUI">The raw XML</param>
    Public Shared Function GetResolvedCustomUI(ByVal customUI As String) As String
        ' Resolves against the shared application from ExcelProviders.
        Return GetResolvedCustomUI(customUI, ExcelProviders.Application)
    End Function

    ''' <summary>
    ''' Inserts the product name into the custom UI XML
    ''' </summary>
    ''' <param name="application">The Application this code is running in.</param>
    ''' <param name="customUI">The raw XML</param>
    Public Shared Function GetResolvedCustomUI(ByVal customUI As String, ByVal application As IApplication) As String
        Dim resolvedXML As String

        'If using Excel 2010, works as it, else with stock 2007
        Dim excelVersion As Double = GetExcelVersion(application)

        ' Versions 14 and above keep the 2010 namespace and the autoScale attribute.
        If excelVersion >= 14 Then
            resolvedXML = customUI

            'Fix an issue in Excel 2013
            If excelVersion = 15 Then
                ' Only version 15 receives the product name in upper case.
                resolvedXML = resolvedXML.Replace("{ProductName}", AppSettingshelpers.ProductName.ToUpper)
            Else
                resolvedXML = resolvedXML.Replace("{ProductName}", AppSettingshelpers.ProductName)
            End If

        Else

            'Adjust the XMLNamespace and autoScale
            resolvedXML = customUI.Replace(Excel2010Ribbon, Excel2007Ribbon)
            ' The autoScale attribute is removed only on this path, together with the namespace
            ' swap.
            resolvedXML = resolvedXML.Replace("autoScale=""true""", "")

            'Do the resolve
            resolvedXML = resolvedXML.Replace("{ProductName}", AppSettingshelpers.ProductName)
        End If

        'Loop through each group's ID, inserting strings
        Dim helper As New XMLManager(resolvedXML)
        ' idQ values lose their first two characters, which matches the "x:" prefix added back in
        ' ApplyLanguageResourcesToCustomUI. Union means a name found both ways is processed once.
        For Each id As String In helper.GetElementAttributeValues("group", "id").Union(helper.GetElementAttributeValues("group", "idQ").Select(Function(s) s.Substring(2)))
            ' The resource name drops every "Group" from the id, so "SalesGroup" reads
            ' "Ribbon\Sales". The XML is parsed again on each pass because resolvedXML is
            ' reassigned.
            resolvedXML = ApplyLanguageResourcesToCustomUI(resolvedXML, id, "Ribbon\" + id.Replace("Group", ""))
        Next

        'Done
        Return resolvedXML
    End Function

    ''' <summary>
    ''' Returns xmlText unchanged when the group is absent or any exception occurs. Failures are
    ''' only written to the trace.
    ''' </summary>
    Public Shared Function ApplyLanguageResourcesToCustomUI(ByVal xmlText As String, ByVal groupName As String, ByVal resourceFileName As String) As String
        Try
            'resolve settings
            Dim xmlManager As New XMLManager(xmlText)

            Dim idAttributeName As String = "id"
            Dim idAttributeValue As String = groupName
            ' Falls back to an idQ match with the "x:" prefix when no group has a plain id equal
            ' to groupName.
            If Not xmlManager.ContainsElement("group", idAttributeName, idAttributeValue) Then

                idAttributeName = "idQ"
                idAttributeValue = "x:" + groupName
            End If

            'Shortcircuit here if the target group is absent
            If xmlManager.ContainsElement("group", idAttributeName, idAttributeValue) Then

                Dim groupStrings As IDictionary(Of String, String) = ResourceHelper.GetStrings(resourceFileName)

                Dim controlStrings As New Dictionary(Of String, IDictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
                For Each entry As KeyValuePair(Of String, String) In groupStrings
                    ' Keys split on underscore, and only the first two parts are used.
                    ' "Group_label" sets the group's label. "btnRefresh_label" sets label on the
                    ' child with id btnRefresh. Keys without an underscore are ignored.
                    Dim parts As String() = entry.Key.Split(New Char() {"_"c})
                    If parts.HasAtLeast(2) Then
                        If parts(0) = "Group" Then

                            'child group lines
                            xmlManager.SetAttributeValue("group", idAttributeName, idAttributeValue, parts(1), entry.Value)
                        Else

                            'all other controls
                            If Not controlStrings.ContainsKey(parts(0)) Then Call controlStrings.Add(parts(0), New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))
                            ' Keys are case-insensitive, so a later duplicate key overwrites an
                            ' earlier one.
                            controlStrings(parts(0))(parts(1)) = entry.Value.XMLEncodeX
                        End If
                    End If
                Next
                ' Child controls are matched on their id attribute within the resolved group.
                xmlManager.ReplaceChildAttributes("group", idAttributeName, "id", idAttributeValue, controlStrings)

                xmlText = xmlManager.XMLText
            Else

                Trace.WriteLine(String.Format("{0}expected group '{1}' is missing", CustomUIResolveErrorMessage, idAttributeValue))

            End If

        Catch ex As IO.IOException

            ' IO errors are traced without the CustomUI prefix.
            Trace.WriteLine(ex.Message, "Error")

        Catch ex As Exception

            Trace.WriteLine(CustomUIResolveErrorMessage + ex.Message, "Error")

        End Try

        Return xmlText
    End Function

End Class
End Namespace
