' Turns any sequence into a DataTable, with one column per property that TypeDescriptor reports
' for T and one row per item.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight
    Public Module IList_ToDataTable

        <Extension>
        Public Function ToDataTable(Of T)(ByVal data As IEnumerable(Of T)) As Data.DataTable


            Dim props As PropertyDescriptorCollection = TypeDescriptor.GetProperties(GetType(T))

            Dim table As New Data.DataTable

            For Each prop As PropertyDescriptor In props
                ' Nullable property types use their underlying type, because DataTable columns
                ' cannot be Nullable; an Integer? property gives an Int32 column.
                table.Columns.Add(prop.Name, If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType))
            Next

            For Each item As T In data

                Dim row As DataRow = table.NewRow

                For Each prop As PropertyDescriptor In props
                    ' Null values are stored as DBNull.Value, which is how DataRow represents a
                    ' missing value.
                    row(prop.Name) = If(prop.GetValue(item), DBNull.Value)
                Next

                table.Rows.Add(row)

            Next


            Return table

        End Function

    End Module
End Namespace
