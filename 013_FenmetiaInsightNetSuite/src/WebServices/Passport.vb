' Defines the SOAP header that carries login details for the web service. When an instance is
' attached to a SOAP call, it is serialized as an XML element named passport. Its type belongs to
' the core namespace and its root element to the messages namespace. Each of its four properties
' just reads or writes one private field, with no checks or copying.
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
    ''' IsNullable false means the root is never written as a nil passport element, and inheriting
    ''' SoapHeader lets a client send it as a header.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:core_2023_1.platform.webservices.netsuite.com"),  _
     System.Xml.Serialization.XmlRootAttribute("passport", [Namespace]:="urn:messages_2023_1.platform.webservices.netsuite.com", IsNullable:=false)>  _
    Public Class Passport
        Inherits System.Web.Services.Protocols.SoapHeader
        
        Private emailField As String
        
        Private passwordField As String
        
        Private accountField As String
        
        ''' <summary>
        ''' The role is a RecordRef, not a string, so it is sent as a reference to a record rather
        ''' than as plain text.
        ''' </summary>
        Private roleField As RecordRef
        
        Public Property email() As String
            Get
                Return Me.emailField
            End Get
            Set
                Me.emailField = value
            End Set
        End Property
        
        Public Property password() As String
            Get
                Return Me.passwordField
            End Get
            Set
                Me.passwordField = value
            End Set
        End Property
        
        Public Property account() As String
            Get
                Return Me.accountField
            End Get
            Set
                Me.accountField = value
            End Set
        End Property
        
        Public Property role() As RecordRef
            Get
                Return Me.roleField
            End Get
            Set
                Me.roleField = value
            End Set
        End Property
    End Class
End Namespace
