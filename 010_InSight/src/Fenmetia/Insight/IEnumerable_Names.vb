Imports System.Collections.Generic
Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
    Public Module IEnumerable_Names

        ''' <summary>
        ''' The iterator body runs on the first MoveNext, so names are read only when enumerated.
        ''' Each enumeration creates a new NameEnumerator.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()>
        Public Iterator Function GetEnumerable(names As INames, startName As String, endName As String) As IEnumerable(Of IName)

            'This function resolves the names bounded by the start name and the end name. 
            'This allows cross sheet use of a static range to be bound to a container object as 
            'subsequent object operate on the '_internal' range name. 

            Dim enumerator As New NameEnumerator(names, startName, endName)
            While enumerator.MoveNext()
                Yield enumerator.Current
            End While

        End Function

    End Module

End Namespace
