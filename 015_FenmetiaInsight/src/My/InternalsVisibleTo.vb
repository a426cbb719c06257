' The C# dialogs of this part (../cs, DiagnosticsDialog and RefreshWorkbookDialog) use the Friend
' module Form_AutosizeWithDataGridView.
<Assembly: Runtime.CompilerServices.InternalsVisibleTo("FenmetiaInsight.Dialogs")>
