' Builds entity objects from sheet mappings by reading the mapped values out of the active Excel
' workbook. ConvertToEntities sorts the mappings into parents and children. For each mapping,
' GetResolvedMappingValues turns every mapped property into a reference: a plain cell reference, a
' Table[Column] reference, or a pivot field's absolute range address. It evaluates that reference
' on the mapping's worksheet and expands it to one value per row. CreateEntities then makes one
' entity per row and coerces each value to the type of the target property. Table and pivot
' mappings are checked against the workbook first, and mapping mistakes surface as
' InvalidOperationException with a hint that names the sheet.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel
Public NotInheritable Class SheetMappingConverter
    ''' <summary>
    ''' Created lazily by the ExcelUserValueConverter property and then reused for every mapping
    ''' this instance converts.
    ''' </summary>
    Private _excelUserValueConverter As ExcelUserValueConverter
    Private ReadOnly _Application As IApplication

    Public Sub New(application As IApplication)
        Me._Application = application
    End Sub

    Private ReadOnly Property Application As IApplication
        Get
            Return Me._Application
        End Get
    End Property

    ''' <summary>
    ''' The converter is bound to whichever sheet is active on first use, and it stays bound to that
    ''' sheet even when later mappings point at other sheets.
    ''' </summary>
    Private ReadOnly Property ExcelUserValueConverter As ExcelUserValueConverter
        Get
            If Me._excelUserValueConverter Is Nothing Then
                Me._excelUserValueConverter = New ExcelUserValueConverter(Me.Application.ActiveSheet)
            End If
            Return Me._excelUserValueConverter
        End Get
    End Property

    ''' <summary>
    ''' ToList forces the whole conversion to run here, so mapping errors, and an
    ''' InvalidCastException for any entity that is not a T, are raised by this call rather than by
    ''' later enumeration.
    ''' </summary>
    Public Function ConvertToEntities(Of T)(sheetMappings As IEnumerable(Of SheetMapping)) As IEnumerable(Of T)
        Return Me.ConvertToEntitiesInternal(sheetMappings).Cast(Of T)().ToList()
    End Function

    Private Function ConvertToEntitiesInternal(sheetMappings As IEnumerable(Of SheetMapping)) As IEnumerable(Of Entity)
        ' Parents are mappings with an empty ParentId, handled in Order, and so are the children of
        ' each (the workbook gives the mappings back in no set order). A child must match both
        ' ParentId and SheetName, so a child on another sheet is never converted. Children is
        ' re-queried per parent, so sheetMappings must be enumerable more than once.
        Dim groups = From psm In sheetMappings
                     Where psm.ParentId.Equals(Guid.Empty)
                     Select g = New With {
                         .Parent = psm,
                         .Children = From sm In sheetMappings
                                     Where sm.ParentId = psm.Id AndAlso sm.SheetName = psm.SheetName
                                     Order By sm.Order
                     }
                     Order By g.Parent.Order
        ' Only parent entities are collected. Child entities are built with the parent as their
        ' constructor argument, and their return values are dropped.
        Dim entities As New List(Of Entity)()
        For Each group In groups
            ' Only the first entity of a parent mapping is used. If the parent resolves no values,
            ' CreateEntities returns an empty list, so the parent and all of its children are
            ' skipped.
            Dim parentEntity As Entity = Me.ConvertToEntity(group.Parent).FirstOrDefault()
            If parentEntity IsNot Nothing Then
                For Each child As SheetMapping In group.Children
                    Me.ConvertToEntity(child, parentEntity)
                Next
                entities.Add(parentEntity)
            End If
        Next
        Return entities
    End Function

    Private Function ConvertToEntity(sheetMapping As SheetMapping) As IEnumerable(Of Entity)
        Return Me.ConvertToEntity(sheetMapping, Nothing)
    End Function

    ''' <summary>
    ''' Resolves every mapped property to a list of per-row values, then builds the entities from
    ''' those lists. A non-Nothing parentEntity selects the one-argument constructor of the entity
    ''' type.
    ''' </summary>
    Private Function ConvertToEntity(sheetMapping As SheetMapping, parentEntity As Entity) As IEnumerable(Of Entity)
        Dim valueDictionary As IDictionary(Of String, IEnumerable(Of Object)) = Me.GetResolvedMappingValues(sheetMapping)
        Return Me.CreateEntities(sheetMapping, parentEntity, valueDictionary)
    End Function

    ''' <summary>
    ''' Used for Single mappings, where each mapped property's text, after conversion, is itself the
    ''' reference that GetResolvedMappingValues later evaluates.
    ''' </summary>
    Private Function GetColumnMappingValues(sheetMapping As SheetMapping) As IDictionary(Of String, String)
        Dim dictionary As New Dictionary(Of String, String)()
        Dim propertyDescriptorCollection As PropertyDescriptorCollection = DirectCast(sheetMapping, ICustomTypeDescriptor).GetProperties(Nothing)
        For Each propertyDescriptor As PropertyDescriptor In propertyDescriptorCollection
            ' Only properties that both exist on the mapping's type descriptor and have an entry
            ' in ColumnMappings are considered. Unmapped or blank properties get no key at all.
            If sheetMapping.ColumnMappings.ContainsKey(propertyDescriptor.Name) Then
                Dim columnMappingText As String = sheetMapping.ColumnMappings(propertyDescriptor.Name)
                Dim columnMappingValue As Object = Me.ConvertFromText(propertyDescriptor, sheetMapping, columnMappingText)
                If columnMappingValue IsNot Nothing Then
                    If TypeOf columnMappingValue Is MappingReference Then
                        Dim mappingReference As MappingReference = DirectCast(columnMappingValue, MappingReference)
                        ' A reference yields two keys. For example, property Customer produces
                        ' "Customer" holding the reference value and "Customertype" holding
                        ' InternalId, ExternalId or None. Dictionary.Add throws if either key is
                        ' already present.
                        Dim netSuiteReferenceType As NetSuiteReferenceType = SheetMappingConverter.GetNetSuiteReferenceType(mappingReference)
                        Call dictionary.Add(propertyDescriptor.Name, mappingReference.Value)
                        Call dictionary.Add(String.Format("{0}type", propertyDescriptor.Name), netSuiteReferenceType.ToString())
                    ElseIf Not String.IsNullOrWhiteSpace(columnMappingValue.ToString()) Then
                        ' Values that are not references are stored only when their text is not
                        ' blank. CStr must succeed on whatever the converter returned.
                        Call dictionary.Add(propertyDescriptor.Name, CStr(columnMappingValue))
                    End If
                End If
            End If
        Next
        Return dictionary
    End Function

    ''' <summary>
    ''' Also receives TableMappingReference values. Any reference type other than InternalId or
    ''' ExternalId maps to None.
    ''' </summary>
    Private Shared Function GetNetSuiteReferenceType(ams As MappingReference) As NetSuiteReferenceType
        Dim result As NetSuiteReferenceType
        Select Case ams.Type
            Case MappingReferenceType.InternalId
                result = NetSuiteReferenceType.InternalId
            Case MappingReferenceType.ExternalId
                result = NetSuiteReferenceType.ExternalId
            Case Else
                result = NetSuiteReferenceType.None
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Validation happens before any value is read, so a missing table or column stops the
    ''' conversion with a message naming the sheet. Each value becomes a structured reference such
    ''' as Orders[Amount].
    ''' </summary>
    Private Function GetTableColumnMappingValues(tableSheetMapping As TableSheetMapping, worksheet As IWorksheet) As IDictionary(Of String, String)
        Dim service As ITableService = New ExcelTableService(worksheet)
        Me.ValidateTable(tableSheetMapping, service)
        Dim dictionary As New Dictionary(Of String, String)()
        Dim tableName As String = tableSheetMapping.TableName
        Dim propertyDescriptorCollection As PropertyDescriptorCollection = DirectCast(tableSheetMapping, ICustomTypeDescriptor).GetProperties(Nothing)
        For Each propertyDescriptor As PropertyDescriptor In propertyDescriptorCollection
            If tableSheetMapping.ColumnMappings.ContainsKey(propertyDescriptor.Name) Then
                Dim columnMappingText As String = tableSheetMapping.ColumnMappings(propertyDescriptor.Name)
                Dim columnMappingValue As Object = Me.ConvertFromText(propertyDescriptor, tableSheetMapping, columnMappingText)
                If columnMappingValue IsNot Nothing Then
                    If TypeOf columnMappingValue Is TableMappingReference Then
                        Dim tableMappingReference As TableMappingReference = DirectCast(columnMappingValue, TableMappingReference)
                        Me.ValidateTableColumn(tableSheetMapping, service, tableMappingReference.Value)
                        Dim netSuiteReferenceType As NetSuiteReferenceType = SheetMappingConverter.GetNetSuiteReferenceType(tableMappingReference)
                        Call dictionary.Add(propertyDescriptor.Name, String.Format("{0}[{1}]", tableName, tableMappingReference.Value))
                        Call dictionary.Add(String.Format("{0}type", propertyDescriptor.Name), netSuiteReferenceType.ToString())
                    ElseIf Not String.IsNullOrWhiteSpace(columnMappingValue.ToString()) Then
                        ' A plain column name is validated the same way as a reference, but unlike
                        ' a reference it adds no "type" key.
                        Me.ValidateTableColumn(tableSheetMapping, service, columnMappingValue.ToString())
                        Call dictionary.Add(propertyDescriptor.Name, String.Format("{0}[{1}]", tableName, columnMappingValue))
                    End If
                End If
            End If
        Next
        Return dictionary
    End Function

    ''' <summary>
    ''' Throws when the table name is blank, or when no table with that exact, case-sensitive name
    ''' exists on the sheet. SingleOrDefault itself throws if the name is listed more than once.
    ''' </summary>
    Private Sub ValidateTable(tableSheetMapping As TableSheetMapping, service As ITableService)
        If String.IsNullOrWhiteSpace(tableSheetMapping.TableName) Then
            Throw New InvalidOperationException(String.Format("Table not set.{0}", GetErrorMessageSuffix(tableSheetMapping)))
        End If
        Dim table As String = (From t In service.GetTables() Where t.Equals(tableSheetMapping.TableName)).SingleOrDefault()
        If table Is Nothing Then
            Throw New InvalidOperationException(String.Format("Table '{0}' does not exist.{1}", tableSheetMapping.TableName, GetErrorMessageSuffix(tableSheetMapping)))
        End If
    End Sub

    ''' <summary>
    ''' Column names are compared with String.Equals, so the match is ordinal and case-sensitive.
    ''' Amount and amount are different columns here.
    ''' </summary>
    Private Sub ValidateTableColumn(tableSheetMapping As TableSheetMapping, service As ITableService, columnName As String)
        Dim column As String = (From c In service.GetTableColumns(tableSheetMapping.TableName) Where c.Equals(columnName)).SingleOrDefault()
        If column Is Nothing Then
            Throw New InvalidOperationException(String.Format("Column '{0}' does not exist in table '{1}'.{2}", columnName, tableSheetMapping.TableName, GetErrorMessageSuffix(tableSheetMapping)))
        End If
    End Sub

    ''' <summary>
    ''' Blank text short-circuits to Nothing without calling the converter. Otherwise the property's
    ''' TypeConverter receives the mapping and property as context, and it decides whether a
    ''' reference object or a plain value comes back.
    ''' </summary>
    Private Function ConvertFromText(propDesc As PropertyDescriptor, sheetMapping As SheetMapping, textValue As String) As Object
        Dim result As Object = Nothing
        If Not String.IsNullOrWhiteSpace(textValue) Then
            Dim context As SheetMappingTypeDescriptorContext = New SheetMappingTypeDescriptorContext(sheetMapping, propDesc)
            result = propDesc.Converter.ConvertFrom(context, CultureInfo.CurrentCulture, textValue)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Same flow as the table version. Each field resolves to the absolute A1 address of its data
    ''' range, for example $B$5:$B$20, rather than to a structured reference.
    ''' </summary>
    Private Function GetPivotTableColumnMappingValues(tableSheetMapping As TableSheetMapping, worksheet As IWorksheet) As IDictionary(Of String, String)
        Dim service As ITableService = New ExcelTableService(worksheet)
        Me.ValidatePivotTable(tableSheetMapping, service)
        Dim dictionary As New Dictionary(Of String, String)()
        Dim text As String = tableSheetMapping.TableName
        Dim pivotTable As IPivotTable = worksheet.PivotTables()(tableSheetMapping.TableName)
        For Each propertyDescriptor As PropertyDescriptor In DirectCast(tableSheetMapping, ICustomTypeDescriptor).GetProperties(Nothing)
            If tableSheetMapping.ColumnMappings.ContainsKey(propertyDescriptor.Name) Then
                Dim columnMappingText As String = tableSheetMapping.ColumnMappings(propertyDescriptor.Name)
                Dim columnMappingValue As Object = Me.ConvertFromText(propertyDescriptor, tableSheetMapping, columnMappingText)
                If columnMappingValue IsNot Nothing Then
                    If TypeOf columnMappingValue Is TableMappingReference Then
                        Dim tableMappingReference As TableMappingReference = DirectCast(columnMappingValue, TableMappingReference)
                        ' The field is validated before the PivotFields lookup, so an unknown
                        ' field produces the mapping error message instead of failing in the
                        ' indexer.
                        Me.ValidatePivotTableColumn(tableSheetMapping, service, tableMappingReference.Value)
                        Dim pivotField As IPivotField = pivotTable.PivotFields()(tableMappingReference.Value)
                        Dim netSuiteReferenceType As NetSuiteReferenceType = SheetMappingConverter.GetNetSuiteReferenceType(tableMappingReference)
                        ' Address(True, True, xlA1, False) yields an absolute, sheet-local
                        ' address, which Evaluate on the same worksheet turns back into a range of
                        ' cells.
                        Call dictionary.Add(propertyDescriptor.Name, pivotField.DataRange.Address(True, True, xlReferenceStyle.xlA1, False, Nothing))
                        Call dictionary.Add(String.Format("{0}type", propertyDescriptor.Name), netSuiteReferenceType.ToString())
                    ElseIf Not String.IsNullOrWhiteSpace(columnMappingValue.ToString()) Then
                        Me.ValidatePivotTableColumn(tableSheetMapping, service, columnMappingValue.ToString())
                        Dim pivotField As IPivotField = pivotTable.PivotFields()(columnMappingValue.ToString())
                        Call dictionary.Add(propertyDescriptor.Name, pivotField.DataRange.Address(True, True, xlReferenceStyle.xlA1, False, Nothing))
                    End If
                End If
            End If
        Next
        Return dictionary
    End Function

    ''' <summary>
    ''' Same checks as ValidateTable, but against the sheet's pivot tables.
    ''' </summary>
    Private Sub ValidatePivotTable(tableSheetMapping As TableSheetMapping, service As ITableService)
        If String.IsNullOrWhiteSpace(tableSheetMapping.TableName) Then
            Throw New InvalidOperationException(String.Format("Table not set.{0}", GetErrorMessageSuffix(tableSheetMapping)))
        End If
        Dim table As String = (From pt In service.GetPivotTables() Where pt = tableSheetMapping.TableName).SingleOrDefault()
        If table Is Nothing Then
            Throw New InvalidOperationException(String.Format("Pivot Table '{0}' does not exist.{1}", tableSheetMapping.TableName, GetErrorMessageSuffix(tableSheetMapping)))
        End If
    End Sub

    ''' <summary>
    ''' Compares names with the VB = operator, unlike ValidateTableColumn, which uses String.Equals.
    ''' </summary>
    Private Sub ValidatePivotTableColumn(tableSheetMapping As TableSheetMapping, service As ITableService, columnName As String)
        Dim column As String = (From pf In service.GetPivotTableColumns(tableSheetMapping.TableName) Where pf = columnName).SingleOrDefault()
        If column Is Nothing Then
            Throw New InvalidOperationException(String.Format("Pivot Field '{0}' does not exist in pivot table '{1}'.{2}", columnName, tableSheetMapping.TableName, GetErrorMessageSuffix(tableSheetMapping)))
        End If
    End Sub

    ''' <summary>
    ''' The number of entities equals the length of the longest value list. For example, key A with
    ''' 3 values and key B with 1 value gives 3 entities. B's value goes to the first entity, and
    ''' the other two receive Nothing through ElementAtOrDefault.
    ''' </summary>
    Private Function CreateEntities(sheetMapping As SheetMapping, parentEntity As Entity, valueDictionary As IDictionary(Of String, IEnumerable(Of Object))) As IEnumerable(Of Entity)
        Dim list As New List(Of Entity)()
        ' With no mapped values the result is an empty list, which ConvertToEntitiesInternal
        ' treats as "no parent".
        If valueDictionary.Count > 0 Then
            ' An empty argument array makes Activator call the parameterless constructor. The
            ' single-element array requires a constructor that accepts the parent entity.
            Dim parameters As Object() = New Object(-1) {}
            If parentEntity IsNot Nothing Then
                parameters = New Object() {parentEntity}
            End If
            ' Type.GetType returns Nothing for a name it cannot resolve, and
            ' Activator.CreateInstance then throws.
            Dim entityType As Type = Type.GetType(sheetMapping.MappingType.Type)
            Dim maxEntityCount As Integer = valueDictionary.Values.Max(Function(v) v.Count())
            For i As Integer = 0 To maxEntityCount - 1
                Dim item As Entity = DirectCast(Activator.CreateInstance(entityType, parameters), Entity)
                ' All entities are created before any value is assigned, so the indexing list(k)
                ' below always has maxEntityCount items.
                item.ContextName = sheetMapping.SheetName
                Call list.Add(item)
            Next
            ' Keys come from a SortedDictionary, so values are assigned in key order rather than
            ' in mapping order.
            For j As Integer = 0 To valueDictionary.Count - 1
                Dim key As String = valueDictionary.Keys.ElementAtOrDefault(j)
                For k As Integer = 0 To maxEntityCount - 1
                    Dim resolvedValue As Object = valueDictionary(key).ElementAtOrDefault(k)
                    list(k)(key) = resolvedValue
                Next
            Next
            For Each entity As Entity In list
                ' The key list is copied first because each value is reassigned inside the loop.
                For Each propertyName As String In entity.Properties.Keys.ToList()
                    ' FindColumn returns Nothing for keys with no matching column, and those
                    ' values go through FixDataType.
                    Dim entityColumn As EntityColumn = sheetMapping.MappingType.FindColumn(propertyName)
                    If TypeOf entityColumn Is CustomEntityColumn Then
                        Dim customEntityColumn As CustomEntityColumn = DirectCast(entityColumn, CustomEntityColumn)
                        ' A custom column's value is replaced by a segment definition that holds
                        ' the value's text and the column's custom field type.
                        entity(propertyName) = New CustomSegmentDefinition() With {
                            .Name = propertyName,
                            .Value = CStr(entity(propertyName)),
                            .CustomFieldType = customEntityColumn.CustomFieldType
                        }
                    Else
                        Try
                            entity(propertyName) = Me.FixDataType(entity(propertyName), entity, propertyName)
                        Catch ex As FormatException
                            Throw New InvalidOperationException(String.Format("'{0}' is an invalid value.{1}", entity(propertyName), GetErrorMessageSuffix(sheetMapping)), ex)
                        End Try
                    End If
                Next
            Next
        End If
        Return list
    End Function

    ''' <summary>
    ''' ListRows counts data rows only, excluding the header row.
    ''' </summary>
    Private Function GetTableRowCount(tableSheetMapping As TableSheetMapping, worksheet As IWorksheet) As Integer
        Dim name As String = tableSheetMapping.TableName
        Return worksheet.ListObjects(name).ListRows.Count
    End Function

    ''' <summary>
    ''' The first pivot field's data range sets the row count for every field. PivotFields().First()
    ''' throws if the pivot table has no fields.
    ''' </summary>
    Private Function GetPivotTableRowCount(tableSheetMapping As TableSheetMapping, worksheet As IWorksheet) As Integer
        Dim name As String = tableSheetMapping.TableName
        Dim pivotField As IPivotField = worksheet.PivotTables()(name).PivotFields().First()
        Return pivotField.DataRange.RowCount
    End Function

    ''' <summary>
    ''' Single mappings keep a row count of 1, while table and pivot mappings use the table's row
    ''' count so that constant values are repeated for every row.
    ''' </summary>
    Private Function GetResolvedMappingValues(sheetMapping As SheetMapping) As IDictionary(Of String, IEnumerable(Of Object))
        Dim worksheet As IWorksheet = Me.GetWorksheet(sheetMapping.SheetName)
        Dim dictionary As New SortedDictionary(Of String, IEnumerable(Of Object))()
        Dim rowCount As Integer = 1
        Dim columnMappingValues As IDictionary(Of String, String)
        Select Case sheetMapping.MappingType.MappingKind
            Case MappingKind.[Single]
                columnMappingValues = Me.GetColumnMappingValues(sheetMapping)
            Case MappingKind.Table
                columnMappingValues = Me.GetTableColumnMappingValues(DirectCast(sheetMapping, TableSheetMapping), worksheet)
                rowCount = Me.GetTableRowCount(DirectCast(sheetMapping, TableSheetMapping), worksheet)
            Case MappingKind.PivotTable
                columnMappingValues = Me.GetPivotTableColumnMappingValues(DirectCast(sheetMapping, TableSheetMapping), worksheet)
                rowCount = Me.GetPivotTableRowCount(DirectCast(sheetMapping, TableSheetMapping), worksheet)
            Case Else
                Throw New InvalidOperationException("Incorrect Mapping Kind")
        End Select
        ' Each key yields a list with at least one entry. Empty text yields a single Nothing,
        ' which gives that property a Nothing value on the first entity.
        For Each columnMappingValue As KeyValuePair(Of String, String) In columnMappingValues
            Dim list As New List(Of Object)()
            If String.IsNullOrEmpty(columnMappingValue.Value) Then
                list.Add(Nothing)
            Else
                ' The mapping text is evaluated like a formula or reference on the mapping's own
                ' worksheet. A cell or range reference comes back as an IRange.
                Dim resolvedValue As Object = worksheet.Evaluate(columnMappingValue.Value)
                ' Matches structured references such as =Orders[Amount]. When such a reference on
                ' a table mapping evaluates to an error, the conversion stops instead of passing
                ' the error value through.
                Const reSheetRangePattern2 As String = "^=\w*\[.*\]$"
                If Regex.IsMatch(columnMappingValue.Value, reSheetRangePattern2) AndAlso UserValuesManager.IsError(resolvedValue, False) AndAlso TypeOf sheetMapping Is TableSheetMapping Then
                    Trace.WriteLine(String.Format("Transaction: {0} - Error resolving table mapping value '{1}'", sheetMapping.Id, columnMappingValue.Value))
                    Throw New InvalidOperationException(String.Format("'{0}' is invalid", columnMappingValue.Value))
                End If
                ' A range contributes one value per cell in enumeration order, so a 5-row column
                ' gives 5 values.
                If TypeOf resolvedValue Is IRange Then
                    Dim r As IRange = DirectCast(resolvedValue, IRange)
                    For Each c As IRange In r
                        ' Cells showing the text "(blank)" are treated as empty.
                        Dim cellValue As Object = If(c.Value(XlRangeValueDataType.xlRangeValueDefault) IsNot Nothing AndAlso c.Value(XlRangeValueDataType.xlRangeValueDefault).ToString() = "(blank)", Nothing, c.Value(XlRangeValueDataType.xlRangeValueDefault))
                        list.Add(cellValue)
                    Next
                Else
                    ' For non-range results, the evaluated value is discarded. The original
                    ' mapping text is normalized through the user value converter and then
                    ' resolved as an entity value.
                    Dim text As String = Me.ExcelUserValueConverter.FormatForSave(Me.ExcelUserValueConverter.FormatForInput(columnMappingValue.Value, DataType.InputValue))
                    resolvedValue = Me.ResolveStringValue(text)
                    ' A constant fills every row. For example, "USD" on a 5-row table becomes 5
                    ' copies, so each entity receives it.
                    Dim resolvedEntries As IEnumerable(Of Object) = Enumerable.Repeat(Of Object)(resolvedValue, rowCount)
                    list.AddRange(resolvedEntries)
                End If
            End If
            dictionary.Add(columnMappingValue.Key, list)
        Next
        Return dictionary
    End Function

    ''' <summary>
    ''' Compares names with the VB = operator and returns the last worksheet with a matching Name,
    ''' or Nothing when none matches.
    ''' </summary>
    Private Function GetWorksheet(sheetName As String) As IWorksheet
        Dim result As IWorksheet = Nothing
        For Each worksheet As IWorksheet In Me.Application.ActiveWorkbook.Worksheets
            If worksheet.Name = sheetName Then
                result = worksheet
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Matches a resolved cell value to the target property's type. Nothing is returned unchanged,
    ''' and the property is looked up ignoring case, so key "amount" binds to Amount.
    ''' </summary>
    Private Function FixDataType(resolvedValue As Object, entity As Entity, propertyName As String) As Object
        Dim objectValue As Object = resolvedValue
        If objectValue IsNot Nothing Then
            Dim flags As BindingFlags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase
            Dim targetProperty As PropertyInfo = entity.GetType().GetProperty(propertyName, flags)
            Dim propertyType As Type = targetProperty.PropertyType
            ' A value whose type already matches exactly is kept as it is.
            If resolvedValue.GetType() <> propertyType Then
                ' A multi-value result, such as an array, cannot go into a single property and is
                ' rejected by name.
                If TypeOf resolvedValue Is ICollection Then
                    Throw New InvalidOperationException(String.Format("{0} does not accept multiple values.", propertyName))
                End If
                Try
                    Dim converter As TypeConverter = TypeDescriptor.GetConverter(propertyType)
                    ' The property type's own TypeConverter is tried first. If it cannot take the
                    ' source type, Convert.ChangeType is used on the underlying type of a
                    ' Nullable. For example, Double 3.0 for an Integer? property becomes Integer
                    ' 3.
                    If converter.CanConvertFrom(resolvedValue.GetType()) Then
                        objectValue = converter.ConvertFrom(resolvedValue)
                    Else
                        propertyType = If(Nullable.GetUnderlyingType(propertyType), propertyType)
                        objectValue = Convert.ChangeType(resolvedValue, propertyType)
                    End If
                Catch ex As FormatException
                    Throw New FormatException(String.Format("'{0}' cannot be converted to '{1}'.", resolvedValue, propertyType.Name), ex)
                End Try
            End If
        End If
        Return objectValue
    End Function

    ''' <summary>
    ''' Falls back to the original text whenever UserValuesManager reports an error for it, so
    ''' unresolvable input is kept as a string.
    ''' </summary>
    Private Function ResolveStringValue(value As String) As Object
        Dim resolvedValue As Object = UserValuesManager.ResolveValue(value, DataType.EntityValue, False)
        If UserValuesManager.IsError(resolvedValue, False) Then
            resolvedValue = value
        End If
        Return resolvedValue
    End Function

    ''' <summary>
    ''' Adds a blank line and then a hint naming the mapping's worksheet, so every mapping error
    ''' points the user to the sheet to fix.
    ''' </summary>
    Private Shared Function GetErrorMessageSuffix(sheetMapping As SheetMapping) As String
        Return String.Format("{0}{1}Please check your mappings on worksheet '{2}'.", Environment.NewLine, Environment.NewLine, sheetMapping.SheetName)
    End Function

End Class
