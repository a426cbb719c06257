' Holds a worksheet range together with a detail-visibility flag and an integer level, and hands
' out the range's last row and last column on demand. ToString yields the range's address.
Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
    Friend Class GroupRange

        ' Properties
        Public Property Range As IRange
        Public Property ShowDetail As Boolean
        Public Property Level As Integer

        Public ReadOnly Property LastRow As IRange
            Get
                ' The row is computed on first read and cached; nothing resets the cache, so
                ' assigning Range later leaves LastRow pointing at the old range's bottom row.
                If _lastRow Is Nothing Then
                    ' Retrieve the last row in the range.
                    _lastRow = Range.Rows(Range.RowCount)
                End If

                Return _lastRow

            End Get
        End Property

        Private _lastRow As IRange

        Public ReadOnly Property LastColumn As IRange
            Get
                ' Same caching as LastRow: filled once from the range current at first read.
                If _lastColumn Is Nothing Then
                    ' Retrieve the last column in the range.
                    _lastColumn = Range.Columns(Range.ColumnCount)
                End If

                Return _lastColumn

            End Get
        End Property

        Private _lastColumn As IRange

        ' Constructor
        Public Sub New(ByVal target As IRange, ByVal showDetail As Boolean, ByVal level As Integer)

            Range = target
            Me.ShowDetail = showDetail
            Me.Level = level

        End Sub

        Public Overrides Function ToString() As String
            Return Range.Address
        End Function


    End Class
End Namespace
