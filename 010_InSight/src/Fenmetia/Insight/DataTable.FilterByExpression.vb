Option Strict On
Option Explicit On
Option Infer On

Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight
	''' <summary>
	''' Contains extensions methods for <see cref="DataTable"/>
	''' </summary>
	''' <remarks></remarks>
	Partial Public Module DataTable_FilterByExpression

		<Extension()> Public Function FilterByExpression(ByVal target As Data.DataTable, ByVal expression As String) As Data.DataTable

			Dim orderIndexColumn As DataColumn = target.Columns.Add("Order_by", GetType(Integer))
			For i As Integer = 0 To target.Rows.Count - 1
				Dim tempRow As DataRow = target.Rows(i)
				tempRow(tempRow.ItemArray.Count - 1) = i
			Next

			Dim originalKey As DataColumn() = target.PrimaryKey
			' With this key in place, Select returns the matches in key order, which is the rows'
			' original order.
			target.PrimaryKey = {orderIndexColumn}

			Dim filtered As Data.DataTable = target.Clone
			Dim cloned As Data.DataTable = filtered.Clone
			filtered.Clear()

			Dim caseSensitive As Boolean = target.CaseSensitive

			target.CaseSensitive = False

			Try
				Dim rows() As DataRow = target.Select(expression)
				For Each r As DataRow In rows
					filtered.ImportRow(r)
				Next
			Finally

				target.CaseSensitive = caseSensitive

				' Remove primary key
				filtered.PrimaryKey = {}
				filtered.Columns.RemoveAt(filtered.Columns.Count - 1)
				' A column that is part of a primary key cannot be removed, so the keys are
				' cleared on both tables before the temporary column is dropped.
				target.PrimaryKey = {}
				target.Columns.RemoveAt(target.Columns.Count - 1)
				target.PrimaryKey = originalKey
			End Try

			Return filtered

		End Function
	End Module
End Namespace
