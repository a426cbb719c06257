' Validates a map from field keys to column names against the columns of the table or pivot table
' named in a TableSheetMapping taken from the context's Items. The service lists those columns
' according to the mapping's kind. Each key whose non-empty column name is not among them is
' reported as a member name of the failure.
Imports System.Collections.Generic
Imports System.ComponentModel.DataAnnotations

<AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field Or AttributeTargets.Parameter, AllowMultiple:=False)>
Public Class WorksheetTableColumnAttribute
    Inherits ValidationAttribute

    Public Overrides ReadOnly Property RequiresValidationContext As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function IsValid(value As Object, validationContext As ValidationContext) As ValidationResult
        Dim mapping As TableSheetMapping = Nothing
        ' Callers must store the mapping under this exact key before validating; otherwise
        ' validation throws instead of failing.
        If Not validationContext.Items.TryGetValue("TableSheetMapping", mapping) Then Throw New InvalidOperationException("TableSheetMapping Missing")

        Dim service As ITableService = validationContext.GetService(GetType(ITableService))
        ' With no service or no table name, the value passes unchecked.
        If service IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(mapping.TableName) Then
            Dim columns As IEnumerable(Of String)
            Select Case mapping.MappingType.MappingKind
                Case MappingKind.Table
                    columns = service.GetTableColumns(mapping.TableName)
                Case MappingKind.PivotTable
                    columns = service.GetPivotTableColumns(mapping.TableName)
                Case Else
                    Throw New NotSupportedException("MappingKind Not Supported")
            End Select

            ' Only dictionaries are checked, and any other value passes.
            If TypeOf value Is IDictionary Then
                Dim missingColumns As New List(Of String)
                Dim columnMap As IDictionary(Of String, String) = CType(value, IDictionary(Of String, String))
                For Each key As String In columnMap.Keys
                    Dim columnName As String = columnMap(key)
                    ' Empty names count as unmapped and are skipped, so a partial map can still
                    ' pass.
                    If Not String.IsNullOrEmpty(columnName) Then
                        If Not columns.Contains(columnName) Then
                            missingColumns.Add(key)
                        End If
                    End If
                Next

                If missingColumns.Count > 0 Then
                    ' Keys are reported, not column names: for {"Amount": "Amt"} against columns
                    ' Total and Date, the result lists Amount.
                    Return New ValidationResult("Invalid Columns", missingColumns)
                End If
            End If
        End If

        Return ValidationResult.Success
    End Function
End Class
