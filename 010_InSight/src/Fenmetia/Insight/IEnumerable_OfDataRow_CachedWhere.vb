' Filters data-row views on one column against a user value, either by a deferred Where scan or
' through a shared dictionary cache. The cached path groups the whole source by each row's column
' text once per cache key, then answers by direct lookup. The scan compares text ordinally with
' the requested case sensitivity and treats DBNull apart. Include mode keeps rows that differ from
' the value; any other action keeps rows that equal it.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight
    Module IEnumerable_OfDataRow_CachedWhere

        ''' <summary>
        ''' Maps a caller-supplied key to rows grouped by column text; the lock serialises every
        ''' build and lookup.
        ''' </summary>
        Friend cache As New Dictionary(Of Object, IDictionary(Of String, IList(Of DataRowView)))

        <System.Runtime.CompilerServices.Extension()>
        Public Function CachedWhere(source As IEnumerable(Of DataRowView), useDictionaryCache As Boolean, dictionaryCacheKey As Object, columnIndex As Integer, userValue As Object, userValueString As String, clientAggregationAction As ClientAggregationAction, caseSensitive As Boolean) As IEnumerable(Of DataRowView)
            ' Include mode combined with the dictionary cache throws before any filtering.
            If clientAggregationAction = ClientAggregationAction.Include Then
                If useDictionaryCache Then
                    Throw New NotImplementedException()

                End If
                'Need to add Is Null count as an aggregate for include mode. Not needed for exclude mode. 

            End If


            Dim returnSource As IEnumerable(Of DataRowView) = source
            If useDictionaryCache Then
                SyncLock cache
                    Dim sourceCache As IDictionary(Of String, IList(Of DataRowView)) = Nothing
                    ' Once a key has an entry, later calls with it ignore the source, column and
                    ' caseSensitive passed in; the first call's values fixed the grouping.
                    If cache.ContainsKey(dictionaryCacheKey) Then
                        sourceCache = cache(dictionaryCacheKey)
                    Else
                        sourceCache = New Dictionary(Of String, IList(Of DataRowView))(StringHelper.GetOrdinalComparer(caseSensitive))
                        For Each row As DataRowView In source
                            Dim cacheKey As String = Convert.ToString(row(columnIndex))
                            If sourceCache.ContainsKey(cacheKey) Then
                                sourceCache(cacheKey).Add(row)
                            Else
                                sourceCache.Add(cacheKey, New List(Of DataRowView)({row}))
                            End If
                        Next
                        cache.Add(dictionaryCacheKey, sourceCache)
                    End If

                    ' Lookup uses userValueString only; a value with no group yields an empty
                    ' sequence.
                    If sourceCache.ContainsKey(userValueString) Then
                        returnSource = sourceCache(userValueString)
                    Else
                        returnSource = Enumerable.Empty(Of DataRowView)
                    End If
                End SyncLock
            Else
                If clientAggregationAction = ClientAggregationAction.Include Then
                    'Note : This only returns base rows based on the selected value columns
                    'It does not return additional columns (as no aggregate of those concept exist anyway)

                    Dim comparison As StringComparison = StringHelper.GetOrdinalComparison(caseSensitive)
                    ' A null cell is kept unless the user value is null, and a null user value
                    ' keeps every non-null cell; otherwise rows whose text differs are kept.
                    Return source.Where(Function(row)
                                            Dim cellValue As Object = row(columnIndex)
                                            If cellValue Is DBNull.Value Then Return (Not (userValue Is DBNull.Value))
                                            If userValue Is DBNull.Value Then Return True
                                            Return (Not String.Equals(Convert.ToString(cellValue), userValueString, comparison))
                                        End Function)
                Else
                    'Note : This only returns base rows based on the selected value columns
                    'It does not return additional columns (as no aggregate of those concept exist anyway)
                    Dim comparison As StringComparison = StringHelper.GetOrdinalComparison(caseSensitive)
                    ' A null cell matches only a null user value, and a null user value matches no
                    ' other cell; otherwise the cell is compared as text, so a cell of 5 matches
                    ' "5".
                    Return source.Where(Function(row)
                                            Dim cellValue As Object = row(columnIndex)
                                            If cellValue Is DBNull.Value Then Return (userValue Is DBNull.Value)
                                            If userValue Is DBNull.Value Then Return False
                                            Return String.Equals(Convert.ToString(cellValue), userValueString, comparison)
                                        End Function)
                End If
            End If
            Return returnSource
        End Function

    End Module
End Namespace
