' Typed completion arguments for asynchronous web service calls. For each operation, a delegate
' fixes the handler signature and a Partial class derived from AsyncCompletedEventArgs carries the
' outcome. The constructor passes the error, the cancellation flag and the caller's state to the
' base class and keeps the raw results array. The Result property then guards with
' RaiseExceptionIfNecessary before casting results(0) to that operation's result type. Only the
' first array element is ever read, and because each constructor is Friend, only code in this
' assembly can build these objects. Option Strict Off permits implicit narrowing and late binding
' throughout the file.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WebServices
    
    ''' <summary>
    ''' A handler attached with this delegate receives the sender and the typed arguments. Checking
    ''' e.Error and e.Cancelled first avoids an exception, because reading e.Result after a failure
    ''' or a cancellation throws instead of returning Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub asyncUpdateListCompletedEventHandler(ByVal sender As Object, ByVal e As asyncUpdateListCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class asyncUpdateListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the raw return values exactly as handed in. The field is Private with no other
        ''' accessor, so Result is the only way to read it, and elements after index 0 are never
        ''' used.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend keeps construction inside this assembly. An exception of Nothing with cancelled
        ''' False is the success case; any exception that is not Nothing marks a failure.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class stores these three values and exposes them as Error, Cancelled and
            ' UserState, which RaiseExceptionIfNecessary checks later.
            MyBase.New(exception, cancelled, userState)
            ' Keeps the same array reference rather than a copy, so changes made to the array
            ' after construction show through Result.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As AsyncStatusResult
            Get
                ' Throws before any cast: InvalidOperationException if the call was cancelled,
                ' otherwise TargetInvocationException wrapping Error if it failed. Only a
                ' successful completion reaches the next line.
                Me.RaiseExceptionIfNecessary
                ' Reads only the first element. An empty array throws IndexOutOfRangeException, a
                ' Nothing array throws NullReferenceException, and an element of another type
                ' throws InvalidCastException; a Nothing element comes back as Nothing.
                Return CType(Me.results(0),AsyncStatusResult)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub asyncUpsertListCompletedEventHandler(ByVal sender As Object, ByVal e As asyncUpsertListCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class asyncUpsertListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As AsyncStatusResult
            Get
                Me.RaiseExceptionIfNecessary
                ' Upsert completions expose the same AsyncStatusResult type as update-list
                ' completions, so one status-handling routine can serve both handlers.
                Return CType(Me.results(0),AsyncStatusResult)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub asyncDeleteListCompletedEventHandler(ByVal sender As Object, ByVal e As asyncDeleteListCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class asyncDeleteListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As AsyncStatusResult
            Get
                Me.RaiseExceptionIfNecessary
                ' A delete completion yields an AsyncStatusResult, unlike
                ' INetSuiteService.DeleteList, which returns a WriteResponseList. The guard above
                ' still throws first if the call errored or was cancelled.
                Return CType(Me.results(0),AsyncStatusResult)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub asyncGetListCompletedEventHandler(ByVal sender As Object, ByVal e As asyncGetListCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class asyncGetListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As AsyncStatusResult
            Get
                Me.RaiseExceptionIfNecessary
                ' Typed AsyncStatusResult, unlike INetSuiteService.GetList, which returns a
                ' ReadResponseList, so code moving between the two paths handles a different
                ' result type.
                Return CType(Me.results(0),AsyncStatusResult)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub asyncInitializeListCompletedEventHandler(ByVal sender As Object, ByVal e As asyncInitializeListCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class asyncInitializeListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As AsyncStatusResult
            Get
                Me.RaiseExceptionIfNecessary
                ' Also AsyncStatusResult; the cast succeeds only if the completing code put that
                ' type, or one derived from it, at index 0.
                Return CType(Me.results(0),AsyncStatusResult)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub asyncSearchCompletedEventHandler(ByVal sender As Object, ByVal e As asyncSearchCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class asyncSearchCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As AsyncStatusResult
            Get
                Me.RaiseExceptionIfNecessary
                ' Typed AsyncStatusResult, whereas INetSuiteService.Search is declared to return a
                ' SearchResult.
                Return CType(Me.results(0),AsyncStatusResult)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub getAsyncResultCompletedEventHandler(ByVal sender As Object, ByVal e As getAsyncResultCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class getAsyncResultCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As AsyncResult
            Get
                Me.RaiseExceptionIfNecessary
                ' This is the only class in this set whose Result is AsyncResult rather than a
                ' status or info type. An object at index 0 that doesn't derive from AsyncResult
                ' makes this cast throw InvalidCastException.
                Return CType(Me.results(0),AsyncResult)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub checkAsyncStatusCompletedEventHandler(ByVal sender As Object, ByVal e As checkAsyncStatusCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class checkAsyncStatusCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As AsyncStatusResult
            Get
                Me.RaiseExceptionIfNecessary
                ' Shares AsyncStatusResult with the six async* classes above, so a status checked
                ' here has the same type as the ones those completions report.
                Return CType(Me.results(0),AsyncStatusResult)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub getDeletedCompletedEventHandler(ByVal sender As Object, ByVal e As getDeletedCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class getDeletedCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As GetDeletedResult
            Get
                Me.RaiseExceptionIfNecessary
                ' Cast to GetDeletedResult. Like every Result here, the getter runs again on each
                ' read, so the exception check and the cast repeat each time.
                Return CType(Me.results(0),GetDeletedResult)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub getAccountGovernanceInfoCompletedEventHandler(ByVal sender As Object, ByVal e As getAccountGovernanceInfoCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class getAccountGovernanceInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As GetAccountGovernanceInfoResult
            Get
                Me.RaiseExceptionIfNecessary
                ' Cast to GetAccountGovernanceInfoResult. UserState, passed to the base class in
                ' the constructor, carries whatever object the caller supplied, and a handler can
                ' use it to tell concurrent requests apart.
                Return CType(Me.results(0),GetAccountGovernanceInfoResult)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub getIntegrationGovernanceInfoCompletedEventHandler(ByVal sender As Object, ByVal e As getIntegrationGovernanceInfoCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class getIntegrationGovernanceInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As GetIntegrationGovernanceInfoResult
            Get
                Me.RaiseExceptionIfNecessary
                ' Cast to GetIntegrationGovernanceInfoResult. The guard on the previous line runs
                ' on every read, so a handler that catches TargetInvocationException finds the
                ' service error in its InnerException.
                Return CType(Me.results(0),GetIntegrationGovernanceInfoResult)
            End Get
        End Property
    End Class
    
End Namespace
