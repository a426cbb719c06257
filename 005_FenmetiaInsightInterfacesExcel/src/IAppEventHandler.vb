''' <summary>
''' Handles an application window event: the workbook and the window it concerns.
''' </summary>
Public Delegate Sub IAppEventHandler(ByVal sender As Object, ByVal wb As IWorkbook, ByVal wn As IWindow)
