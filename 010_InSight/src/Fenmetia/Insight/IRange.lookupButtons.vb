Option Strict On
Option Explicit On
Option Infer On

Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
	''' <summary>
	''' Contains extensions methods for Excel 
	''' </summary>
	''' <remarks></remarks>
	Partial Public Module IRange_lookupButtons

		''' <summary>
		''' Name of the button shape placed beside the active cell of a validation list.
		''' </summary>
		Public Const LookupButtonName As String = "xdifLookupButton"

		''' <summary>
		''' Macro the button runs: selects a value for the validation list of the active cell.
		''' </summary>
		Public Const LookupButtonMacro As String = "XDIFMenuSelectValidationValue"

		''' <summary>
		''' Shows the lookup button when the cell lies in a validation list that shows one, and
		''' removes it from the sheet otherwise.
		''' </summary>
		<Extension()>
		Public Sub EnsureLookupButton(target As IRange)
			If target Is Nothing Then Return
			Dim validation = TryCast(RangeHelpers.GetDataObject(target), DataValidation)
			If validation IsNot Nothing AndAlso validation.ShowLookupButton AndAlso Not target.Worksheet.ProtectContents Then
				target.ShowLookupButton(validation.GetLookupRange(target))
			Else
				target.Worksheet.RemoveLookupButton()
			End If
		End Sub

		''' <summary>
		''' Places the lookup button at the right edge of the lookup range, one row high.
		''' </summary>
		<Extension()>
		Public Sub ShowLookupButton(target As IRange, lookupRange As IRange)
			Dim worksheet As IWorksheet = target.Worksheet
			worksheet.RemoveLookupButton()
			Dim place As IRange = If(lookupRange, target)
			Dim size As Single = CSng(target.Cells(1, 1).Height)
			Dim button As IShape = worksheet.Shapes.AddShape(MsoAutoShapeType.msoShapeRectangle, CSng(place.Left + place.Width), CSng(place.Top), size, size)
			button.Name = LookupButtonName
			button.OnAction = LookupButtonMacro
		End Sub

		''' <summary>
		''' Removes the lookup button from the sheet; True when there was one.
		''' </summary>
		<Extension()>
		Public Function RemoveLookupButton(target As IWorksheet) As Boolean
			Dim button As IShape = target.Shapes.FirstOrDefault(Function(shape) shape.Name = LookupButtonName)
			If button Is Nothing Then Return False
			button.Delete()
			Return True
		End Function

	End Module
End Namespace
