''' <summary>
''' Specifies a position for a command bar.
''' </summary>
Public Enum MsoBarPosition
    ''' <summary>
    ''' The command bar is docked at the bottom of the screen.
    ''' </summary>
    msoBarBottom = 3

    ''' <summary>
    ''' The command bar floats.
    ''' </summary>
    msoBarFloating = 4

    ''' <summary>
    ''' The command bar is docked at the left edge of the screen.
    ''' </summary>
    msoBarLeft = 0

    ''' <summary>
    ''' The command bar is docked to the menu bar.
    ''' </summary>
    msoBarMenuBar = 6

    ''' <summary>
    ''' The command bar is displayed as a shortcut menu.
    ''' </summary>
    msoBarPopup = 5

    ''' <summary>
    ''' The command bar is docked at the right edge of the screen.
    ''' </summary>
    msoBarRight = 2

    ''' <summary>
    ''' The command bar is docked to the top of the screen.
    ''' </summary>
    msoBarTop = 1
End Enum
