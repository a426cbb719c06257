' Defines a generic cache contract keyed by TKey whose values, errors and key lookups carry an
' effective-from date, and whose entries can also be fed from a reactive source, alongside the
' diagnostics members it inherits.
Imports System.Runtime.Caching
Imports System.Reactive.Disposables
Imports System.Reactive.Linq

Public Interface IReactiveCache(Of TKey, TValue)
    Inherits Configuration.IDiagnostics

    Sub ExpireAllValues()

    Function ContainsError() As Boolean
    Function ContainsKey(ByVal key As TKey, ByVal effectiveFrom As Date) As Boolean
    Function ContainsValue(ByVal value As TValue) As Boolean

    Sub SetError(ByVal key As TKey, ByVal [error] As Exception, ByVal effectiveFrom As Date)
    ''' <summary>
    ''' The calculation function takes a TSource and a TValue and returns the TValue, letting a key
    ''' be derived from the source.
    ''' </summary>
    Sub SetSource(Of TSource)(ByVal key As TKey, ByVal source As IReactiveValue(Of TSource), ByVal calculationAction As Func(Of TSource, TValue, TValue))
    Sub SetValue(ByVal key As TKey, ByVal value As TValue, ByVal effectiveFrom As Date)
    Function TrySetInitialValue(ByVal key As TKey, ByVal value As TValue, ByVal effectiveFrom As Date) As Boolean

End Interface
