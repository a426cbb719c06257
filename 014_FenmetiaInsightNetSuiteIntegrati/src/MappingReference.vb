Imports System.ComponentModel

''' <summary>
''' A mapped reference to a NetSuite record: the text (a range address or a value) and whether
''' it names the record by name, internal id or external id. MappingReferenceConverter shows it
''' as "[InternalId] 42" etc. in the property grid; Column is the mapping column it belongs to.
''' </summary>
Public Class MappingReference

    Public Sub New(value As String, type As MappingReferenceType, column As EntityColumn)
        Me.Value = value
        Me.Type = type
        Me.Column = column
    End Sub

    Public Property Value As String

    Public Property Type As MappingReferenceType

    <Browsable(False)>
    Public Property Column As EntityColumn

End Class

''' <summary>
''' A reference whose value names a column of the mapping's table or pivot table.
''' </summary>
Public Class TableMappingReference
    Inherits MappingReference

    Public Sub New(value As String, type As MappingReferenceType, column As EntityColumn)
        MyBase.New(value, type, column)
    End Sub

End Class
