Imports System.Configuration

Public Class AppSettingsHelpers
    ''' <summary>
    ''' How many periods to look for when uploading budgets.
    ''' This effects memory use and startup performance.
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly Property BudgetUploadPeriodCount As Integer
        Get
            Dim value As Integer
            ' A missing or non-numeric setting falls back to 13. The result is then clamped to 12
            ' through 24, so 6 becomes 12 and 36 becomes 24.
            If Not Integer.TryParse(ConfigurationManager.AppSettings("BudgetUploadPeriodCount"), value) Then
                value = 13
            End If

            If value < 12 Then value = 12
            If value > 24 Then value = 24
            Return value
        End Get
    End Property

    Public Shared ReadOnly Property NetSuiteWebServiceRetryCount As Integer
        Get
            Dim value As Integer
            ' There is no range check here, so zero or negative values pass through unchanged.
            If Not Integer.TryParse(ConfigurationManager.AppSettings("NetSuiteWebServiceRetryCount"), value) Then
                value = 5
            End If
            Return value
        End Get
    End Property

    ''' <summary>
    ''' Whether to download accounts so they can be mapped to upload accounts when the budget uploader opens.
    ''' If enabled, users cannot edit budgets until the download has succeeded.
    ''' If disabled, users may edit budgets immedately, but will not be able to upload budgets until the download succeeds.
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly Property EnableBudgetUploadPreload As Boolean
        Get
            Dim value As Boolean

            ' Boolean.TryParse accepts only "True" or "False", in any case. Values like "1" or
            ' "yes" fall back to True.
            If Not Boolean.TryParse(ConfigurationManager.AppSettings("EnableBudgetUploadPreload"), value) Then
                value = True
            End If

            Return value
        End Get
    End Property

    Public Shared ReadOnly Property NetSuiteConsumerKey As String
        Get
            ' This returns Nothing when the key is absent, and no default is applied.
            Return ConfigurationManager.AppSettings("NetSuiteConsumerKey")
        End Get
    End Property

    Public Shared ReadOnly Property NetSuiteConsumerSecret As String
        Get
            Return ConfigurationManager.AppSettings("NetSuiteConsumerSecret")
        End Get
    End Property

    ''' <summary>
    ''' Load Custom Segments for Journal Entry Upload.
    ''' This can be disabled because for large NetSuite accounts (>8000 records) it can be performance intensive.
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly Property LoadJournalUploadCustomFields As Boolean
        Get
            Dim value As Boolean
            ' Any missing or unparseable value leaves custom field loading off.
            If Not Boolean.TryParse(ConfigurationManager.AppSettings("LoadJournalUploadCustomFields"), value) Then
                value = False
            End If
            Return value
        End Get
    End Property

End Class
