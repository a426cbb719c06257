' Builds a collection of CacheKey wrappers, one per supplied value in the given order; the
' parameterless form starts empty.
Option Strict On

Imports System.Collections.ObjectModel

Public Class CacheKeyCollection
    Inherits Collection(Of ICacheKey(Of Object))

    Public Sub New()
        MyClass.New(New Object() {})
    End Sub

    Public Sub New(keys As IEnumerable(Of Object))
        For Each item As Object In keys
            Dim value = item
            MyBase.Add(New CacheKey(Of Object)(value))
        Next
    End Sub
End Class
