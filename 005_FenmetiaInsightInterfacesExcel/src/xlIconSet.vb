''' <summary>
''' The icon set of a conditional format.
''' </summary>
Public Enum xlIconSet
    xl3Arrows = 1
    xl3TrafficLights1 = 4
    xl3Triangles = 19
End Enum
