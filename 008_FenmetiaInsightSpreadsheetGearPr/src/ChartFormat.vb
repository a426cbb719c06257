Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' No members are declared here. Each of these types only inherits ExcelObject.
''' </summary>
Public Class ChartFormat
	Inherits ExcelObject
	Implements IChartFormat

End Class

Public Class ColorFormat
	Inherits ExcelObject
	Implements IColorFormat

End Class

Public Class DataLabels
	Inherits ExcelObject
	Implements IDataLabels

End Class

Public Class DataLabel
	Inherits ExcelObject
	Implements IDataLabel

End Class
