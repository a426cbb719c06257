' Removes, locks and restores formulas that use the function names from FunctionManager, at
' workbook, sheet-collection, sheet and range level, and handles list formulas and their object
' names when asked. The Drop, Lock and Unlock overloads narrow down to per-sheet or per-range
' calls, check for Nothing and for sheet protection first, and return how many formulas or cells
' were affected. Unlock queues any auto-filter information it gets back in a shared list.
' ReapplyFilters later restores those filters once their ranges no longer show #N/A. The ThrowIf
' methods stop an action with an InsightException that names the first offending cell.
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

    Public Class DropFormulasHelper

        ''' <summary>
        ''' Only the first cell found with the error is named, with the error text from
        ''' UserValuesManager. #N/A adds a hint about recalculation, and any other error adds a
        ''' request to correct the formulas.
        ''' </summary>
        Friend Shared Sub ThrowIfErrorValues(ByVal target As IRange, ByVal action As String, ByVal blockedError As XlError)

            'Check for errors
            Dim blockingError As IRange = IRange_ContainsValue.GetFirstCellContainingValue(target, blockedError, False, True)
            If blockingError IsNot Nothing Then
                Dim msg As String = String.Format("{0} formulas failed due to {1} values detected in cell '{2}!{3}'. ", action, UserValuesManager.ResolveError(CObj(blockedError)), blockingError.Worksheet.Name, blockingError.Address(True, True, XlReferenceStyle.xlA1, False, Nothing))
                If blockedError = XlError.xlErrNA Then
                    msg &= "If your worksheet is currently recalculating, please wait for calculation to complete and try again."
                Else
                    msg &= "Please correct the errors in these formulas and try again."
                End If
                msg &= vbCrLf & vbCrLf & "Please note that there may be other cells with the same problem. "
                Throw New InsightException(msg)
            End If
        End Sub

        ''' <summary>
        ''' Checks every cell's formula, not only the first in each column, and throws at the first
        ''' formula that both uses a droppable function and contains #REF!. Broken formulas that use
        ''' none of those functions are ignored.
        ''' </summary>
        Friend Shared Sub ThrowIfRefErrorsInFormulas(ByVal target As IRange, ByVal action As String)

            Dim arrFormulas As Object(,) = target.ToArrayFormulas()
            'Get the column formulas to drop
            Dim formulasToDrop As IEnumerable(Of String) = GetDroppableFormulas(False)

            'Check the first formula in each column to see if we have anything dropabaval
            For row As Integer = arrFormulas.GetLowerBound(0) To arrFormulas.GetUpperBound(0)
                For column As Integer = arrFormulas.GetLowerBound(1) To arrFormulas.GetUpperBound(1)
                    Dim formula As String = Convert.ToString(arrFormulas(row, column))
                    If formula.Contains(formulasToDrop) AndAlso formula.Contains("#REF!") Then
                        ' Adds one to move from the array position, treated here as zero-based, to
                        ' the range's one-based indexer: array (0, 2) is the target's first row,
                        ' third column.
                        Dim blockingError As IRange = target(row + 1, column + 1)
                        Dim msg As String = String.Format("{0} formulas failed due to #REF! detected in formula in cell '{1}!{2}'. Please correct this error and try again. ", action, blockingError.Worksheet.Name, blockingError.Address(True, True, XlReferenceStyle.xlA1, False, Nothing))
                        msg &= vbCrLf & vbCrLf & "Please note that there may be other cells with the same problem. "
                        Throw New InsightException(msg)
                    End If
                Next
            Next


        End Sub

        Public Shared Function Drop(ByVal workbook As IWorkbook) As Integer
            Return DropFormulasHelper.Drop(workbook, False)
        End Function

        ''' <summary>
        ''' Sums the per-sheet counts; an empty collection gives 0.
        ''' </summary>
        Public Shared Function Drop(ByVal sheets As IWorksheets) As Integer
            Dim i As Integer = 0
            For Each sheet As IWorksheet In sheets
                i += DropFormulasHelper.Drop(sheet, False)
            Next
            Return i
        End Function

        Public Shared Function Drop(ByVal sheet As IWorksheet) As Integer
            Return DropFormulasHelper.Drop(sheet, False)
        End Function

        Public Shared Function Drop(ByVal workbook As IWorkbook, ByVal includeLists As Boolean) As Integer
            Dim i As Integer = 0
            For Each sheet As IWorksheet In workbook.Worksheets
                i += DropFormulasHelper.Drop(sheet, includeLists)
            Next
            Return i
        End Function

        Public Shared Function Drop(ByVal sheets As IWorksheets, ByVal includeList As Boolean) As Integer
            Dim i As Integer = 0
            For Each sheet As IWorksheet In sheets
                i += DropFormulasHelper.Drop(sheet, includeList)
                If includeList Then DropFormulasHelper.DropLists(sheet)
            Next
            Return i
        End Function

        ''' <summary>
        ''' Throws on protection before changing anything, so a protected sheet is left as it was.
        ''' Every droppable formula in the used range is dropped with DropMode.All. When lists are
        ''' included, the sheet's object names are deleted afterwards.
        ''' </summary>
        Public Shared Function Drop(ByVal sheet As IWorksheet, ByVal includeLists As Boolean) As Integer

            If sheet Is Nothing Then Throw New ArgumentNullException(NameOf(sheet), "Parameter 'sheet' cannot be null.")

            'Ensure the sheet is unprotected
            If sheet.ProtectContents Then Throw New InvalidOperationException(String.Format("'{0}' is currently protected, {1} is unable to drop formulas.", sheet.Name, AppSettingshelpers.ProductName))

            'Get list of formulas to be locked/dropped
            Dim formulasToDrop As IEnumerable(Of String) = GetDroppableFormulas(includeLists)

            Dim formulasDropped As Integer = sheet.UsedRange.DropFormulas(formulasToDrop, DropMode.All)

            If includeLists Then DropFormulasHelper.DropLists(sheet)

            Return formulasDropped

        End Function


        ''' <summary>
        ''' Works only on the part of range inside the used range. When the two do not overlap,
        ''' Intersect gives Nothing, the TypeOf test fails and 0 is returned with nothing dropped.
        ''' </summary>
        Public Shared Function Drop(ByVal range As IRange, ByVal includeLists As Boolean, ByVal dropMode As DropMode, Optional ByVal externalLinks As IEnumerable(Of String) = Nothing) As Integer

            If range Is Nothing Then Throw New ArgumentNullException(NameOf(range), "Parameter 'range' cannot be null.")

            'Limit the working range to the used range
            Dim workingRange As IRange = range.Application.Intersect(range, range.Worksheet.UsedRange)
            Dim dropped As Integer = 0

            If TypeOf workingRange Is IRange Then

                'Get list of formulas to be locked/dropped
                Dim formulasToDrop As IEnumerable(Of String) = GetDroppableFormulas(includeLists)

                ' DropMode.lock goes to LockFormulas, which does not receive externalLinks; every
                ' other mode goes to DropFormulas together with them.
                Select Case dropMode
                    Case DropMode.lock
                        dropped = workingRange.LockFormulas(formulasToDrop)
                    Case Else
                        dropped = workingRange.DropFormulas(formulasToDrop, dropMode, externalLinks)
                End Select

                ' Uses the intersected range, so only lists whose destination lies wholly inside
                ' it are dropped.
                If includeLists Then DropFormulasHelper.DropLists(workingRange)

            End If

            Return dropped

        End Function


        ''' <summary>
        ''' Lists are never locked here, because the parameterless GetDroppableFormulas leaves out
        ''' the list token.
        ''' </summary>
        Public Shared Function Lock(ByVal sheet As IWorksheet) As Integer

            If sheet Is Nothing Then Throw New ArgumentNullException(NameOf(sheet), "Parameter 'sheet' cannot be null.")

            'Ensure the sheet is unprotected
            If sheet.ProtectContents Then Throw New InvalidOperationException(String.Format("'{0}' is currently protected, {1} is unable to drop formulas.", sheet.Name, AppSettingshelpers.ProductName))

            'Get list of formulas to be locked/dropped
            Dim formulasToLock As IEnumerable(Of String) = GetDroppableFormulas()

            Return sheet.UsedRange.LockFormulas(formulasToLock)

        End Function

        Public Shared Function Lock(ByVal workbook As IWorkbook) As Integer
            Return Lock(workbook.Worksheets)
        End Function

        Public Shared Function Lock(ByVal sheets As IWorksheets) As Integer
            Dim formulasLocked As Integer = 0

            ' Protected sheets are skipped silently, so the protection check in Lock(sheet) never
            ' throws from here.
            For Each sheet As IWorksheet In sheets.Where(Function(s) Not s.ProtectContents)
                formulasLocked += Lock(sheet)
            Next
            Return formulasLocked
        End Function

        ''' <summary>
        ''' Shared by all calls and workbooks for the life of the process. Unlock appends entries,
        ''' and ReapplyFilters removes them only after reapplying them, so an entry stays queued
        ''' across calls until its filter can be restored.
        ''' </summary>
        Private Shared ReadOnly Property FiltersToReapply As List(Of AutoFilterInfo) = New List(Of AutoFilterInfo)

        Public Shared Function ReapplyFilters(ByVal application As IApplication) As Boolean

            ' Each stored range address is resolved through the application into a live range that
            ' serves as the key.
            Dim enabledFilters As Dictionary(Of IRange, AutoFilterInfo) =
                FiltersToReapply.ToDictionary(Function(afi) application.Range(afi.Range), Function(afi) afi)

            For Each filter As IRange In enabledFilters.Keys
                ' A filter whose range still contains #N/A stays queued. For example, with two
                ' queued filters, one clear and one still showing #N/A, only the first is
                ' reapplied and the method returns False.
                If Not filter.ContainsValue(XlError.xlErrNA, True, False) Then
                    filter.Worksheet.EnableAutoFilter(enabledFilters(filter))
                    ' Removing from the list inside this loop does not disturb it, since the loop
                    ' walks the dictionary's keys, not the list.
                    FiltersToReapply.Remove(enabledFilters(filter))
                End If
            Next

            Return Not FiltersToReapply.Any

        End Function

        Public Shared Function Unlock(ByVal range As IRange) As IList(Of IRange)

            'Get list of formulas to be unlocked/undropped
            Dim dropableFormulas As IEnumerable(Of String) = Nothing
            If range Is Nothing Then Throw New ArgumentNullException(NameOf(range), "Parameter 'range' cannot be null.")

            'Ensure the sheet is unprotected
            If range.Worksheet.ProtectContents Then Throw New InvalidOperationException(String.Format("'{0}' is currently protected, {1} is unable to Undrop Formulas.", range.Worksheet.Name, AppSettingshelpers.ProductName))
            dropableFormulas = GetDroppableFormulas()

            'Undrop formulas
            Dim afi As AutoFilterInfo = Nothing
            ' UnlockFormulas is what supplies the filter information. Only a non-Nothing result is
            ' queued for ReapplyFilters.
            Dim unlocked As IList(Of IRange) = range.UnlockFormulas(dropableFormulas, afi)
            If afi IsNot Nothing Then FiltersToReapply.Add(afi)

            Return unlocked

        End Function

        Public Shared Function Unlock(ByVal sheet As IWorksheet) As IList(Of IRange)

            'A trivial case
            Return Unlock(sheet.UsedRange())

        End Function

        Public Shared Function Unlock(ByVal sheets As IEnumerable(Of IWorksheet)) As Integer
            Dim formulasUnlocked As Integer = 0

            For Each sheet As IWorksheet In sheets.Where(Function(s) Not s.ProtectContents)
                ' Adds up the cells of the returned ranges, so the total counts cells unlocked.
                formulasUnlocked += Unlock(sheet).TotalCellCount
            Next

            Return formulasUnlocked
        End Function

        Public Shared Function Unlock(ByVal workbook As IWorkbook) As Integer
            ' The cast makes the call resolve to the sequence overload, which skips protected
            ' sheets.
            Return Unlock(CType(workbook.Worksheets(), IEnumerable(Of IWorksheet)))
        End Function

        ''' <summary>
        ''' A list is dropped only when its whole destination lies inside range. With destination
        ''' A1:A5 and range A1:A3, the intersection A1:A3 differs from A1:A5, so the list is kept.
        ''' Managers without a destination, or with no overlap, are skipped. Matching lists have
        ''' their LI formulas dropped and their object names deleted.
        ''' </summary>
        Public Shared Sub DropLists(ByVal range As IRange)

            If range Is Nothing Then Throw New ArgumentNullException(NameOf(range), "Parameter 'range' cannot be null.")

            Dim application As IApplication = range.Application
            Dim nms As IList(Of NameManager) = NameManager.GetNameManagers(range.Worksheet)
            For Each nm As NameManager In nms
                Dim destinationRange As IRange = nm.GetDestinationRange()
                If destinationRange Is Nothing Then Continue For
                Dim intersect As IRange = application.Intersect(range, destinationRange)
                If intersect Is Nothing Then Continue For
                If destinationRange.Address(True, True, XlReferenceStyle.xlA1, False, Nothing) = intersect.Address(True, True, XlReferenceStyle.xlA1, False, Nothing) Then
                    destinationRange.DropFormulas({"LI"}, DropMode.All)
                    nm.DeleteObjectNames()
                End If
            Next

        End Sub

        ''' <summary>
        ''' Deletes the object names of every name manager on the sheet, without dropping formulas
        ''' or checking destinations.
        ''' </summary>
        Public Shared Sub DropLists(ByVal sheet As IWorksheet)

            Dim nms As IList(Of NameManager) = NameManager.GetNameManagers(sheet)
            For Each nm As NameManager In nms
                nm.DeleteObjectNames()
            Next

        End Sub

        Public Shared Function GetDroppableFormulas() As IEnumerable(Of String)

            Return GetDroppableFormulas(False)

        End Function

        Public Shared Function GetDroppableFormulas(ByVal includeLists As Boolean) As IEnumerable(Of String)

            ' ToList makes a new list, so adding the list token does not change what
            ' FunctionManager returns.
            Dim list As List(Of String) = FunctionManager.GetFunctionNames().ToList()

            ' The token added is a double-quote character followed by LI, unlike the plain LI
            ' passed in DropLists(range).
            If includeLists Then list.Add("""LI")
            Return list

        End Function

    End Class

End Namespace
