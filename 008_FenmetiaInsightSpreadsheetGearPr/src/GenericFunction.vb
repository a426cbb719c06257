' Lets a configured data function be called from a SpreadsheetGear formula. Evaluation converts
' the cell arguments, picks a connection for the function and those arguments, and asks the shared
' data engine for the value at high priority. It then maps that value onto the cell as a number,
' text or error.
Imports SpreadsheetGear.CustomFunctions
Imports SpreadsheetGear
Imports Fenmetia.Insight.Configuration

Partial Public Class GenericFunction

	Inherits SpreadsheetGear.CustomFunctions.[Function]

	Private ReadOnly _application As Application
	Private ReadOnly _function As Configuration.[Function]

#Region " Constructors "

	Friend Sub New(ByVal application As Application, ByVal [function] As Configuration.[Function])

		' Volatile, so it is re-evaluated on every recalculation, not only when its inputs change.
		MyBase.New([function].Name(), Volatility.Volatile, SpreadsheetGear.CustomFunctions.ValueType.Number)

		_application = application
		_function = [function]

	End Sub

#End Region

#Region " Public Methods "

	Public Overrides Sub Evaluate(ByVal arguments As SpreadsheetGear.CustomFunctions.IArguments, _
		ByVal result As SpreadsheetGear.CustomFunctions.IValue)

		Try

			Dim args As List(Of Interfaces.Excel.IArgument) = _application.CreateArgumentCollection(arguments)
			Dim c As Connection = ConnectionManager.GetConnection(_function, args)

			' The command timeout is multiplied by 1000 before being passed on, e.g. 30
			' becomes 30000; 0 (none set) waits as long as the query runs, as it does for a command.
			Dim resultArgument As Argument = _
				New Argument(Globals.DataEngine.GetValue(New ExecuteFunctionRequest(_function, args, c, QueryPriority.High) With {.ValidationOptions = RequestValidationOptions.None}, _
				If(c.CommandTimeout > 0, c.CommandTimeout * 1000, Threading.Timeout.Infinite)))

			'* Set result value
			setResultValue(resultArgument, result)

		Catch ex As Exception

			' Any exception from argument conversion, connection lookup or the request shows as an
			' error in the cell.
			result.[Error] = ValueError.GetData

		End Try

	End Sub

#End Region

#Region " Private Methods "

	Private Sub setResultValue(resultArgument As Argument, resultValue As IValue)

		If TypeOf resultArgument.Value Is ValueError Then

			resultValue.[Error] = ValueError.GetData
			Return

		End If

		' Numeric strings count too, e.g. "12" becomes the number 12.
		If IsNumeric(resultArgument.Value) Then

			resultValue.Number = CType(resultArgument.Value, Double)
			Return

		End If

		If TypeOf resultArgument.Value Is Array Then

			Dim resultArray As Array = CType(resultArgument.Value, Array)

			' Several elements become text in braces, e.g. {1,2,3}. One element, or none (which
			' gives Nothing and then empty text), is unpacked and evaluated again.
			If resultArray.Length > 1 Then

				resultValue.Text = "{" & resultArray.ToEnumerable.ToCSVString(False,, ",") & "}"

			Else				'* Single element array, so we just unpack it

				resultArgument.Value = resultArray.Cast(Of Object)().FirstOrDefault
				setResultValue(resultArgument, resultValue)

			End If

			Return

		End If

		resultValue.Text = If(resultArgument.Value Is Nothing, String.Empty, resultArgument.Value.ToString)

	End Sub

#End Region

End Class
