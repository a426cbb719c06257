Imports Fenmetia.Insight
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
''' <summary>
''' Represents a trigger collection for a given destination range.
''' </summary>
''' <remarks></remarks>
Public Structure TriggerCollection

    ''' <summary>
    ''' Copying this structure copies references only, so copies share the same range and trigger
    ''' collection. Both fields default to Nothing.
    ''' </summary>
    Private _DestinationRange As IRange
    Private _TriggerRanges As ICollection(Of RangeWrapper)

    ''' <summary>
    ''' Gets or sets the destination range that triggers are inserted().
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property DestinationRange() As IRange
        Get
            Return _DestinationRange
        End Get
        Set(ByVal value As IRange)
            _DestinationRange = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the trigger ranges for the destination range.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property TriggerRanges() As ICollection(Of RangeWrapper)
        Get
            Return _TriggerRanges
        End Get
        Set(ByVal value As ICollection(Of RangeWrapper))
            ' Friend, so only this assembly can replace the collection.
            _TriggerRanges = value
        End Set
    End Property
End Structure
End Namespace
