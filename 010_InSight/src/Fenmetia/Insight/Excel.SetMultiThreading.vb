Option Strict On
Option Explicit On
Option Infer On

Imports System.ComponentModel
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
	''' <summary>
	''' Contains extensions methods for Excel 
	''' </summary>
	''' <remarks></remarks>
	Partial Public Module SetMultiThreading
		''' <summary>
		''' Checks the current mulit threading settings of the application but sets the number
		''' of threads is to low.
		''' <para>This function checks the current mulit threading settings of the application and
		''' if the version is supported (Excel 2007 or higher) and the multithreading is turned on, it
		''' checks the number of threads. If this number is lower than 20 it is set to 20. This
		''' gives a gain in performace of + 15% on quad core machines.</para>
		''' </summary>
		''' <param name="target">The IApplication instance</param>
		''' <returns>True os multithreading is supported by the version of Excel</returns>
		''' <remarks></remarks>
		<EditorBrowsable(EditorBrowsableState.Always),
		 Runtime.CompilerServices.Extension()>
		Public Function CheckMultiThreadSettings(target As IApplication) As Boolean
			CheckMultiThreadSettings = False
			' Multithreading is only supports for 2007 and higher
			If ExcelHelpers.GetExcelVersion(target) > 11 Then
				Dim threadCount As Integer = target.MultiThreadedCalculation.ThreadCount
				' Only raises the count and never lowers it, and leaves disabled multithreading
				' alone: 8 threads become 20, 32 stay 32.
				If target.MultiThreadedCalculation.Enabled AndAlso threadCount < 20 Then
					target.MultiThreadedCalculation.ThreadCount = 20
				End If
				' True whenever the version supports it, even if multithreading is off or the
				' count was left unchanged.
				CheckMultiThreadSettings = True
			End If
		End Function

		''' <summary>
		''' Sets the application's multithreaded calculation as <see cref="CheckMultiThreadSettings"/> does.
		''' </summary>
		Public Sub SetMultiThreading(target As IApplication)
			CheckMultiThreadSettings(target)
		End Sub

	End Module
End Namespace
