''' <summary>
''' Declares the <see cref="IWindow"/> collection interface.
''' </summary>
Public Interface IWindows
    Inherits IExcelObject, IEnumerable(Of IWindow)

#Region "Properties"

    ''' <summary>
    ''' Gets a count of all the windows.
    ''' </summary>
    ReadOnly Property Count As Integer

    ''' <summary>
    ''' Gets a window by its index.
    ''' </summary>
    Default ReadOnly Property Item(index As Integer) As IWindow

    ''' <summary>
    ''' Gets a window by name.
    ''' </summary>
    ''' <param name="name">The window name.</param>
    Default ReadOnly Property Item(name As String) As IWindow


#End Region

End Interface
