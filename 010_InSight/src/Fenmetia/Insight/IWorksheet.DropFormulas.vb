Option Explicit On
Option Infer On
Option Strict On

Imports System.Runtime.CompilerServices
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

    Public Module IWorksheet_DropFormulas

        '''<summary>Replace any cells containing formulas with their values.<para/>
        ''' Used to drop JSON, JSON Arrays, SQL &amp; DB formulas from cells.
        '''</summary>
        ''' <param name="target">The <see cref="IWorksheet"/> to target the drop formulas on.</param>
        ''' <param name="formulaNames">The top level Function(s) to drop.  This method uses Regex to look for optional parameters and any nested functions.</param>
        ''' <param name="dropMode">Drop mode determines which functions cells are dropped.<para/>
        ''' <list type="bullet">
        ''' <item>
        ''' MakeValues - will cause any cell containing the given formula to be dropped
        ''' </item><item>
        ''' LeaveLinks - will cause any cell containing the given formula that does not reference
        ''' a different workbook to have the formula dropped
        ''' </item><item>
        ''' DropLinks - will cause any cell containing the given formula AND formulas that
        ''' reference other workbooks to be dropped
        ''' </item><item>
        ''' DropLockedFormulas - will cause any cell that contains a formula starting with
        ''' "=LockFormula" to be dropped, all other Insight formulas will be left
        ''' </item>
        ''' </list>
        ''' This enumeration is new to Insight 3.0.
        ''' </param>
        ''' <param name="externalLinks">A list of staring ranges of the workbooks that should be considered external links.  In stored procedure calls, this list should be the result of "sp_externalLinks".</param>
        ''' <returns>The number of cells that had their formulas dropped</returns>
        <Extension>
        Public Function DropFormulas(target As IWorksheet, formulaNames As IEnumerable(Of String), dropMode As DropMode, externalLinks As IEnumerable(Of String)) As Integer
            ' Only the used range is worked on, so cells outside it are never counted. DropLinks
            ' with Nothing externalLinks throws ArgumentNullException. Only DropLinks and
            ' LeaveLinks get special handling, and every other mode drops exactly the cells
            ' matched by formulaNames.
            Return target.UsedRange.DropFormulas(formulaNames, dropMode, externalLinks)
        End Function

    End Module
End Namespace
