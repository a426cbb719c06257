' Tells whether a range touches an outline group. It checks entire columns for column and
' header-column-list types, and entire rows for row and header-row-list types, returning True at
' the first one found.
Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

	Partial Public Module IRange_HasGroups
		<Extension()> Friend Function HasGroups(target As IRange, objectType As XDIFObjectType) As Boolean
			Select Case objectType
				Case XDIFObjectType.Column, XDIFObjectType.HeaderColumnList
					' Level 1 means ungrouped, so any higher level places the column inside a
					' group.
					For Each c As IRange In target.Columns(0)
						If CInt(c.EntireColumn.OutlineLevel) > 1 Then
							Return True
						End If
					Next
				Case XDIFObjectType.Row, XDIFObjectType.HeaderRowList
					For Each r As IRange In target.Rows(0)
						If CInt(r.EntireRow.OutlineLevel) > 1 Then
							Return True
						End If
					Next
				' Only columns and rows (and the lists laid out along them) are handled.
				Case Else
					Throw New NotSupportedException("ObjectType " & objectType.ToString & " not supported.")
			End Select

			Return False
		End Function
	End Module

End Namespace
