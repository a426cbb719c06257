' Pairs a name with a spreadsheet range (IRange).
Imports Fenmetia.Insight.Interfaces.Excel


Public Class CustomSegmentRange

	Public Property Name() As String
	Public Property Range() As IRange

End Class
