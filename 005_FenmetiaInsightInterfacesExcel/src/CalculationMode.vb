''' <summary>
''' The calculation mode of the application, with Excel's XlCalculation values. xlCalculationManual is the same value as Manual.
''' </summary>
Public Enum CalculationMode
    Automatic = -4105
    Manual = -4135
    SemiAutomatic = 2
    xlCalculationManual = -4135
End Enum
