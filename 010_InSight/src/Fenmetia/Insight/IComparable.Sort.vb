Namespace Fenmetia.Insight
	''' <summary>
	''' Contains extensions methods for <see cref="System.IComparable"/>
	''' </summary>
	''' <remarks></remarks>
	Partial Public Module IComparable_Sort


	End Module
End Namespace
