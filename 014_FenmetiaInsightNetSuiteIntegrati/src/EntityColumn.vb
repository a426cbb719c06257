Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Xml

''' <summary>
''' Every property except DataType is written as an XML attribute of the column element, so each
''' value stays a single flat string.
''' </summary>
<Serializable>
Public Class EntityColumn

  ''' <summary>
  ''' Columns start visible, so a deserialized column with no Visible attribute stays visible.
  ''' </summary>
  Public Sub New()
    Me.Visible = True
  End Sub

<System.Xml.Serialization.XmlAttribute>
  Public Property Name As String

<System.Xml.Serialization.XmlAttribute()>
  Public Property DisplayName As String

<System.Xml.Serialization.XmlAttribute()>
  Public Property Description As String

<System.Xml.Serialization.XmlAttribute()>
Public Property Category As String

''' <summary>
''' Left out of the XML, so DataType is Nothing after deserialization and has to be set again in
''' code.
''' </summary>
<System.Xml.Serialization.XmlIgnore()>
  Public Property DataType As Type

''' <summary>
''' The brackets let the keyword serve as a name. When the attribute is absent, the value stays
''' False.
''' </summary>
<System.Xml.Serialization.XmlAttribute()>
Public Property [ReadOnly] As Boolean

  <System.Xml.Serialization.XmlAttribute()>
  Public Property Visible As Boolean

End Class
