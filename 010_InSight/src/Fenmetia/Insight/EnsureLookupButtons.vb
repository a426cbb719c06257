Option Strict On
Option Explicit On
Option Infer On

Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
	''' <summary>
	''' Contains extensions methods for Excel 
	''' </summary>
	''' <remarks></remarks>
	Partial Public Module EnsureLookupButtons

	End Module
End Namespace
