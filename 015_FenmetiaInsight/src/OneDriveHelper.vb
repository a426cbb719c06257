' Translates a OneDrive web URL into a path under a locally synced folder, using the sync mount
' points that the current user's registry lists under the OneDrive provider key. Mount points are
' read lazily and tried in order; the first one whose URL namespace prefixes the URL, and which
' passes the folder-scope name check, determines the result. The remaining URL segments are
' unescaped and appended to that mount point's local path. An empty string means that nothing
' matched or that the input was not a usable absolute web URL.
Imports ExcelDna.Integration
Imports Microsoft.Win32
Imports System.Collections.Generic
Imports System.IO

Namespace Fenmetia.Insight
Public Class OneDriveHelper

    ''' <summary>
    ''' Marked for explicit registration with ExcelDna, so it is not picked up by the automatic scan
    ''' of exported functions.
    ''' </summary>
    <ExcelFunctionAttribute(ExplicitRegistration:=True)>
    Public Shared Function MapPath(url As String) As String
        ' The registry iterator is lazy, so subkeys are read only until the first match is found.
        Return MapPath(url, GetMountPointsFromRegistry)
    End Function

    Public Shared Function MapPath(url As String, mountPoints As IEnumerable(Of MountPointInfo)) As String

        Dim targetUri As Uri = Nothing
        ' Relative or unparsable strings and file URIs both return an empty string.
        If Not Uri.TryCreate(url, UriKind.Absolute, targetUri) OrElse targetUri.IsFile Then
            Return String.Empty
        End If

        Dim result As String = String.Empty
        For Each mountPoint In mountPoints

            ' Entries lacking a local path or a namespace are skipped, because caller-supplied
            ' lists are not filtered the way the registry reader filters its own entries.
            If String.IsNullOrEmpty(mountPoint.MountPoint) OrElse mountPoint.UrlNamespace Is Nothing Then Continue For

            ' This is a textual prefix test on the escaped absolute form, so the namespace and the
            ' URL must use the same escaping and casing to match.
            If targetUri.AbsoluteUri.StartsWith(mountPoint.UrlNamespace.AbsoluteUri) Then

                Dim folderName As String = String.Empty

                Dim urlNamespaceSegments As Integer = mountPoint.UrlNamespace.Segments.Length

                If mountPoint.IsFolderScope Then
                    ' A URL that ends at the namespace has no shared-folder segment, so this mount
                    ' point cannot apply.
                    If targetUri.Segments.Length <= urlNamespaceSegments Then Continue For
                    ' For example, a next segment of "Team%20A/" gives " - Team A". That segment
                    ' is then consumed, so it is not repeated in the local path.
                    folderName = $" - {Uri.UnescapeDataString(targetUri.Segments(urlNamespaceSegments)).TrimEnd("/"c)}"
                    urlNamespaceSegments += 1
                End If

                ' For example, a mount point such as C:\Sync\Org - Team A matches only if the
                ' URL's folder segment is Team A, compared case-insensitively.
                If mountPoint.IsFolderScope AndAlso
                   Not mountPoint.MountPoint.EndsWith(folderName, StringComparison.OrdinalIgnoreCase) Then
                    ' direct match is required for folder scopes
                    Continue For
                End If

                result = mountPoint.MountPoint
                ' For example, the leftover segments "Reports/" and "x.xlsx" yield <mount
                ' point>\Reports\x.xlsx. With no leftover segments the result is the mount point
                ' itself.
                For i = urlNamespaceSegments To targetUri.Segments.Length - 1
                    result = Path.Combine(result, Uri.UnescapeDataString(targetUri.Segments(i)).TrimEnd("/"c))
                Next

                ' The first match wins, so the order of the registry subkeys decides between
                ' overlapping namespaces.
                Exit For

            End If
        Next

        Return result

    End Function

    ''' <summary>
    ''' An immutable description of one sync root: its local path, whether it holds a single shared
    ''' folder, and the web URL it mirrors.
    ''' </summary>
    Public Class MountPointInfo
        Public Sub New(ByVal mountPoint As String, ByVal isFolderScope As Boolean, ByVal urlNamespace As Uri)
            _MountPoint = mountPoint
            _IsFolderScope = isFolderScope
            _UrlNamespace = urlNamespace
        End Sub

        Public ReadOnly Property MountPoint As String
        Public ReadOnly Property IsFolderScope As Boolean
        Public ReadOnly Property UrlNamespace As Uri
    End Class

    ''' <summary>
    ''' An iterator, so the provider key stays open while the caller enumerates and is closed when
    ''' the enumeration ends or is abandoned early. A missing key yields no entries.
    ''' </summary>
    Public Shared Iterator Function GetMountPointsFromRegistry() As IEnumerable(Of MountPointInfo)

        Using regMountPoints As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\SyncEngines\Providers\OneDrive")
            If regMountPoints Is Nothing Then Exit Function

            For Each subKeyName In regMountPoints.GetSubKeyNames()

                Dim val As String
                Dim mountPoint As String = String.Empty
                Dim isFolderScope As Boolean = False
                Dim urlNamespace As Uri = Nothing
                Using subKey = regMountPoints.OpenSubKey(subKeyName)
                    val = subKey.GetValue("MountPoint")?.ToString()
                    If val IsNot Nothing Then mountPoint = val
                    val = subKey.GetValue("IsFolderScope")?.ToString()
                    ' Only a value whose text is "1" marks a folder scope; any other value, or a
                    ' missing value, leaves it False.
                    If val IsNot Nothing AndAlso val = "1" Then isFolderScope = True
                    val = subKey.GetValue("UrlNamespace")?.ToString()
                    ' A namespace that fails to parse stays Nothing, and the entry is then dropped
                    ' below.
                    If val IsNot Nothing Then Uri.TryCreate(val, UriKind.Absolute, urlNamespace)
                    val = subKey.GetValue("CID")?.ToString()
                    ' The CID is resolved against the namespace by standard relative-URI rules, so
                    ' the result depends on whether the namespace ends with a slash.
                    If Not String.IsNullOrEmpty(val) AndAlso urlNamespace IsNot Nothing Then urlNamespace = New Uri(urlNamespace, val)
                End Using

                ' Only entries that have both a local path and a namespace are produced.
                If Not String.IsNullOrEmpty(mountPoint) AndAlso urlNamespace IsNot Nothing Then
                    Yield New MountPointInfo(mountPoint, isFolderScope, urlNamespace)
                End If

            Next
        End Using

    End Function

End Class
End Namespace
