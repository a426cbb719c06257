Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

    ''' <summary>
    ''' Releases the Excel (COM) object an Insight wrapper holds.
    ''' </summary>
    Public Module ICOMReference

        Public Sub Release(target As IExcelObject)
            If target IsNot Nothing Then target.Dispose()
        End Sub

    End Module

End Namespace
