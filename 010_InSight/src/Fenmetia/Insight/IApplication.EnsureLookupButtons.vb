' Refreshes the lookup button for the application's active cell, and does nothing when there is no
' active cell.
Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
	Partial Public Module EnsureLookupButtons
		<Extension()> Public Sub EnsureLookupButtonsX(target As IApplication)
			Dim cell As IRange = target.ActiveCell
			If cell IsNot Nothing Then
				cell.EnsureLookupButton()
			End If
		End Sub
	End Module
End Namespace
