' Yields rows holding at least one non-DBNull value; lazy, so it reflects the table when
' enumerated.
Namespace Fenmetia.Insight
Friend Module DataTable_GetNonEmptyRows

	Public Function getNonEmptyRows(ByVal DataTable As Data.DataTable) As IEnumerable(Of DataRow)
		Return DataTable.Rows.Cast(Of Object)().Where(Function(item) Not DirectCast(item, DataRow).ItemArray.All(Function(value) (TypeOf value Is DBNull))).Select(Function(item) DirectCast(item, DataRow))
	End Function

End Module
End Namespace
