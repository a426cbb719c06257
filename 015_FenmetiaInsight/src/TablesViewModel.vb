Imports Fenmetia.Insight.Configuration
Imports System.Threading

Namespace Fenmetia.Insight
''' <summary>
''' Non-virtual tables and a model name for each connection. Full table lists load on a background
''' thread.
''' </summary>
Public Class TablesViewModel
    Implements ITablesViewModel

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements ITablesViewModel.PropertyChanged

    ''' <summary>
    ''' Keyed by ConnectionNo. A duplicate ConnectionNo throws in the constructor.
    ''' </summary>
    Private _tables As New Dictionary(Of Integer, IList(Of DBTable))
    Private _modelNames As New Dictionary(Of Integer, String)

    Private _loadWaitHandle As New ManualResetEvent(False)
    Private _lastException As Exception

    Public Sub New(connections As IEnumerable(Of Connection))
        For Each connection In connections
            ' Initial list from the current model. The background load replaces it.
            _tables.Add(connection.ConnectionNo, connection.GetDBModel.DBTables.Where(Function(dbt) dbt.IsVirtualTable = False).ToList)
            Dim modelName As String = connection.Description
            ' Uses the first provider model name when there is one, otherwise Description.
            If Not connection.DataProvider.Models Is Nothing AndAlso connection.DataProvider.Models.Any Then
                modelName = connection.DataProvider.Models.First.Name
            End If
            _modelNames.Add(connection.ConnectionNo, modelName)
        Next

        ' SV-9955 lets first load on another thread to free up the main thread so we can create connections without blocking UI
        Task.Factory.StartNew(
            Sub()
                ' connections is enumerated again here on another thread, so it must yield the
                ' same items as in the constructor.
                Try
                    For Each connection In connections
                        ' now clone model and fully load on background thread
                        Dim cloneModel As DBModel = connection.GetDBModel.Clone
                        ' The load runs on a clone, so the model from GetDBModel is not loaded in
                        ' place.
                        cloneModel.FullyLoad()
                        ' and copy tables back to view model. secondary cache will have already been populated
                        ' SV-11317
                        _tables(connection.ConnectionNo) = cloneModel.DBTables.Where(Function(dbt) dbt.IsVirtualTable = False).ToList
                        cloneModel = Nothing
                    Next

                Catch ex As Exception
                    ' The first failure stops the loop. Later connections keep their initial
                    ' lists.
                    _lastException = ex
                Finally
                    ' Set in Finally so GetTables never waits forever after a failure.
                    _loadWaitHandle.Set()
                End Try
            End Sub)

    End Sub

    Public ReadOnly Property ConnectionNumbers As System.Collections.Generic.IList(Of Integer) Implements ITablesViewModel.ConnectionNumbers
        Get
            Return _tables.Keys.ToList
        End Get
    End Property

    ''' <summary>
    ''' Blocks until the background load ends. After a failure, only the first call throws. An
    ''' unknown connectionNo throws KeyNotFoundException.
    ''' </summary>
    Public Function GetTables(connectionNo As Integer) As System.Collections.Generic.IList(Of DBTable) Implements ITablesViewModel.GetTables
        ' if not loaded wait here
        _loadWaitHandle.WaitOne()
        If _lastException Is Nothing Then
            Return _tables(connectionNo)
        Else
            Dim ex As Exception = _lastException
            _lastException = Nothing ' wipe out stored exception or may get hit again
            Throw ex
        End If
    End Function

    ''' <summary>
    ''' Does not wait for the load; names are set in the constructor.
    ''' </summary>
    Public Function GetModelName(connectionNo As Integer) As String Implements ITablesViewModel.GetModelName
        Return _modelNames(connectionNo)
    End Function

    ''' <summary>
    ''' SV-10492 may be more than odbc models use this class
    ''' Clear cache of ODBC models
    ''' wait for model load to complete
    ''' ODBC cache needs to remain in place for connection or linq create
    ''' once loaded clean cache
    ''' </summary>
    Public Sub CleanUpCacheAsync()
        ' The cache is cleared only when the wait task runs to completion, not when it faults or
        ' is cancelled.
        ThreadUtil.WaitFor(Function() _loadWaitHandle.WaitOne(1000)).ContinueWith(Sub() ActiveQueryBuilderHelper.ClearODBCCache(_modelNames.Keys), TaskContinuationOptions.OnlyOnRanToCompletion)
    End Sub

End Class

End Namespace
