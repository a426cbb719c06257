' Describes how one sheet maps onto a mapping type's columns. ColumnMappings pairs each column
' name with a string value, and a Guid Id alone decides equality. Assigning MappingType is allowed
' only once, and doing so adds an empty value for every column not already present. Through
' ICustomTypeDescriptor, the filtered GetProperties call returns one
' SheetMappingPropertyDescriptor per column instead of the class's own properties. Each of those
' carries category, description, read-only, display-name, browsable and editor attributes taken
' from its column. Every column-based member reads MappingType, so it throws until that property
' has been set.
Imports System.ComponentModel

<Serializable>
Public Class SheetMapping
    Implements ICustomTypeDescriptor

    ''' <summary>
    ''' Creates a fresh Id and records the type name only. MappingType stays unset, so column-based
    ''' members throw until it is assigned.
    ''' </summary>
    Public Sub New(mappingTypeName As String)
        Me.Id = Guid.NewGuid
        Me.MappingTypeName = mappingTypeName
    End Sub

    Public Sub New(mappingType As MappingType)
        ' Goes through the MappingType setter, which fills ColumnMappings with one empty entry per
        ' column.
        Me.New(mappingType.Name)
        Me.MappingType = mappingType
    End Sub

    Public Sub New(mappingType As MappingType, parentId As Guid)
        Me.New(mappingType)
        Me.ParentId = parentId
    End Sub

    Private _name As String

    ''' <summary>
    ''' Not serialized, so a deserialized mapping keeps only MappingTypeName and ColumnMappings.
    ''' MappingType must be assigned again before column-based members work, and that assignment
    ''' keeps the restored values.
    ''' </summary>
    <NonSerialized>
    Private _mappingType As MappingType

    ''' <summary>
    ''' Keyed by column name; values start as empty strings.
    ''' </summary>
    Public Overridable ReadOnly Property ColumnMappings As New Dictionary(Of String, String)

    Public Property MappingType As MappingType
        Get
            If (_mappingType Is Nothing) Then
                Throw New InvalidOperationException("MappingType not set")
            End If
            Return _mappingType
        End Get
        Set(value As MappingType)
            ' Write-once: a second assignment throws, so the column set and MappingTypeName cannot
            ' drift apart after seeding.
            If (_mappingType Is Nothing) Then
                _mappingType = value
                Me.MappingTypeName = _mappingType.Name
                If (_mappingType IsNot Nothing) Then
                    ApplyColumnMappings()
                End If
            Else
                Throw New InvalidOperationException("MappingType has already been set")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Keys already present are left untouched, so their values survive. A mapping holding {X:
    ''' "A1"} keeps "A1" for X, and a column Y that is missing gets "".
    ''' </summary>
    Private Sub ApplyColumnMappings()
        For Each col In Me.MappingType.Columns
            If Not Me.ColumnMappings.ContainsKey(col.Name) Then
                Me.ColumnMappings.Add(col.Name, "")
            End If
        Next
    End Sub

    Public Overridable Function GetColumnMappingValues() As IDictionary(Of String, String)
        ' ToDictionary builds a new dictionary, so callers can change the result without affecting
        ' ColumnMappings.
        Return Me.ColumnMappings.ToDictionary(Function(e) e.Key, Function(e) e.Value)
    End Function

    Public Overridable Function FormatValue(entityColumn As EntityColumn, value As Object) As String
        Dim result = value
        ' With no column, the value passes through unformatted.
        If entityColumn IsNot Nothing Then
            result = ValueHelper.FormatValue(entityColumn.DataType, value)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Gets or sets the identifier.
    ''' </summary>
    ''' <value>
    ''' The identifier.
    ''' </value>
    Public Property Id As System.Guid

    Public Property MappingTypeName As String

    Public Overridable Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property

    Public Property Order As Integer

    Public Property ParentId As Guid

    Public Property SheetName As String

    Private Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
        Return TypeDescriptor.GetAttributes(Me, True)
    End Function

    Private Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
        Return TypeDescriptor.GetClassName(Me, True)
    End Function

    Private Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
        Return TypeDescriptor.GetComponentName(Me, True)
    End Function

    Private Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
        Return TypeDescriptor.GetConverter(Me, True)
    End Function

    Private Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
        Return TypeDescriptor.GetDefaultEvent(Me, True)
    End Function

    Private Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
        ' No default property is reported.
        Return Nothing
    End Function

    Private Function GetEditor(editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function

    Private Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function

    Private Function GetEvents1(attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    Private Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        ' The unfiltered overload reports the class's ordinary reflected properties, not the
        ' per-column ones.
        Return TypeDescriptor.GetProperties(Me.GetType)
    End Function


    ''' <summary>
    ''' Ignores the attribute filter and returns the per-column descriptors. Derived classes change
    ''' them by overriding GetPropertyDescriptors.
    ''' </summary>
    Protected Overridable Function ICustomTypeDescriptor_GetProperties(attributes() As Attribute) As PropertyDescriptorCollection
        Dim res = Me.GetPropertyDescriptors
        Return New PropertyDescriptorCollection(res.ToArray)
    End Function

    Private Function GetProperties1(attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
        Return ICustomTypeDescriptor_GetProperties(attributes)
    End Function

    ''' <summary>
    ''' Builds one descriptor per entry of GetColumnAttributes, named by the column name and given
    ''' that column's attributes.
    ''' </summary>
    Protected Overridable Function GetPropertyDescriptors() As IList(Of PropertyDescriptor)
        Dim columnProperties = New List(Of PropertyDescriptor)
        For Each colAttr In Me.GetColumnAttributes()
            Dim prop = New SheetMappingPropertyDescriptor(Me, colAttr.Key, colAttr.Value.ToArray)
            columnProperties.Add(prop)
        Next
        Return columnProperties
    End Function

    Private Function GetPropertyOwner(pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
        Return Me
    End Function

    ''' <summary>
    ''' Hash and equality use Id alone, so two instances with the same Id match as dictionary keys
    ''' even if their names or values differ.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Id.GetHashCode()
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Return TypeOf obj Is SheetMapping AndAlso Id.Equals(DirectCast(obj, SheetMapping).Id)
    End Function

    Protected Overridable Function GetColumnAttributes() As IDictionary(Of String, IList(Of Attribute))
        Dim props As IDictionary(Of EntityColumn, IList(Of Attribute)) = GetCommonColumnAttributes()

        ' The lookup works because props is keyed by the same column objects this loop enumerates.
        For Each column In Me.MappingType.Columns
            Dim attributes = props(column)
            ' MappingReference columns get a converter and their own picker editor; every other
            ' column gets the plain range picker.
            If column.DataType = GetType(MappingReference) Then
                attributes.Add(New TypeConverterAttribute(GetType(MappingReferenceConverter)))
                attributes.Add(New EditorAttribute(GetType(MappingReferenceRangePickerEditor), GetType(System.Drawing.Design.UITypeEditor)))
            Else
                attributes.Add(New EditorAttribute(GetType(RangePickerEditor), GetType(System.Drawing.Design.UITypeEditor)))
            End If
        Next
        ' Re-keys the result by column name; two columns sharing a name would make ToDictionary
        ' throw.
        Return props.ToDictionary(Function(kvp) kvp.Key.Name, Function(kvp) kvp.Value)
    End Function

    Protected Function GetCommonColumnAttributes() As IDictionary(Of EntityColumn, IList(Of Attribute))
        Dim props As New Dictionary(Of EntityColumn, IList(Of Attribute))
        ' Keyed by EntityColumn, so a column appearing twice makes Add throw. BrowsableAttribute
        ' comes from Visible, so invisible columns are marked not browsable.
        For Each column In Me.MappingType.Columns
            Dim attributes As New List(Of Attribute) From {
                New CategoryAttribute(column.Category),
                New DescriptionAttribute(column.Description),
                New ReadOnlyAttribute(column.ReadOnly),
                New DisplayNameAttribute(column.DisplayName),
                New BrowsableAttribute(column.Visible)
            }

            props.Add(column, attributes)
        Next
        Return props
    End Function

    Public Sub ClearMappingValues()
        ' The keys are copied first so that assigning through the indexer does not disturb the
        ' enumeration. Every key stays; only the values become empty.
        For Each key In Me.ColumnMappings.Keys.ToList
            ColumnMappings(key) = ""
        Next
    End Sub

    Public Overrides Function ToString() As String
        ' The display text is Name, which is Nothing if Name was never set.
        Return Name
    End Function
End Class
