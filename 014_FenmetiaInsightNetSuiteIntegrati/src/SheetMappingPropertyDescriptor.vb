' Exposes one key of a SheetMapping's ColumnMappings dictionary as a string property for
' TypeDescriptor-based consumers. The constructor finds the matching EntityColumn on the mapping
' type, and GetValue and SetValue use that column's DataType to choose a path: reference types go
' through the Converter with a SheetMappingTypeDescriptorContext, others are normalised by
' SheetMapping.FormatValue. The component argument is ignored, so every read and write goes to the
' dictionary captured at construction.
Imports System.ComponentModel
''' <summary>
''' Generates a property in a PropertySet object
''' based on the Sheet mapping
''' </summary>
Public Class SheetMappingPropertyDescriptor
    Inherits PropertyDescriptor
    Private _SheetMapping As SheetMapping
    Private _Column As EntityColumn
    Private _Key As String
    Private _MappingDictionary As IDictionary(Of String, String)

    Public Sub New(sheetMapping As SheetMapping, mappingKey As String)
        Me.New(sheetMapping, mappingKey, Nothing)
    End Sub

    Public Sub New(sheetMapping As SheetMapping, mappingKey As String, attributes As IEnumerable(Of Attribute))
        MyBase.New(mappingKey, attributes)
        Me._SheetMapping = sheetMapping
        Me._Key = mappingKey
        ' The column found here decides, through its DataType, which path GetValue and SetValue
        ' take.
        Me._Column = sheetMapping.MappingType.FindColumn(mappingKey)
        Me._MappingDictionary = sheetMapping.ColumnMappings
    End Sub

    Public ReadOnly Property SheetMapping As SheetMapping
        Get
            Return Me._SheetMapping
        End Get
    End Property

    Public ReadOnly Property Column As EntityColumn
        Get
            Return Me._Column
        End Get
    End Property


    Private ReadOnly Property Key As String
        Get
            Return Me._Key
        End Get
    End Property

    Private ReadOnly Property MappingDictionary As IDictionary(Of String, String)
        Get
            Return Me._MappingDictionary
        End Get
    End Property


    Public Overrides ReadOnly Property ComponentType As Type
        Get
            Return Me.MappingDictionary.GetType
        End Get
    End Property

    Public Overrides ReadOnly Property IsReadOnly As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property PropertyType As Type
        Get
            Return GetType(String)
        End Get
    End Property

    Public Overrides Function CanResetValue(component As Object) As Boolean
        Return False
    End Function

    Public Overrides Function GetValue(component As Object) As Object
        If {GetType(MappingReference), GetType(TableMappingReference)}.Contains(Column.DataType) Then
            ' Turns the raw stored string into the reference object, using a context that carries
            ' the sheet mapping and this descriptor.
            Return Converter.ConvertFrom(New SheetMappingTypeDescriptorContext(Me.SheetMapping, Me), Globalization.CultureInfo.CurrentCulture, MappingDictionary(Key))
        Else
            ' Reading also writes back the formatted value, so the dictionary entry is normalised
            ' the first time it is shown.
            MappingDictionary(Key) = Me.SheetMapping.FormatValue(Column, MappingDictionary(Key))
            Return MappingDictionary(Key)
        End If
    End Function

    Public Overrides Sub ResetValue(component As Object)
        'no reset value
    End Sub

    Public Overrides Sub SetValue(component As Object, value As Object)
        If {GetType(MappingReference), GetType(TableMappingReference)}.Contains(Column.DataType) Then
            ' Reference values are stored in their converter string form, the inverse of the
            ' ConvertFrom in GetValue.
            MappingDictionary(Key) = Converter.ConvertToString(value)
            Return
        End If
        MappingDictionary(Key) = Me.SheetMapping.FormatValue(Column, value)
    End Sub

    Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
        Return False
    End Function
End Class
