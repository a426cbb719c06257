Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
    Public Module IRange_ContainsFormula
        ''' <summary>
        ''' Determines whether an <see cref="IRange"/> contains a formula.
        ''' </summary>
        ''' <param name="range">The <see cref="IRange"/> to interrogate.</param>
        ''' <param name="formula">The formula to look for.</param>
        ''' <returns><c>True</c> if it contains, <c>False</c> if not.</returns>
        ''' <remarks>
        ''' <paramref name="formula"/> is assumed to be a valid formula.
        ''' </remarks>
        <Extension()>
        Public Function ContainsFormula(range As IRange, formula As String) As Boolean
            ' Object.Equals needs an exact, case-sensitive match with a whole cell formula; a
            ' formula nested inside a longer one is not found.
            Return range.ToArrayFormulas(True).Cast(Of Object).Where(Function(item) Object.Equals(item, formula)).Any()
        End Function
    End Module
End Namespace
