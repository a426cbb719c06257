''' <summary>
''' Names each control kind by an explicit integer code. The members are listed alphabetically, but
''' their values cover 0 through 26 exactly once each. Reordering lines therefore changes no code,
''' and a new member needs an unused number such as 27.
''' </summary>
Public Enum MsoControlType
    msoControlActiveX = 22
    msoControlAutoCompleteCombo = 26
    msoControlButton = 1
    msoControlButtonDropdown = 5
    msoControlButtonPopup = 12
    msoControlComboBox = 4
    msoControlCustom = 0
    msoControlDropdown = 3
    msoControlEdit = 2
    msoControlExpandingGrid = 16
    msoControlGauge = 19
    msoControlGenericDropdown = 8
    msoControlGraphicCombo = 20
    msoControlGraphicDropdown = 9
    msoControlGraphicPopup = 11
    msoControlGrid = 18
    msoControlLabel = 15
    msoControlLabelEx = 24
    msoControlOCXDropdown = 7
    msoControlPane = 21
    msoControlPopup = 10
    msoControlSpinner = 23
    msoControlSplitButtonMRUPopup = 14
    msoControlSplitButtonPopup = 13
    msoControlSplitDropdown = 6
    msoControlSplitExpandingGrid = 17
    msoControlWorkPane = 25
End Enum
