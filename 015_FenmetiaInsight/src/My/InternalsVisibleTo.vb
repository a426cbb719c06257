' The C# dialogs of this part (../cs, DiagnosticsDialog and RefreshWorkbookDialog) use the Friend
' module Form_AutosizeWithDataGridView; the tests reach the add-in's Friend commands and forms.
<Assembly: Runtime.CompilerServices.InternalsVisibleTo("FenmetiaInsight.Dialogs")>
<Assembly: Runtime.CompilerServices.InternalsVisibleTo("FenmetiaInsight.Tests")>
