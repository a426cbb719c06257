''' <summary>
''' Z-order moves use explicit codes 0 through 5, each used once, so member order changes nothing.
''' </summary>
Public Enum MsoZOrderCmd
    msoBringForward = 2
    msoBringInFrontOfText = 4
    msoBringToFront = 0
    msoSendBackward = 3
    msoSendBehindText = 5
    msoSendToBack = 1
End Enum
