' Asks the user to pick a range through the application's input box and returns it. It returns
' Nothing when the box yields anything that is not a range. With forceCurrentSheet set, a range on
' any sheet other than the active one is refused after a message is shown.
Option Strict On
Option Explicit On
Option Infer On

Imports System.ComponentModel
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
	''' <summary>
	''' Contains extensions methods for Excel 
	''' </summary>
	''' <remarks></remarks>
	Partial Public Module RangeInputBox

		<EditorBrowsable(EditorBrowsableState.Always)>
		<Runtime.CompilerServices.Extension()> Public Function RangeInputBox(target As IApplication, prompt As String, Optional ByVal [default] As String = "", Optional forceCurrentSheet As Boolean = False, Optional wrongSheetMessage As String = "Select_Range_Current_Sheet") As IRange
			' The parameter holds a resource key, which is looked up in the general messages
			' before use.
			wrongSheetMessage = ResourceHelper.GetString("Messages\General", wrongSheetMessage)
			Dim result As Object = target.InputBox(prompt, [default])

			If TypeOf result Is IRange Then
				Dim range As IRange = DirectCast(result, IRange)
				' Sheets are compared by name only.
				If forceCurrentSheet AndAlso range.Worksheet.Name <> target.ActiveSheet.Name Then
					XDIFMsgBox.ShowMsg(wrongSheetMessage)
					RangeInputBox = Nothing
				Else
					RangeInputBox = range
				End If
			Else
				RangeInputBox = Nothing
			End If

		End Function
	End Module

End Namespace
