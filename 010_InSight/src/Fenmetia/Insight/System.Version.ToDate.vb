' Treats the version's build number as days after a fixed UTC start date, so build 0 gives that
' date itself.
Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight

	Public Module System_Version

		<Extension()> Public Function ToDate(version As Version) As Date
			Return New Date(2000, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc).AddDays(version.Build)
		End Function

	End Module

End Namespace
