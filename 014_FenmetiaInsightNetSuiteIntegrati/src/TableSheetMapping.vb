Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' A mapping over the rows of a table (list object) or a pivot table of the sheet: each
''' column mapping names a column of that table. TableName is shown in the property grid
''' beside the columns (through TablePropertyDescriptor) and checked by the validation
''' attributes against the sheet's tables.
''' </summary>
<Serializable>
Public Class TableSheetMapping
    Inherits SheetMapping

    Public Sub New(tableName As String, mappingType As MappingType)
        MyBase.New(mappingType)
        Me.TableName = tableName
    End Sub

    <WorksheetTable>
    <DisplayName("Table")>
    Public Property TableName As String

    <WorksheetTableColumn>
    Public Overrides ReadOnly Property ColumnMappings As Dictionary(Of String, String)
        Get
            Return MyBase.ColumnMappings
        End Get
    End Property

    Public Function GetPropertyValue(propertyName As String) As Object
        Return CallByName(Me, propertyName, CallType.Get)
    End Function

    Public Sub SetPropertyValue(propertyName As String, value As Object)
        CallByName(Me, propertyName, CallType.Let, value)
    End Sub

    Protected Overrides Function GetPropertyDescriptors() As IList(Of PropertyDescriptor)
        Dim result = MyBase.GetPropertyDescriptors()
        result.Insert(0, New TablePropertyDescriptor(NameOf(TableName), {New CategoryAttribute("Table"), New DisplayNameAttribute("Table"),
                                                                          New DescriptionAttribute("The table whose rows are mapped.")}))
        Return result
    End Function

    ''' <summary>
    ''' Table columns are named, not picked on the sheet: references get their own converter and
    ''' no range picker.
    ''' </summary>
    Protected Overrides Function GetColumnAttributes() As IDictionary(Of String, IList(Of Attribute))
        Dim props = GetCommonColumnAttributes()
        For Each column In Me.MappingType.Columns
            If column.DataType = GetType(TableMappingReference) OrElse column.DataType = GetType(MappingReference) Then
                props(column).Add(New TypeConverterAttribute(GetType(TableMappingReferenceConverter)))
            End If
        Next
        Return props.ToDictionary(Function(kvp) kvp.Key.Name, Function(kvp) kvp.Value)
    End Function

End Class

''' <summary>
''' Reads and writes table column references as MappingReferenceConverter does, giving
''' TableMappingReference values.
''' </summary>
Public Class TableMappingReferenceConverter
    Inherits MappingReferenceConverter

    Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
        Dim result = MyBase.ConvertFrom(context, culture, value)
        Dim reference = TryCast(result, MappingReference)
        If reference IsNot Nothing Then Return New TableMappingReference(reference.Value, reference.Type, reference.Column)
        Return result
    End Function

    Public Overrides Function CreateInstance(context As ITypeDescriptorContext, propertyValues As IDictionary) As Object
        Dim reference = DirectCast(MyBase.CreateInstance(context, propertyValues), MappingReference)
        Return New TableMappingReference(reference.Value, reference.Type, reference.Column)
    End Function

End Class
