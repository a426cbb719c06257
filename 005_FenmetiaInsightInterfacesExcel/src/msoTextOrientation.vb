''' <summary>
''' Values are 1 to 6 plus -2 for mixed, and no member is 0. The FarEast members have their own
''' values, separate from the plain ones, so choose by name.
''' </summary>
Public Enum msoTextOrientation
    ''' <summary>
    ''' Rotated 270 degrees
    ''' </summary>
    msoTextOrientationDownward = 3
    ''' <summary>
    '''  Not rotated
    ''' </summary>
    msoTextOrientationHorizontal = 1
    ''' <summary>
    ''' Rotated 180 degrees
    ''' </summary>
    msoTextOrientationHorizontalRotatedFarEast = 6
    ''' <summary>
    ''' Rotation is mixed
    ''' </summary>
    msoTextOrientationMixed = -2
    ''' <summary>
    ''' Rotated 90 degrees
    ''' </summary>
    msoTextOrientationUpward = 2
    ''' <summary>
    ''' Rotated -90 degrees
    ''' </summary>
    msoTextOrientationVertical = 5
    ''' <summary>
    ''' Rotated -90 degrees
    ''' </summary>
    msoTextOrientationVerticalFarEast = 4
End Enum
