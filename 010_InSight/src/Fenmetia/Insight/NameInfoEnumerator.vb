Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

    ''' <summary>
    ''' Enumerates the Insight objects of a worksheet (its source object names) as NameInfo, each
    ''' read through a NameManager when it is reached.
    ''' </summary>
    Public Class NameInfoEnumerator
        Implements IEnumerable(Of NameInfo), IDisposable

        Private ReadOnly _worksheet As IWorksheet

        Public Sub New(worksheet As IWorksheet)
            If worksheet Is Nothing Then Throw New ArgumentNullException(NameOf(worksheet))
            _worksheet = worksheet
        End Sub

        Public Iterator Function GetEnumerator() As IEnumerator(Of NameInfo) Implements IEnumerable(Of NameInfo).GetEnumerator
            ' The names are listed first, as reading a NameManager may add or remove names.
            Dim sourceNames = (From name As IName In _worksheet.Names
                               Let text = name.Name
                               Where text.Contains(NameManager.XDIFPrefix) AndAlso text.EndsWith(NameManager.SourceObjectSuffix)
                               Select text).ToList()
            For Each sourceName In sourceNames
                Yield NameManager.GetSourceObjectRangeName(_worksheet, sourceName, True)
            Next
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
