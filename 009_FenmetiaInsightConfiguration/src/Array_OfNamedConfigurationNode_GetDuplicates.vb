Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight.Configuration
Public Module Array_OfNamedConfigurationNode_GetDuplicates

    ''' <summary>
    ''' Checks the collection to see if any nodes share the same name.
    ''' </summary>
    <Extension>
    Public Function GetDuplicates(Of T As NamedConfigurationNode)(target As IEnumerable(Of T)) As IEnumerable(Of String)
        CustomContract.Requires(target IsNot Nothing, "target for Order should not be nothing")

        ' The lookup is built immediately, and filtering runs on enumeration. Names are compared
        ' case-sensitively, and each duplicate name is listed once.
        Dim duplicateNames =
            target.ToLookup(Function(node) node.Name, Function(node) node).
            Where(Function(item) item.HasAtLeast(2)).
            Select(Function(item) item.Key)

        Return duplicateNames
    End Function

End Module
End Namespace
