' Compares two values in stages. Two strings use the string comparison. Otherwise both are tried
' as numbers, then as dates, and only then does the code fall back to the target's own CompareTo.
Namespace Fenmetia.Insight
Friend Module IComparable_GetComparer


	<Runtime.CompilerServices.Extension()> _
	Public Function GenericCompareTo(target As IComparable, obj As Object) As Integer
		If TypeOf target Is String And TypeOf obj Is String Then
			Return target.CompareTo(obj)
		Else
			Dim targetDouble As Double
			Dim objDouble As Double
			' Both sides parse with the current culture, e.g. Integer 10 against "9" compares 10
			' with 9 as numbers and gives a positive result.
			If Double.TryParse(target.ToString, targetDouble) AndAlso Double.TryParse(obj.ToString, objDouble) Then
				Return targetDouble.CompareTo(objDouble)
			Else
				Dim targetDateTime As DateTime
				Dim objDateTime As DateTime
				If DateTime.TryParse(target.ToString, targetDateTime) AndAlso DateTime.TryParse(obj.ToString, objDateTime) Then
					Return targetDateTime.CompareTo(objDateTime)
				Else
					Return target.CompareTo(obj)
				End If
			End If
		End If
	End Function

End Module
End Namespace
