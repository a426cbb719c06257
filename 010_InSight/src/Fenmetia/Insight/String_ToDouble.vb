' Parses a string as a Double, first with the invariant culture and then with the current culture.
' It throws FormatException when both attempts fail.
Namespace Fenmetia.Insight
Public Module String_ToDouble
	<Runtime.CompilerServices.Extension()>
	Public Function ToDoubleX(target As String) As Double
		Dim result As Double
		If Double.TryParse(target, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, result) = True Then
			Return result
		ElseIf Double.TryParse(target, result) = True Then
			Return result
		Else
			result = 0
			Throw New FormatException(String.Format("Version string '{0}' is not in the expected format.", target))
		End If
	End Function
End Module
End Namespace
