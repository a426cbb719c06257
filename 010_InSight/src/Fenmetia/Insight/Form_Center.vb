Imports System.Drawing
Imports System.Windows.Forms

Namespace Fenmetia.Insight
    Module Form_Center
        ''' <summary>
        ''' Center the form to the top-level window.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension>
        Friend Sub Center(target As Form, defaultSize As Size)

            Dim centreX As Integer
            Dim centreY As Integer

            If ExcelWindow.Handle.ToInt32 = 0 Then
                'Still at loading stage when the hWnd not available - need a default center point
                centreX = SystemInformation.PrimaryMonitorSize.Width \ 2
                ' Height comes from the working area, which excludes the taskbar, while width uses
                ' the full primary monitor.
                centreY = SystemInformation.WorkingArea.Height \ 2
            Else
                'Use a "more proper" centre point for situations where the hWnd is available
                centreX = ExcelWindow.CentreX
                centreY = ExcelWindow.CentreY

            End If

            ' Both use the form's current size; defaultSize, the Form default of 300 x 300 that
            ' the message boxes pass, is not the size they show at. For example, centre 960 and
            ' width 400 give Left 760.
            target.Left = centreX - (target.Width \ 2)
            target.Top = centreY - (target.Height \ 2)
        End Sub
    End Module
End Namespace
