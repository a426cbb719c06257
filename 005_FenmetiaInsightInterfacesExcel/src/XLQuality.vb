''' <summary>
''' Has two quality codes; an unset variable defaults to 0, which is xlQualityStandard.
''' </summary>
Public Enum XLQuality
    xlQualityStandard = 0
    xlQualityMinimum = 1
End Enum
