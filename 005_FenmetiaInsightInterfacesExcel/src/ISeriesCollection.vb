Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices

''' <summary>
''' Declares the interface for the <see cref="ISeries"/> collection class.
''' </summary>
Public Interface ISeriesCollection
    Inherits IExcelObject, IEnumerable(Of ISeries)

#Region "Methods"

    ''' <summary>
    ''' Begins a new chart series.
    ''' </summary>
    Function NewSeries() As ISeries

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets the count of the series in the collection.
    ''' </summary>
    ReadOnly Property Count As Integer

    ''' <summary>
    ''' Gets the series item by its index.
    ''' </summary>
    Default ReadOnly Property Item(index As Integer) As ISeries

    ''' <summary>
    ''' Gets the series item by its name.
    ''' </summary>
    Default ReadOnly Property Item(name As String) As ISeries


#End Region

End Interface
