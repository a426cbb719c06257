Namespace Fenmetia.Insight

    ''' <summary>
    ''' Compares data rows on the values of the given column indexes only. Made with a row, it also
    ''' tells whether another row matches that row.
    ''' </summary>
    Friend Class IndexedRowEqualityComparer
        Implements IEqualityComparer(Of DataRow)

        Private ReadOnly _indexes As Integer()
        Private ReadOnly _row As DataRow

        Public Sub New(indexes As IEnumerable(Of Integer))
            Me.New(indexes, Nothing)
        End Sub

        Public Sub New(indexes As IEnumerable(Of Integer), row As DataRow)
            _indexes = indexes.ToArray()
            _row = row
        End Sub

        ''' <summary>True when the row matches the row this comparer was made with.</summary>
        Public Overloads Function Equals(row As DataRow) As Boolean
            Return Equals(_row, row)
        End Function

        Public Overloads Function Equals(x As DataRow, y As DataRow) As Boolean Implements IEqualityComparer(Of DataRow).Equals
            If x Is y Then Return True
            If x Is Nothing OrElse y Is Nothing Then Return False
            For Each index In _indexes
                If Not Object.Equals(ValueAt(x, index), ValueAt(y, index)) Then Return False
            Next
            Return True
        End Function

        Public Overloads Function GetHashCode(row As DataRow) As Integer Implements IEqualityComparer(Of DataRow).GetHashCode
            If row Is Nothing Then Return 0
            Dim hash As Long = 17
            For Each index In _indexes
                Dim value = ValueAt(row, index)
                hash = (hash * 31 + If(value Is Nothing, 0, value.GetHashCode())) Mod Integer.MaxValue
            Next
            Return CInt(hash)
        End Function

        Private Shared Function ValueAt(row As DataRow, index As Integer) As Object
            Return If(index < row.ItemArray.Length, row(index), Nothing)
        End Function

    End Class

End Namespace
