''' <summary>
''' Handles a workbook event; the sender is the workbook.
''' </summary>
Public Delegate Sub IWorkbookEventHandler(ByVal sender As Object, ByVal e As EventArgs)
