Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight.Configuration
Public Module DataSource_Name

    ''' <summary>
    ''' Returns the name of this DataSource.
    ''' </summary>
    ''' <remarks>
    ''' Returns the Name if the data source is a DataSourceObject or the Alias if the data source is a DatasourceQuery.
    ''' If this result is a supported data source grouping then the first item's DataSourceName will be returned.
    ''' </remarks>
    <Extension>
    Public Function DataSourceName(target As ActiveQueryBuilder.Core.DataSourceBase) As String
        ' A group is named after its first data source. Any other subtype, or a null target,
        ' throws NotSupportedException because both casts fail.
        Dim result As String = Nothing
        Dim singleSource = TryCast(target, ActiveQueryBuilder.Core.DataSource)
        Dim dataGrouping = TryCast(target, ActiveQueryBuilder.Core.DataSourceGroup)
        If singleSource IsNot Nothing Then
            ' singleSource is typed as DataSource, so this binds to the DataSource overload rather
            ' than recursing.
            result = DataSourceName(singleSource)
        ElseIf dataGrouping IsNot Nothing Then
            Dim firstDataSource = ActiveQueryBuilderHelper.GetFirstDataSource(dataGrouping, False)
            result = DataSourceName(firstDataSource)
        Else
            Throw New NotSupportedException()
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the name of this DataSource.
    ''' </summary>
    ''' <remarks>
    ''' Returns the Name if the data source is a DataSourceObject or the Alias if the data source is a DatasourceQuery.
    ''' </remarks>
    <Extension>
    Public Function DataSourceName(target As ActiveQueryBuilder.Core.DataSource) As String
        Dim result As String = Nothing
        Dim sourceObject = TryCast(target, ActiveQueryBuilder.Core.DataSourceObject)
        Dim sourceQuery = TryCast(target, ActiveQueryBuilder.Core.DataSourceQuery)
        If sourceObject IsNot Nothing Then
            ' An object with no database object yields Nothing. Otherwise DatabaseObject is cast
            ' to SQLQualifiedName, and CType throws InvalidCastException for any other type.
            If sourceObject.DatabaseObject Is Nothing Then
                result = Nothing
            Else
                result = CType(sourceObject.DatabaseObject, ActiveQueryBuilder.Core.SQLQualifiedName).QualifiedName
            End If
        ElseIf sourceQuery IsNot Nothing Then
            ' Derived queries are named by their alias.
            result = sourceQuery.Alias
        Else
            Throw New NotSupportedException
        End If
        Return result
    End Function

End Module
End Namespace
