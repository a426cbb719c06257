' Lists the column or row number of each item the range enumerates, with repeats kept. The order
' is either the enumeration order or ascending. The parameterless overloads use the enumeration
' order, and a List is always returned.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

	Partial Public Module IRange_RowIndexes

		<Extension()> Public Function ColumnIndexes(target As IRange) As IEnumerable(Of Integer)
			Return target.ColumnIndexes(False)
		End Function

		''' <param name="ordered">Indicates wether the collection is guaranteed to be ordered ascending</param>
		<Extension()> Public Function ColumnIndexes(target As IRange, ordered As Boolean) As IEnumerable(Of Integer)
			Dim colIndexes As New List(Of Integer)

			If ordered Then
				' OrderBy is stable, so equal indexes keep their enumeration order, and duplicates
				' are not removed.
				colIndexes = (
					From r As IRange In target
					Select r.Column
					).OrderBy(Function(i) i).ToList
			Else
				colIndexes = (
					From r As IRange In target
					Select r.Column
					).ToList
			End If

			Return colIndexes
		End Function

		<Extension()> Public Function RowIndexes(target As IRange) As IEnumerable(Of Integer)
			Return RowIndexes(target, False)
		End Function

		''' <summary>
		''' This mirrors ColumnIndexes, reading Row instead of Column from each enumerated item.
		''' </summary>
		<Extension()> Public Function RowIndexes(target As IRange, ordered As Boolean) As IEnumerable(Of Integer)
			Dim rowIndexList As New List(Of Integer)

			If ordered Then
				rowIndexList = (
					From r As IRange In target
					Select r.Row
					).OrderBy(Function(i) i).ToList
			Else
				rowIndexList = (
					From r As IRange In target
					Select r.Row
					).ToList
			End If

			Return rowIndexList
		End Function
	End Module

End Namespace
