Imports Fenmetia.Insight.Configuration

Namespace Fenmetia.Insight

    ''' <summary>
    ''' A request the data engine runs, whatever its object type.
    ''' </summary>
    Public Interface IExecuteRequest
        Property Priority As QueryPriority
    End Interface

    ''' <summary>
    ''' A request for an XDIF object (covariant, so an ExecuteListRequest passes as a request of
    ''' XDIFObjectBase).
    ''' </summary>
    Public Interface IExecuteRequest(Of Out T As XDIFObjectBase)
        Inherits IExecuteRequest

        ReadOnly Property XDIFObject As T
        ReadOnly Property Arguments As IEnumerable(Of Interfaces.Excel.IArgument)
        ReadOnly Property Connection As Connection
        Property CachePolicy As CachePolicy
        Property MaxRecords As Integer
        Property CommandTimeout As Integer
        Property ValidationOptions As RequestValidationOptions
        ReadOnly Property RuntimeQuery As Query
        ReadOnly Property RuntimeParameters As ParameterCollection
        ReadOnly Property HasClientFilter As Boolean
        ReadOnly Property RuntimeClientFilter As String
        ReadOnly Property ResultCacheKey As String
        ReadOnly Property ClientFilterCacheKey As String
        ReadOnly Property QueryCacheKey As String
        ReadOnly Property SelectItems As SelectItemCollection

    End Interface

End Namespace
