' Property grid editor that opens a modal range-selection box over the workbook and returns the
' chosen range as an absolute A1 address. The grid's form is hidden while the box is open, so the
' sheet stays visible for picking.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Windows.Forms.Design

Imports Fenmetia.Insight
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Public Class RangePickerEditor

	Inherits System.Drawing.Design.UITypeEditor

	Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
		Return System.Drawing.Design.UITypeEditorEditStyle.Modal
	End Function

	Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As System.IServiceProvider, value As Object) As Object
		Return ShowRangePicker(provider, value)
	End Function

	Protected Function ShowRangePicker(provider As System.IServiceProvider, value As Object) As Object

		Dim editorService = DirectCast(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)

		If editorService IsNot Nothing Then
			If TypeOf editorService Is Control Then
				Dim theForm As Form = DirectCast(editorService, Control).FindForm
				If theForm IsNot Nothing Then
					Try

						' Opacity 0 hides the grid window during picking. The Finally restores it
						' and brings it to the front even if the input box throws.
						theForm.Opacity = 0

						Dim rng = RangeInputBox.RangeInputBox(ExcelProviders.Application, My.Resources.Messages.Select_A_Range, CStr(value), True, "Select_Range_Current_Sheet")

						If rng IsNot Nothing Then
							' Absolute row and column, A1 style, without the workbook or sheet
							' prefix.
							Return rng.Address(True, True, XlReferenceStyle.xlA1, False)
						End If

					Finally
						theForm.Opacity = 100
						theForm.Activate()
					End Try
				End If
			End If
		End If

		' Cancelling, or a provider with no Forms editor service, returns the original value
		' unchanged.
		Return value

	End Function

End Class
