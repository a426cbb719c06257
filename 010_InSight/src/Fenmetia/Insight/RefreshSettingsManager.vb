' Holds the current workbook-level and cell-level refresh settings in shared fields. LoadSettings
' fills them from values read through NameManager. Each level has a mode and a stale-data age, and
' the age is stored in seconds after conversion by TimeUnitHelper.GetTotalSeconds. The modes can
' also be overwritten through their setters, while the second counts change only when LoadSettings
' runs again.
Namespace Fenmetia.Insight
    ''' <summary>
    ''' Enables access to current refresh settings
    ''' </summary>
    Public Class RefreshSettingsManager
        ''' <summary>
        ''' These fields are shared by all callers, and until LoadSettings first runs each holds its
        ''' type's default value.
        ''' </summary>
        Private Shared _currentRefreshWorkbookMode As RefreshMode
        Private Shared _currentRefreshWorkbookStaleDataSeconds As Integer
        Private Shared _currentRefreshCellsMode As RefreshMode
        Private Shared _currentRefreshCellsStaleDataSeconds As Integer

        Public Shared Property CurrentRefreshWorkbookMode As RefreshMode
            Get
                Return _currentRefreshWorkbookMode
            End Get
            Set(value As RefreshMode)
                _currentRefreshWorkbookMode = value
            End Set
        End Property

        ''' <summary>
        ''' Read-only, so only LoadSettings changes the stored seconds.
        ''' </summary>
        Public Shared ReadOnly Property CurrentRefreshWorkbookStaleDataSeconds As Integer
            Get
                Return _currentRefreshWorkbookStaleDataSeconds
            End Get
        End Property

        Public Shared Property CurrentRefreshCellsMode As RefreshMode
            Get
                Return _currentRefreshCellsMode
            End Get
            Set(value As RefreshMode)
                _currentRefreshCellsMode = value
            End Set
        End Property

        Public Shared ReadOnly Property CurrentRefreshCellsStaleDataSeconds As Integer
            Get
                Return _currentRefreshCellsStaleDataSeconds
            End Get
        End Property

        ''' <summary>
        ''' Reads the refresh settings kept in the active workbook's names.
        ''' </summary>
        Public Shared Sub LoadSettings()
            _currentRefreshWorkbookMode = NameManager.GetRefreshWorkbookMode()
            ' Time and unit are combined into seconds; for example, 2 with TimeUnit.Hour gives
            ' 7200, and a month counts as 30 days. An unsupported unit makes GetTotalSeconds throw
            ' NotSupportedException, leaving this and the later fields at their previous values.
            _currentRefreshWorkbookStaleDataSeconds = TimeUnitHelper.GetTotalSeconds(NameManager.GetRefreshWorkbookStaleDataTime(), NameManager.GetRefreshWorkbookStaleDataTimeUnits())
            _currentRefreshCellsMode = NameManager.GetRefreshCellsMode()
            _currentRefreshCellsStaleDataSeconds = TimeUnitHelper.GetTotalSeconds(NameManager.GetRefreshCellsStaleDataTime(), NameManager.GetRefreshCellsStaleDataTimeUnits())
        End Sub

    End Class
End Namespace
