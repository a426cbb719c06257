' Finds, checks, lists and deletes the defined names that tie a prefixed object id to its parts:
' source object, destination range, user values, parameter names, validation list numbers and
' chart settings. Shared lookups scan a names collection, pull the id out of each matching name,
' build a NameManager for that id and pack its answers into NameInfo entries. Cleanup deletes
' every name of an id once its destination range no longer resolves. Several lookups read the
' active workbook or sheet through ExcelProviders.Application, so their results depend on what is
' active when they are called.
Imports System.Linq
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Partial Public Class NameManager
    Implements IDisposable

#Region "Name suffix definitions"

#End Region

    ''' <summary>
    ''' Same as the two-argument overload with data connection cleanup turned on.
    ''' </summary>
    Public Shared Function CleanUpNames(ByVal worksheet As IWorksheet) As Boolean
        Return CleanUpNames(worksheet, True)
    End Function

    ''' <summary>
    ''' Pivot tables are cleaned up first, then the data connections of the worksheet's parent when
    ''' asked. After that, every destination name that no longer refers to a range has all of its
    ''' object's names deleted. Returns True if at least one object was removed this way and False
    ''' otherwise.
    ''' </summary>
    Public Shared Function CleanUpNames(ByVal worksheet As IWorksheet, ByVal cleanUpConnections As Boolean) As Boolean
        Dim application = worksheet.Application
        Dim removedName = False

        CleanUpHelpers.CleanUpPivotTables(worksheet)

        If cleanUpConnections Then
            CleanUpHelpers.CleanUpDataConnections(worksheet.Parent)
        End If

        Dim destinationNames = GetDestinationNames(worksheet)
        For Each destinationName In destinationNames
            Dim destinationRange As IRange = destinationName.RefersToRange

            If destinationRange Is Nothing Then
                ' The id comes from GetUniqueIdFromName, which has no guard, and the deletion goes
                ' through a temporary NameManager, so it takes every name of that id and not only
                ' the destination name.
                DeleteObjectNames(GetUniqueIdFromName(destinationName), application)
                removedName = True
            End If
        Next

        Return removedName
    End Function

    ''' <summary>
    ''' Pulls the 18-character id out of a prefixed name. Any name that is Nothing, lacks the
    ''' prefix, is under 22 characters or is too short after the sheet part is dropped gives Nothing
    ''' instead of an exception.
    ''' </summary>
    Public Shared Function GetUniqueId(ByVal name As String) As String
        If name Is Nothing Then
            Return Nothing
        End If

        Try
            Dim tempName As String = name
            ' The length check covers the whole name, sheet part included. A shorter tail left
            ' after cutting at "!" is handled by the Catch below.
            If name.Contains(XDIFPrefix) AndAlso name.Length >= 22 Then
                If name.Contains("!") Then
                    tempName = name.Substring(name.IndexOf("!") + 1)
                End If
                ' For "Sheet1!" followed by the prefix, an 18-character id and "_SourceObject",
                ' the sheet part is dropped first. The result is the 18 characters that start four
                ' characters past where XDIFPrefix begins.
                Return tempName.Substring(tempName.IndexOf(XDIFPrefix) + 4, 18)
            Else
                Return Nothing
            End If
        Catch e As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Re-points the destination-range name of an object at newRange, but only when the
    ''' NameManager's sheet, the new range's sheet and the current destination's sheet all share one
    ''' name. Returns False when nothing can be relocated. Returns True otherwise, whether or not
    ''' the address changed.
    ''' </summary>
    Public Shared Function UpdatePivotTableDestinationRange(ByVal uniqueId As String, ByVal newRange As IRange) As Boolean
        Dim application = newRange.Application
        Dim nm = New NameManager(uniqueId, application)
        Dim existingDestinationRange = nm.GetDestinationRange(False)

        ' Distinct over the three sheet names counts more than one whenever any of them differs.
        ' For example, "Sheet1", "Sheet1", "Sheet2" gives a count of 2 and so returns False.
        If existingDestinationRange Is Nothing OrElse New String() {nm.Worksheet.Name, newRange.Worksheet.Name, existingDestinationRange.Worksheet.Name}.Distinct().Count > 1 Then
            'something went horribly wrong above and we're no longer pointing to a range we think we are
            'for now, avoiding repeating the bad data run - need to forward prompt the user to tell them to delete the data run if this condition occurs
            'don't relocate the pivot table - this is not the droid you are looking for
            Return False
        Else
            'moving the pivot
            If newRange.Address(True, True, xlReferenceStyle.xlA1) <> existingDestinationRange.Address(True, True, xlReferenceStyle.xlA1) Then
                ' Adding a name that already exists on the existing destination's sheet replaces
                ' its reference. Comparing absolute A1 addresses first skips the rewrite when the
                ' range has not moved.
                existingDestinationRange.Worksheet.Names.Add(nm.DestinationRangeName,
                                                             newRange,
                                                             DataObject.ForceShowNames)
            End If

            Return True
        End If
    End Function

    ''' <summary>
    ''' Builds a NameInfo for each source-object name on each worksheet of the active workbook.
    ''' Unlike the per-sheet version, a user-defined name is generated even when the source object
    ''' is missing.
    ''' </summary>
    Public Shared Function GetWorkbookSourceObjectRangeNames() As NameInfoCollection
        Dim sourceObjects = New NameInfoCollection()
        Dim application = ExcelProviders.Application
        Dim worksheets = application.ActiveWorkbook.Worksheets

        For Each currentSheet In worksheets
            Dim theNames = currentSheet.Names
            ' An empty names collection gives Count - 1 = -1, which declares a zero-length array,
            ' so a sheet with no names adds nothing.
            Dim namesInSheet(theNames.Count - 1) As String

            For i As Integer = 0 To theNames.Count - 1
                namesInSheet(i) = theNames.Item(i).Name
            Next

            ' The loop walks the copied strings and not the live Names collection.
            For Each name As String In namesInSheet
                If name.Contains(XDIFPrefix) And name.EndsWith(SourceObjectSuffix) Then
                    Dim uniqueId As String = GetUniqueId(name)

                    ' Create and use a NameManager to manage things
                    Dim nm = New NameManager(uniqueId, application)
                    ' An entry is valid only if the source object resolves and a destination range
                    ' exists. A missing destination shows BADREF as its address.
                    Dim valid = (nm.SourceObject IsNot Nothing)

                    ' Get the destination range information from the NameManager if
                    ' we have one. If we have a null SourceObject then that means we don't
                    ' have a destination range. If we have a destination range but a null
                    ' source object, the range will have been deleted.
                    Dim destinationAddress As String

                    ' If we have a DestinationRange name associated with this
                    ' object name, show it
                    If nm.GetDestinationRange(False) IsNot Nothing Then
                        ' This second call uses the method's default argument, unlike the check
                        ' above, which passes False.
                        destinationAddress = nm.GetDestinationRange().Address(True, True, xlReferenceStyle.xlA1)
                    Else
                        destinationAddress = BADREF
                        valid = False
                    End If

                    Dim userDefinedName As String = nm.GetUserDefinedName()

                    If String.IsNullOrWhiteSpace(userDefinedName) Then
                        userDefinedName = nm.GetNewUserDefinedName()
                    End If

                    sourceObjects.Add(New NameInfo(uniqueId, nm.SourceObjectName, nm.GetSourceObjectDesc(),
                                                   nm.SourceObject, destinationAddress, valid,
                                                   nm.GetSourceObjectShortDesc, userDefinedName,
                                                   nm.GetObjectType(), nm.GetSourceObjectName()))
                End If
            Next
        Next

        Return sourceObjects
    End Function

    ''' <summary>
    ''' Collects the matching names into a list first and only then builds the NameInfo entries,
    ''' asking GetSourceObjectRangeName to fix destination ranges for each one.
    ''' </summary>
    Public Shared Function GetSourceObjectRangeNames(ByVal worksheet As IWorksheet) As NameInfoCollection
        Dim sourceObjects = New NameInfoCollection()
        Dim names As INames = worksheet.Names
        Dim list As New List(Of String)

        For i As Integer = 0 To names.Count - 1
            Dim name As String = names.Item(i).Name

            If name.Contains(XDIFPrefix) AndAlso name.EndsWith(SourceObjectSuffix) Then
                list.Add(name)
            End If
        Next

        For Each name As String In list
            sourceObjects.Add(GetSourceObjectRangeName(worksheet, name, True))
        Next

        Return sourceObjects
    End Function

    ''' <summary>
    ''' Builds one NameInfo for a source-object name and uses the given worksheet as the
    ''' NameManager's sheet. The result is valid only when the source object resolves, a destination
    ''' range exists and that range sits on a sheet with the same name as the given worksheet. All
    ''' values are read before the Using block disposes the NameManager.
    ''' </summary>
    Friend Shared Function GetSourceObjectRangeName(ByVal worksheet As IWorksheet, ByVal name As String, ByVal fixDestinationRanges As Boolean) As NameInfo
        Dim uniqueId As String = GetUniqueId(name)

        ' Create and use a NameManager to manage things
        Using nm = New NameManager(uniqueId, worksheet.Application())
            nm.Worksheet = worksheet
            Dim valid = (nm.SourceObject IsNot Nothing)

            ' Get the destination range information from the NameManager if
            ' we have one. If we have a null SourceObject then that means we don't
            ' have a destination range. If we have a destination range but a null
            ' source object, the range will have been deleted.
            Dim destinationAddress As String
            ' fixDestinationRanges is handed straight to GetDestinationRange, so any repair it
            ' does happens before the address is read.
            Dim destinationRange = nm.GetDestinationRange(fixDestinationRanges)

            ' If we have a DestinationRange name associated with this
            ' object name, show it
            If destinationRange IsNot Nothing Then
                destinationAddress = destinationRange.Address(True, True, xlReferenceStyle.xlA1)
                valid = valid AndAlso (destinationRange.Worksheet.Name = worksheet.Name)
            Else
                destinationAddress = BADREF
                valid = False
            End If

            Dim userDefinedName As String = nm.GetUserDefinedName()

            ' A new user-defined name is generated only when the object still has a source object.
            ' An orphaned entry keeps its blank name.
            If String.IsNullOrWhiteSpace(userDefinedName) AndAlso Not nm.SourceObject Is Nothing Then
                userDefinedName = nm.GetNewUserDefinedName()
            End If
            Return New NameInfo(uniqueId, nm.SourceObjectName, nm.GetSourceObjectDesc(), nm.SourceObject,
                                destinationAddress, valid, nm.GetSourceObjectShortDesc, userDefinedName,
                                nm.GetObjectType(), nm.GetSourceObjectName())
        End Using
    End Function

    ''' <summary>
    ''' Copies each name string into an array sized to the collection's Count, in enumeration order.
    ''' An empty collection gives an empty array.
    ''' </summary>
    Private Shared Function GetNamesInSheet(ByVal namesInSheet As INames) As String()
        Dim name As IName
        Dim indexOfName As Integer = 0
        Dim allNames(namesInSheet.Count - 1) As String

        For Each name In namesInSheet
            allNames(indexOfName) = name.Name
            indexOfName = indexOfName + 1
        Next

        Return allNames
    End Function

    ''' <summary>
    ''' Lists the destination-range names on the active sheet. As a side effect, it deletes all
    ''' names of any object whose destination address is BADREF, and those objects are left out of
    ''' the result.
    ''' </summary>
    Public Shared Function GetDestinationRangeNames() As NameInfoCollection
        Dim application = ExcelProviders.Application
        Dim destinationRanges As New NameInfoCollection()
        Dim allNames As String() = GetNamesInSheet(application.ActiveSheet.Names)
        For Each name As String In allNames
            If name.Contains(XDIFPrefix) And name.EndsWith(_destinationRangeSuffix) Then
                Dim uniqueId As String = GetUniqueId(name)
                Dim nm = New NameManager(uniqueId, application)
                If nm.GetDestinationAddress() = BADREF Then
                    'cleanup for range destinations that can be deleted
                    nm.DeleteObjectNames()
                Else
                    ' Validity starts from whether the source object resolves. It is then cleared
                    ' when the destination lies on a sheet other than the active one, and that
                    ' check runs only while there is an active cell.
                    Dim valid = (nm.SourceObject IsNot Nothing)
                    'we get a null object if the destination is deleted
                    If application.ActiveCell IsNot Nothing Then
                        If GetDestinationRange(uniqueId, application) IsNot Nothing Then
                            If (GetDestinationRange(uniqueId, application).Worksheet.Name <> application.ActiveSheet.Name) Then
                                ' if not on the same worksheet we can not enforce sort and filter 
                                valid = False
                            End If
                        End If
                    End If

                    Dim userDefinedName As String = nm.GetUserDefinedName()

                    If String.IsNullOrWhiteSpace(userDefinedName) Then
                        userDefinedName = nm.GetNewUserDefinedName()
                    End If

                    ' Unlike the source-object lists, this entry carries the destination-range
                    ' name and reads the address again through GetDestinationAddress.
                    destinationRanges.Add(New NameInfo(uniqueId, nm.DestinationRangeName, nm.GetSourceObjectDesc(), nm.SourceObject,
                                            nm.GetDestinationAddress(), valid, nm.GetSourceObjectShortDesc, userDefinedName, nm.GetObjectType(),
                                            nm.GetSourceObjectName()))
                End If
            End If
        Next
        Return destinationRanges
    End Function

    ''' <summary>
    ''' Returns True as soon as the given range lies in any destination range on the active sheet,
    ''' as judged by RangeManager.RangeInRange. Because it goes through GetDestinationRangeNames,
    ''' calling it can delete the names of objects whose destination is BADREF.
    ''' </summary>
    Public Shared Function RangeIntersectsNames(ByVal range As IRange) As Boolean
        Dim application = range.Application
        Dim destinationNames As List(Of NameInfo) = GetDestinationRangeNames()

        For Each nameInfo As NameInfo In destinationNames
            ' NameInfo.Name holds the full destination-range name here, so GetUniqueId strips the
            ' sheet part and returns the id.
            Dim nm = New NameManager(GetUniqueId(nameInfo.Name), application)
            If RangeManager.RangeInRange(range, nm.GetDestinationRange()) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Scans every name on the sheet with no early exit. It reports True if any name holds the
    ''' prefix and ends with the drilldown suffix.
    ''' </summary>
    Public Shared Function ContainsDrilldownName(ByVal worksheet As IWorksheet) As Boolean
        Dim isContained = False
        For Each name In worksheet.Names
            If name.Name.Contains(XDIFPrefix) And name.Name.EndsWith(_isDrilldownSuffix) Then
                isContained = True
            End If
        Next

        Return isContained
    End Function

    ''' <summary>
    ''' Both conditions must hold: the workbook has a name called AutomationRange, and that name
    ''' still refers to a range.
    ''' </summary>
    Public Shared Function ContainsAutomationSheetName(ByVal workbook As IWorkbook) As Boolean
        Dim rngName As IName = workbook.Names.Item(AutomationRange)

        If Not rngName Is Nothing Then
            If rngName.RefersToRange IsNot Nothing Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Walks the destination names in the workbook's names collection and returns True at the first
    ''' one whose NameManager finds no source object. The Using block disposes that NameManager even
    ''' on the early return.
    ''' </summary>
    Public Shared Function ContainsNullSourceObject(ByVal workbook As IWorkbook) As Boolean
        Dim names As INames = workbook.Names
        Dim destinationNames = GetDestinationNames(names)

        For Each name As IName In destinationNames
            Using nm = New NameManager(name, names)
                Dim sourceObject = nm.GetSourceObject()

                If sourceObject Is Nothing Then
                    Return True
                End If
            End Using
        Next

        Return False
    End Function

    ''' <summary>
    ''' Checks whether any object on the active sheet stores the given validation list number, and
    ''' stops at the first match.
    ''' </summary>
    Public Shared Function ContainsValidationListNumber(ByVal validationListNumber As Integer) As Boolean
        Dim application = ExcelProviders.Application
        Dim allNames As String() = GetNamesInSheet(application.ActiveSheet.Names)
        For Each name As String In allNames
            If name.StartsWith(XDIFPrefix) And name.EndsWith(_validationListNoSuffix) Then
                ' The id is taken by removing the prefix and the literal "_validationListNo"
                ' rather than by GetUniqueId. For example, the prefix followed by an id and
                ' "_validationListNo" leaves just the id.
                Dim uniqueId As String = name
                uniqueId = uniqueId.Replace(XDIFPrefix, "")
                uniqueId = uniqueId.Replace("_validationListNo", "")

                Dim nm As NameManager = New NameManager(uniqueId, application)
                If nm.GetValidationListNumber() = validationListNumber Then
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Turns a value into a formula string constant by doubling each embedded quote and wrapping
    ''' the result in =" and ". For example, ab"c becomes ="ab""c". A value of Nothing throws at
    ''' ToString.
    ''' </summary>
    Public Shared Function GetNameFriendlyString(ByVal value As Object) As String
        Dim result As String

        result = value.ToString
        result = String.Concat("=""", result.Replace("""", """"""), """")
        Return result
    End Function

    Public Shared Function NameIsUserDefinedName(ByVal name As IName) As Boolean
        Return ((name.Name.Contains(XDIFPrefix)) AndAlso (name.Name.EndsWith(_userDefinedNameSuffix)))
    End Function

    ''' <summary>
    ''' Accepts only a sheet-level destination name that still refers to a range on the same sheet
    ''' the name belongs to.
    ''' </summary>
    Public Shared Function NameIsDestinationRange(ByVal name As IName) As Boolean
        Dim nameString As String = name.Name

        ' Requiring "!" right before the prefix limits this to names scoped to a sheet, because
        ' workbook-level names carry no sheet part.
        If Not nameString.Contains("!" & XDIFPrefix) OrElse Not nameString.EndsWith("_DestinationRange") Then
            Return False
        End If

        Dim destinationRange = name.RefersToRange

        If destinationRange Is Nothing Then
            Return False
        End If

        Dim parent As Object = name.Parent

        'name.RefersToRange.Parent will say it's a null worksheet. Do not do this.
        If Not (TypeOf (parent) Is IWorksheet) Then
            Return False
        End If

        Dim parentSheetname As String = DirectCast(parent, IWorksheet).Name

        'If the range belongs to another worksheet it is not a destination range of this sheet
        If destinationRange.Worksheet.Name <> parentSheetname Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Uses the same offset and length as GetUniqueId, but keeps no null check, no sheet stripping
    ''' and no exception handling. A name too short for the 18-character span throws.
    ''' </summary>
    Public Shared Function GetUniqueIdFromName(ByVal name As IName) As String
        Return name.Name.Substring((name.Name.IndexOf(XDIFPrefix) + 4), 18)
    End Function

    ''' <summary>
    ''' The names of an object's values are indexed ("xdif&lt;id&gt;_UserValue00") and, on a sheet,
    ''' carry the sheet's name before them ("Sheet1!xdif...").
    ''' </summary>
    Public Shared Function NameIsResolvedUserValue(ByVal name As IName, ByVal uniqueId As String) As Boolean
        ' In Like, # matches exactly one digit. The object's base name must therefore be followed
        ' by at least one digit, while the leading * lets a sheet part come first.
        Return (name.Name Like "*" & ResolvedUserValueName(uniqueId) & "#*")
    End Function

    Public Shared Function NameIsUserValue(ByVal name As IName) As Boolean
        Dim nameString As String = name.Name

        ' Matches user-value names of any object, because only the prefix and the suffix are
        ' checked and not an id.
        Return ((nameString.Contains(XDIFPrefix)) And (nameString.Contains(_userValuesSuffix)))
    End Function

    Public Shared Function NameIsUserValue(ByVal name As IName, ByVal uniqueId As String) As Boolean
        ' Names that end with the string-part suffix are left out, even when they otherwise match
        ' the indexed user-value pattern.
        Return ((name.Name Like "*" & UserValueName(uniqueId) & "#*") AndAlso Not (name.Name Like "*" & _stringPartSuffix))
    End Function

    Public Shared Function NameIsParameterName(ByVal name As IName) As Boolean
        Dim nameString As String = name.Name

        ' Like NameIsUserValue, this matches parameter names of any object.
        Return ((nameString.Contains(XDIFPrefix)) And (nameString.Contains(_parameterNamesSuffix)))
    End Function

    Public Shared Function NameIsParameterName(ByVal name As IName, ByVal uniqueId As String) As Boolean
        Return (name.Name Like "*" & ParameterNameName(uniqueId) & "#*")
    End Function

    ''' <summary>
    ''' Returns every user-value name on the sheet, for all objects, in the order the names
    ''' collection enumerates them.
    ''' </summary>
    Public Shared Function GetUserValueNames(ByVal worksheet As IWorksheet) As IList(Of IName)
        Dim result As List(Of IName) = New List(Of IName)
        For Each name As IName In worksheet.Names
            If NameIsUserValue(name) Then result.Add(name)
        Next
        Return result
    End Function

    <Obsolete("This function is never called")>
    Public Shared Function GetUserValueNames(ByVal worksheet As IWorksheet, ByVal onlyIfUpdateOnSourceParam As Boolean) As IList(Of IName)
        If onlyIfUpdateOnSourceParam Then
            Dim result As New List(Of IName)
            For Each name As IName In worksheet.Names
                ' A NameManager is built for each user-value name to read its refresh mode, and
                ' only names set to Automatic are kept.
                If NameIsUserValue(name) AndAlso New NameManager(name, worksheet).GetRefreshMode = RefreshUpdateMode.Automatic Then result.Add(name)
            Next
            Return result
        Else
            Return GetUserValueNames(worksheet)
        End If
    End Function

    Public Shared Function GetUserValueNames(ByVal worksheet As IWorksheet, ByVal uniqueId As String) As IList(Of IName)
        Dim names = worksheet.Names
        Dim result = GetUserValueNames(names, uniqueId)
        ' The names collection is disposed once the result is built, keeping the names it
        ' returns (and any other name taken from it) alive. The cast throws if the collection is
        ' not an IExcelEnumerable.
        CType(names, IExcelEnumerable(Of IName)).Dispose(True)
        Return result
    End Function

    ''' <summary>
    ''' CLng requires uniqueId to be numeric, or it throws. The second string passed is the prefix
    ''' followed by the id plus one; for example, an id ending in 42 gives one ending in 43. Matches
    ''' are checked again with NameIsUserValue, then sorted by a NameComparer built over the same
    ''' collection.
    ''' </summary>
    Public Shared Function GetUserValueNames(ByVal names As INames, ByVal uniqueId As String) As IList(Of IName)

        Dim results As List(Of IName) = New List(Of IName)
        For Each name As IName In IEnumerable_Names.GetEnumerable(names, UserValueName(uniqueId), XDIFPrefix & (CLng(uniqueId) + 1).ToString)
            If NameIsUserValue(name, uniqueId) Then results.Add(name)
        Next
        results.Sort(New NameComparer(names))
        Return results
    End Function

    ''' <summary>
    ''' Reads by index and keeps the order of the collection, with no sort, unlike the user-value
    ''' lookup.
    ''' </summary>
    Public Shared Function GetParameterNameNames(ByVal worksheet As IWorksheet, ByVal uniqueId As String) As IList(Of IName)
        Dim results As List(Of IName) = New List(Of IName)
        Dim names As INames = worksheet.Names

        For i As Integer = 0 To names.Count - 1
            Dim name As IName = names.Item(i)

            If NameIsParameterName(name, uniqueId) Then
                results.Add(name)
            End If
        Next

        Return results
    End Function

    ''' <summary>
    ''' Uses the index-digit pattern of NameIsResolvedUserValue, so only names for this id are
    ''' returned.
    ''' </summary>
    Public Shared Function GetResolvedUserValueNames(ByVal worksheet As IWorksheet, ByVal uniqueId As String) As IList(Of IName)
        Dim results As List(Of IName) = New List(Of IName)
        For Each name As IName In worksheet.Names
            If NameIsResolvedUserValue(name, uniqueId) Then results.Add(name)
        Next
        Return results
    End Function

    Public Sub DeleteObjectNames()
        If Not Worksheet Is Nothing Then
            ' The same id-to-next-id bounds are applied to workbook-level names. The Contains
            ' filter then keeps only names that hold this prefixed id. Nothing is deleted when Worksheet is
            ' Nothing.
            Dim toBeDeleted As List(Of IName) = IEnumerable_Names.GetEnumerable(Worksheet.Parent.Names, XDIFPrefix & UniqueId,
                                                                                XDIFPrefix & CStr(CLng(UniqueId) + 1)).Where(Function(n) n.Name.Contains(XDIFPrefix & UniqueId & "_")).ToList
            ' ToList gathers all matches before any Delete runs, so deletion never happens while
            ' the names collection is being enumerated.
            toBeDeleted.ForEach(Sub(n) n.Delete())
            toBeDeleted.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Wraps the instance method in a short-lived NameManager for callers that have only an id, and
    ''' disposes it afterwards.
    ''' </summary>
    Public Shared Sub DeleteObjectNames(ByVal uniqueId As String, ByVal application As IApplication)
        Using nm = New NameManager(uniqueId, application)
            nm.DeleteObjectNames()
        End Using
    End Sub

    ''' <summary>
    ''' Goes through the instance's Worksheet names. The indexer's behaviour for a missing name is
    ''' not checked here.
    ''' </summary>
    Public Function GetChartItemRange() As IRange
        Return Worksheet.Names(ChartItemRangeName).RefersToRange
    End Function

    Public Function GetChartQuantityRange() As IRange
        Return Worksheet.Names(ChartQuantityRangeName).RefersToRange
    End Function

    Public Function GetChartHasQuartiles() As Boolean
        Dim nm As IName = Worksheet.Names(ChartHasQuartilesName)

        ' The name stores a formula value, so it is evaluated by the application and then
        ' converted with CBool.
        Return CBool(Application.Evaluate(nm.Value))
    End Function

    Public Function GetChartShowLabels() As Boolean
        Dim nm As IName = Worksheet.Names(ChartShowLabelsName)

        Return CBool(Application.Evaluate(nm.Value))
    End Function

    Public Function GetChartTitle() As Object
        Dim nm As IName = Worksheet.Names(ChartTitleName)
        ' A title stored as a constant has no range and comes back as the name's raw value.
        ' Otherwise the range itself is returned.
        If nm.RefersToRange Is Nothing Then Return nm.Value 'constant value
        Return nm.RefersToRange
    End Function

    Public Function GetChartSortCode() As String
        Dim nm As IName = Worksheet.Names(ChartSortCode)

        ' The evaluated value is turned into text, so a result of Nothing would throw here.
        Return Application.Evaluate(nm.Value).ToString
    End Function

    Public Function GetChartVersion() As String
        Dim nm As IName = Worksheet.Names(ChartVersionName)
        If nm Is Nothing Then 'Charts built before this name existed don't have it; the initial version is assumed
            ' CStr(0) gives "0", returned for charts that have no version name.
            Return CStr(0)
        End If
        Return Application.Evaluate(nm.Value).ToString
    End Function

    ''' <summary>
    ''' Returns one entry for each highlight name on the instance's sheet, in enumeration order. A
    ''' name that refers to no range adds Nothing to the list.
    ''' </summary>
    Public Function GetChartHighlightRanges() As List(Of IRange)
        Dim results As New List(Of IRange)

        For Each range As IName In GetChartHighlightRangesNames(Worksheet)
            results.Add(range.RefersToRange)
        Next

        Return results
    End Function

    Private Function GetChartHighlightRangesNames(ByVal worksheet As IWorksheet) As IList(Of IName)
        Dim results As List(Of IName) = New List(Of IName)

        For Each name As IName In worksheet.Names
            If NameIsChartHighlightRange(name) Then
                results.Add(name)
            End If
        Next

        Return results
    End Function

    Private Function NameIsChartHighlightRange(ByVal name As IName) As Boolean
        ' This is a substring match on ChartHighlightRangeName, so any name on the sheet that
        ' contains it counts.
        Return name.Name.Contains(ChartHighlightRangeName)
    End Function

    ''' <summary>
    ''' Built the same way as the highlight ranges, but for names that contain ChartPriceRangeName.
    ''' </summary>
    Public Function GetChartPriceRanges() As List(Of IRange)
        Dim results As New List(Of IRange)

        For Each range As IName In GetChartPriceRangesNames(Worksheet)
            results.Add(range.RefersToRange)
        Next

        Return results
    End Function

    Private Function GetChartPriceRangesNames(ByVal worksheet As IWorksheet) As IList(Of IName)
        Dim results As List(Of IName) = New List(Of IName)

        For Each name As IName In worksheet.Names
            If NameIsChartPriceRange(name) Then
                results.Add(name)
            End If
        Next

        Return results
    End Function

    Private Function NameIsChartPriceRange(ByVal name As IName) As Boolean
        Return name.Name.Contains(ChartPriceRangeName)
    End Function

    Private Function NameIsChartSeriesName(ByVal name As IName) As Boolean
        Return name.Name.Contains(ChartSeriesNameName)
    End Function

    ''' <summary>
    ''' Scans the worksheet passed in rather than the instance's Worksheet, and keeps every name
    ''' that contains ChartSeriesNameName.
    ''' </summary>
    Public Function GetChartSeriesNamesNames(ByVal worksheet As IWorksheet) As IList(Of IName)
        Dim results As List(Of IName) = New List(Of IName)

        For Each name As IName In worksheet.Names
            If NameIsChartSeriesName(name) Then
                results.Add(name)
            End If
        Next

        Return results
    End Function

End Class
End Namespace
