Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel
Namespace Fenmetia.Insight
Public Module IWorksheet_DashboardMode

    ''' <summary>
    ''' Gets whether or not a worksheet is in dashboard mode.
    ''' </summary>
    ''' <param name="target">Target WorksheetBase.</param>
    ''' <remarks></remarks>
    <Extension()>
    Public Function IsInDashboardMode(ByVal target As IWindow) As Boolean
        Dim rvalInDashboardMode As Boolean = False
        ' Both gridlines and headings must be off; one alone does not count.
        If target.DisplayGridlines = False AndAlso target.DisplayHeadings = False Then
            rvalInDashboardMode = True
        End If
        Return rvalInDashboardMode
    End Function

    ''' <summary>
    ''' Sets dashboard mode.
    ''' </summary>
    ''' <param name="target">Target WorksheetBase.</param>
    ''' <param name="enabled">Enable or disable the DashboardMode.</param>
    ''' <remarks></remarks>
    <Extension()>
    Public Sub SetDashboardMode(ByVal target As IWindow, ByVal enabled As Boolean)
        ' Applies to this window only, so other windows on the same workbook keep their settings.
        If enabled Then
            target.DisplayGridlines = False
            target.DisplayHeadings = False
        Else
            target.DisplayGridlines = True
            target.DisplayHeadings = True
        End If
    End Sub

End Module
End Namespace
