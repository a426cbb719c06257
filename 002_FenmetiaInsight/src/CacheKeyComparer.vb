' Decides equality and hashing of single cache keys. String values are compared through the
' comparer that StringHelper.GetOrdinalComparer returns for the case flag, while other values use
' their own Equals and GetHashCode.
Imports System.Collections.Generic
Imports Fenmetia.Insight.Configuration

Public Class CacheKeyComparer
    Implements IEqualityComparer(Of ICacheKey(Of Object))

    Private _stringComparer As IEqualityComparer(Of String)

    Public Sub New(caseSensitive As Boolean)
        _stringComparer = StringHelper.GetOrdinalComparer(caseSensitive)
    End Sub

    Public Overloads Function Equals(x As ICacheKey(Of Object), y As ICacheKey(Of Object)) As Boolean Implements IEqualityComparer(Of ICacheKey(Of Object)).Equals
        Dim areEqual = Object.Equals(x.Value, y.Value)

        ' Strings already equal by Object.Equals skip this step. Only unequal pairs where both
        ' values are strings get the second, possibly case-insensitive, comparison.
        If Not areEqual AndAlso TypeOf (x.Value) Is String AndAlso TypeOf (y.Value) Is String Then
            Dim xvalue = DirectCast(x.Value, String)
            Dim yvalue = DirectCast(y.Value, String)
            areEqual = _stringComparer.Equals(xvalue, yvalue)
        End If

        Return areEqual
    End Function

    Public Overloads Function GetHashCode(obj As ICacheKey(Of Object)) As Integer Implements IEqualityComparer(Of ICacheKey(Of Object)).GetHashCode
        Dim hashCode As Integer

        ' A Nothing value hashes to 0. String hashes come from the same comparer as Equals, so
        ' keys that are equal when case is ignored share a hash.
        If obj.Value IsNot Nothing Then

            If TypeOf (obj.Value) Is String Then
                Dim value = DirectCast(obj.Value, String)
                hashCode = _stringComparer.GetHashCode(value)
            Else
                hashCode = obj.Value.GetHashCode()
            End If

        End If

        Return hashCode
    End Function


End Class
