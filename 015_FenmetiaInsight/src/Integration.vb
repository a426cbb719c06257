Imports ExcelDna.Integration

Namespace Fenmetia.Insight

  ''' <summary>
  '''  Enables the use Insight inside other application without using the user interface
  ''' </summary>
  Public NotInheritable Class Integration

#Region "Events"

    Public Delegate Sub InsightActivatedEventHandler(ByVal e As EventArgs)

    Public Shared Event InsightActivated As InsightActivatedEventHandler

    ''' <summary>
    ''' Runs once, before the first use of this class; the handler is never removed here, so
    ''' InsightActivated relays every later activation.
    ''' </summary>
    Shared Sub New()
      AddHandler InsightAddIn.Activated, AddressOf OnInsightActivated
    End Sub

    Private Shared Sub OnInsightActivated(ByVal e As System.EventArgs)

      RaiseEvent InsightActivated(e)

    End Sub

#End Region

#Region "Functions"

    ''' <summary>
    '''   Entry point to test if Insight is activated
    ''' </summary>
    ''' <returns>True if Insight is activated</returns>
    <ExcelFunction(IsMacroType:=True, IsHidden:=True)>
    Public Shared Function IsInsightActivated() As Boolean

      Return InsightAddIn.IsActivated

    End Function

    <ExcelFunction(IsMacroType:=True, IsHidden:=True)>
    Public Shared Function CheckVisibility(ByVal featureName As String) As Boolean

      ' Short-circuits, so FeatureManager is not asked while Insight is inactive.
      Return (IsInsightActivated() AndAlso FeatureManager.IsFeatureVisible(featureName))

    End Function

    ''' <summary>
    '''   Checks if Excel is busy and provides way to halt
    ''' </summary>
    ''' <param name="errorMessage">Returns errormessage</param>
    ''' <returns>True is Excel is responsive</returns>
    Public Shared Function CheckExcelIsReady(Optional ByRef errorMessage As String = Nothing) As Boolean

      ' Any exception counts as not ready; errorMessage is only assigned on failure and keeps the
      ' caller's value otherwise.
      Try
        SharedCallbacks.CheckExcelIsReady()
        Return True
      Catch ex As Exception
        errorMessage = ex.Message
        Return False
      End Try

    End Function

    <ExcelFunction(IsMacroType:=True, IsHidden:=True)>
    Public Shared Function ShowInputBox(ByVal title As String, ByVal prompt As String, ByVal [default] As String) As String

      Return InputBox.Show(title, prompt, [default])

    End Function


#End Region

#Region "Routines"

    Public Shared Sub RefreshActiveWorkbook(refreshMode As IntegrationRefreshMode)

      ' Only PromptUser passes True; every other mode passes False.
      MenuItems.XDIFRefreshActiveWorkbook((refreshMode = IntegrationRefreshMode.PromptUser))

    End Sub

    Public Shared Sub ShowPleaseWaitDialog()

      PleaseWait.ShowAsync()

    End Sub

    Public Shared Sub HidePleaseWaitDialog()

      PleaseWait.HideAsync()

    End Sub

    Public Shared Sub ShowConfigurationDialog()

      SharedCallbacks.Configure()

    End Sub

#End Region

  End Class

End Namespace
