' Supplies mapping types from a repository and extends them with custom segments as extra columns.
' GetAll takes the repository's types and, when a custom segment repository was given, adds
' transaction segments to top-level types and line-item segments to types with a parent name.
' GetByName rebuilds this full list on every call and then picks one type by name.
Imports System.Collections.Generic
Imports System.Linq

Public Class MappingTypeService
    Implements IMappingTypeService

    Const CustomCategory As String = "Mapping (Custom Fields)"

    ''' <summary>
    ''' The segment repository stays Nothing when the obsolete one-argument constructor is used, and
    ''' GetAll then returns the repository's types unchanged.
    ''' </summary>
    ReadOnly _repository As IMappingTypeRepository,
        _customSegmentRepository As CustomSegmentRepository

    <Obsolete>
    Sub New(repository As IMappingTypeRepository)

        _repository = repository

    End Sub
    Sub New(mappingTypeRepository As IMappingTypeRepository, customSegmentRepository As CustomSegmentRepository)

        _repository = mappingTypeRepository
        _customSegmentRepository = customSegmentRepository

    End Sub

    Public Function GetAll() As IEnumerable(Of MappingType) Implements IMappingTypeService.GetAll
        '  need to get a collection of columns with name, caption, data type, description, type, status and category 
        '  get columns (line items) 
        Dim mappingTypes = _repository.GetAll()
        If _customSegmentRepository Is Nothing Then Return mappingTypes
        Dim items = _customSegmentRepository.GetAll()
        ' Types are changed in place: the new columns are appended to the very objects the
        ' repository returned.
        For Each mappingType In mappingTypes

            ' An empty ParentName marks a top-level type, which receives only Transaction
            ' segments, while a type with a parent receives only LineItem segments. Each column
            ' takes the segment's script id as its name, is editable and visible, is typed as
            ' String, and is grouped under the custom category.
            If String.IsNullOrEmpty(mappingType.ParentName) Then
                ' Get only the Transactions record types
                For Each segment In items
                    If segment.CustomFieldType = CustomFieldType.Transaction Then
                        Dim nsCustomColumn As New CustomEntityColumn With {
                                .Name = segment.ScriptId,
                                .DisplayName = segment.Name,
                                .ReadOnly = False,
                                .Visible = True,
                                .Category = CustomCategory,
                                .DataType = GetType(String),
                                .Description = segment.Description,
                                .CustomFieldType = segment.CustomFieldType
                        }
                        mappingType.Columns.Add(nsCustomColumn)
                    End If
                Next
            Else
                ' Get only the line items from custom items
                For Each segment In items
                    If segment.CustomFieldType = CustomFieldType.LineItem Then
                        Dim nsCustomColumn As New CustomEntityColumn With {
                                .Name = segment.ScriptId,
                                .DisplayName = segment.Name,
                                .ReadOnly = False,
                                .Visible = True,
                                .Category = CustomCategory,
                                .DataType = GetType(String),
                                .Description = segment.Description,
                                .CustomFieldType = segment.CustomFieldType
                        }
                        mappingType.Columns.Add(nsCustomColumn)
                    End If
                Next
            End If

        Next

        Return mappingTypes
    End Function

    ''' <summary>
    ''' Calls GetAll each time, so the custom columns are added again on every lookup. Returns the
    ''' first type whose name matches, or Nothing.
    ''' </summary>
    Public Function GetByName(ByVal name As String) As MappingType Implements IMappingTypeService.GetByName
        Dim types = GetAll()
        Return types.FirstOrDefault(
            Function(et)
                Return et.Name = name
            End Function)
    End Function

End Class
