' Keeps a process-wide record, per workbook name, of which cell ranges feed each refreshable
' object's destination range, so that a changed cell can be mapped back to the objects it affects.
' The public AddOrUpdateTriggers overloads work from a whole workbook or worksheet down to a
' single NameManager. Each one resolves user values, or the zero-suppression trigger names, into
' ranges plus their precedents. All of them end in one private overload that stores a
' TriggerCollection in the shared two-level dictionary. GetObjectIdsReferencingRange, GetTriggers
' and PrecedentsContainNAs read that dictionary back, and GetStatistics reports its size through
' the diagnostics interface.
Imports System.Runtime.InteropServices
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight

    ''' <summary>
    ''' Class TriggerHelper.
    ''' Manages the AutoRefresh Names collections.
    ''' </summary>
    Public Class TriggerHelper
        Implements Configuration.IDiagnostics

        ''' <summary>
        ''' Returns the live shared dictionary itself, so anything a caller adds or removes through
        ''' it changes the stored triggers for every other member.
        ''' </summary>
        Public Shared ReadOnly Property TriggerDictionary As IDictionary(Of String, IDictionary(Of String, TriggerCollection))
            Get
                Return _triggerDictionary
            End Get
        End Property

        ''' <summary>
        ''' The outer key is the workbook's Name. The inner key is either a NameManager unique id or
        ''' "&lt;sheet name&gt;!REP7CR" for a worksheet's zero-suppression entry.
        ''' </summary>
        Private Shared _triggerDictionary As New Dictionary(Of String, IDictionary(Of String, TriggerCollection))

        ''' <summary>
        ''' Copies triggers from first workbook to second workbook name.
        ''' </summary>
        ''' <param name="fromWorkbookName">From workbook name.</param>
        ''' <param name="toWorkbookName">To workbook name.</param>
        Public Shared Sub CopyTriggers(ByVal fromWorkbookName As String, toWorkbookName As String)

            ' If the source workbook has no entry, the target is left untouched. Otherwise the
            ' target gets a new inner dictionary holding the same pairs, so later additions or
            ' replacements for one workbook do not appear in the other.
            If _triggerDictionary.ContainsKey(fromWorkbookName) Then
                _triggerDictionary(toWorkbookName) = New Dictionary(Of String, TriggerCollection)(_triggerDictionary.Item(fromWorkbookName))
            End If

        End Sub

        ''' <summary>
        ''' Adds or updates triggers for an Excel Workbook. This rebuilds the dependency tracking for AutoRefresh Names.
        ''' </summary>
        ''' <param name="workbook">The workbook to update triggers.</param>
        Public Shared Sub AddOrUpdateTriggers(workbook As IWorkbook)

            Dim sw = Stopwatch.StartNew
            Dim stateManager As New ExcelStateManager()

            ' The Saved flag is captured before any work so the Finally block can put it back, and
            ' rebuilding triggers does not leave the workbook marked as changed.
            Dim saved = workbook.Saved

            ' The state manager switches calculation to manual for the duration of the rebuild.
            ' RestoreState in the Finally block undoes this even if a name or worksheet throws.
            stateManager.SwitchSheetsOnRestore = True
            stateManager.ChangeCalculationMode = False
            stateManager.SetToManual()
            Dim count = 0

            'this name collection is live and causes pain
            Dim nameCollection As New LazyNamesCollection(workbook.Names)

            Try

                ' Workbook-level names are processed first, then every worksheet gets its
                ' zero-suppression entry refreshed.
                For Each manager In NameManager.GetAutoRefreshNameManagers(nameCollection)
                    AddOrUpdateTriggers(workbook, manager)
                    count = count + 1
                Next

                If count <= 0 Then
                    Dim sourceNameColCount = nameCollection.Count
                End If

                For Each ws In workbook.Worksheets
                    AddOrUpdateSuppressionTriggers(workbook, ws)
                Next
            Finally

                stateManager.RestoreState()
                workbook.Saved = saved
            End Try


            sw.Stop()
        End Sub

        ''' <summary>
        ''' Adds or updates the triggers.
        ''' </summary>
        ''' <param name="workbook">The workbook.</param>
        ''' <param name="worksheet">The worksheet</param>
        Public Shared Sub AddOrUpdateTriggers(workbook As IWorkbook, worksheet As IWorksheet)

            ' Only the worksheet's own names are scanned here, and calculation state and the Saved
            ' flag are not managed, unlike the workbook-wide overload.
            Dim nameCollection As New LazyNamesCollection(worksheet.Names)

            Dim count = 0
            For Each manager In NameManager.GetAutoRefreshNameManagers(nameCollection)
                AddOrUpdateTriggers(workbook, manager)
                count = count + 1
            Next

            If AddOrUpdateSuppressionTriggers(workbook, worksheet) Then
                count = count + 1
            End If

            If count <= 0 Then
                Dim sourceNameColcount = nameCollection.Count
            End If

        End Sub

        ''' <summary>
        ''' Returns True only when the worksheet has a zero-suppression range, and in that case
        ''' always stores an entry under "&lt;sheet name&gt;!REP7CR". When trigger-based suppression
        ''' is off, that entry has an empty trigger list and carries only the destination.
        ''' </summary>
        Public Shared Function AddOrUpdateSuppressionTriggers(workbook As IWorkbook, worksheet As IWorksheet) As Boolean
            Dim result As Boolean
            Dim zeroSuppressionRange = NameManager.GetZeroSuppresion(worksheet)
            If zeroSuppressionRange IsNot Nothing Then
                'We need to find the names with Rep7_CalcAfterRefresh = &SuppressZeroes and for each one grab the precedents for each range.

                Dim triggerRanges = New List(Of IRange)
                If NameManager.GetZeroSuppressionOnTriggers(worksheet) Then

                    ' Each trigger name contributes its own range followed by every precedent that
                    ' RangeHelpers finds for it.
                    For Each name In NameManager.GetZeroSuppressionTriggerNames(worksheet)
                        Dim refersToRange = name.RefersToRange
                        If (name IsNot Nothing) And (refersToRange IsNot Nothing) Then
                            triggerRanges.Add(refersToRange)
                            triggerRanges.AddRange(RangeHelpers.FindAllPrecedents(refersToRange).Values)
                        End If
                    Next

                End If

                Dim triggerCollection As TriggerCollection
                triggerCollection.DestinationRange = zeroSuppressionRange.Clone
                triggerCollection.TriggerRanges = triggerRanges.Select(Function(r) New RangeWrapper(r)).ToArray
                AddOrUpdateTriggers(workbook, worksheet.Name & "!REP7CR", triggerCollection)
                result = True
            Else
                result = False
            End If
            Return result
        End Function

        ''' <summary>
        ''' Adds or updates triggers for a given NameManager.
        ''' This is exposed.
        ''' </summary>
        ''' <param name="workbook">The workbook to update triggers.</param>
        ''' <param name="uniqueId">The unique id of the NameManager.</param>
        Public Shared Sub AddOrUpdateTriggers(ByVal workbook As IWorkbook, ByVal uniqueId As String)

            ' Builds a NameManager from the id and the workbook's application, then defers to the
            ' NameManager overload.
            Dim nameManager As New NameManager(uniqueId, workbook.Application)

            AddOrUpdateTriggers(workbook, nameManager)

        End Sub

        Public Shared Sub AddOrUpdateTriggers(ByVal workbook As IWorkbook, ByVal nameManager As NameManager)
            'REPT-971 Ensure that it only performs when user values are incorrect
            Dim userValuePresence As New List(Of Object)
            ' If() picks RefersTo and falls back to Value only when RefersTo is Nothing. An entry
            ' is added even when both are Nothing, so the branch below depends on whether any
            ' user-value names exist, not on their contents.
            For Each name In nameManager.GetUserValueNames
                userValuePresence.Add(If(name.RefersTo, name.Value))
            Next

            If userValuePresence.Any Then
                ' Both the unresolved user values and the destination are requested with False,
                ' and the four-argument overload turns them into trigger ranges.
                AddOrUpdateTriggers(workbook, nameManager, nameManager.GetUnresolvedUserValues(False), nameManager.GetDestinationRange(False))
            Else
                ' no need to check the rest of logic below, as it cannot be connected to anything related to userValue as there is none
                Dim triggerCollection As TriggerCollection
                ' With no user-value names, the object is still registered with its destination
                ' and an empty trigger list, so lookups by its id find it.
                triggerCollection.DestinationRange = nameManager.GetDestinationRange(False).Clone
                triggerCollection.TriggerRanges = New List(Of RangeWrapper)
                AddOrUpdateTriggers(workbook, nameManager.UniqueId, triggerCollection)
            End If
        End Sub

        Public Shared Sub AddOrUpdateTriggers(ByVal workbook As IWorkbook, ByVal nameManager As NameManager, userValues As IEnumerable, destinationRange As IRange)

            Dim triggerRanges As New List(Of RangeWrapper)
            ' Trigger ranges are collected only in Automatic refresh mode. In any other mode the
            ' stored entry has the destination but no triggers.
            If nameManager.GetRefreshMode = RefreshUpdateMode.Automatic Then

                For Each userValue In userValues
                    Dim ranges = New List(Of RangeWrapper)

                    ' A user value can arrive as a range, which is wrapped directly, or as a
                    ' string, which is resolved below. Values of any other type add no triggers.
                    If TypeOf userValue Is IRange Then
                        ranges.Add(New RangeWrapper(CType(userValue, IRange)))
                    ElseIf TypeOf userValue Is String Then

                        Dim stringValue = CStr(userValue)
                        'REPT-807 Using Name Manager with data included in a formula requires specific reference.
                        Dim dataObjectValue = DataObject.GetObjectValue(stringValue)

                        ' A leading "=" is stripped before the name lookup, so "=Sales" is looked
                        ' up as "Sales". When such a workbook name exists, the name itself is
                        ' wrapped instead of the range it resolved to.
                        If TypeOf dataObjectValue Is IRange Then
                            'REPT-807
                            Dim nameObject = workbook.Names(stringValue.TrimStart("="c))
                            If nameObject Is Nothing Then
                                ranges.Add(New RangeWrapper(CType(dataObjectValue, IRange)))
                            Else
                                ranges.Add(New RangeWrapper(nameObject))
                            End If
                        Else   'REPT-807 Using Name Manager with data included in a formula requires specific reference.
                            ' Strings that do not resolve to a range are looked up in the
                            ' reference manager. Each registered reference that resolves to a
                            ' range is added, and the rest are skipped.
                            If Configuration.ExcelReferenceManager.ContainsReference(stringValue) Then
                                Dim references = Configuration.ExcelReferenceManager.GetReferences(stringValue)
                                If references.Count > 0 Then
                                    For countReference As Integer = 0 To references.Length - 1
                                        Dim refStringValue = references(countReference)
                                        Dim refDataObjectValue = DataObject.GetObjectValue(refStringValue)
                                        If TypeOf refDataObjectValue Is IRange Then
                                            ranges.Add(New RangeWrapper(CType(refDataObjectValue, IRange)))
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                    If ranges.Any Then
                        For Each rng In ranges

                            triggerRanges.Add(rng)
                            ' Precedents are gathered only for ranges whose parent workbook's name
                            ' matches this workbook. A range from another workbook is kept as a
                            ' trigger without its precedents.
                            If rng.Range.Worksheet.Parent.Name = workbook.Name Then
                                triggerRanges.AddRange(RangeHelpers.FindAllPrecedents(rng.Range).Values.Select(Function(r) New RangeWrapper(r)))
                            End If
                        Next
                    End If
                Next 'userValue
            End If
            Dim triggerCollection As TriggerCollection
            triggerCollection.DestinationRange = destinationRange.Clone
            triggerCollection.TriggerRanges = triggerRanges

            AddOrUpdateTriggers(workbook, nameManager.UniqueId, triggerCollection)
        End Sub

        Private Shared Sub AddOrUpdateTriggers(ByVal workbook As IWorkbook, ByVal key As String, ByVal value As TriggerCollection)

            Dim workbookTriggers As IDictionary(Of String, TriggerCollection)

            ' The per-workbook dictionary is created on first use. An existing key is overwritten,
            ' so each object id keeps only its latest TriggerCollection.
            If _triggerDictionary.ContainsKey(workbook.Name) Then
                workbookTriggers = _triggerDictionary(workbook.Name)
            Else
                workbookTriggers = New Dictionary(Of String, TriggerCollection)
                _triggerDictionary.Add(workbook.Name, workbookTriggers)
            End If

            If workbookTriggers.ContainsKey(key) Then
                workbookTriggers.Item(key) = value
            Else
                workbookTriggers.Add(key, value)
            End If

        End Sub

        Friend Shared Function GetTriggers(workbook As IWorkbook, key As String) As IEnumerable(Of IRange)
            ' The dictionary indexers throw KeyNotFoundException when the workbook or key has no
            ' entry. The returned Select is lazy, so each wrapper's Range is read only when the
            ' caller enumerates.
            Dim triggerRanges = _triggerDictionary(workbook.Name)(key).TriggerRanges
            Return triggerRanges.Select(Function(rw) rw.Range)
        End Function

        Public Shared Function GetObjectIdsReferencingRange(ByVal workbook As IWorkbook, range As IRange) As IList(Of String)

            If workbook Is Nothing Then
                Throw New ArgumentNullException("workbook")
            End If
            If range Is Nothing Then
                Throw New ArgumentNullException("range")
            End If

            Dim application = workbook.Application
            Dim result = New List(Of String)
            If _triggerDictionary.ContainsKey(workbook.Name) Then
                ' Entries with no destination or an empty trigger list are skipped. For the
                ' others, each non-null trigger range is tested against the given range.
                For Each pair In _triggerDictionary(workbook.Name)
                    If pair.Value.DestinationRange IsNot Nothing Then
                        If pair.Value.TriggerRanges.Any Then
                            For Each h In pair.Value.TriggerRanges
                                Dim rng = h.Range
                                If rng IsNot Nothing Then
                                    Dim ws As IWorksheet = Nothing
                                    Try
                                        ' A COMException while cloning the destination's worksheet
                                        ' leaves ws as Nothing, and that trigger range is then
                                        ' skipped.
                                        ws = pair.Value.DestinationRange.Worksheet.Clone
                                    Catch ex As COMException

                                    End Try

                                    If ws IsNot Nothing Then
                                        Try
                                        Using manager As New NameManager(pair.Key, ws)
                                            If rng.Intersects(range) Then
                                                ' A suppression key always qualifies. Any other key
                                                ' qualifies only if its NameManager can still
                                                ' produce both a destination range and a source
                                                ' object.
                                                If pair.Key.EndsWith("!REP7CR", StringComparison.Ordinal) OrElse (manager.GetDestinationRange() IsNot Nothing AndAlso manager.GetSourceObject() IsNot Nothing) Then
                                                    result.Add(pair.Key)
                                                End If
                                                ' Leaves the trigger-range loop at the first
                                                ' intersection, so each key is added at most once
                                                ' and its remaining triggers are not examined.
                                                Exit For

                                            End If
                                        End Using
                                        Finally
                                            ws.Dispose()
                                        End Try
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            End If
            Return result

        End Function

        Public Shared Function PrecedentsContainNAs(workbook As IWorkbook, objectId As String) As Boolean
            ' Returns False when the workbook or the object id has no stored entry. Otherwise it
            ' returns True at the first trigger range whose default value matches.
            If _triggerDictionary.ContainsKey(workbook.Name) AndAlso _triggerDictionary(workbook.Name).ContainsKey(objectId) Then
                For Each wrapper In _triggerDictionary(workbook.Name)(objectId).TriggerRanges
                    Dim value = wrapper.Range.Value(XlRangeValueDataType.xlRangeValueDefault)
                    ' Object.Equals on a boxed Integer matches only a value that is itself a boxed
                    ' Integer with the same number, so a Double holding that number would not
                    ' match.
                    If Object.Equals(CObj(-2146826246), value) Then
                        Return True
                    End If
                Next
            End If

            Return False
        End Function

        ''' <summary>
        ''' GetStatistics is an instance member because the interface requires it, but all data is
        ''' shared. This single instance exists only to expose it.
        ''' </summary>
        Public Shared ReadOnly Property Diagnostics As TriggerHelper
            Get
                Return _instance
            End Get
        End Property

        Private Shared ReadOnly _instance As New TriggerHelper

        Public Function GetStatistics() As IDictionary(Of String, Integer) Implements Configuration.IDiagnostics.GetStatistics
            Dim result As New Dictionary(Of String, Integer)
            For Each bookName In _triggerDictionary.Keys
                Dim key As String = String.Intern("Dependency Tracking: " & bookName)
                Dim cellCount As Integer = 0
                For Each kvp In _triggerDictionary(bookName)
                    ' Each key counts its trigger ranges plus one for its destination. A workbook
                    ' with two keys holding 3 and 0 triggers reports (3+1)+(0+1)=5.
                    cellCount += kvp.Value.TriggerRanges.Count + 1
                Next
                result.Add(key, cellCount)
            Next
            Return result
        End Function

    End Class

End Namespace
