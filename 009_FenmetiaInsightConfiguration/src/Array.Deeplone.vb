' Extension that returns a new array holding each element's Clone result cast back to T; an empty
' sequence gives an empty array.
Imports System.Runtime.CompilerServices

Namespace Fenmetia.Insight.Configuration
Public Module Array_DeepClone
    <Extension()>
    Public Function DeepClone(Of T As ICloneable)(ByVal target As IEnumerable(Of T)) As T()
        Return (From item In target Select CType(item.Clone, T)).ToArray
    End Function
End Module
End Namespace
