' Defines the add-in's Excel-DNA ribbon. Its button callbacks check that Excel is ready, then
' either open a modal form owned by Excel's window or build the budget import sheet. Any exception
' is shown in a message box. Ribbon_Loaded keeps the IRibbonUI in a shared property and subscribes
' to InsightActivated, so activation invalidates the ribbon and Excel asks the visibility
' callbacks again.
Imports System.Runtime.InteropServices
Imports ExcelDna.Integration.CustomUI
Imports Fenmetia.Insight.Configuration

<ComVisible(True)>
Public NotInheritable Class DreamRibbon
    Inherits ExcelRibbon

#Region "Ribbon Buttons"
    ''' <summary>
    ''' The action for the IndexMaintenanceButton click.
    ''' </summary>
    Public Sub IndexMaintenanceButton_Action(ByVal control As IRibbonControl)
        Try
            SharedCallbacks.CheckExcelIsReady()
            Using frm As New IndexMaintenance
                frm.ShowDialog(ExcelProviders.Application.NativeWindow)
            End Using
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try
    End Sub
    Public Sub DefineBudgetRangesButton_Action(ByVal control As IRibbonControl)
        Try
            SharedCallbacks.CheckExcelIsReady()
            Using frm As New DefineBudgetRanges
                frm.ShowDialog(ExcelProviders.Application.NativeWindow)
            End Using
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try
    End Sub
    Public Sub BuildImportSheetButton_Action(ByVal control As IRibbonControl)
        Try
            SharedCallbacks.CheckExcelIsReady()
            ShowPleaseWaitDialog()
            BudgetImport.BuildImport()
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        Finally
            ' Runs whether or not the build fails, so the wait dialog is always hidden.
            HidePleaseWaitDialog()
        End Try
    End Sub
#End Region

    ' Reload the ribbon when ever something Changes
    Public Shared Sub Activated(ByVal e As EventArgs)
        InvalidateRibbon()
    End Sub

    Public Shared Sub InvalidateRibbon()
        ' Before Ribbon_Loaded runs, RibbonUI is Nothing and invalidation is skipped.
        If RibbonUI IsNot Nothing Then
            RibbonUI.Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Controls bound here show only until Insight is activated. VisibleAfterActivated instead
    ''' decides per control from its Tag.
    ''' </summary>
    Public Function VisibleBeforeActivated(ByVal control As IRibbonControl) As Boolean
        Return Not IsInsightActivated()
    End Function
    Public Function VisibleAfterActivated(ByVal control As IRibbonControl) As Boolean
        Return CheckVisibility(control.Tag)
    End Function

    Public Shared Property RibbonUI As IRibbonUI

#Region "IRibbonExtensibility Members"
    ' This one gets called when the ribbon is loaded
    Public Sub Ribbon_Loaded(ByVal ribbon As IRibbonUI)
        ' Save a reference to the Ribbon
        RibbonUI = ribbon

        'listen for activation event
        AddHandler InsightActivated, AddressOf Activated
    End Sub
    ''' <summary>
    ''' The GetCustomUI method.
    ''' </summary>
    Public Overrides Function GetCustomUI(RibbonID As String) As String
        ' The ribbon XML comes from the CustomUI resource, resolved against the running Excel
        ' application.
        Return GetResolvedCustomUI(My.Resources.CustomUI, ExcelProviders.Application)
    End Function

#End Region
End Class
