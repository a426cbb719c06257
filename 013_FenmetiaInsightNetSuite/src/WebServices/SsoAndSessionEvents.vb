' Defines two XML-serialized message types that carry single sign-on data, plus completion
' event-argument classes and handler delegates for six asynchronous calls: login, ssoLogin,
' mapSso, logout, searchMore and searchNext. Code in the same assembly packs a results array, an
' exception, a cancel flag and a user state into the matching event-argument class, then raises an
' event of the matching delegate type so the handler can read Result. Result rethrows any stored
' error or cancellation before it casts the first array element, so handlers should check Error or
' Cancelled before reading it. Four of the result types are SessionResponse and the two search
' ones are SearchResult.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WebServices
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:core_2023_1.platform.webservices.netsuite.com")>  _
    Public Class SsoCredentials
        
        ''' <summary>
        ''' Sent through XmlSerializer in the core_2023_1 namespace. Each public property name
        ''' becomes the XML element name, so renaming a property changes the message. A property
        ''' left Nothing is left out of the output.
        ''' </summary>
        Private emailField As String
        
        ''' <summary>
        ''' No check is made on the value; under XmlSerializer an empty string still produces an
        ''' empty element, unlike Nothing.
        ''' </summary>
        Private passwordField As String
        
        Private accountField As String
        
        ''' <summary>
        ''' Typed as RecordRef rather than String, so the role is written from RecordRef's own
        ''' serialized members instead of as plain text.
        ''' </summary>
        Private roleField As RecordRef
        
        ''' <summary>
        ''' The name matches the property in SsoPassport, so both messages use the same element name
        ''' for the token.
        ''' </summary>
        Private authenticationTokenField As String
        
        ''' <summary>
        ''' This is also shared by name with SsoPassport, which makes the partnerId element look the
        ''' same in both messages.
        ''' </summary>
        Private partnerIdField As String
        
        '''<remarks/>
        Public Property email() As String
            Get
                Return Me.emailField
            End Get
            Set
                ' The setter stores the value with no validation or trimming, and the getter hands
                ' back that same reference.
                Me.emailField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property password() As String
            Get
                Return Me.passwordField
            End Get
            Set
                Me.passwordField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property account() As String
            Get
                Return Me.accountField
            End Get
            Set
                Me.accountField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property role() As RecordRef
            Get
                Return Me.roleField
            End Get
            Set
                ' Only the reference is stored, so later changes to the RecordRef object show up
                ' when this object is serialized.
                Me.roleField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property authenticationToken() As String
            Get
                Return Me.authenticationTokenField
            End Get
            Set
                Me.authenticationTokenField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property partnerId() As String
            Get
                Return Me.partnerIdField
            End Get
            Set
                Me.partnerIdField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:core_2023_1.platform.webservices.netsuite.com")>  _
    Public Class SsoPassport
        
        ''' <summary>
        ''' Shares authenticationToken and partnerId with SsoCredentials but has no email, password,
        ''' account or role. Partner account and partner user id take their place.
        ''' </summary>
        Private authenticationTokenField As String
        
        Private partnerIdField As String
        
        ''' <summary>
        ''' Like every other field here, it stays Nothing until it is set, and is then left out of
        ''' the message.
        ''' </summary>
        Private partnerAccountField As String
        
        Private partnerUserIdField As String
        
        '''<remarks/>
        Public Property authenticationToken() As String
            Get
                Return Me.authenticationTokenField
            End Get
            Set
                Me.authenticationTokenField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property partnerId() As String
            Get
                Return Me.partnerIdField
            End Get
            Set
                Me.partnerIdField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property partnerAccount() As String
            Get
                Return Me.partnerAccountField
            End Get
            Set
                Me.partnerAccountField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property partnerUserId() As String
            Get
                Return Me.partnerUserIdField
            End Get
            Set
                Me.partnerUserIdField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class loginCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the raw outputs of the completed call, and only element 0 is ever read. The array
        ''' is stored by reference, not copied, so later changes by the caller show through Result.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend limits construction to code in the same assembly, which is where the completed
        ''' call's outputs are packed into this object.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class keeps the exception, cancel flag and user state, and those values
            ' drive Error, Cancelled, UserState and RaiseExceptionIfNecessary.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As SessionResponse
            Get
                ' If Error is set, this throws a TargetInvocationException with that error as the
                ' inner exception. If Cancelled is true, it throws an InvalidOperationException.
                ' Either way the cast below never runs on a failed or cancelled call.
                Me.RaiseExceptionIfNecessary
                ' A Nothing array gives a NullReferenceException and an empty one an
                ' IndexOutOfRangeException. An element of another type gives an
                ' InvalidCastException, and a Nothing element returns Nothing.
                Return CType(Me.results(0),SessionResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ssoLoginCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Same layout as loginCompletedEventArgs. Only the class name differs, so handlers for
        ''' login and ssoLogin cannot be swapped even though both yield SessionResponse.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As SessionResponse
            Get
                ' The error and cancellation check has to come before the cast, so failures
                ' surface as the stored exception rather than as a cast or index error.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),SessionResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class mapSsoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' This has the same constructor contract as the other completion classes, with the base
        ''' class keeping the error, cancel flag and user state.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As SessionResponse
            Get
                ' This rethrows a stored error or cancellation first, then reads element 0 as a
                ' SessionResponse.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),SessionResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class logoutCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' The array is kept by reference, and only its first element matters to Result.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As SessionResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Logout also yields a SessionResponse. A Nothing element comes back as Nothing,
                ' not as an error.
                Return CType(Me.results(0),SessionResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class searchMoreCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same pattern as the session classes, but element 0 is expected to be a SearchResult.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As SearchResult
            Get
                Me.RaiseExceptionIfNecessary
                ' An element of the wrong type, such as a SessionResponse placed here by mistake,
                ' throws an InvalidCastException at this point rather than when the event is
                ' raised.
                Return CType(Me.results(0),SearchResult)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class searchNextCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Mirrors searchMoreCompletedEventArgs. The separate type lets searchNext handlers stay
        ''' apart from searchMore handlers even though both yield SearchResult.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As SearchResult
            Get
                Me.RaiseExceptionIfNecessary
                ' This throws the stored error or reports the cancellation first, and only then
                ' casts element 0 to SearchResult.
                Return CType(Me.results(0),SearchResult)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub loginCompletedEventHandler(ByVal sender As Object, ByVal e As loginCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub ssoLoginCompletedEventHandler(ByVal sender As Object, ByVal e As ssoLoginCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub mapSsoCompletedEventHandler(ByVal sender As Object, ByVal e As mapSsoCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub logoutCompletedEventHandler(ByVal sender As Object, ByVal e As logoutCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub searchMoreCompletedEventHandler(ByVal sender As Object, ByVal e As searchMoreCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub searchNextCompletedEventHandler(ByVal sender As Object, ByVal e As searchNextCompletedEventArgs)
    
End Namespace
