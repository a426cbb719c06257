Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight
	''' <summary>
	''' Contains extensions methods for Excel 
	''' </summary>
	''' <remarks></remarks>
	Partial Public Module IEnumerable_Helpers

	End Module
End Namespace
