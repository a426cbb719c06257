' Combines the data rows of two QueryDataInfo objects into a new one; neither input is changed.
Imports Fenmetia.Insight.Configuration.DebugUtilities
Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight.Configuration
Friend Module QueryData_GetMergedQuery

    <Extension()>
    Public Function GetMergedData(target As QueryDataInfo, other As QueryDataInfo) As QueryDataInfo

        Requires(Of ArgumentNullException)(target IsNot Nothing)
        Requires(Of ArgumentNullException)(other IsNot Nothing)

        ' Union keeps target's rows first, then other's, dropping duplicates by the rows' default
        ' equality.
        Return New QueryDataInfo With
               {
                   .DataRows = target.DataRows.Union(other.DataRows).ToArray()
               }

    End Function

End Module
End Namespace
