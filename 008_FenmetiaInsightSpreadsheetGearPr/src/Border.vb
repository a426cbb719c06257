Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' Declares no members of its own. Everything it offers comes from ExcelObject.
''' </summary>
Public Class Border
	Inherits ExcelObject
	Implements IBorder

End Class
