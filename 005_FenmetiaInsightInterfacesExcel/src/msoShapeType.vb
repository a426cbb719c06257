''' <summary>
''' Values 1 to 24 are each used once, plus -2 for a mix of shape types. Members are sorted by
''' name, not value, so a new member needs a check of the whole list for a clashing number. No
''' member is 0, so an unset field of this type matches none and is sent as plain 0.
''' </summary>
Public Enum msoShapeType
    ''' <summary>
    ''' AutoShape
    ''' </summary>
    msoAutoShape = 1
    ''' <summary>
    ''' Callout
    ''' </summary>
    msoCallout = 2
    ''' <summary>
    ''' Canvas
    ''' </summary>
    msoCanvas = 20
    ''' <summary>
    ''' Chart
    ''' </summary>
    msoChart = 3
    ''' <summary>
    ''' Comment
    ''' </summary>
    msoComment = 4
    ''' <summary>
    ''' Diagram
    ''' </summary>
    msoDiagram = 21
    ''' <summary>
    ''' Embedded OLE object
    ''' </summary>
    msoEmbeddedOLEObject = 7
    ''' <summary>
    ''' Form Control
    ''' </summary>
    msoFormControl = 8
    ''' <summary>
    ''' Freeform
    ''' </summary>
    msoFreeform = 5
    ''' <summary>
    ''' Group
    ''' </summary>
    msoGroup = 6
    ''' <summary>
    ''' Graphic
    ''' </summary>
    msoIgxGraphic = 24
    ''' <summary>
    ''' Ink
    ''' </summary>
    msoInk = 22
    ''' <summary>
    ''' Ink comment
    ''' </summary>
    msoInkComment = 23
    ''' <summary>
    ''' Line
    ''' </summary>
    msoLine = 9
    ''' <summary>
    ''' Linked OLE object
    ''' </summary>
    msoLinkedOLEObject = 10
    ''' <summary>
    ''' Linked picture
    ''' </summary>
    msoLinkedPicture = 11
    ''' <summary>
    ''' Media
    ''' </summary>
    msoMedia = 16
    ''' <summary>
    ''' OLE control object
    ''' </summary>
    msoOLEControlObject = 12
    ''' <summary>
    ''' Picture
    ''' </summary>
    msoPicture = 13
    ''' <summary>
    ''' Placeholder
    ''' </summary>
    msoPlaceholder = 14
    ''' <summary>
    ''' Script anchor
    ''' </summary>
    msoScriptAnchor = 18
    ''' <summary>
    ''' Mixed shape types
    ''' </summary>
    msoShapeTypeMixed = -2
    ''' <summary>
    ''' Table
    ''' </summary>
    msoTable = 19
    ''' <summary>
    ''' Text box
    ''' </summary>
    msoTextBox = 17
    ''' <summary>
    ''' text effect
    ''' </summary>
    msoTextEffect = 15
End Enum
