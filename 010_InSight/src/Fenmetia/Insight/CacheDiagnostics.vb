' Accumulates running totals for cached data tables. Each AddDataTable call adds one to the table
' count and adds its rows and byte size. The read-only properties report these totals, with bytes
' and megabytes rounded to two decimals.
Namespace Fenmetia.Insight
Public Class CacheDiagnostics

  ''' <summary>
  ''' Shared holder with no initializer, so reads return Nothing until something assigns it.
  ''' </summary>
  Public Shared Property Instance As CacheDiagnostics

  Private _totalBytes As Double
  Private _dataTableCount As Integer
  Private _dataRows As Integer

  Public ReadOnly Property DataTableCount As Integer
    Get
      Return _dataTableCount
    End Get
  End Property

  Public ReadOnly Property DataRows As Integer
    Get
      Return _dataRows
    End Get
  End Property

  Public ReadOnly Property TotalBytes As Double
    Get
      Return Math.Round(_totalBytes, 2)
    End Get
  End Property

  Public ReadOnly Property TotalMB As Double
    Get
      ' Divides the already rounded byte total by 1024^2 (1,048,576), so 3,145,728 bytes gives 3
      ' MB.
      Return Math.Round(TotalBytes / 1024 ^ 2, 2)
    End Get
  End Property

  ''' <summary>
  ''' Arguments are not checked, so a negative row count or size lowers the totals.
  ''' </summary>
  Public Sub AddDataTable(rowCount As Integer, size As Double)
    _dataTableCount += 1
    _dataRows += rowCount
    _totalBytes += size
  End Sub

  ''' <summary>
  ''' Reads the totals of this object. With "#,##" a zero
  ''' count prints as an empty string.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return "Datatables: " & Me.DataTableCount.ToString("#,##") & Environment.NewLine &
    "Row Count: " & Me.DataRows.ToString("#,##") & Environment.NewLine &
    "Total Bytes: " & Me.TotalBytes.ToString("#,##.00") & Environment.NewLine &
    "Total MB: " & Me.TotalMB.ToString("#,##.00")
  End Function
End Class
End Namespace
