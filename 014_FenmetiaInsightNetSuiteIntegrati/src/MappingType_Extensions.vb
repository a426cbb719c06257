' Adds a case-insensitive lookup of a mapping type's column by name; it returns Nothing when no
' column matches.
Imports System.Runtime.CompilerServices

Public Module MappingType_Extensions

    <Extension()>
    Public Function FindColumn(target As MappingType, name As String) As EntityColumn
        Return target.Columns.Find(Function(c) c.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
    End Function

End Module
