' Pairs a creation timestamp with a Lazy wrapper around a factory. The value is built on the first
' read of Value, and HasValue reports whether that has happened.
Imports System

Public Class LazyCacheItem(Of T)
    Private ReadOnly _value As Lazy(Of T)

    Public Sub New(timestamp As DateTime, valueFactory As Func(Of T))
        _Timestamp = timestamp
        _value = New Lazy(Of T)(valueFactory)
    End Sub

    Private _Timestamp As DateTime
    Public ReadOnly Property Timestamp As DateTime
        Get
            Return _Timestamp
        End Get
    End Property

    Public ReadOnly Property HasValue As Boolean
        Get
            Return _value.IsValueCreated
        End Get
    End Property

    Public ReadOnly Property Value As T
        Get
            Return _value.Value
        End Get
    End Property
End Class
