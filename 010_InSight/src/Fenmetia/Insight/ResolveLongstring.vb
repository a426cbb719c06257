Imports System.Convert
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces

Namespace Fenmetia.Insight
	''' <summary>
	''' Provides string resolution for the application based on the implicit intersection rule.
	''' </summary>
	''' <remarks></remarks>
	Public Module ResolveLongstring
		<System.Runtime.CompilerServices.Extension()>
		Public Function ResolveLongString(target As Excel.IApplication, valueString As String) As String
            ' The separator passed is the application's current list separator, so the result
            ' follows its regional setting.
            Return FormatStringManager.ResolveLongString(valueString, Convert.ToString(target.International(Excel.XlApplicationInternational.xlListSeparator)))

        End Function

    End Module


End Namespace
