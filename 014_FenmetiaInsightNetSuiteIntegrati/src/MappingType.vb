' Describes one mapping type as XML-serializable data: names, a list of EntityColumn entries, a
' parent name, a type string and a kind, plus a derived context-menu label.
Imports System.Xml.Serialization
<Serializable()>
Public Class MappingType
    <XmlAttribute>
    Public Property DisplayName As String
    <XmlAttribute>
    Public Property Name As String
    <XmlArray, XmlArrayItem(GetType(EntityColumn))>
    Public Property Columns As List(Of EntityColumn)
    <XmlAttribute()>
    Public ParentName As String
    <XmlAttribute>
    Public Type As String

    <XmlAttribute()>
    Public Property MenuName As String
    ''' <summary>
    ''' Gets the string for the context menu on the Excel range.
    ''' </summary>
    Public ReadOnly Property RightClickMenuName As String
        Get
            ' For MenuName "Customer" this gives "Add Customer"; a Nothing MenuName gives "Add ",
            ' since String.Format writes null as empty.
            Return String.Format("Add {0}", Me.MenuName)
        End Get
    End Property

    Public Property MappingKind As MappingKind

End Class
