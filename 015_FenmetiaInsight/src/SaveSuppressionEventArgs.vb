Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
    ''' <summary>
    ''' The settings the ZeroSuppression view hands to its controller when the user saves.
    ''' </summary>
    Public Class SaveSuppressionEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' The values are stored exactly as the view passes them. View_SaveAndClose in
        ''' ZeroSuppressionController copies each one onto its view model and then persists the
        ''' model to the sheet.
        ''' </summary>
        Public Sub New(suppressionRange As IRange, excludeRange As IRange, triggerRanges As ICollection(Of IRange), suppressionOnRefresh As Boolean, suppressionOnTriggers As Boolean)
            Me.SuppressionRange = suppressionRange
            Me.ExcludeRange = excludeRange
            Me.TriggerRanges = triggerRanges
            Me.SuppressionOnRefresh = suppressionOnRefresh
            Me.SuppressionOnTriggers = suppressionOnTriggers
        End Sub

        ''' <summary>
        ''' These are read-only auto-properties set only in the constructor, so a handler reads what
        ''' the view handed over at save time.
        ''' </summary>
        Public ReadOnly Property SuppressionRange As IRange
        Public ReadOnly Property ExcludeRange As IRange
        Public ReadOnly Property TriggerRanges As ICollection(Of IRange)
        Public ReadOnly Property SuppressionOnRefresh As Boolean
        Public ReadOnly Property SuppressionOnTriggers As Boolean
    End Class
End Namespace
