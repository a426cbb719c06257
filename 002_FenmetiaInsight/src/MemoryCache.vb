Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading.Thread

''' <summary>
''' The Singleton Memory Cache. For a web environment, the cache automatically stores itself in the HttpContext.Current.Application
''' </summary>
<Serializable()>
Public Class MemoryCache
    Inherits NestedDictionary
    ''' <summary>
    ''' Shared instance used only outside a web request. Inside a request the instance is kept in
    ''' application state instead.
    ''' </summary>
    Private Shared _instance As MemoryCache
    Private Shared ReadOnly _instanceLock As New Object()

    ''' <summary>
    ''' The cache file sits in the user's temp folder, and Clear deletes it.
    ''' </summary>
    Shared _cacheFilePath As String = Path.GetTempPath() + "Insight BI.cache"
    Shared _loading As Boolean = False
    Friend Shared Event Loaded(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' The sender is the current shared instance, obtained through Instance().
    ''' </summary>
    Protected Shared Sub OnLoaded(ByVal e As EventArgs)
        RaiseEvent Loaded(Instance(), e)
    End Sub
    ''' <summary>
    ''' The constructor is private, so Instance() is the only way callers get a MemoryCache.
    ''' </summary>
    Private Sub New()
        MyBase.New(False)
    End Sub

    ''' <summary>
    ''' Gets the instance of the MemoryCache.
    ''' </summary>
    Public Shared Function Instance() As MemoryCache
        ' Every caller blocks in half-second sleeps while _loading is True, before the lock is
        ' taken.
        While _loading
            Threading.Thread.Sleep(500)
        End While
        ' The shared lock makes check-and-create atomic, so concurrent first calls cannot create
        ' two caches.
        SyncLock _instanceLock
        ' In a web request one instance is stored under "InsightCache" in application state, so
        ' all requests of that application share it.
        If System.Web.HttpContext.Current IsNot Nothing Then
            If System.Web.HttpContext.Current.Application("InsightCache") Is Nothing Then

                System.Web.HttpContext.Current.Application("InsightCache") = New MemoryCache
            End If
            Return CType(System.Web.HttpContext.Current.Application("InsightCache"), MemoryCache)
        End If

        If _instance Is Nothing Then
            _instance = New MemoryCache
        End If
        Return _instance
        End SyncLock
    End Function

    Public Overrides Sub Clear()
        MyBase.Clear()
        ' Clear always empties memory, but the file is removed only when it exists and no load is
        ' flagged.
        If File.Exists(_cacheFilePath) And Not _loading Then
            File.Delete(_cacheFilePath)
        End If
    End Sub

End Class
