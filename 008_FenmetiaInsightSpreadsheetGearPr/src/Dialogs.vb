Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' No members are declared. Everything comes from ExcelObject.
''' </summary>
Public Class _Dialogs
	Inherits ExcelObject
	Implements IDialogs

End Class

Public Class Dialog
	Inherits ExcelObject
	Implements IDialog

End Class
