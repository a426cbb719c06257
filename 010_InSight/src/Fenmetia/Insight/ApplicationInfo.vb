Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

    ''' <summary>
    ''' What the add-in knows of itself and of the Excel it runs in (Globals.ApplicationInformation,
    ''' set once at start).
    ''' </summary>
    Public Class ApplicationInfo

        Private ReadOnly _productDescSuffix As String

        Public Sub New(version As Version, bitness As String, expiryDays As Integer?, productDescSuffix As String, application As IApplication)
            Me.Version = version
            Me.Bitness = bitness
            _productDescSuffix = productDescSuffix
            If expiryDays.HasValue Then ExpiryDate = version.ToDate().AddDays(expiryDays.Value)
            If application IsNot Nothing Then
                ExcelVersion = application.Version
                ArrayColumnSeparatorLocal = CStr(application.International(XlApplicationInternational.xlColumnSeparator))
            End If
        End Sub

        Public ReadOnly Property Version As Version
        Public ReadOnly Property Bitness As String
        Public ReadOnly Property ExcelVersion As String
        Public ReadOnly Property ExpiryDate As Date?

        ''' <summary>Column separator of array constants in formulas as saved (English).</summary>
        Public ReadOnly Property ArrayColumnSeparator As String = ","

        ''' <summary>Column separator of array constants as the user types them (Excel's locale).</summary>
        Public ReadOnly Property ArrayColumnSeparatorLocal As String = ","

        Public Function ToAboutText() As String
            Dim text = $"Version {Version.ToString(3)}{_productDescSuffix} ({Version.ToDate():d MMM yyyy}), {Bitness}"
            If ExpiryDate.HasValue Then text &= Environment.NewLine & ToBuildExpiryText()
            Return text
        End Function

        Public Function ToBuildExpiryText() As String
            If Not ExpiryDate.HasValue Then Return String.Empty
            Return $"This build expires on {ExpiryDate.Value:d MMM yyyy}."
        End Function

    End Class

End Namespace
