' Widens a range to cover the whole outline group it sits in, along columns or along rows. First
' it walks toward the sheet start while the neighbouring column or row is grouped. Then it walks
' the far edge outward until the last column or row is at level 1.
Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

	Partial Public Module IRange_GetGroup

		<Extension()> Public Function GetGroup(target As IRange, objectType As XDIFObjectType) As IRange
			' Only Column and Row are accepted; any other type throws ArgumentException.
			If Not objectType.In({XDIFObjectType.Column,
					XDIFObjectType.Row}) Then Throw New ArgumentException("ObjectType not supported", NameOf(objectType))


			Select Case objectType
				Case XDIFObjectType.Column
					Dim firstLevel As Integer = CInt(target.Columns(1).OutlineLevel)
					Dim lastLevel As Integer = CInt(target.Columns(target.ColumnCount).OutlineLevel)
					Dim tmp As IRange

					' The range moves only when the column to its left is grouped, so the left
					' edge stays on grouped columns, and it stops at column 1.
					Do While firstLevel > 1 And target.Column > 1
						tmp = target.Offset(0, 0, -1, 0)
						firstLevel = CInt(tmp.Columns(1).OutlineLevel)
						If firstLevel > 1 Then
							target = tmp
						End If
					Loop

					' The last column is checked after each step. If C and D are at level 2 and E
					' at level 1, starting at C gives C:E, ending on the first level-1 column.
					Do While lastLevel > 1
						target = target.Offset(0, 0, 0, 1)
						lastLevel = CInt(target.Columns(target.ColumnCount).OutlineLevel)
					Loop

				Case XDIFObjectType.Row
					' Get the first row group
					Dim firstLevel As Integer = CInt(target.Rows(1).OutlineLevel)
					Dim lastLevel As Integer = CInt(target.Rows(target.RowCount).OutlineLevel)
					Dim tmp As IRange

					Do While firstLevel > 1 And target.Row > 1
						tmp = target.Offset(-1, 0, 0, 0)
						firstLevel = CInt(tmp.Rows(1).OutlineLevel)
						If firstLevel > 1 Then
							target = tmp
						End If
					Loop


					Do While lastLevel > 1
						target = target.Offset(0, 1, 0, 0)
						lastLevel = CInt(target.Rows(target.RowCount).OutlineLevel)
					Loop

			End Select

			Return target
		End Function

	End Module

End Namespace
