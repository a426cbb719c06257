' Validates licensing and throws an InsightException with a resource-based message on the first
' check that fails. StartupCheck runs its checks in a fixed order: a license must exist, then the
' first license's name and customer must be valid, then its key must not have expired for the
' given date and version, and finally the build's own expiry date, if one is set, must not have
' passed. UserCheck asks Licensing for the live user count and compares it with a shared maximum.
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.XDIF.Registration


Namespace Fenmetia.Insight

  Public MustInherit Class LicenseManager

    Private Shared _maxUserCount As Integer
    Private Shared ReadOnly _genericErrorMessage As String = ResourceHelper.GetString("Messages\Licensing", "Generic_License_Error")
    Private Const INITIALSEED As String = "<INITIAL_SEED>"

    Private Sub New()


    End Sub

    Public Shared Sub StartupCheck(activeDate As DateTime, appVersion As Version)

      ' Check if there is a license present at all
      If ConfigurationManager.Instance.LicenseInfos.Count = 0 Then
        ' A single generic message gets a numeric code (0 no license, 1 bad name, 2 bad customer)
        ' so the failures can be told apart.
        Throw New InsightException(String.Format(_genericErrorMessage, 0))
      End If


      ' Only the first configured license is examined; any others are ignored.
      Dim licenseInfo = ConfigurationManager.Instance.LicenseInfos.Item(0)

      ' Check license name
      If Not LicenseHelper.HasValidName(licenseInfo) Then
        Throw New InsightException(String.Format(_genericErrorMessage, 1))
      End If

      ' Check license customer
      If Not LicenseHelper.HasValidCustomer(licenseInfo) Then
        Throw New InsightException(String.Format(_genericErrorMessage, 2))
      End If

      ' Check upgrade key validity
      If LicenseHelper.HasExpired(licenseInfo, activeDate, appVersion) Then
        Throw New InsightException(ResourceHelper.GetString("Messages\Licensing", "License_Key_Expired"))
      End If

      If Globals.ApplicationInformation.ExpiryDate.HasValue Then
        ' The comparison is strict, so an activeDate equal to the expiry date still passes.
        If activeDate > Globals.ApplicationInformation.ExpiryDate.Value Then
          Throw New InsightException($"This build has expired. Please contact {AppSettingshelpers.SupportEmail}.")
        End If

      End If

    End Sub

    ''' <summary>
    ''' With failOnExeeded False the count is still queried, so a database error still propagates,
    ''' but it is never compared.
    ''' </summary>
    Public Shared Sub UserCheck(failOnExeeded As Boolean)

      ' Check for user count  
      Dim actualUserCount As Integer = Licensing.CurrentUserCount()

      If failOnExeeded Then
        ' Strictly greater: with a maximum of 5, five users pass and six throw.
        If actualUserCount > _maxUserCount Then
          Throw New InsightException(ResourceHelper.GetString("Messages\Licensing", "Max_Licenses_Exceeded"))
        End If

      End If

    End Sub

  End Class

End Namespace
