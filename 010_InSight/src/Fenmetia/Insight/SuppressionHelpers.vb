Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

    ''' <summary>
    ''' Zero suppression: hides the rows (or, when the workbook's SuppressRows setting is False, the
    ''' columns) of the suppression range whose cells are all zero or blank, and shows them again.
    ''' </summary>
    Public NotInheritable Class SuppressionHelpers

        ''' <summary>
        ''' The value Excel gives a cell showing #N/A.
        ''' </summary>
        Private Const ErrorNA As Integer = -2146826246

        ''' <summary>
        ''' Flags are keyed by worksheet name without regard to case, so "Sheet1" and "SHEET1" share
        ''' one flag. The dictionary is shared by every caller, which is why both property accessors
        ''' lock on it.
        ''' </summary>
        Private Shared ReadOnly _applySuppressNeeded As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Private constructor: the class holds only shared members and is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Set when suppression of a sheet is deferred (the range still showed #N/A during a
        ''' refresh); cleared once the sheet is suppressed.
        ''' </summary>
        Public Shared Property ApplySuppressNeeded(sheetName As String) As Boolean
            Get
                SyncLock _applySuppressNeeded
                    Dim value As Boolean
                    ' A sheet that has never been set reads as False, the same as one explicitly
                    ' set to False.
                    Return _applySuppressNeeded.TryGetValue(sheetName, value) AndAlso value
                End SyncLock
            End Get
            Set(value As Boolean)
                SyncLock _applySuppressNeeded
                    ' Adds the entry or overwrites it. Entries are never removed, only set back to
                    ' False.
                    _applySuppressNeeded(sheetName) = value
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' Gets the suppression range's address from NameManager for the given application, then
        ''' goes through the address overloads down to the range overload.
        ''' </summary>
        Public Shared Sub SuppressRange(application As IApplication)
            SuppressRange(NameManager.GetResolvedZeroSuppresion(application))
        End Sub

        ''' <summary>
        ''' Falls back to ExcelProviders.Application when no application is passed.
        ''' </summary>
        Public Shared Sub SuppressRange(address As String)
            SuppressRange(address, ExcelProviders.Application)
        End Sub

        Public Shared Sub SuppressRange(address As String, application As IApplication)
            SuppressRange(application.Range(address))
        End Sub

        ''' <summary>
        ''' Every SuppressRange overload ends here. It only ever sets Hidden to True, so a line
        ''' hidden earlier stays hidden even after its cells become nonzero; Unsuppress undoes it.
        ''' </summary>
        Public Shared Sub SuppressRange(range As IRange)
            If range Is Nothing Then Return
            ' Read once per call, so all areas are cut the same way.
            Dim byRows As Boolean = NameManager.GetSuppressRows()
            ' Each area of a multi-area range is judged on its own cells. For example, A1:B3,D1:D3
            ' by rows gives three two-cell lines and then three one-cell lines.
            For Each area In range.Areas
                Dim lines As IRange = If(byRows, area.Rows, area.Columns)
                For Each line In lines
                    ' A multi-cell line's Value is an array, so every cell must pass. A row
                    ' holding 0, a blank and "  " is hidden; a row holding 0 and "x" is not.
                    If IsZeroOrBlank(line.Value) Then
                        ' The entire sheet row or column is hidden, so cells outside the range on
                        ' that line disappear too.
                        If byRows Then line.EntireRow.Hidden = True Else line.EntireColumn.Hidden = True
                    End If
                Next
            Next
            ' Runs after the loop even if nothing was hidden, clearing any deferred flag for the
            ' range's sheet.
            ApplySuppressNeeded(range.Worksheet.Name) = False
        End Sub

        ''' <summary>
        ''' Finds the range through GetZeroSuppresion, not the GetResolvedZeroSuppresion call used
        ''' by SuppressRange(application).
        ''' </summary>
        Public Shared Sub Unsuppress(application As IApplication)
            Unsuppress(NameManager.GetZeroSuppresion(application))
        End Sub

        ''' <summary>
        ''' Shows every row or column the range spans, including lines hidden for other reasons. The
        ''' axis comes from GetSuppressRows at call time, not from the axis used when suppressing.
        ''' </summary>
        Public Shared Sub Unsuppress(range As IRange)
            If range Is Nothing Then Return
            If NameManager.GetSuppressRows() Then
                range.EntireRow.Hidden = False
            Else
                range.EntireColumn.Hidden = False
            End If
        End Sub

        Public Shared Function rangeContainsNA(address As String) As Boolean
            Return rangeContainsNA(address, ExcelProviders.Application)
        End Function

        Public Shared Function rangeContainsNA(address As String, application As IApplication) As Boolean
            Return rangeContainsNA(application.Range(address))
        End Function

        ''' <summary>
        ''' Stops at the first matching cell in any area. Only Integer values equal to ErrorNA
        ''' match, so a Double holding the same number does not.
        ''' </summary>
        Public Shared Function rangeContainsNA(range As IRange) As Boolean
            If range Is Nothing Then Return False
            Return range.Areas.Any(Function(area) Values(area.Value).Any(Function(value) TypeOf value Is Integer AndAlso CInt(value) = ErrorNA))
        End Function

        ''' <summary>
        ''' Blank means Nothing, DBNull, or empty or whitespace-only text. Zero means a Double,
        ''' Decimal or Single equal to 0. Any other type (Boolean, Integer, Date) makes the line
        ''' count as non-blank. All over an empty array returns True.
        ''' </summary>
        Private Shared Function IsZeroOrBlank(value As Object) As Boolean
            Return Values(value).All(Function(item)
                                         If item Is Nothing OrElse TypeOf item Is DBNull Then Return True
                                         If TypeOf item Is String Then Return String.IsNullOrWhiteSpace(CStr(item))
                                         If TypeOf item Is Double OrElse TypeOf item Is Decimal OrElse TypeOf item Is Single Then Return CDbl(item) = 0
                                         Return False
                                     End Function)
        End Function

        ''' <summary>
        ''' A multi-cell Value is an array, and Cast enumerates every element whatever its rank. A
        ''' single cell's scalar, Nothing included, becomes a one-item sequence, so IsZeroOrBlank
        ''' sees {Nothing} and treats it as blank.
        ''' </summary>
        Private Shared Function Values(value As Object) As IEnumerable(Of Object)
            Dim array = TryCast(value, Array)
            If array Is Nothing Then Return {value}
            Return array.Cast(Of Object)()
        End Function

    End Class

End Namespace
