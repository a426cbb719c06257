' Holds one hierarchy-version entry for an other-charge resale item as a plain XmlSerializer data
' class, where each public property just reads or writes its private backing field. The Boolean
' and Date members each have a paired Specified flag. The serializer writes the value element only
' when its flag is True, and sets the flag when it reads the element, so callers must set both
' together. The RecordRef members have no flag and are left out when Nothing.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Xml.Serialization

Namespace WebServices
    
    ''' <summary>
    ''' Places the type in the accounting lists XML namespace, so incoming elements must carry that
    ''' namespace to be matched on deserialization.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:accounting_2023_1.lists.webservices.netsuite.com")>  _
    Public Class OtherChargeResaleItemHierarchyVersions
        
        Private isIncludedField As Boolean
        
        Private isIncludedFieldSpecified As Boolean
        
        Private hierarchyVersionField As RecordRef
        
        ''' <summary>
        ''' Holds Date.MinValue until assigned, so only startDateSpecified shows whether a real date
        ''' was read or should be sent.
        ''' </summary>
        Private startDateField As Date
        
        Private startDateFieldSpecified As Boolean
        
        Private endDateField As Date
        
        Private endDateFieldSpecified As Boolean
        
        Private hierarchyNodeField As RecordRef
        
        Public Property isIncluded() As Boolean
            Get
                Return Me.isIncludedField
            End Get
            Set
                Me.isIncludedField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Kept out of the XML itself; unless this is set to True, isIncluded is not written, even
        ''' when its value is True.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property isIncludedSpecified() As Boolean
            Get
                Return Me.isIncludedFieldSpecified
            End Get
            Set
                Me.isIncludedFieldSpecified = value
            End Set
        End Property
        
        Public Property hierarchyVersion() As RecordRef
            Get
                Return Me.hierarchyVersionField
            End Get
            Set
                Me.hierarchyVersionField = value
            End Set
        End Property
        
        Public Property startDate() As Date
            Get
                Return Me.startDateField
            End Get
            Set
                Me.startDateField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property startDateSpecified() As Boolean
            Get
                Return Me.startDateFieldSpecified
            End Get
            Set
                Me.startDateFieldSpecified = value
            End Set
        End Property
        
        Public Property endDate() As Date
            Get
                Return Me.endDateField
            End Get
            Set
                Me.endDateField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Gates endDate the same way startDateSpecified gates startDate; nothing here checks that
        ''' endDate falls after startDate.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property endDateSpecified() As Boolean
            Get
                Return Me.endDateFieldSpecified
            End Get
            Set
                Me.endDateFieldSpecified = value
            End Set
        End Property
        
        Public Property hierarchyNode() As RecordRef
            Get
                Return Me.hierarchyNodeField
            End Get
            Set
                Me.hierarchyNodeField = value
            End Set
        End Property
    End Class
    
End Namespace
