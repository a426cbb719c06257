Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
''' <summary>
''' Holds either a range or a name; Range prefers the name's current target and falls back to the
''' stored range.
''' </summary>
Public Class RangeWrapper

    Private ReadOnly _range As IRange = Nothing
    Private _name As IName = Nothing
    Private ReadOnly _nameName As String

    Sub New(ByVal range As IRange)
        _range = range.Clone()
    End Sub

    Sub New(ByVal name As IName)
        _name = name.Clone()
        ' The name text is kept separately so the name can be looked up again after its COM object
        ' becomes invalid.
        _nameName = name.Name
    End Sub

    Public ReadOnly Property Range As IRange
        Get
            Dim result As IRange = Nothing
            If _name IsNot Nothing Then
                ' Only InvalidComObjectException is caught; other errors from RefersToRange
                ' propagate.
                Try
                    'handles the case where the name is local to a worksheet that has been renamed
                    result = _name.RefersToRange
                Catch ex As Runtime.InteropServices.InvalidComObjectException
                    'handle the case where an entire worksheet name is removed
                    _name = Configuration.ExcelProviders.Application.ActiveWorkbook.Names(_nameName)
                    If _name IsNot Nothing Then
                        result = _name.RefersToRange
                    End If
                End Try
            End If
            ' For a wrapper built from a name, _range is Nothing, so this fallback can still
            ' return Nothing.
            If result Is Nothing Then
                'nothing doing return a copy of the original
                result = _range
            End If
            Return result
        End Get
    End Property

End Class
End Namespace
