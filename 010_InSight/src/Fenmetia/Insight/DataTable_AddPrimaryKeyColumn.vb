' Adds an auto-numbered Int32 column named AutoID, counting up from 1, and makes it the table's
' only primary key.
Imports System.Data

Namespace Fenmetia.Insight
    Friend Module DataTable_AddPrimaryKeyColumn
        Public Sub AddPrimaryKeyColumn(dataTable As Data.DataTable)
            Dim autoIDColumn As New DataColumn("AutoID", GetType(Int32))
            autoIDColumn.AutoIncrement = True
            autoIDColumn.AutoIncrementSeed = 1
            dataTable.Columns.Add(autoIDColumn)
            autoIDColumn.ReadOnly = True
            ' Assigning PrimaryKey replaces any key the table already had.
            dataTable.PrimaryKey = {autoIDColumn}
        End Sub

    End Module
End Namespace
