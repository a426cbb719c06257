' Treats a parameter as valid when it is not required, or when it has a default value that is
' neither empty nor whitespace.
Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
	''' <summary>
	''' Contains extensions methods for <see cref="IParameterBase"/>
	''' </summary>
	''' <remarks></remarks>
	Partial Public Module IParameterBase_ValidateConnectionParameter

		<Extension()> Public Function ValidateConnectionParameter(target As IParameterBase) As Boolean
			Return Not target.Required.IsTrue OrElse
				Not String.IsNullOrWhiteSpace(target.DefaultValue)
		End Function

	End Module
End Namespace
