' Compares filter items by the base query-item rules, and also by filter operation when asked.
Namespace Fenmetia.Insight.Configuration
Public Class FilterItemComparer
    Inherits QueryItemComparer
    Implements IEqualityComparer(Of FilterItem)

    Private ReadOnly _checkOperation As Boolean
    Public Sub New(checkAliases As Boolean, caseSensetive As Boolean, checkOperation As Boolean)
        MyBase.New(checkAliases, caseSensetive, True)
        _checkOperation = checkOperation
    End Sub

    Public Overloads Function Equals(x As FilterItem, y As FilterItem) As Boolean Implements IEqualityComparer(Of FilterItem).Equals
        ' The operation is only compared when checkOperation was set.
        Return MyBase.Equals(x, y) AndAlso (Not _checkOperation OrElse x.FilterOperation.Equals(y.FilterOperation))
    End Function

    Public Overloads Function GetHashCode(obj As FilterItem) As Integer Implements IEqualityComparer(Of FilterItem).GetHashCode
        ' The hash leaves out the operation; this still holds, because items equal here are also
        ' equal under the base rules.
        Return MyBase.GetHashCode(obj)
    End Function

End Class
End Namespace
