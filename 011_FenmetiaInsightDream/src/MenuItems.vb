' Provides hidden macro-type Excel functions that run the ribbon button actions from menu
' commands. Each catches its own exceptions, shows them in a message box, then returns Nothing to
' Excel.
Imports ExcelDna.Integration
Imports Fenmetia.Insight.Configuration

Public NotInheritable Class MenuItems

    <ExcelFunction(IsHidden:=True, IsMacroType:=True)>
    Public Shared Function IndexMaintenanceButton_Command() As Object
        Try
            Using frm As New IndexMaintenance
                frm.ShowDialog(ExcelProviders.Application.NativeWindow)
            End Using
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try

        Return Nothing
    End Function

    <ExcelFunction(IsHidden:=True, IsMacroType:=True)>
    Public Shared Function DefineBudgetRangesButton_Command() As Object
        Try
            SharedCallbacks.CheckExcelIsReady()
            Using frm As New DefineBudgetRanges
                frm.ShowDialog(ExcelProviders.Application.NativeWindow)
            End Using
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        End Try

        Return Nothing
    End Function

    <ExcelFunction(IsHidden:=True, IsMacroType:=True)>
    Public Shared Function BuildImportSheetButton_Command() As Object
        Try
            SharedCallbacks.CheckExcelIsReady()
            ShowPleaseWaitDialog()
            BudgetImport.BuildImport()
        Catch ex As Exception
            XDIFMsgBox.ShowEx(ex)
        Finally
            ' Hidden in Finally, so a failed build does not leave the wait dialog on screen.
            HidePleaseWaitDialog()
        End Try

        Return Nothing
    End Function

End Class
