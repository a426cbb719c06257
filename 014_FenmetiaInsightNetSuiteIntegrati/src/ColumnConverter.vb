' Supplies the drop-down list of column names for a property grid entry whose instance is an
' ITableLink. It reads the columns of the named table or pivot table on the active sheet.
Imports System.ComponentModel
Imports Fenmetia.Insight.Configuration

Public Class ColumnConverter

	Inherits StringConverter

	Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
		Return True
	End Function

	Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As StandardValuesCollection
		Dim mapping = DirectCast(context.Instance, ITableLink)

		Dim columns As New List(Of String)

		If String.IsNullOrWhiteSpace(mapping.Name) = False Then


			Dim tableServer As New ExcelTableService(ExcelProviders.Application.ActiveSheet)

			If mapping.MappingType.MappingKind = MappingKind.Table Then
				columns.AddRange(tableServer.GetTableColumns(mapping.Name))
			Else
				columns.AddRange(tableServer.GetPivotTableColumns(mapping.Name))
			End If

		End If

		' A blank entry always heads the list so the user can clear the value. With no table name,
		' or no columns found, the list holds only that blank.
		If columns.Count = 0 Then
			columns.Add("")
		Else
			columns.Insert(0, "")
		End If

		Return New StandardValuesCollection(columns)
	End Function

End Class
