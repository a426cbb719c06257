Option Explicit On
Option Infer On
Option Strict On

Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight
	''' <summary>
	''' Contains extensions methods for <see cref="SortedSet(Of T)"/>
	''' </summary>
	''' <remarks></remarks>
	Partial Public Module SortedSet_GetFirstMissingNumber


	End Module
End Namespace
