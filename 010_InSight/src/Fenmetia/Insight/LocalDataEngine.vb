Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel
Imports System.Collections.Concurrent
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Threading.Tasks
Imports System.Threading.Tasks.Schedulers
Imports System.Threading
Imports System.Xml

Namespace Fenmetia.Insight
    Public Class LocalDataEngine
        Implements IDataEngine


#Region " Members "

        Public Const DefaultCacheTimeout As Integer = 90 * 1000
        Private _connectionCaches As New ConcurrentDictionary(Of Configuration.Connection, CacheSet)(New ConnectionComparer)
        Private _cancellationTimestamp As Date = Date.MinValue
        Private _cancellationTokenSource As New CancellationTokenSource
        Private WithEvents IsBusyTimer As New System.Timers.Timer(2000)
        Private Const DictionaryThreshold = 500
        Private _raiseCalculationComplete As Boolean

#End Region

#Region " Multiple Threading "

        Private ReadOnly QueuedTaskScheduler As New QueuedTaskScheduler(TaskScheduler.Default, Math.Max(AppSettingshelpers.ConnectionThrottle, System.Environment.ProcessorCount))
        Private ReadOnly HighPriorityTaskScheduler As TaskScheduler = TaskScheduler.Default
        Private ReadOnly NormalPriorityTaskScheduler As TaskScheduler = QueuedTaskScheduler.ActivateNewQueue(1)
        Private ReadOnly LowPriorityTaskScheduler As TaskScheduler = QueuedTaskScheduler.ActivateNewQueue(2)

#End Region

#Region " Events "

        Public Event CalculationComplete(ByVal sender As Object, ByVal e As EventArgs) Implements IDataEngine.CalculationComplete
        Public Event ErrorOccured(ByVal sender As Object, ByVal e As ErrorEventArgs) Implements IDataEngine.ErrorOccured

#End Region

#Region " Constructor "

        Public Sub New()

            ' initialise master encryption key flag
            Me.MasterEncryptionKeyInitialised = True

        End Sub

#End Region

#Region " Events "

        Protected Overridable Sub OnCalculationComplete(e As EventArgs)
            RaiseEvent CalculationComplete(Me, e)
        End Sub

        Protected Overridable Sub OnErrorOccured(e As ErrorEventArgs)
            RaiseEvent ErrorOccured(Me, e)
        End Sub

#End Region

#Region " Calculation Detection "

        Public Sub MonitorCalculation() Implements IDataEngine.MonitorCalculation
            ' flag that we need to raise "CalculationComplete"
            Me.IsBusyTimer.Stop()
            Me._raiseCalculationComplete = True
            Me.IsBusyTimer.Start()
        End Sub

        Private Sub IsBusyTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles IsBusyTimer.Elapsed

            ' check if cancellation has timed out
            Me.IsBusyTimer.Stop()
            If Me.IsCancellationRequested Then

                ' check if we need to reset calculation
                If Date.Now.Subtract(Me._cancellationTimestamp) > Me.CancellationTimeout Then
                    IEnumerable_ForEach.ForEach(Me._connectionCaches.Values, Sub(item As CacheSet)
                                                                                 item.RemoveAllRunningQueries()
                                                                             End Sub)
                End If

            End If

            ' check if we are idle
            If Not Me.IsBusy Then

                ' reset cancellation
                Me.ResetCancellation()

                ' check if we need to raise the event
                If Me._raiseCalculationComplete Then

                    ' raise "CalculationComplete" event
                    Me._raiseCalculationComplete = False
                    Me.OnCalculationComplete(New EventArgs)

                End If

            Else
                ' restart timer if we are busy
                Me.IsBusyTimer.Start()
            End If

        End Sub

#End Region

#Region " Settings "

        Public Property CachePath As String
        Public Property MasterEncryptionKeyContainerName As String
        Public Property CancellationTimeout As TimeSpan

#End Region

#Region " Query Status "

        Public ReadOnly Property IsBusy As Boolean Implements IDataEngine.IsBusy
            Get
                Return Me._connectionCaches.Values.Any(Function(item) item.IsBusy)
            End Get
        End Property

        Public ReadOnly Property IsCancellationRequested As Boolean Implements IDataEngine.IsCancellationRequested
            Get
                Return Me._cancellationTokenSource.IsCancellationRequested
            End Get
        End Property

        Private Property MasterEncryptionKeyInitialised As Boolean

#End Region

#Region " Cancellation "

        ''' <summary>
        ''' Resets the Master Encryption Key
        ''' </summary>
        Public Sub ResetMasterEncryptionKey()

            ' create new master key
            Dim keyCreationParameters As CngKeyCreationParameters = New CngKeyCreationParameters

            ' set overwrite if required
            keyCreationParameters.KeyCreationOptions = CngKeyCreationOptions.OverwriteExistingKey

            ' set bit strength
            keyCreationParameters.Parameters.Add(New CngProperty("Length", BitConverter.GetBytes(2048), CngPropertyOptions.None))

            ' create master key
            Try
                ' create the key
                CngKey.Create(CngAlgorithm.Rsa, Me.MasterEncryptionKeyContainerName, keyCreationParameters)

            Catch ex As Exception When TypeOf ex Is CryptographicException OrElse
                                   TypeOf ex Is UnauthorizedAccessException OrElse
                                   TypeOf ex Is NotImplementedException OrElse
                                   TypeOf ex Is PlatformNotSupportedException
                ' Without a key store (CNG is Windows only) the encrypted disk cache stays off.
                Me.MasterEncryptionKeyInitialised = False

            End Try

        End Sub


        Public Sub Cancel() Implements IDataEngine.Cancel

            If Not Me.IsCancellationRequested Then

                ' initialise the cancellation timer
                Me.IsBusyTimer.Stop()
                Me._cancellationTimestamp = Date.Now
                Me._cancellationTokenSource.Cancel()
                Me.IsBusyTimer.Start()

            End If

        End Sub

        Public Sub Reset() Implements IDataEngine.Reset

            ' cancel
            Me.Cancel()

            ' reset cancellation
            If Not Me.IsBusy Then Me.ResetCancellation()

            IEnumerable_ForEach.ForEach(Me._connectionCaches.Values, Sub(item As CacheSet) item.Clear())

            ' flush the where cache
            IEnumerable_OfDataRow_CachedWhere.cache.Clear()

            ' remove the cache folder (if it exists)
            If Not String.IsNullOrEmpty(Me.CachePath) AndAlso
               IO.Directory.Exists(Me.CachePath) Then IO.Directory.Delete(Me.CachePath, True)

        End Sub

        ' clears all cancelled queries
        Private Sub ResetCancellation()

            If Me.IsCancellationRequested Then

                ' remove all cancelled requests
                IEnumerable_ForEach.ForEach(Me._connectionCaches.Values, Sub(item As CacheSet) item.RemoveAllCancelled)

                Me._cancellationTimestamp = Date.MinValue
                Me._cancellationTokenSource = New CancellationTokenSource

            End If

        End Sub

#End Region

#Region " Validation "

        Private Function IsValidRequest(ByVal executeRequest As IExecuteRequest(Of XDIFObjectBase), ByVal validationOptions As RequestValidationOptions, ByRef exceptionMessage As String) As Boolean
            Return Me.IsValidRequest(executeRequest, validationOptions, exceptionMessage, Nothing)
        End Function

        Private Function IsValidRequest(ByVal executeRequest As IExecuteRequest(Of XDIFObjectBase), ByVal validationOptions As RequestValidationOptions, ByRef exceptionMessage As String, ByVal parameterFilter As Func(Of Parameter, Boolean)) As Boolean

            ' set cancellation token
            Dim cancelToken As CancellationToken = Me._cancellationTokenSource.Token

            ' initialise return result
            Dim result As Boolean = Not cancelToken.IsCancellationRequested

            ' check for required parameters
            If result AndAlso validationOptions.HasFlag(RequestValidationOptions.RequiredParameters) Then
                cancelToken.ThrowIfCancellationRequested()
                ' get error message
                exceptionMessage = executeRequest.RuntimeParameters.ResultUserValueErrors.FirstOrDefault
                result = String.IsNullOrEmpty(exceptionMessage)
            End If

            If result AndAlso validationOptions.HasFlag(RequestValidationOptions.SupportedConnection) Then
                cancelToken.ThrowIfCancellationRequested()
                result = executeRequest.XDIFObject.SupportsConnection(executeRequest.Connection)
                If Not result Then exceptionMessage = String.Format("Cannot execute query for the {0} '{1}' using connection number '{2}' as this {0} does not support the data provider '{3}'.",
                                                                    executeRequest.XDIFObject.GetTypeDescription.ToLower,
                                                                    executeRequest.XDIFObject.GetShortDescription,
                                                                    executeRequest.Connection.Name,
                                                                    executeRequest.Connection.DataProvider)
            End If

            ' validate all parameters where "RestrictParameterValue" is set
            If result AndAlso validationOptions.HasFlag(RequestValidationOptions.RestrictedParameters) Then

                cancelToken.ThrowIfCancellationRequested()

                ' initialise
                Dim firstLookup As Boolean = True

                ' get all parameters that have a lookup with "RestrictParameterValue" set and a non-empty value
                Dim restrictedParameters = From param As Parameter In executeRequest.RuntimeParameters Where param.Lookup IsNot Nothing AndAlso param.Lookup.RestrictParameterValue AndAlso Not param.UserValue.IsMissing
                If parameterFilter IsNot Nothing Then restrictedParameters = restrictedParameters.Where(parameterFilter)

                For Each lookupParameter As Parameter In restrictedParameters
                    cancelToken.ThrowIfCancellationRequested()

                    ' get the lookup request
                    Dim request As New ExecuteLookupRequest(lookupParameter.Lookup, executeRequest.Arguments, executeRequest.Connection) With {.CachePolicy = executeRequest.CachePolicy}

                    ' check if we are not excluded by circular reference
                    If request.ClientFilterCacheKey <> executeRequest.ClientFilterCacheKey Then

                        ' make sure the user value exists in the list
                        Dim lookupTask = Me.GetOrExecuteClientFilterAsync(request)
                        Try
                            lookupTask.Wait(cancelToken)
                        Catch ex As AggregateException When lookupTask.IsFaulted
                        End Try

                        ' get client filter (saves having to do a "first" twice to retrieve the column and the row) 
                        If lookupTask.IsFaulted OrElse lookupTask.Result Is Nothing Then
                            exceptionMessage = String.Format(ResourceHelper.GetString("Messages\ListsAndTables", "Parameter_Lookup_Error"), lookupParameter.DisplayName)
                            result = False
                            Exit For
                        Else

                            ' evaluate prerequisites
                            executeRequest.RuntimeParameters.EvaluateUserValues(executeRequest.Connection.DataProvider.ParameterPrefix, {lookupParameter})

                            ' check valid parameter - note we get the dataitem column only (NOT the displayitem)
                            Dim col As Integer = 0
                            If lookupParameter.Lookup.Columns IsNot Nothing AndAlso
                               lookupTask.Result.Count > 0 Then

                                ' find the first column
                                Dim foundColumn As DataColumn = Nothing
                                Dim dt As Data.DataTable = lookupTask.Result(0).Row.Table
                                For Each colConfig As Column In lookupParameter.Lookup.Columns
                                    foundColumn = dt.Columns.Item(colConfig.DataField)
                                    If foundColumn IsNot Nothing Then
                                        col = foundColumn.Ordinal
                                        Exit For
                                    End If
                                Next

                            End If

                            ' check if we have a valid user value
                            If Not Enumerable.Any(ApplyUserValueFilter(lookupTask.Result, lookupTask.Result.OfType(Of DataRowView), col, lookupParameter.UserValue.Value, lookupParameter.ClientAggregationAction, executeRequest.Connection.DataProvider.CaseSensitive, firstLookup)) Then
                                exceptionMessage = String.Format(ResourceHelper.GetString("Messages\ListsAndTables", "Parameter_Value_Invalid_Lookup"), lookupParameter.DisplayName, lookupParameter.UserValue.Value)
                                result = False
                                Exit For
                            Else
                                firstLookup = False
                            End If
                        End If
                    End If
                Next
            End If

            ' we need to check for unresolved formula parameters (i.e. a parameter that hasnt been evaluated, and contains a valid formula)
            If result AndAlso validationOptions.HasFlag(RequestValidationOptions.FormulaParametersResolved) Then

                cancelToken.ThrowIfCancellationRequested()

                ' get parameters that have are evaluated by formula bu have a #VALUE! error
                Dim formulaParameters = From p In executeRequest.RuntimeParameters Where Not String.IsNullOrEmpty(p.DefaultValue) AndAlso p.DefaultValue.StartsWith("=")
                If parameterFilter IsNot Nothing Then formulaParameters = formulaParameters.Where(parameterFilter)
                executeRequest.RuntimeParameters.EvaluateUserValues(executeRequest.Connection.DataProvider.ParameterPrefix, formulaParameters)

                ' check for parameters containing a #VALUE! error when evaluating formula - comparing as strings prevents unhandled cast to string exception
                Dim unresolvedFormulaParameter = (From p In formulaParameters Where p.HasResolvedUserValue AndAlso Object.Equals(p.UserValue.Value, "#VALUE!")).FirstOrDefault

                If unresolvedFormulaParameter IsNot Nothing Then
                    exceptionMessage = String.Format(ResourceHelper.GetString("Messages\General", "Param_Error_Required_Error"), unresolvedFormulaParameter.DisplayName)
                    result = False
                End If

            End If


            cancelToken.ThrowIfCancellationRequested()

            ' return
            Return result

        End Function

#End Region

#Region " Execute "

        ''' <summary>
        ''' Gets a <see cref="DataTable"></see> from with the client filter applied
        ''' </summary>
        ''' <param name="executeRequest"></param>
        ''' <returns></returns>
        Public Function GetDataTable(executeRequest As IExecuteRequest(Of XDIFObjectBase)) As Data.DataTable Implements IDataEngine.GetDataTable
            Return Me.GetDataTable(executeRequest, -1)
        End Function

        ''' <summary>
        ''' Gets a <see cref="DataTable"></see> from with the client filter applied
        ''' </summary>
        ''' <param name="executeRequest"></param>
        ''' <returns></returns>
        Public Function GetDataTable(executeRequest As IExecuteRequest(Of XDIFObjectBase), millisecondsTimeout As Integer) As Data.DataTable Implements IDataEngine.GetDataTable

            ' initialise task
            Dim clientFilterTask = Me.GetOrExecuteClientFilterAsync(executeRequest)

            ' wait (or timeout!)
            Dim failure As Exception = Nothing
            Try
                If clientFilterTask.IsFaulted Then
                    failure = clientFilterTask.Exception.Flatten.InnerException
                ElseIf Not clientFilterTask.Wait(millisecondsTimeout) Then
                    failure = New TimeoutException("Query Timeout")
                End If
            Catch ex As AggregateException
                failure = ex.Flatten.InnerException
            End Try

            ' throw exception if we have one
            If failure IsNot Nothing Then

                ' raise event
                Me.OnErrorOccured(New ErrorEventArgs(failure))

                ' throw
                Throw failure

            End If

            ' return results
            Return clientFilterTask.Result.ToTable

        End Function

        ''' <summary>
        ''' Gets a <see cref="Object"></see> from a function call
        ''' </summary>
        ''' <param name="executeRequest"></param>
        ''' <returns></returns>
        Public Function GetValue(executeRequest As ExecuteFunctionRequest) As Object Implements IDataEngine.GetValue
            Return Me.GetValue(executeRequest, DefaultCacheTimeout)
        End Function

        ''' <summary>
        ''' Gets a <see cref="Object"></see> from a function call
        ''' </summary>
        ''' <param name="executeRequest"></param>
        ''' <param name="millisecondsTimeout"></param>
        ''' <returns></returns>
        Public Function GetValue(executeRequest As ExecuteFunctionRequest, millisecondsTimeout As Integer) As Object Implements IDataEngine.GetValue

            ' initialise task
            Dim functionTask = Me.GetOrExecuteFunctionAsync(executeRequest)

            ' wait (or timeout!)
            Dim failure As Exception = Nothing
            Try
                If functionTask.IsFaulted Then
                    failure = functionTask.Exception.Flatten.InnerException
                ElseIf Not functionTask.Wait(millisecondsTimeout) Then
                    failure = New TimeoutException("Result Cache timeout.")
                End If
            Catch ex As AggregateException
                failure = ex.Flatten.InnerException
            End Try

            ' throw exception if we have one
            If failure IsNot Nothing Then

                ' raise event
                Me.OnErrorOccured(New ErrorEventArgs(failure))

                ' throw
                Throw failure

            End If

            ' return results
            Return functionTask.Result

        End Function

        ''' <summary>
        ''' Executes a query and returns a task to the <see cref="DataTable"></see>
        ''' </summary>
        ''' <param name="executeRequest"></param>
        ''' <returns></returns>
        Public Function ExecuteQueryAsync(executeRequest As IExecuteRequest(Of XDIFObjectBase)) As Task(Of DataView) Implements IDataEngine.ExecuteQueryAsync
            Return Me.GetOrExecuteClientFilterAsync(executeRequest)
        End Function

        ''' <summary>
        ''' Executes a function and returns a task to the result
        ''' </summary>
        ''' <param name="executeRequest"></param>
        ''' <returns></returns>
        Public Function ExecuteFunctionAsync(executeRequest As ExecuteFunctionRequest) As Task(Of Object) Implements IDataEngine.ExecuteFunctionAsync
            Return Me.GetOrExecuteFunctionAsync(executeRequest)
        End Function

        Public Function GetQueryCacheStatistics() As IDictionary(Of String, Integer) Implements IDataEngine.GetQueryCacheStatistics

            ' get short cut references to the caches
            Dim queryItems = Me._connectionCaches.Values.SelectMany(Function(caches) caches.QueryCache.Values, Function(caches, queryItem) queryItem)
            Dim queryArray = queryItems.ToArray

            Dim queuedCount As Integer = queryArray.Where(Function(item) Not item.HasValue OrElse Not item.Value.IsCompleted).Count
            Dim completedItems = From item In queryArray Where item.HasValue AndAlso
                                                               item.Value.IsCompleted AndAlso
                                                               Not item.Value.IsCanceled AndAlso
                                                               Not item.Value.IsFaulted AndAlso
                                                               item.Value.Result IsNot Nothing
            Dim completedTables = completedItems.Select(Function(item) item.Value.Result)

            Dim rowCount = completedTables.Select(Function(item) item.Rows.Count).Sum
            Dim itemCount = completedTables.Select(Function(item) item.Rows.Count * item.Columns.Count).Sum

            ' get running queries
            Dim runningQueries As Integer = QueryExecuter.CurrentQueryCount

            ' get completed queries	
            Dim completedQueries As Integer = completedTables.Count

            ' return results
            Return New Dictionary(Of String, Integer) From {
                {"Queued Queries", queuedCount - runningQueries},
                {"Running Queries", runningQueries},
                {"Completed Queries", completedQueries},
                {"Total Rows Returned from Queries", rowCount},
                {"Total Items Returned from Queries", itemCount}
            }

        End Function

        ''' <summary>
        ''' Returns some statistics on the result cache
        ''' </summary>
        ''' <returns></returns>
        Public Function GetResultCacheStatistics() As IDictionary(Of String, Integer) Implements IDataEngine.GetResultCacheStatistics

            ' get short cut references to the caches
            Dim itemCount = Me._connectionCaches.Values.Select(Function(caches) caches.ResultCache.Count).Sum

            ' return results
            Return New Dictionary(Of String, Integer) From {
                {"Item Count", itemCount},
                {"Hits", Me._connectionCaches.Values.Sum(Function(caches) caches.ResultCache.Hits)},
                {"Misses", Me._connectionCaches.Values.Sum(Function(caches) caches.ResultCache.Misses)}
            }

        End Function

#End Region

#Region " Cache "

        Private Function GetCacheSet(ByVal connection As Connection) As CacheSet
            Return Me._connectionCaches.GetOrAdd(connection, Function() New CacheSet())
        End Function

#End Region

#Region " Calculation "

        Private Sub ThrowIfInvalid(ByVal executeRequest As IExecuteRequest(Of XDIFObjectBase), ByVal validationOptions As RequestValidationOptions, ByVal parameterFilter As Func(Of Parameter, Boolean))

            ' get error message
            Dim exceptionMessage As String = String.Empty

            ' validate the request
            If Not Me.IsValidRequest(executeRequest, validationOptions, exceptionMessage, parameterFilter) Then
                Throw New InsightException(exceptionMessage)
            End If

        End Sub

        ''' <summary>
        ''' Executes the function and returns the latest result from the client filter
        ''' </summary>
        ''' <param name="executeRequest"></param>
        ''' <returns></returns>
        Private Function GetOrExecuteFunctionAsync(executeRequest As ExecuteFunctionRequest) As Task(Of Object)

            ' start busy timer
            Me.IsBusyTimer.Start()

            ' try and get task from cache
            Return Me.GetCacheSet(executeRequest.Connection).ResultCache.GetOrAdd(executeRequest.ResultCacheKey, executeRequest.CachePolicy, Function() Me.ExecuteFunctionAsyncInternal(executeRequest))

        End Function

        ''' <summary>
        ''' Executes the function and returns the latest result from the client filter
        ''' </summary>
        ''' <param name="executeRequest"></param>
        ''' <returns></returns>
        Private Function ExecuteFunctionAsyncInternal(executeRequest As ExecuteFunctionRequest) As Task(Of Object)

            ' set schedulers
            Dim scheduler As TaskScheduler = If(executeRequest.Priority = QueryPriority.High, Me.HighPriorityTaskScheduler, Me.LowPriorityTaskScheduler)
            Dim continuationScheduler As TaskScheduler = If(executeRequest.Priority = QueryPriority.High, Me.HighPriorityTaskScheduler, Me.NormalPriorityTaskScheduler)

            ' set cancellation token
            Dim cancelToken As CancellationToken = Me._cancellationTokenSource.Token

            ' start task
            Dim task1 As Task(Of Task(Of Object)) = Task.Factory.StartNew(Function()

                                                                              ' validate request
                                                                              Dim exceptionMessage As String = String.Empty

                                                                              ' execute the request and handle exceptions
                                                                              Try

                                                                                  ' validate the required parameters
                                                                                  If Not Me.IsValidRequest(executeRequest, RequestValidationOptions.RequiredParameters, exceptionMessage) Then
                                                                                      Return Task.FromException(Of Object)(New InsightException(exceptionMessage))
                                                                                  End If

                                                                              Catch ex As OperationCanceledException
                                                                                  Return Task.FromCanceled(Of Object)(cancelToken)
                                                                              Catch ex As Exception
                                                                                  Return Task.FromException(Of Object)(ex)
                                                                              End Try

                                                                              ' first tranfer to the thread pool, then proceed
                                                                              Dim clientFilterTask As Task(Of DataView) = Me.GetOrExecuteClientFilterAsync(executeRequest)

                                                                              ' return object
                                                                              Return clientFilterTask.ContinueWith(Function(clientTask)

                                                                                                                       ' handle cancellation or faulted
                                                                                                                       cancelToken.ThrowIfCancellationRequested()
                                                                                                                       If clientTask.IsFaulted Then Throw clientTask.Exception.Flatten.InnerException

                                                                                                                       ' get item
                                                                                                                       Return Me.CalculationAction(executeRequest, clientTask.Result)

                                                                                                                   End Function,
                                                                                                                  cancelToken,
                                                                                                                  TaskContinuationOptions.None,
                                                                                                                  continuationScheduler)

                                                                              ' set scheduler
                                                                          End Function,
                                                                          cancelToken,
                                                                          TaskCreationOptions.None,
                                                                          scheduler)

            ' unwrap
            Return task1.Unwrap

        End Function

        ''' <summary>
        ''' Executes the query and returns the latest result from the client filter
        ''' </summary>
        ''' <param name="executeRequest"></param>
        ''' <returns></returns>
        Private Function GetOrExecuteClientFilterAsync(executeRequest As IExecuteRequest(Of XDIFObjectBase)) As Task(Of DataView)

            ' start busy timer
            Me.IsBusyTimer.Start()

            ' try and get task from cache
            Return Me.GetCacheSet(executeRequest.Connection).ClientFilterCache.GetOrAdd(executeRequest.ClientFilterCacheKey, executeRequest.CachePolicy, Function() Me.ExecuteClientFilterAsyncInternal(executeRequest))

        End Function

        ''' <summary>
        ''' Executes the query and returns the latest result from the client filter
        ''' </summary>
        ''' <param name="executeRequest"></param>
        ''' <returns></returns>
        Private Function ExecuteClientFilterAsyncInternal(executeRequest As IExecuteRequest(Of XDIFObjectBase)) As Task(Of DataView)

            ' set scheduler
            Dim scheduler As TaskScheduler = If(executeRequest.Priority = QueryPriority.High, Me.HighPriorityTaskScheduler, Me.NormalPriorityTaskScheduler)

            ' set cancellation token
            Dim cancelToken As CancellationToken = Me._cancellationTokenSource.Token

            ' check if we have a client filter
            Dim hasClientFilter As Boolean = executeRequest.HasClientFilter

            ' ensure that if we have a client filter, we run the request in a long running thread
            Dim continuationOptions As TaskContinuationOptions = TaskContinuationOptions.None
            If hasClientFilter AndAlso
               Not cancelToken.IsCancellationRequested Then continuationOptions = TaskContinuationOptions.LongRunning

            ' get the query
            Return Me.GetOrExecuteQueryAsync(executeRequest).ContinueWith(Function(queryTask)

                                                                              ' check cancellation first
                                                                              cancelToken.ThrowIfCancellationRequested()

                                                                              ' throw the exception if we have one
                                                                              If queryTask.IsFaulted Then
                                                                                  Throw queryTask.Exception.Flatten.InnerException
                                                                              End If

                                                                              ' get the data source
                                                                              Dim dataSource As DataView = queryTask.Result.DefaultView

                                                                              ' execute client filter if we have one
                                                                              If hasClientFilter Then

                                                                                  ' always force "prefetch" parameters to be coerced to string
                                                                                  Dim filterParameters As New ParameterCollection
                                                                                  filterParameters.AddRange(executeRequest.RuntimeParameters.GetParametersUsedByQueryClientFilter(executeRequest.XDIFObject.Query, executeRequest.Connection), False)
                                                                                  filterParameters.AddPrecedentParameters(executeRequest.RuntimeParameters, executeRequest.Connection, False)
                                                                                  Me.ThrowIfInvalid(executeRequest, executeRequest.ValidationOptions, Function(item) filterParameters.Contains(item))
                                                                                  executeRequest.RuntimeParameters.EvaluateUserValues(executeRequest.Connection.DataProvider.ParameterPrefix, filterParameters)
                                                                                  Try
                                                                                      Trace.WriteLine(String.Format("[{0} - ClientFilter] {1}: {2}", System.Threading.Thread.CurrentThread.ManagedThreadId, executeRequest.XDIFObject.Name, executeRequest.RuntimeClientFilter), "Query")
                                                                                      dataSource = New DataView(queryTask.Result, executeRequest.RuntimeClientFilter, String.Empty, DataViewRowState.CurrentRows)
                                                                                      Trace.WriteLine(String.Format("[{0} - ClientFilter] {1}: {2} of {3} records", System.Threading.Thread.CurrentThread.ManagedThreadId, executeRequest.XDIFObject.Name, dataSource.Count, queryTask.Result.Rows.Count), "Query")
                                                                                  Catch ex As DataException
                                                                                      Throw New InsightException(ex.Message, New InsightException(executeRequest.RuntimeClientFilter))
                                                                                  End Try

                                                                              End If

                                                                              ' return
                                                                              Return dataSource

                                                                              ' schedule
                                                                          End Function, cancelToken, continuationOptions, scheduler)

        End Function

        ''' <summary>
        ''' Executes the query and returns the latest result from the client filter
        ''' </summary>
        ''' <param name="executeRequest"></param>
        ''' <returns></returns>
        Private Function GetOrExecuteQueryAsync(executeRequest As IExecuteRequest(Of XDIFObjectBase)) As Task(Of Data.DataTable)

            ' start busy timer
            Me.IsBusyTimer.Start()

            ' try and get task from cache
            Return Me.GetCacheSet(executeRequest.Connection).QueryCache.GetOrAdd(executeRequest.QueryCacheKey, executeRequest.CachePolicy, Function() Me.ExecuteQueryAsyncInternal(executeRequest))

        End Function

        ''' <summary>
        ''' Executes the query and returns the latest result from the client filter
        ''' </summary>
        ''' <param name="executeRequest"></param>
        ''' <returns></returns>
        Private Function ExecuteQueryAsyncInternal(executeRequest As IExecuteRequest(Of XDIFObjectBase)) As Task(Of Data.DataTable)

            ' set scheduler
            Dim scheduler As TaskScheduler = If(executeRequest.Priority = QueryPriority.High, Me.HighPriorityTaskScheduler, Me.NormalPriorityTaskScheduler)

            ' set cancellation token
            Dim cancelToken As CancellationToken = Me._cancellationTokenSource.Token

            ' get the query
            Return Task.Factory.StartNew(Function()

                                             ' initialise dataTable and fileName
                                             Dim resultTable As Data.DataTable = Nothing
                                             Dim fileName As String = String.Empty

                                             ' create a fileName to persist the table to disk
                                             Dim persistOverride As Boolean? = executeRequest.XDIFObject.Query.PersistQueryData
                                             If persistOverride Is Nothing OrElse
                                                persistOverride Then

                                                 If Not String.IsNullOrEmpty(Me.CachePath) Then

                                                     ' create fileName
                                                     fileName = IO.Path.Combine(Me.CachePath, executeRequest.Connection.ConnectionNo.ToString, XmlConvert.EncodeName(executeRequest.QueryCacheKey) & ".cache")

                                                 End If

                                             End If

                                             ' try and read dataTable from file
                                             If Not String.IsNullOrEmpty(fileName) AndAlso
                                                Me.TryReadFromDisk(fileName, executeRequest.CachePolicy, resultTable) Then

                                                 ' trace
                                                 Trace.WriteLine(String.Format("[{0} - LOADFILE] {1}: '{2}'", System.Threading.Thread.CurrentThread.ManagedThreadId, executeRequest.XDIFObject.Name, fileName), "Query")

                                                 ' set result
                                                 Return resultTable

                                             Else

                                                 ' create query
                                                 Dim queryParameters As New ParameterCollection
                                                 queryParameters.AddRange(executeRequest.RuntimeParameters.GetParametersUsedByQuery(executeRequest.RuntimeQuery, executeRequest.Connection), False)
                                                 queryParameters.AddPrecedentParameters(executeRequest.RuntimeParameters, executeRequest.Connection, False)
                                                 Me.ThrowIfInvalid(executeRequest, executeRequest.ValidationOptions, Function(item) queryParameters.Contains(item))

                                                 ' create a query executer
                                                 Dim executer As New QueryExecuter With {.Query = executeRequest.RuntimeQuery, .Connection = executeRequest.Connection, .Priority = executeRequest.Priority, .CancellationToken = cancelToken}

                                                 ' execute the request and handle exceptions
                                                 Trace.WriteLine("[" & System.Threading.Thread.CurrentThread.ManagedThreadId & " - EXEC]:" & executeRequest.XDIFObject.Name, "Query")

                                                 ' execute the query
                                                 resultTable = executer.GetDataTable(executeRequest.RuntimeParameters, executeRequest.MaxRecords, executeRequest.Connection.DataProvider.CaseSensitive, executeRequest.CommandTimeout)

                                                 ' add any query data
                                                 executer.AddAdditionalQueryData(resultTable, executeRequest.SelectItems)

                                                 ' save the file
                                                 If Not String.IsNullOrEmpty(fileName) AndAlso
                                                    Me.TryWriteToDisk(fileName, resultTable) Then

                                                     ' trace
                                                     Trace.WriteLine(String.Format("[{0} - SAVEFILE] {1}: '{2}'", System.Threading.Thread.CurrentThread.ManagedThreadId, executeRequest.XDIFObject.Name, fileName), "Query")

                                                 End If

                                                 ' set result
                                                 Return resultTable

                                             End If

                                             ' schedule
                                         End Function,
                                         cancelToken,
                                         TaskCreationOptions.LongRunning,
                                         scheduler)

        End Function

        Private Function TryReadFromDisk(fileName As String, cachePolicy As CachePolicy, ByRef dataTable As Data.DataTable) As Boolean

            ' check master key exists
            If Not Me.MasterEncryptionKeyInitialised OrElse
               Not CngKey.Exists(Me.MasterEncryptionKeyContainerName) Then Return False

            ' check if file exists
            If Not IO.File.Exists(fileName) OrElse cachePolicy.MaxAge = TimeSpan.Zero Then

                ' return false
                Return False

            Else

                ' check if file is too old
                If Not cachePolicy.MaxAge = TimeSpan.MinValue AndAlso cachePolicy.Timestamp.Subtract(IO.File.GetLastWriteTime(fileName)) > cachePolicy.MaxAge Then
                    Return False
                End If

                ' load to XML file
                Dim document As New XmlDocument
                Try
                    document.Load(fileName)
                Catch ex As XmlException
                    Return False
                End Try

                ' get the key
                Try
                    Using masterKey As CngKey = CngKey.Open(Me.MasterEncryptionKeyContainerName), rsaKey As New RSACng(masterKey)

                        ' decrypt the document
                        Dim decryptor As New EncryptedXml(document)
                        decryptor.AddKeyNameMapping(fileName, rsaKey)
                        decryptor.DecryptDocument()

                    End Using
                Catch ex As Exception When TypeOf ex Is CryptographicException OrElse
                                          TypeOf ex Is FormatException
                    Return False
                End Try

                ' extract the data
                Using stream As New IO.MemoryStream()

                    document.Save(stream)
                    stream.Position = 0

                    ' get the table
                    Dim table As Data.DataTable = If(dataTable, New Data.DataTable)
                    table.ReadXml(stream)

                    ' extend filename
                    table.ExtendedProperties("SourceFileName") = fileName

                    ' append to the cache
                    dataTable = table

                End Using

                ' set success
                Return True

            End If

        End Function

        Private Function TryWriteToDisk(fileName As String, dataTable As Data.DataTable) As Boolean

            ' check master key exists
            If Not Me.MasterEncryptionKeyInitialised OrElse
               Not CngKey.Exists(Me.MasterEncryptionKeyContainerName) Then Return False

            Dim documentElement As XmlDocument

            ' initialise xml document
            documentElement = New XmlDocument

            ' save table to memory stream
            Using dataStream As New IO.MemoryStream

                ' serialize dat atable to the documentElement
                dataTable.WriteXml(dataStream, XmlWriteMode.WriteSchema)

                ' reset position
                dataStream.Position = 0

                ' load to XML file
                documentElement.Load(dataStream)

            End Using

            ' generate an aes encryption key
            Using aesKey As Aes = Aes.Create()

                ' encrypt document
                Using masterKey As CngKey = CngKey.Open(Me.MasterEncryptionKeyContainerName), rsaKey As New RSACng(masterKey)

                    ' initialise a new encrypted XML file
                    Dim encryptor As New EncryptedXml()
                    Dim sessionKey As EncryptedKey = New EncryptedKey With {.EncryptionMethod = New EncryptionMethod(EncryptedXml.XmlEncRSA15Url),
                                                                            .CipherData = New CipherData(EncryptedXml.EncryptKey(aesKey.Key, rsaKey, False))}

                    ' enncrypt file
                    sessionKey.KeyInfo.AddClause(New KeyInfoName(fileName))
                    Dim cipherElement As New EncryptedData With {.Type = EncryptedXml.XmlEncElementUrl,
                                                                 .EncryptionMethod = New EncryptionMethod(EncryptedXml.XmlEncAES256Url),
                                                                 .CipherData = New CipherData(encryptor.EncryptData(documentElement.DocumentElement, aesKey, False))}
                    cipherElement.KeyInfo.AddClause(New KeyInfoEncryptedKey(sessionKey))
                    EncryptedXml.ReplaceElement(documentElement.DocumentElement, cipherElement, False)

                End Using

            End Using

            ' save encrypted file
            Try

                ' set directory
                Dim folder As String = IO.Path.GetDirectoryName(fileName)
                If Not IO.Directory.Exists(folder) Then IO.Directory.CreateDirectory(folder)

                ' save and exit
                documentElement.Save(fileName)
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse
                                       TypeOf ex Is UnauthorizedAccessException
                Return False
            End Try

            ' sucesss
            Return True

        End Function


        Private Function CalculationAction(executeRequest As ExecuteFunctionRequest, dataView As DataView) As Object

            ' initialise. we need default no value in case we dont get a value (caused by a nested "noval" error)
            Dim result As Object = UserValuesManager.NoValue(executeRequest.XDIFObject)

            ' create query to filter data
            Dim whereQuery As IEnumerable(Of DataRowView) = dataView.Cast(Of DataRowView)

            ' determine if we have any filters
            Dim noFilters As Boolean = executeRequest.XDIFObject.Query.Snippets Is Nothing

            ' filter the collection with a 
            Dim parameters As IEnumerable(Of Parameter) = executeRequest.RuntimeParameters.Where(Function(p) dataView.Table.Columns.Contains(If(p.PrefetchItem, p.Name)))

            ' run client side query
            For Each filterParameter As Parameter In parameters

                ' get filterValue
                Dim filterColumn As DataColumn = dataView.Table.Columns(If(filterParameter.PrefetchItem, filterParameter.Name))

                ' convert the userValue to match it's similar parameter type
                If {DataType.Default, DataType.Empty}.Contains(filterParameter.DataType) Then filterParameter.SetDataType(DataTypeConvertor.GetDataTypeFromType(filterColumn.DataType))

                ' evaluate prerequisites
                executeRequest.RuntimeParameters.EvaluateUserValues(executeRequest.Connection.DataProvider.ParameterPrefix, {filterParameter})

                ' apply the filter
                whereQuery = Me.ApplyUserValueFilter(dataView, whereQuery, filterColumn.Ordinal, filterParameter.UserValue.Value, filterParameter.ClientAggregationAction, executeRequest.Connection.DataProvider.CaseSensitive, noFilters)

                ' flag that we have now applied a filter
                noFilters = False

            Next

            ' check if we have no data
            If Enumerable.Any(whereQuery) Then

                ' return the item
                result = Me.GetAggregationResult(executeRequest, whereQuery, dataView.Table)

            End If

            ' return
            Return UserValuesManager.HandleNull(executeRequest.XDIFObject, result)

        End Function

        Private Function ApplyUserValueFilter(dataView As DataView, clientSideQuery As IEnumerable(Of DataRowView), columnIndex As Integer, userValue As Object, clientAggregationAction As ClientAggregationAction, caseSensitive As Boolean, useDictionaryCache As Boolean) As IEnumerable(Of DataRowView)

            Dim result As IEnumerable(Of DataRowView) = clientSideQuery

            If userValue IsNot Nothing Then

                If TypeOf userValue Is ICollection Then
                    ' if greedy matched filter does "like" comparison

                    Dim values As Object() = CType(If(TypeOf userValue Is Object(,), CType(userValue, Object(,)).ToEnumerable, CType(userValue, ICollection)), IEnumerable).
                            Cast(Of Object).
                            Distinct.
                            ToArray

                    If clientAggregationAction = ClientAggregationAction.cla_Union_All Then
                        ' use higher order and union between the filter as it is greedy
                        result = result.Where(Function(row As DataRowView)

                                                  ' check if a null matches a null in the supplied filter (if any)
                                                  If row(columnIndex) Is DBNull.Value Then
                                                      ' if the user value has DBnull, if we have no nulls in the result set, remove the row
                                                      Return Not values.Contains(DBNull.Value)

                                                  Else

                                                      ' if no match, remove the row
                                                      Return Not values.Any(Function(item) item IsNot DBNull.Value AndAlso StringHelper.IsLike(row(columnIndex), item, caseSensitive))

                                                  End If

                                              End Function)
                    Else
                        result = result.Where(Function(row As DataRowView)

                                                  ' check if a null matches a null in the supplied filter (if any)
                                                  If row(columnIndex) Is DBNull.Value Then
                                                      ' if the user value has DBnull, if we have no nulls in the result set, remove the row
                                                      Return values.Contains(DBNull.Value)

                                                  Else
                                                      ' keep the row if any value matches
                                                      Return values.Any(Function(item) item IsNot DBNull.Value AndAlso StringHelper.IsLike(row(columnIndex), item, caseSensitive))

                                                  End If

                                              End Function)
                    End If

                Else
                    ' if no greedy match, we can use "equals"


                    Dim value As String = TryCast(userValue, String)

                    If Not String.IsNullOrEmpty(value) AndAlso Not StringHelper.ContainsWildcard(value) Then
                        result = result.CachedWhere(useDictionaryCache AndAlso dataView.Count > DictionaryThreshold, dataView, columnIndex, userValue, value, clientAggregationAction, caseSensitive)
                    ElseIf Not Object.Equals(value, "*") Then
                        If clientAggregationAction = ClientAggregationAction.cla_Union_All Then
                            result = result.Where(Function(row As DataRowView)

                                                      ' check if a null matches a null in the supplied filter (if any)
                                                      If row(columnIndex) Is DBNull.Value Then
                                                          ' if the user value has DBnull, if we have no nulls in the result set, remove the row
                                                          Return Not userValue Is DBNull.Value

                                                      ElseIf userValue Is DBNull.Value Then
                                                          ' a null user value never matches a value, keep the row
                                                          Return True

                                                      Else
                                                          ' if a match, remove the row
                                                          Return Not StringHelper.IsLike(row(columnIndex), userValue, caseSensitive)

                                                      End If

                                                  End Function)
                        Else
                            result = result.Where(Function(row As DataRowView)

                                                      ' check if a null matches a null in the supplied filter (if any)
                                                      If row(columnIndex) Is DBNull.Value Then
                                                          ' if the user value has DBnull, if we have no nulls in the result set, remove the row
                                                          Return userValue Is DBNull.Value

                                                      ElseIf userValue Is DBNull.Value Then
                                                          ' a null user value never matches a value, remove the row
                                                          Return False

                                                      Else
                                                          ' if a match, keep the row
                                                          Return StringHelper.IsLike(row(columnIndex), userValue, caseSensitive)

                                                      End If

                                                  End Function)

                        End If
                    Else
                        If clientAggregationAction = ClientAggregationAction.cla_Union_All Then
                            result = Enumerable.Empty(Of DataRowView)
                        End If
                    End If


                End If

            End If

            Return result

        End Function

        Private Function GetReturnColumn(ByVal dataTable As Data.DataTable, ByVal returnItem As String) As DataColumn

            ' get the column
            Dim returnColumn As DataColumn = Nothing

            ' check if we have a returnColumn, if no returnItem was specified, than assume the last column is the returnColumn
            If Not String.IsNullOrEmpty(returnItem) Then
                returnColumn = dataTable.Columns(returnItem)
            Else
                returnColumn = dataTable.Columns.OfType(Of DataColumn).Last
            End If

            Return returnColumn

        End Function

        Private Function GetDefaultAggregate(returnColumn As DataColumn) As Aggregate

            Select Case returnColumn.DataType

                   ' sums for numeric, first value for the rest
                Case GetType(Single), GetType(Double), GetType(Decimal), GetType(Int16), GetType(Int32), GetType(Int64)
                    Return Aggregate.Agg_Sum

                Case Else
                    Return Aggregate.Agg_None

            End Select

        End Function

        Private Function GetAggregationResult(executionRequest As ExecuteFunctionRequest, rows As IEnumerable(Of DataRowView), ByVal dataTable As Data.DataTable) As Object

            ' get the return column
            Dim [returnColumn] As DataColumn = Me.GetReturnColumn(dataTable, executionRequest.ReturnItem)

            ' check if returnColumnExists
            If [returnColumn] Is Nothing Then
                Throw New ArgumentException("The ReturnItem '" & executionRequest.ReturnItem & "' does not exist")
            End If

            ' get the aggregate type. If not specified in XDIF, read from the datatype if possible
            Dim aggregateType As Aggregate = executionRequest.XDIFObject.ClientAggregate
            If aggregateType = Aggregate.None Then
                aggregateType = Me.GetDefaultAggregate([returnColumn])
            End If

            ' read column information
            Select Case aggregateType

                ' numeric additions
                Case Aggregate.Agg_Sum : Return rows.Where(Function(row) row(returnColumn.Ordinal) IsNot DBNull.Value).Select(Function(row) CDec(row(returnColumn.Ordinal))).Sum()
                Case Aggregate.Agg_Avg : Return rows.Where(Function(row) row(returnColumn.Ordinal) IsNot DBNull.Value).Select(Function(row) CDec(row(returnColumn.Ordinal))).Average
                Case Aggregate.Agg_Max : Return rows.Max(Function(row) row(returnColumn.Ordinal))
                Case Aggregate.Agg_Min : Return rows.Min(Function(row) row(returnColumn.Ordinal))
                Case Aggregate.Agg_Count : Return rows.Count
                Case Aggregate.Agg_None : Return rows.First()(returnColumn.Ordinal)
                Case Aggregate.Agg_Index
                    If Not String.IsNullOrWhiteSpace(executionRequest.XDIFObject.ReturnIndex) Then

                        'ReturnIndex = 5 means that each time this is called, it grabs the NEXT item, When returnIndex is 0 it gets the first item and the EnumItem stuff increments it
                        Try
                            Return rows.ElementAt(executionRequest.ReturnIndex - 1)(returnColumn.Ordinal)

                        Catch ex As ArgumentOutOfRangeException
                            Trace.WriteLine("[" & System.Threading.Thread.CurrentThread.ManagedThreadId & " - ERROR]:CalculationAction() - ReturnIndex invalid or out of range ", "Error")
                            Return ExcelProviders.ThreadSafeApplication.Error.Value
                        End Try

                    Else

                        Dim returnDataType = DataTypeConvertor.GetDataTypeFromType(returnColumn.DataType)
                        Return rows _
                                .Select(Function(row) UserValuesManager.HandleNull(returnDataType, row(returnColumn.Ordinal))) _
                                .Distinct _
                                .ToList _
                                .To2DArray(0) ' wont be called in multiple columns

                    End If
                Case Else
                    Throw New NotImplementedException

            End Select

        End Function

#Region " CacheSet "

        Private Class CacheSet

            Public ReadOnly Property QueryCache As New LazyCache(Of String, Task(Of Data.DataTable))
            Public ReadOnly Property ClientFilterCache As New LazyCache(Of String, Task(Of DataView))
            Public ReadOnly Property ResultCache As New LazyCache(Of String, Task(Of Object))

            Public ReadOnly Property IsBusy As Boolean
                Get

                    ' queue new items
                    If Me.QueryCache.Values.Any(AddressOf Me.IsCacheItemBusy(Of Data.DataTable)) OrElse
                       Me.ClientFilterCache.Values.Any(AddressOf Me.IsCacheItemBusy(Of DataView)) OrElse
                       Me.ResultCache.Values.Any(AddressOf Me.IsCacheItemBusy(Of Object)) Then Return True

                    ' return result
                    Return False

                End Get
            End Property

            Public Sub Clear()
                Me.QueryCache.Clear()
                Me.ClientFilterCache.Clear()
                Me.ResultCache.Clear()
            End Sub

            Public Sub RemoveAllCancelled()
                Me.QueryCache.RemoveAll(AddressOf IsCacheItemCancelled(Of Data.DataTable))
                Me.ClientFilterCache.RemoveAll(AddressOf IsCacheItemCancelled(Of DataView))
                Me.ResultCache.RemoveAll(AddressOf IsCacheItemCancelled(Of Object))
            End Sub

            Public Sub RemoveAllRunningQueries()
                Me.QueryCache.RemoveAll(AddressOf IsCacheItemBusy(Of Data.DataTable))
            End Sub

            Private Function IsCacheItemBusy(Of T)(item As LazyCacheItem(Of Task(Of T))) As Boolean
                Return Not item.HasValue OrElse item.Value.IsCompleted = False
            End Function

            Private Function IsCacheItemCancelled(Of T)(item As LazyCacheItem(Of Task(Of T))) As Boolean
                Return item.HasValue AndAlso item.Value.IsCanceled
            End Function

        End Class

#End Region

#End Region


    End Class

End Namespace
