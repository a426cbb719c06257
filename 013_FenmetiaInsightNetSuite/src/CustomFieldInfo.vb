''' <summary>
''' Wraps NetSuite web-service custom field definitions and custom segment values in objects the
''' rest of the code works with. CustomFieldInfo copies shared metadata from one of three
''' field-definition kinds. After SetValues is called, it also indexes the field's custom records by
''' a display-style full name. CustomSegmentFieldRef holds a field id and a value and turns them
''' into the service's field-reference or search objects. CustomSegmentInfo indexes a segment's
''' custom records by a parent-qualified name, ignoring case.
''' </summary>
Public Class CustomFieldInfo

    Public Property InternalId As String
    Public Property ScriptId As String

    ''' <summary>
    ''' Body fields set AppliesTo and CustomFieldType only when bodyJournal is True; otherwise both
    ''' keep their enum defaults. IsCustomSegment is True whenever the source carries any
    ''' customSegment reference.
    ''' </summary>
    Public Sub New(transactionBodyField As WebServices.TransactionBodyCustomField)
        With transactionBodyField
            InternalId = transactionBodyField.internalId
            IsCustomSegment = transactionBodyField.customSegment IsNot Nothing
            SelectRecordType = transactionBodyField.selectRecordType
            ScriptId = transactionBodyField.scriptId
            Me.Name = transactionBodyField.label
            Me.FieldType = transactionBodyField.fieldType
            Me.Description = transactionBodyField.description
            If transactionBodyField.bodyJournal Then
                Me.AppliesTo = SupportedRecordType.Journal
                Me.CustomFieldType = CustomFieldType.JournalHeader
            End If
        End With

    End Sub

    ''' <summary>
    ''' The mapping matches the body-field constructor, but the journal check reads colJournal and
    ''' marks the field as a journal line.
    ''' </summary>
    Public Sub New(transactionColumnField As WebServices.TransactionColumnCustomField)
        With transactionColumnField
            InternalId = transactionColumnField.internalId
            IsCustomSegment = transactionColumnField.customSegment IsNot Nothing
            SelectRecordType = transactionColumnField.selectRecordType
            ScriptId = transactionColumnField.scriptId
            Me.Name = transactionColumnField.label
            Me.FieldType = transactionColumnField.fieldType
            Me.Description = transactionColumnField.description
            If transactionColumnField.colJournal Then
                Me.AppliesTo = SupportedRecordType.Journal
                Me.CustomFieldType = CustomFieldType.JournalLine
            End If
        End With

    End Sub

    Public Sub New(otherCustomField As WebServices.OtherCustomField)
        With otherCustomField
            InternalId = otherCustomField.internalId
            IsCustomSegment = otherCustomField.customSegment IsNot Nothing
            SelectRecordType = otherCustomField.selectRecordType
            ScriptId = otherCustomField.scriptId
            Me.Name = otherCustomField.label
            Me.FieldType = otherCustomField.fieldType
            Me.Description = otherCustomField.description
            ' recType and its name must be present, or a NullReferenceException is raised. The
            ' match ignores case, so "budget" also qualifies.
            If otherCustomField.recType.name.Equals("Budget", StringComparison.OrdinalIgnoreCase) Then
                Me.AppliesTo = SupportedRecordType.Budget
                Me.CustomFieldType = CustomFieldType.Budget
            End If
        End With

    End Sub

    ''' <summary>
    ''' Replaces any earlier Values as a whole; until this is called, Values is Nothing.
    ''' </summary>
    Public Sub SetValues(customRecords As IEnumerable(Of WebServices.CustomRecord))
        Me.Values = CreateValueDictionary(customRecords)
    End Sub

    ''' <summary>
    ''' Records with a blank full name are skipped. On a duplicate key the first record wins,
    ''' because later ones fail the ContainsKey check. The default comparer keeps keys that differ
    ''' only in case apart, unlike CustomSegmentInfo.
    ''' </summary>
    Private Function CreateValueDictionary(customRecords As IEnumerable(Of WebServices.CustomRecord)) As IDictionary(Of String, WebServices.CustomRecord)
        Dim valuesDictionary = New Dictionary(Of String, WebServices.CustomRecord)
        For Each customRecord As WebServices.CustomRecord In customRecords
            Dim key = GetFullName(customRecord)
            If String.IsNullOrWhiteSpace(key) Then
                Continue For
            Else
                If Not valuesDictionary.ContainsKey(key) Then
                    valuesDictionary.Add(key, customRecord)
                End If
            End If
        Next

        Return valuesDictionary
    End Function

    ''' <summary>
    ''' Builds "parent : id name", where every part except the name is optional; for parent East,
    ''' customRecordId 100 and name Sales the key is "East : 100 Sales". A blank name yields the
    ''' empty string, which the caller skips.
    ''' </summary>
    Private Function GetFullName(cr As WebServices.CustomRecord) As String

        Dim fullName As String = ""
        If String.IsNullOrWhiteSpace(cr.name) Then
            Return fullName
        End If
        If cr.parent IsNot Nothing Then
            fullName = cr.parent.name + " : "
        End If

        If cr.customRecordId IsNot Nothing Then
            fullName += String.Format("{0} ", cr.customRecordId)
        End If

        fullName += cr.name

        Return fullName

    End Function

    Public Property Name As String

    Public Property CustomFieldType As CustomFieldType

    Public Property FieldType As WebServices.CustomizationFieldType

    Public Property AppliesTo As SupportedRecordType

    Public Property CustomRecordType As WebServices.CustomRecordType

    Private _values As IDictionary(Of String, WebServices.CustomRecord)
    ''' <summary>
    ''' The setter is protected, so outside code replaces values only through SetValues.
    ''' </summary>
    Public Property Values As IDictionary(Of String, WebServices.CustomRecord)
        Get
            Return _values
        End Get
        Protected Set(value As IDictionary(Of String, WebServices.CustomRecord))
            _values = value
        End Set
    End Property

    Public Property IsCustomSegment As Boolean

    Public Property SelectRecordType As WebServices.RecordRef

    Public Property Description As String

End Class

Public NotInheritable Class CustomSegmentFieldRef

    Public ReadOnly Property CustomFieldInternalId As String

    Public ReadOnly Property CustomRecordValue As String

    Public ReadOnly Property CustomizationFieldType As WebServices.CustomizationFieldType

    ''' <summary>
    ''' Only free-form text and list/record types are accepted; any other type throws
    ''' ArgumentException before any state is set.
    ''' </summary>
    Sub New(fieldInternalId As String, value As String, customizationFieldType As WebServices.CustomizationFieldType)
        Dim validFieldTypes = {WebServices.CustomizationFieldType._freeFormText, WebServices.CustomizationFieldType._listRecord}
        If Not validFieldTypes.ToList().Contains(customizationFieldType) Then
            Throw New ArgumentException("Invalid CustomizationFieldType")
        End If

        _CustomFieldInternalId = fieldInternalId
        _CustomRecordValue = value
        _CustomizationFieldType = customizationFieldType
    End Sub

    ''' <summary>
    ''' Free-form text becomes a string reference carrying the raw value. The only other allowed
    ''' type, list/record, becomes a select reference whose value is read as a record internal id.
    ''' </summary>
    Public Function ToCustomFieldRef() As WebServices.CustomFieldRef
        If CustomizationFieldType = WebServices.CustomizationFieldType._freeFormText Then
            Return ToStringCustomFieldRef()
        Else
            Return ToSelectCustomFieldRef()
        End If
    End Function

    Public Function ToStringCustomFieldRef() As WebServices.StringCustomFieldRef
        Return New WebServices.StringCustomFieldRef() With {.internalId = CustomFieldInternalId, .value = CustomRecordValue}
    End Function

    Public Function ToSelectCustomFieldRef() As WebServices.SelectCustomFieldRef
        ' ReSharper disable once UseObjectOrCollectionInitializer
        Return New WebServices.SelectCustomFieldRef() With {.internalId = CustomFieldInternalId, .value = GetListOrRecordRef()}
    End Function

    ''' <summary>
    ''' Builds a filter matching records whose field is any of one value, the stored internal id.
    ''' operatorSpecified must be True so that the operator is serialized.
    ''' </summary>
    Public Function ToSearchCustomFieldRef() As WebServices.SearchMultiSelectCustomField
        Return New WebServices.SearchMultiSelectCustomField() With {
           .internalId = CustomFieldInternalId,
           .[operator] = WebServices.SearchMultiSelectFieldOperator.anyOf,
           .operatorSpecified = True,
           .searchValue = {GetListOrRecordRef()}
            }
    End Function

    ''' <summary>
    ''' CustomRecordValue is used as the referenced record's internal id, not as display text.
    ''' </summary>
    Private Function GetListOrRecordRef() As WebServices.ListOrRecordRef
        ' ReSharper disable once UseObjectOrCollectionInitializer
        Return New WebServices.ListOrRecordRef() With {.internalId = CustomRecordValue}
    End Function

End Class

''' <summary>
''' Holds a custom segment's record type and its values, indexed by full name for lookups by
''' callers.
''' </summary>
Public NotInheritable Class CustomSegmentInfo
    Private _name As String

    Private _customRecords As IEnumerable(Of WebServices.CustomRecord)
    Private _customRecordDictionary As Dictionary(Of String, WebServices.CustomRecord)

    ''' <summary>
    ''' The value index is built here, so values must not be Nothing and must yield unique names.
    ''' </summary>
    Public Sub New(ByVal customFieldId As String, ByVal customRecordType As WebServices.CustomRecordType, ByVal values As IEnumerable(Of WebServices.CustomRecord), ByVal type As CustomFieldType)
        _FieldId = customFieldId
        _CustomRecordType = customRecordType
        _CustomRecordValues = CreateValueDictionary(values)
        _Type = type
    End Sub

    ''' <summary>
    ''' Validates both arguments but stores only the raw record sequence; FieldId, Type and
    ''' CustomRecordValues stay unset.
    ''' </summary>
    <Obsolete>
    Public Sub New(ByVal customRecordType As WebServices.CustomRecordType, ByVal otherCustomField As WebServices.OtherCustomField, ByVal customRecordValues As IEnumerable(Of WebServices.CustomRecord))
        If customRecordType Is Nothing Then
            Throw New ArgumentNullException("customRecordType")
        End If
        If otherCustomField Is Nothing Then
            Throw New ArgumentNullException("otherCustomField")
        End If

        _CustomRecordType = customRecordType
        _OtherCustomField = otherCustomField
        _customRecords = customRecordValues
    End Sub

    Private _Type As CustomFieldType
    Public ReadOnly Property Type As CustomFieldType
        Get
            Return _Type
        End Get
    End Property


    Private _FieldId As String
    Public ReadOnly Property FieldId As String
        Get
            Return _FieldId
        End Get
    End Property

    Private _CustomRecordType As WebServices.CustomRecordType

    Public ReadOnly Property CustomRecordType As WebServices.CustomRecordType
        Get
            Return _CustomRecordType
        End Get
    End Property

    Private _OtherCustomField As WebServices.OtherCustomField
    <Obsolete>
    Public ReadOnly Property OtherCustomField As WebServices.OtherCustomField
        Get
            Return _OtherCustomField
        End Get
    End Property

    Private _CustomRecordValues As IDictionary(Of String, WebServices.CustomRecord)
    Public ReadOnly Property CustomRecordValues As IDictionary(Of String, WebServices.CustomRecord)
        Get
            Return _CustomRecordValues
        End Get
    End Property

    ''' <summary>
    ''' Falls back to the record type's recordName whenever the cached name is blank, and keeps that
    ''' value once it is non-blank. CustomRecordType must be set, or the getter throws.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            If String.IsNullOrWhiteSpace(_name) Then
                _name = CustomRecordType.recordName
            End If
            Return _name
        End Get
    End Property

    ''' <summary>
    ''' Keys ignore case. Two records with the same full name under that comparison make
    ''' ToDictionary throw ArgumentException, so the input must be unique per parent and name.
    ''' </summary>
    Private Function CreateValueDictionary(customRecords As IEnumerable(Of WebServices.CustomRecord)) As IDictionary(Of String, WebServices.CustomRecord)

        Return customRecords.ToDictionary(
                        Function(cr) GetFullName(cr),
                        Function(cr) cr,
                        StringComparer.OrdinalIgnoreCase)

    End Function

    ''' <summary>
    ''' Unlike the CustomFieldInfo version, this adds no record id and does not filter blank names.
    ''' A record named Sales under East maps to "East : Sales".
    ''' </summary>
    Private Function GetFullName(cr As WebServices.CustomRecord) As String

        Dim fullName As String = ""
        If cr.parent IsNot Nothing Then
            fullName = cr.parent.name + " : "
        End If

        fullName += cr.name

        Return fullName

    End Function

End Class
