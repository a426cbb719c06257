' Holds one contiguous Excel range with its address and first and last row and column, captured
' once at construction, so overlap questions can be answered from cached numbers. The bounds come
' either from the range itself or, in the address-taking constructor, from parsing the address,
' with the range's own bounds filling any part the parser leaves empty. Both Intersects overloads
' drop targets whose bounds miss these cached bounds before calling Excel's slower Intersect.
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

    Public Class RangeInfo

        ''' <summary>
        ''' Set only in the constructors; nothing recalculates them, so they describe the range as
        ''' it was when wrapped.
        ''' </summary>
        Private _range As IRange
        Private _address As String
        Private _columnFirst As Integer
        Private _columnLast As Integer
        Private _rowFirst As Integer
        Private _rowLast As Integer

        Protected Friend Overridable Property Range As IRange
            Get
                Return _range
            End Get
            Protected Set(value As IRange)
                _range = value
            End Set
        End Property

        Public Overridable ReadOnly Property Address As String
            Get
                Return _address
            End Get
        End Property

        Public Overridable ReadOnly Property ColumnFirst As Integer
            Get
                Return _columnFirst
            End Get
        End Property

        Public Overridable ReadOnly Property ColumnLast As Integer
            Get
                Return _columnLast
            End Get
        End Property

        Public Overridable ReadOnly Property RowFirst As Integer
            Get
                Return _rowFirst
            End Get
        End Property


        Public Overridable ReadOnly Property RowLast As Integer
            Get
                Return _rowLast
            End Get
        End Property

        ''' <summary>
        ''' Uses Excel's intersect method. This can be slow, so you should carry out basic tests before carrying out this test
        ''' </summary>
        Friend Function Intersects(target As IRange) As Boolean

            ' Basic checks first
            If target.ColumnFirst > ColumnLast OrElse target.ColumnLast < ColumnFirst OrElse target.RowFirst > RowLast OrElse target.RowLast < RowFirst Then
                ' With this range on rows 3-10, columns 2-4, a target on rows 12-15 fails because
                ' 12 > 10, and False is returned without asking Excel.
                Return False
            End If

            ' Only targets whose bounds overlap reach Excel's Intersect, which returns Nothing
            ' when no cell is shared.
            If ExcelProviders.Application.Intersect(target, Range) Is Nothing Then
                Return False
            Else
                Return True
            End If


        End Function

        Friend Function Intersects(target As IRange, targetAddress As String) As Boolean

            Dim IntersectAddress = targetAddress
            ' Only the text from the last '!' onward is parsed, so a sheet prefix is cut away
            ' before the bounds are read.
            If targetAddress.Contains("!") Then
                IntersectAddress = targetAddress.Substring(targetAddress.LastIndexOf("!"c))
            End If

            ' Each bound is parsed from the address text; where the parser gives Nothing, the
            ' target range's own bound is used instead. Excel is called only when all four tests
            ' pass.
            If If(ExcelReferenceManager.GetColumn(IntersectAddress), target.ColumnFirst) <= ColumnLast AndAlso
                   If(ExcelReferenceManager.GetColumnLast(IntersectAddress), target.ColumnLast) >= ColumnFirst AndAlso
                   If(ExcelReferenceManager.GetRow(IntersectAddress), target.RowFirst) <= RowLast AndAlso
                   If(ExcelReferenceManager.GetRowLast(IntersectAddress), target.RowLast) >= RowFirst Then

                If ExcelProviders.Application.Intersect(target, Range) IsNot Nothing Then
                    Return True
                End If
            End If

            Return False

        End Function

        ''' <summary>True when the given sheet row lies within this range's rows.</summary>
        Public Function IsOverlapingOnRow(row As Integer) As Boolean
            ' Inclusive at both ends: with rows 3-10, rows 3 and 10 both give True and row 11
            ' gives False.
            Return row >= RowFirst AndAlso row <= RowLast
        End Function

        ''' <summary>True when the given sheet column lies within this range's columns.</summary>
        Public Function IsOverlapingOnColumn(column As Integer) As Boolean
            Return column >= ColumnFirst AndAlso column <= ColumnLast
        End Function

        Public Overrides Function ToString() As String
            Return Address
        End Function

        Public Sub New(range As IRange)
            If range Is Nothing Then Throw New ArgumentNullException("range")
            ' A multi-area range has no single first and last row or column, so it is refused.
            If range.Areas.Count <> 1 Then Throw New ArgumentException("RangeInfo wrapper can only work with a single contiguous range", "range")

            Me.Range = range

            _address = range.Address
            _columnFirst = range.ColumnFirst
            _columnLast = range.ColumnLast
            _rowFirst = range.RowFirst
            _rowLast = range.RowLast
        End Sub

        Public Sub New(range As IRange, address As String)
            ' Address is checked first because it is read before the range is checked.
            If address Is Nothing Then Throw New ArgumentNullException("address")

            Dim RangeAddress = address
            If address.Contains("!") Then
                RangeAddress = address.Substring(address.LastIndexOf("!"c))
            End If

            If range Is Nothing Then Throw New ArgumentNullException("range")
            ' A comma marks a multi-area address; unlike the first constructor, this is judged
            ' from the text, not from the range's Areas.
            If RangeAddress.Contains(",") Then Throw New ArgumentException("RangeInfo wrapper can only work with a single contiguous range", "range")

            Me.Range = range

            ' The stored address is the reduced text, so ToString returns it without the part
            ' before the last '!'.
            _address = RangeAddress

            Dim firstRow = ExcelReferenceManager.GetRow(RangeAddress)
            Dim lastRow = ExcelReferenceManager.GetRowLast(RangeAddress)

            ' If takes the parsed row when it has a value and the range's own row otherwise; the
            ' columns below follow the same rule.
            Me._rowFirst = If(firstRow, range.RowFirst)
            Me._rowLast = If(lastRow, range.RowLast)

            Dim firstColumn = ExcelReferenceManager.GetColumn(RangeAddress)
            Dim lastColumn = ExcelReferenceManager.GetColumnLast(RangeAddress)

            Me._columnFirst = If(firstColumn, range.ColumnFirst)
            Me._columnLast = If(lastColumn, range.ColumnLast)

        End Sub
    End Class
End Namespace
