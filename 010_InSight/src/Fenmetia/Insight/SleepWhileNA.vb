' Evaluates an expression and, while the result stays equal to one fixed numeric value, sleeps a
' millisecond and evaluates again. It returns the first other result, or the latest one when the
' optional timeout in seconds passes; the shorter overload passes -1, which never times out.
Imports System.Convert
Imports System.DateTime
Imports System.Reflection
Imports System.Threading
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces

Namespace Fenmetia.Insight
	''' <summary>
	''' Provides a reactive sleeping function that exits early when new values are passed from the server.
	''' </summary>
	''' <remarks></remarks>
	Public Module SleepWhileNA

		<System.Runtime.CompilerServices.Extension()>
		Public Function SleepWhileNA(target As Excel.IApplication, evaluateString As String) As Object
			Return target.SleepWhileNA(evaluateString, -1)
		End Function

		<System.Runtime.CompilerServices.Extension()>
		Public Function SleepWhileNA(target As Excel.IApplication, evaluateString As String, timeOut As Integer) As Object
			Dim creationTime As DateTime = DateTime.UtcNow
			Dim endValue As Object = target.Evaluate(evaluateString)
			While endValue IsNot Nothing AndAlso Type_IsNumeric.IsNumericType(endValue.GetType) AndAlso CDbl(endValue) = -2146826246
				Thread.Sleep(1)
				endValue = target.Evaluate(evaluateString)
                ' A negative timeout skips this check; a timeout of 0 exits after the first
                ' re-evaluation.
                If timeOut >= 0 Then
                    If DateTime.UtcNow.Subtract(creationTime).TotalSeconds >= timeOut Then Exit While
                End If
            End While
			Return endValue
		End Function

    End Module
End Namespace
