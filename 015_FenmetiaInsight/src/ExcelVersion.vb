Imports Microsoft.Win32

Namespace Fenmetia.Insight
    ''' <summary>
    ''' An Excel release: its version number (as Application.Version gives it) and name.
    ''' </summary>
    Friend Class ExcelVersion

        Friend Sub New(versionNumber As Double, name As String)
            Me.VersionNumber = versionNumber
            Me.Name = name
        End Sub

        Friend ReadOnly Property VersionNumber As Double
        Friend ReadOnly Property Name As String

        ''' <summary>The registry key of this release's Excel settings under HKEY_CURRENT_USER.</summary>
        Friend ReadOnly Property ExcelKeyPath As String
            Get
                ' The version is formatted with one decimal under the invariant culture, so 14
                ' gives "Software\Microsoft\Office\14.0\Excel", with a dot even where the user's
                ' culture uses a decimal comma.
                Return String.Format(Globalization.CultureInfo.InvariantCulture, "Software\Microsoft\Office\{0:0.0}\Excel", VersionNumber)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The Excel releases the add-in knows.
    ''' </summary>
    Friend NotInheritable Class ExcelVersionCollection
        Inherits ObjectModel.ReadOnlyCollection(Of ExcelVersion)

        Private Sub New()
            ' The releases are held in this order and never change, since the collection is
            ' read-only.
            MyBase.New({New ExcelVersion(11, "Excel 2003"), New ExcelVersion(12, "Excel 2007"), New ExcelVersion(14, "Excel 2010"),
                        New ExcelVersion(15, "Excel 2013"), New ExcelVersion(16, "Excel 2016")})
        End Sub

        ''' <summary>
        ''' One shared collection, built the first time the class is used.
        ''' </summary>
        Friend Shared ReadOnly Property Instance As New ExcelVersionCollection()

    End Class

    ''' <summary>
    ''' Excel's list of add-ins it disabled after a crash (Resiliency\DisabledItems, binary values
    ''' holding the add-in's path in UTF-16).
    ''' </summary>
    Friend Class ExcelRegistryManager

        Private ReadOnly _version As ExcelVersion

        Friend Sub New(version As ExcelVersion)
            _version = version
        End Sub

        Private ReadOnly Property DisabledItemsKeyPath As String
            Get
                ' Builds on ExcelKeyPath, where "\Excel" occurs once: version 16 gives
                ' "Software\Microsoft\Office\16.0\Excel\Resiliency\DisabledItems".
                Return _version.ExcelKeyPath.Replace("\Excel", "\Excel\Resiliency\DisabledItems")
            End Get
        End Property

        Friend Function IsAddinDisabled(libraryName As String) As Boolean
            Return GetDisabledValueNames(libraryName).Any()
        End Function

        Friend Sub RemoveFromDisabledAddins(libraryName As String)
            ' The matching names are gathered first, which closes the read-only key, and only then
            ' is the key reopened for writing.
            Dim names = GetDisabledValueNames(libraryName).ToList()
            If names.Count = 0 Then Return
            Using key = Registry.CurrentUser.OpenSubKey(DisabledItemsKeyPath, True)
                For Each name In names
                    ' Passing False means a value that is already gone raises no error.
                    key.DeleteValue(name, False)
                Next
            End Using
        End Sub

        Private Function GetDisabledValueNames(libraryName As String) As IEnumerable(Of String)
            Dim result As New List(Of String)
            ' A null or empty name matches nothing; IndexOf of an empty string returns 0, which
            ' would otherwise mark every entry as disabled.
            If String.IsNullOrEmpty(libraryName) Then Return result
            Using key = Registry.CurrentUser.OpenSubKey(DisabledItemsKeyPath, False)
                ' No DisabledItems key means Excel has disabled nothing for this release.
                If key Is Nothing Then Return result
                For Each name In key.GetValueNames()
                    ' Values that are not binary are skipped.
                    Dim data = TryCast(key.GetValue(name), Byte())
                    ' Each entry is decoded as UTF-16 and searched case-insensitively, so a file
                    ' name such as "Insight.xll" matches an entry holding its full path.
                    If data IsNot Nothing AndAlso Text.Encoding.Unicode.GetString(data).IndexOf(libraryName, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        result.Add(name)
                    End If
                Next
            End Using
            Return result
        End Function

    End Class
End Namespace
