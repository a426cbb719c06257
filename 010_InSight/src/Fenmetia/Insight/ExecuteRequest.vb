' Carries what one query run needs for a configuration object: the object, the caller's arguments,
' the connection and optional select items. The runtime query, runtime parameters, client filter
' and three cache keys are each built on first read by a Lazy wrapper around an Overridable
' Resolve method, so derived classes change behaviour by overriding those methods. The
' client-filter key embeds the query key, and the query, filter and result keys read
' RuntimeParameters, so taking any key resolves the parameters first. Limits, priority and
' validation options come from the connection in the constructor, and derived constructors may
' reset them before anything is resolved.
Imports System.Collections.Generic
Imports System.Xml.Serialization
Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight

    ''' <summary>
    ''' Execute Request Base class. Containsthe XDIF Object and Arguments
    ''' </summary>
    ''' <typeparam name="T">The XDIF object type this request relates to</typeparam>
    ''' <remarks></remarks>
    Partial Public Class ExecuteRequest(Of T As XDIFObjectBase)
        Implements IExecuteRequest(Of T), IDisposable
        ''' <summary>
        ''' Read once for the class and used only when the connection is Nothing or its MaxRecords
        ''' is not positive; for example 0 gives this default and 500 keeps 500.
        ''' </summary>
        Friend Shared ReadOnly MaxRecordsDefault As Integer = Configuration.AppSettingsHelpers.MaxRecordCount

        ''' <summary>
        ''' Each Lazy runs its resolver at most once and keeps the result; in the default Lazy mode
        ''' a resolver that throws rethrows the same exception on every later read.
        ''' </summary>
        Private _runtimeQuery As Lazy(Of Query)
        Private _runtimeParameters As Lazy(Of ParameterCollection)
        Private _runtimeClientFilter As Lazy(Of String)
        Private _resultCacheKey As Lazy(Of String)
        Private _clientFilterCacheKey As Lazy(Of String)
        Private _queryCacheKey As Lazy(Of String)

        Public Sub New(xdifObject As T, arguments As IEnumerable(Of Interfaces.Excel.IArgument), connection As Connection)
            MyClass.New(xdifObject, arguments, connection, Nothing)
        End Sub

        Public Sub New(xdifObject As T, arguments As IEnumerable(Of Interfaces.Excel.IArgument), connection As Connection, selectItems As SelectItemCollection)
            _XDIFObject = xdifObject
            ' A null argument sequence becomes empty, so resolvers can enumerate Arguments without
            ' checking for Nothing.
            _Arguments = If(arguments, Enumerable.Empty(Of Interfaces.Excel.IArgument))
            _Connection = connection
            _SelectItems = selectItems
            ' Results cached since the last refresh began serve the request.
            CachePolicy = New CachePolicy With {.Timestamp = RefreshTracker.RefreshStartTime}
            MaxRecords = If(connection IsNot Nothing AndAlso connection.MaxRecords > 0, connection.MaxRecords, MaxRecordsDefault)
            ' Without a connection CommandTimeout stays 0, which ExecuteLookupRequest treats as
            ' unset and replaces with its own limit.
            If connection IsNot Nothing Then CommandTimeout = connection.CommandTimeout
            ValidationOptions = RequestValidationOptions.RequiredParameters Or RequestValidationOptions.RestrictedParameters Or RequestValidationOptions.SupportedConnection
            Priority = QueryPriority.Normal
            ' Only wiring happens here. The resolvers are Overridable, so the derived override is
            ' what runs, and because none runs before first read, a derived constructor can finish
            ' changing options first.
            _runtimeQuery = New Lazy(Of Query)(AddressOf ResolveRuntimeQuery)
            _runtimeParameters = New Lazy(Of ParameterCollection)(AddressOf ResolveRuntimeParameters)
            _runtimeClientFilter = New Lazy(Of String)(AddressOf ResolveRuntimeClientFilter)
            _queryCacheKey = New Lazy(Of String)(Function() ResolveCacheKey(AddressOf ResolveQueryCacheKey))
            _clientFilterCacheKey = New Lazy(Of String)(Function() ResolveCacheKey(AddressOf ResolveClientFilterCacheKey))
            _resultCacheKey = New Lazy(Of String)(Function() ResolveCacheKey(AddressOf ResolveResultCacheKey))
        End Sub

#Region " Public Properties "

        Public ReadOnly Property XDIFObject As T Implements IExecuteRequest(Of T).XDIFObject
        Public ReadOnly Property Arguments As IEnumerable(Of Interfaces.[Excel].IArgument) Implements IExecuteRequest(Of T).Arguments
        Public ReadOnly Property Connection As Configuration.Connection Implements IExecuteRequest(Of T).Connection
        Public Property CachePolicy As CachePolicy Implements IExecuteRequest(Of T).CachePolicy
        Public Property MaxRecords As Integer Implements IExecuteRequest(Of T).MaxRecords

        Public ReadOnly Property RuntimeQuery As Query Implements IExecuteRequest(Of T).RuntimeQuery
            Get
                Return _runtimeQuery.Value
            End Get
        End Property

        Public ReadOnly Property RuntimeParameters As ParameterCollection Implements IExecuteRequest(Of T).RuntimeParameters
            Get
                Return _runtimeParameters.Value
            End Get
        End Property


        Public ReadOnly Property HasClientFilter As Boolean Implements IExecuteRequest(Of T).HasClientFilter
            Get
                ' A filter of only whitespace counts as none; XDIFObject.Query must not be Nothing
                ' when this is read.
                Return Not String.IsNullOrWhiteSpace(XDIFObject.Query.ClientFilter)
            End Get
        End Property

        Public ReadOnly Property RuntimeClientFilter As String Implements IExecuteRequest(Of T).RuntimeClientFilter
            Get
                Return _runtimeClientFilter.Value
            End Get
        End Property

        Public ReadOnly Property ResultCacheKey As String Implements IExecuteRequest(Of T).ResultCacheKey
            Get
                Return _resultCacheKey.Value
            End Get
        End Property

        Public ReadOnly Property ClientFilterCacheKey As String Implements IExecuteRequest(Of T).ClientFilterCacheKey
            Get
                Return _clientFilterCacheKey.Value
            End Get
        End Property

        Public ReadOnly Property QueryCacheKey As String Implements IExecuteRequest(Of T).QueryCacheKey
            Get
                Return _queryCacheKey.Value
            End Get
        End Property


        Public Property Priority As QueryPriority Implements IExecuteRequest.Priority
        Public ReadOnly Property SelectItems As SelectItemCollection Implements IExecuteRequest(Of T).SelectItems
        Public Property CommandTimeout As Integer Implements IExecuteRequest(Of T).CommandTimeout
        Public Property ValidationOptions As RequestValidationOptions Implements IExecuteRequest(Of T).ValidationOptions

#End Region

#Region " Protected Methods "

        Protected Overridable Function ResolveRuntimeQuery() As Query
            ' A missing query or query text is a configuration error; the message uses
            ' Query?.Name, so it still builds when Query itself is Nothing.
            If (XDIFObject.Query Is Nothing) OrElse (XDIFObject.Query.QueryText Is Nothing) Then
                Throw New InvalidOperationException($"Error in configuration.{Environment.NewLine}{Environment.NewLine}The query does not exist or the query text has not been set for '{XDIFObject.Query?.Name}'.")

            End If
            Return XDIFObject.Query.Clone()
        End Function

        Protected Overridable Function ResolveRuntimeParameters() As ParameterCollection
            ' Arguments are validated before the runtime collection is built, so bad arguments
            ' fail on the first read of RuntimeParameters.
            XDIFObject.Parameters.Validate(Me.Arguments)
            Return ParameterCollection.CreateRuntimeParameters(Me.XDIFObject, Connection, Me.Arguments)
        End Function

        Protected Overridable Function ResolveRuntimeClientFilter() As String
            If HasClientFilter Then
                ' This sets query values on the shared RuntimeParameters from the substitution
                ' entries whose Text is "*", so later readers of that collection see those values
                ' too.
                RuntimeParameters.SetQueryValues(ConfigurationManager.Instance.SubstitutionInfos.Where(Function(item) item.Text = "*"))
                Return QueryExecuter.ReplaceClientFilterParameters(Connection.DataProvider, XDIFObject.Query.ClientFilter, RuntimeParameters)
            Else
                Return String.Empty
            End If
        End Function

        Protected Overridable Sub ResolveQueryCacheKey(cacheKeyBuilder As CacheKeyBuilder)
            ' With no result query text the key is the object name alone, shared by every argument
            ' set; otherwise the relevant parameter keys and the raw query text both go in, so
            ' equal values with different SQL give different keys.
            If XDIFObject.ResultQueryText Is Nothing Then
                'Table or Nested EXIOM with clientfilter
                cacheKeyBuilder.Append(XDIFObject.Name)
            Else
                'Append only the relevant runtime parameters depending on whether the input object has a parameter dependency within its query  
                cacheKeyBuilder.Append(RuntimeParameters.GetQueryCacheKeys(XDIFObject.Query, Connection))
                cacheKeyBuilder.Append(XDIFObject.Query.QueryText.Text)
            End If
        End Sub

        Protected Overridable Sub ResolveClientFilterCacheKey(cacheKeyBuilder As CacheKeyBuilder)
            ' Starting from QueryCacheKey ties each filtered result to its query; filter
            ' parameters and text are added only when a filter exists.
            cacheKeyBuilder.Append(QueryCacheKey)

            If HasClientFilter Then
                'Append only the relevant runtime filter runtime parameters depending on whether the input object has a parameter dependency in its filter clause   
                cacheKeyBuilder.Append(RuntimeParameters.GetQueryClientFilterCacheKeys(XDIFObject.Query, Connection))
                cacheKeyBuilder.Append(XDIFObject.Query.ClientFilter)
            End If
        End Sub

        Protected Overridable Sub ResolveResultCacheKey(cacheKeyBuilder As CacheKeyBuilder)
            ' The result key is the object name plus the parameters the result query needs; query
            ' text is not part of it.
            cacheKeyBuilder.Append(XDIFObject.Name)
            'Append only the runtime parameters that are required by the result query
            cacheKeyBuilder.Append(RuntimeParameters.GetResultCacheKeys())
        End Sub

#End Region

        ''' <summary>
        ''' ExecuteLookupRequest reads SelectItems inside ResolveRuntimeQuery, so a replacement must
        ''' be set before RuntimeQuery is first read to take effect.
        ''' </summary>
        Protected Sub SetSelectItems(value As SelectItemCollection)
            _SelectItems = value
        End Sub

        Private Function ResolveCacheKey(cacheKeyResolver As Action(Of CacheKeyBuilder)) As String
            ' The builder is told whether the provider is case-insensitive, and Using disposes it
            ' once its text is taken.
            Using cacheKeyBuilder As New CacheKeyBuilder(Not Connection.DataProvider.CaseSensitive)
                cacheKeyResolver.Invoke(cacheKeyBuilder)
                Return cacheKeyBuilder.ToString
            End Using
        End Function

        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' The flag makes repeat calls do nothing; after disposal RuntimeQuery and
            ' RuntimeParameters must not be read, since their Lazy fields are gone.
            If Not Me.disposedValue Then
                _runtimeQuery = Nothing
                _runtimeParameters = Nothing
                _SelectItems = Nothing
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
        End Sub

    End Class


End Namespace
