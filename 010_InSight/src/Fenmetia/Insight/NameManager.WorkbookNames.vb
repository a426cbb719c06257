' Builds and reads the Excel defined names in which per-object and workbook-level settings are
' stored, and manages how they are written and removed. Per-object names are the prefix, a unique
' ID and a fixed suffix, and indexed names add a two-digit counter. Values longer than one name
' can hold are split across numbered part names when saved and joined again when read. Instance
' members use the manager's Worksheet and Application, and the shared overloads take a workbook, a
' names collection or an application. A cached list of part names on the worksheet is reused
' between calls and must be cleared before names are rewritten.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Partial Public Class NameManager
    Implements IDisposable

#Region " Public Properties "

    ''' <summary>
    ''' Workbook-level settings use fixed names. The per-object names below are built from the
    ''' prefix, the object's unique ID and a suffix, so each object's settings stay separate from
    ''' other objects' settings.
    ''' </summary>
    Protected Shared ReadOnly Property RefreshCellsModeName As String
        Get
            Return "xdif_RefreshCellsMode"
        End Get
    End Property

    Protected Shared ReadOnly Property RefreshWorkbookStaleDataTimeName As String
        Get
            Return "xdif_RefreshWorkbookStaleDataTime"
        End Get
    End Property

    Protected Shared ReadOnly Property RefreshWorkbookStaleDataTimeUnitsName As String
        Get
            Return "xdif_RefreshWorkbookStaleDataTimeUnits"
        End Get
    End Property

    Protected Shared ReadOnly Property RefreshWorkbookPromptName As String
        Get
            Return "xdif_RefreshWorkbookPrompt"
        End Get
    End Property

    Protected Shared ReadOnly Property RefreshCellsStaleDataTimeName As String
        Get
            Return "xdif_RefreshCellsStaleDataTime"
        End Get
    End Property

    Protected Shared ReadOnly Property RefreshCellsStaleDataTimeUnitsName As String
        Get
            Return "xdif_RefreshCellsStaleDataTimeUnits"
        End Get
    End Property

    ''' <summary>
    ''' For uniqueId "123" this returns XDIFPrefix &amp; "123_ApplyDefaultTableStyle". The other
    ''' per-object names follow the same pattern with their own suffix.
    ''' </summary>
    Public Shared ReadOnly Property ApplyDefaultTableStyleName(uniqueId As String) As String
        Get
            Return XDIFPrefix & uniqueId & "_ApplyDefaultTableStyle"
        End Get
    End Property

    Public Shared ReadOnly Property AutoFormat(uniqueId As String) As String
        Get
            Return XDIFPrefix & uniqueId & "_Autofit"
        End Get
    End Property

    Public Shared ReadOnly Property AutoFilter(uniqueId As String) As String
        Get
            Return XDIFPrefix & uniqueId & "_AutoFilter"
        End Get
    End Property

    Public Shared ReadOnly Property ShowColumnHeaders(uniqueId As String) As String
        Get
            Return XDIFPrefix & uniqueId & "_ShowColumnHeaders"
        End Get
    End Property

    Public Shared ReadOnly Property ColumnHashCodeName(uniqueId As String) As String
        Get
            Return XDIFPrefix & uniqueId & "_ColumnHashCode"
        End Get
    End Property

    Public Shared ReadOnly Property AboveLeftName(uniqueId As String) As String
        Get
            Return XDIFPrefix & uniqueId & "_AboveLeft"
        End Get
    End Property

    Public Shared ReadOnly Property AboveLeftCellsName(uniqueId As String) As String
        Get
            Return XDIFPrefix & uniqueId & "_AboveLeftCells"
        End Get
    End Property

    Public Shared ReadOnly Property RefreshModeName(uniqueId As String) As String
        Get
            Return XDIFPrefix & uniqueId & "_RefreshMode2"
        End Get
    End Property

    Public Shared ReadOnly Property BelowRightName(uniqueId As String) As String
        Get
            Return XDIFPrefix & uniqueId & "_BelowRight"
        End Get
    End Property

    Public Shared ReadOnly Property BelowRightCellsName(uniqueId As String) As String
        Get
            Return XDIFPrefix & uniqueId & "_BelowRightCells"
        End Get
    End Property

    ''' <summary>
    ''' A double underscore comes before this suffix, unlike the others, so lookups must use this
    ''' property and not build the string by hand.
    ''' </summary>
    Public Shared ReadOnly Property DataRowCountName(uniqueId As String) As String
        Get
            Return XDIFPrefix & uniqueId & "__dataRowCount"
        End Get
    End Property

    Protected Shared ReadOnly Property ResolvedUserValueName(uniqueId As String) As String
        Get
            Return XDIFPrefix & uniqueId & "_ResolvedUserValue"
        End Get
    End Property

    Protected Shared ReadOnly Property DestinationRangeName(uniqueId As String) As String
        Get
            Return XDIFPrefix & uniqueId & "_DestinationRange"
        End Get
    End Property

    Public Shared ReadOnly Property UserValueName(uniqueId As String) As String
        Get
            Return XDIFPrefix & uniqueId & "_UserValue"
        End Get
    End Property

    ''' <summary>
    ''' Returns the same string as UserValueName. The indexed overload below adds a two-digit
    ''' counter to it.
    ''' </summary>
    Protected Shared ReadOnly Property UserValuesName(uniqueId As String) As String
        Get
            Return XDIFPrefix & uniqueId & "_UserValue"
        End Get
    End Property

    ''' <summary>
    ''' Index 3 gives XDIFPrefix &amp; id &amp; "_UserValue03". Index 123 gives "_UserValue123",
    ''' because the "00" format only sets a minimum of two digits.
    ''' </summary>
    Public Shared ReadOnly Property UserValuesName(uniqueId As String, index As Integer) As String
        Get
            Return UserValuesName(uniqueId) & index.ToString("00")
        End Get
    End Property

    Protected Shared ReadOnly Property ParameterNameName(uniqueId As String) As String
        Get
            Return XDIFPrefix & uniqueId & "_ParameterName"
        End Get
    End Property

    Protected Shared ReadOnly Property ParameterNamesName(uniqueId As String) As String
        Get
            Return XDIFPrefix & uniqueId & "_ParameterName"
        End Get
    End Property

    ''' <summary>
    ''' Same scheme as UserValuesName. Index 1 appends "01" to the _ParameterName base.
    ''' </summary>
    Protected Shared ReadOnly Property ParameterNamesName(uniqueId As String, index As Integer) As String
        Get
            Return ParameterNamesName(uniqueId) & index.ToString("00")
        End Get
    End Property

    Public Shared ReadOnly Property ValidationListRangeName(uniqueId As String) As String
        Get
            Return XDIFPrefix & uniqueId & "_ValidationList"
        End Get
    End Property

    Public Shared ReadOnly Property ObjectTypeName(uniqueId As String) As String
        Get
            Return XDIFPrefix & uniqueId & "_ObjectType"
        End Get
    End Property

    Public Shared ReadOnly Property SourceObjectName(uniqueId As String) As String
        Get
            Return XDIFPrefix & uniqueId & "_SourceObject"
        End Get
    End Property

    Public Shared ReadOnly Property AutomationModeName As String
        Get
            Return "xdif_AutomationMode"
        End Get
    End Property

    ''' <summary>
    ''' These automation names have no unique ID, so they are shared by the whole workbook and
    ''' numbered from 01 by SaveSheetsToAutomate.
    ''' </summary>
    Public Shared ReadOnly Property SheetToAutomateName(index As Integer) As String
        Get
            Return "xdif_SheetToAutomate" & index.ToString("00")
        End Get
    End Property

    Public Shared ReadOnly Property SheetAutomationTypeName(index As Integer) As String
        Get
            Return "xdif_AutomationType" & index.ToString("00")
        End Get
    End Property

    Public Shared ReadOnly Property AutomationOutputSheetName(index As Integer) As String
        Get
            Return "xdif_AutomationOutputName" & index.ToString("00")
        End Get
    End Property

    ''' <summary>
    ''' When no object-name name exists, the unique ID is returned instead. Otherwise the stored
    ''' formula is evaluated, so the caller gets the resulting text and not the formula.
    ''' </summary>
    Public Function GetSourceObjectName() As String
        Dim retval As String
        Dim objectNameName As IName = GetObjectIName()
        If objectNameName Is Nothing Then
            retval = UniqueId
        Else
            ' The name's value is its formula (="Customers"); the object's name is what it gives.
            retval = Convert.ToString(Application.Evaluate(objectNameName.Value))
        End If
        Return retval
    End Function

    ''' <summary>
    ''' With no SourceObject, the text is built from GetSourceObjectName with leading and trailing
    ''' "=" and double quotes trimmed off, wrapped as "#Invalid object …#".
    ''' </summary>
    Public Function GetSourceObjectDesc() As String
        Dim retval As String

        If Not SourceObject Is Nothing Then
            retval = SourceObject.Description
        Else
            retval = "#Invalid object " & _
                      GetSourceObjectName.Trim("="c).Trim(""""c) & _
                      "#"
        End If

        Return retval
    End Function

    ''' <summary>
    ''' Uses the same fallback text as GetSourceObjectDesc, but returns the short description when
    ''' an object is present.
    ''' </summary>
    Public Function GetSourceObjectShortDesc() As String
        Dim retval As String

        If Not SourceObject Is Nothing Then
            retval = SourceObject.ShortDescription
        Else
            retval = "#Invalid object " & _
                      GetSourceObjectName.Trim("="c).Trim(""""c) & _
                      "#"
        End If

        Return retval
    End Function

    ''' <summary>
    ''' The "!" prefix evaluates the name relative to the active sheet. The value is parsed as a
    ''' UShort, so only 0 to 65535 succeed, and negative, non-numeric or blank values return -1.
    ''' </summary>
    Public Function GetValidationListNumber() As Integer

        Dim currentValue As String = CStr(Application.Evaluate("!" & ValidationListNumberName))
        Dim identifier As UShort

        If UShort.TryParse(currentValue, identifier) Then
            Return identifier
        Else
            Return -1
        End If

    End Function

#End Region

#Region " S7 Worksheet Handling "

    ''' <summary>
    ''' Writes the running version (major.minor.build) under two names: the version-number name and
    ''' the bare prefix. Both are visible only when DataObject.ForceShowNames is set.
    ''' </summary>
    Public Shared Sub AddS7WorkbookNames(workbook As IWorkbook)

        ' start with the version number
        workbook.Names.Add(Name:=VersionNumberName,
                           RefersTo:=ApplicationInformation.Version.ToString(3),
                           Visible:=DataObject.ForceShowNames)
        workbook.Names.Add(Name:=XDIFPrefix,
                           RefersTo:=ApplicationInformation.Version.ToString(3),
                           Visible:=DataObject.ForceShowNames)

    End Sub

    ''' <summary>
    ''' A missing or non-text value leaves the default Version 0.0. A text value that fails to parse
    ''' returns Nothing, because Version.TryParse overwrites its out argument with Nothing on
    ''' failure.
    ''' </summary>
    Public Shared Function GetSavedSmartViewVersion(application As IApplication) As Version

        Dim savedValue As String
        Dim retval As Version = New Version

        ' Start with the constants stored in xdif
        savedValue = TryCast(application.Evaluate(NameManager.VersionNumberName), String)

        If Not savedValue Is Nothing Then
            Version.TryParse(savedValue, retval)
        End If

        Return retval

    End Function

    ''' <summary>
    ''' Same rules as the shared overload, but evaluates through this manager's Application.
    ''' </summary>
    Public Function GetSavedSmartViewVersion() As Version

        Dim savedValue As String
        Dim retval As Version = New Version

        ' Start with the constants stored in xdif
        savedValue = TryCast(Application.Evaluate(NameManager.VersionNumberName), String)

        If Not savedValue Is Nothing Then
            Version.TryParse(savedValue, retval)
        End If

        Return retval

    End Function

    ''' <summary>
    ''' Splits value across the base name and numbered part names in workbook scope, then deletes
    ''' any higher-numbered parts left over from an earlier, longer value.
    ''' </summary>
    Public Shared Sub SaveLongString(name As String, value As String, visible As Boolean, workbook As IWorkbook)

        ' Defaults to MaxNameLength = 252
        Dim partLimit As Integer = If((value.StartsWith("=") AndAlso value.Length > 1 AndAlso
                                               Not value.Substring(1).StartsWith("""") AndAlso
                                               Not value.EndsWith("""")),
                                               250, MaxNameLength)

        Dim i As Integer
        Dim nameName As String
        Dim nameValue As String

        ' With partLimit 250, a 600-character formula runs i = 1 to 3, giving parts of 250, 250
        ' and 100 characters. A 500-character one also runs to 3, but its third part is empty.
        For i = 1 To 1 + value.Length \ partLimit
            nameName = name
            ' Part 1 keeps the plain name. Later parts get the suffix plus a two-digit index, e.g.
            ' name & _stringPartSuffix & "02".
            If i > 1 Then nameName &= _stringPartSuffix & i.ToString("00")
            nameValue = New String(value.Skip((i - 1) * partLimit).Take(partLimit).ToArray)
            If nameValue.StartsWith("@"c) Then nameValue = "'" & nameValue
            ' Reached when the length is an exact multiple of partLimit. The loop ends without
            ' adding an empty name, and i still holds that unused index.
            If String.IsNullOrEmpty(nameValue) Then Exit For
            workbook.Names.Add(nameName, nameValue, visible)
        Next i

        ' Deletion starts at the first index not written, so parts beyond the new value's length
        ' are removed.
        DeleteLongStringNames(name, workbook, i)

    End Sub

    ''' <summary>
    ''' Instance version that writes to the worksheet's names. It sizes parts differently and quotes
    ''' formula parts when a value has to be split.
    ''' </summary>
    Public Sub SaveLongString(name As String, value As String, visible As Boolean)

        Dim i As Integer
        Dim nameName As String
        Dim nameValue As String

        ' Rejects an over-long value before any name is touched, so the existing stored value
        ' stays intact.
        If value.Length > MaxOverallNameLength Then Throw New ArgumentException("Unable to save string in named range as it is too long, length = " & value.Length & ", max length = " & MaxOverallNameLength, "value")

        ' The cached part list is dropped so DeleteLongStringNames later rebuilds it from the
        ' names as they are after this save.
        ClearUpLongStringNames()

        Dim isFormula As Boolean = value.StartsWith("="c) _
                                   AndAlso value.Length > 1 _
                                   AndAlso Not value.Substring(1).StartsWith("""") _
                                   AndAlso Not value.EndsWith("""")

        ' Defaults to MaxNameLength = 252
        Dim partLimit As Integer = MaxNameLength

        ' A formula that fits in MaxFormulaLength goes into one name. Non-formula text shorter
        ' than 255 uses a limit of 255. Every other value is split at MaxNameLength.
        If isFormula Then
            If value.Length <= MaxFormulaLength Then
                partLimit = MaxFormulaLength
            End If
        ElseIf value.Length < 255 Then
            partLimit = 255
        End If

        ' The (Length - 1) form avoids an empty trailing part. For example, length 504 with a
        ' limit of 252 gives 1 + 503 \ 252 = 2 parts.
        For i = 1 To 1 + (value.Length - 1) \ partLimit
            nameName = name
            If i > 1 Then nameName &= _stringPartSuffix & i.ToString("00")
            nameValue = New String(value.Skip((i - 1) * partLimit).Take(partLimit).ToArray)
            ' When a formula is split, each part is wrapped in double quotes so it is stored as
            ' literal text and not as a partial formula.
            If isFormula AndAlso value.Length >= partLimit Then
                nameValue = """" & nameValue & """"
            End If
            If nameValue.StartsWith("@"c) Then nameValue = "'" & nameValue
            Worksheet.Names.Add(nameName, nameValue, visible)
        Next i

        ' i is one past the last part written, so only stale higher parts are deleted.
        DeleteLongStringNames(name, i)

    End Sub

    ''' <summary>
    ''' Walks upward from startIndex and stops at the first index with no matching name. A gap in
    ''' the numbering therefore ends the cleanup, and indexes above 79 are never checked.
    ''' </summary>
    Private Shared Sub DeleteLongStringNames(name As String, workbook As IWorkbook, Optional startIndex As Integer = 2)

        ' Delete names which existed after any stale ones!
        Dim nameDeleted As Boolean

        For i = startIndex To 79
            nameDeleted = False
            ' Go backwards through the list!
            For cntr = workbook.Names.Count - 1 To 0 Step -1
                Dim proxyName = workbook.Names(cntr)
                ' EndsWith with a case-insensitive compare also matches names that carry text
                ' before the base name.
                If proxyName.Name.EndsWith(name & _stringPartSuffix & i.ToString("00"), StringComparison.OrdinalIgnoreCase) Then
                    proxyName.Delete()
                    workbook.Names.RemoveAt(cntr)
                    nameDeleted = True
                    Exit For
                End If
            Next cntr
            If Not nameDeleted Then Exit For
        Next i

    End Sub

    ''' <summary>
    ''' Works on a fresh copy of the rebuilt cache, so deleted names can be removed from the list
    ''' while the loop indexes it. The reduced copy then becomes the new cache.
    ''' </summary>
    Friend Sub DeleteLongStringNames(name As String, Optional startIndex As Integer = 2)

        ClearUpLongStringNames()

        ' Delete names which existed after any stale ones!
        Dim nameDeleted As Boolean
        Dim outNames = LongStringNames.ToList

        For i = startIndex To 79
            nameDeleted = False
            ' Go backwards through the list!
            For cntr = outNames.Count - 1 To 0 Step -1
                Dim proxyName = outNames(cntr)
                If proxyName.Name.EndsWith(name & _stringPartSuffix & i.ToString("00"), StringComparison.OrdinalIgnoreCase) Then
                    proxyName.Delete()
                    outNames.Remove(proxyName)
                    nameDeleted = True
                    Exit For
                End If
            Next cntr
            If Not nameDeleted Then Exit For
        Next i

        _longStringNames = outNames

    End Sub

    ' by caching the long string names we lower the cost of getting and setting them during querying
    Private ReadOnly Property LongStringNames As IEnumerable(Of IName)
        Get
            If _longStringNames Is Nothing Then
                _longStringNames = New List(Of IName)
                Dim partIndex As Integer = 2
                For Each proxyName In Worksheet.Names
                    If proxyName.Name.EndsWith(_stringPartSuffix & partIndex.ToString("00")) Then
                        _longStringNames.Add(proxyName)
                        partIndex += 1
                    Else
                        partIndex = 2
                    End If
                Next
            End If
            Return _longStringNames
        End Get
    End Property

    ''' <summary>
    ''' Returns the base name followed by its parts 02, 03 and so on, found in the cache. The search
    ''' stops at the first missing index, with 99 as the upper bound.
    ''' </summary>
    Private Function GetLongStringNames(nameName As String) As IEnumerable(Of IName)
        Dim retval = New List(Of IName)
        ' The base name is added without checking whether it exists.
        retval.Add(Worksheet.Names(nameName))
        For i = 2 To 99
            Dim nameFound As Boolean = False
            ' Consider strings which go over multiple names
            For Each proxyName In LongStringNames
                If proxyName.Name.EndsWith(nameName & _stringPartSuffix & i.ToString("00")) Then
                    retval.Add(proxyName)
                    nameFound = True
                    Exit For
                End If
            Next
            If Not nameFound Then Exit For
        Next
        Return retval
    End Function

    ''' <summary>
    ''' Shared variant that searches the whole given collection instead of the cache, and adds the
    ''' base name only when it exists.
    ''' </summary>
    Private Shared Function GetLongStringNames(nameName As String, names As INames) As IEnumerable(Of IName)
        Dim retval = New List(Of IName)
        Dim workName = names(nameName)
        If Not workName Is Nothing Then retval.Add(names(nameName))
        ' Consider strings which go over multiple names
        For i = 2 To 99
            Dim nameFound As Boolean = False
            For Each workName In names
                If workName.Name.EndsWith(nameName & _stringPartSuffix & i.ToString("00")) Then
                    retval.Add(workName)
                    nameFound = True
                    Exit For
                End If
            Next
            If Not nameFound Then Exit For
        Next
        Return retval
    End Function

    ''' <summary>
    ''' Retrieve strings longer than MaxNameLength. Stored memory variables on the
    ''' worksheet.
    ''' </summary>
    ''' <param name="nameName">Name of named range to retrieve.</param>
    Public Shared Function GetLongString(nameName As String, names As INames) As String
        ' Reads the parts from the given collection and evaluates them with that collection's
        ' Application.
        Return GetLongString(GetLongStringNames(nameName, names), names.Application)
    End Function

    ''' <summary>
    ''' Retrieve strings longer than MaxNameLength. Stored memory variables on the
    ''' worksheet.
    ''' </summary>
    ''' <param name="nameName">Name of named range to retrieve.</param>
    Public Function GetLongString(nameName As String) As String
        ' Uses the cached worksheet part list, so repeated reads while querying avoid rescanning
        ' every name.
        Return GetLongString(GetLongStringNames(nameName), Me.Application)
    End Function

    ''' <summary>
    ''' Retrieve strings longer than MaxNameLength. Stored memory variables on the
    ''' worksheet.
    ''' </summary>
    ''' <param name="names">List of names containing parts of the long string.</param>
    Public Shared Function GetLongString(names As IEnumerable(Of IName), application As IApplication) As String
        If names Is Nothing Then Throw New ArgumentNullException("names")
        If Not names.Any Then Throw New ArgumentException("No names found", "names")

        Dim nameValues As New List(Of String)
        ' Collapses each run of three double quotes in a part's value into one before the parts
        ' are joined.
        nameValues.AddRange(names.Select(Function(n) n.Value.ToString().Replace("""""""", """")))

        Return GetLongString(nameValues, application)

    End Function

    ''' <summary>
    ''' Joins the part values into one string. Array literals are concatenated as raw text and then
    ''' have each element re-evaluated. Other values are evaluated part by part and the results
    ''' concatenated.
    ''' </summary>
    Public Shared Function GetLongString(nameValues As ICollection(Of String), application As IApplication) As String

        Dim retval = String.Empty

        ' With several parts, the value counts as an array if the first part has a "{" followed by
        ' a column separator. A single part is checked with UserValuesManager.IsArrayString after
        ' stripping a leading "=".
        Dim isArray As Boolean
        ' string array
        If nameValues.Count > 1 Then
            'multiple array names
            isArray = nameValues.ElementAtOrDefault(0).Contains("{") AndAlso
                        Not nameValues.ElementAtOrDefault(0).IndexOf(ApplicationInformation.ArrayColumnSeparator, nameValues.ElementAtOrDefault(0).IndexOf("{")) < 0
        Else
            isArray = UserValuesManager.IsArrayString(nameValues.ElementAtOrDefault(0).TrimStart("="c))
        End If

        For cntr As Integer = 0 To nameValues.Count - 1
            Dim subVal = nameValues.ElementAtOrDefault(cntr)
            If isArray Then
                ' Array parts have every `="` marker removed, and each part except the last loses
                ' a trailing quote, so that the pieces join into one literal.
                subVal = subVal.Replace("=""", "")
                If cntr < nameValues.Count - 1 AndAlso subVal.EndsWith("""") Then
                    subVal = subVal.Substring(0, subVal.Length - 1)
                End If
                retval &= subVal
            Else
                ' Each non-array part is evaluated on its own, so a quoted text part yields its
                ' text and a formula part yields its result.
                retval &= application.Evaluate(subVal).ToString
            End If
        Next cntr

        ' The two leading and two trailing characters are removed before the array body is split
        ' on the column separator. Quoted separators are not treated as split points.
        If isArray Then

            ' Split
            Dim splitVal() As String = String_Split.Split(retval.Substring(2, retval.Length - 4), _
                                                     ApplicationInformation.ArrayColumnSeparator, _
                                                     StringSearchOption.RespectQuotes)

            Dim arrayValue As New ArrayList
            Const doubleDQ As String = """"""
            For Each val As String In splitVal
                ' Removes a lone double quote that sits between two non-quote characters. Doubled
                ' quotes are then collapsed, and "=" is prefixed so the element is evaluated as a
                ' formula. For example, the element "x" becomes ="x" and evaluates to x.
                Dim newVal = Regex.Replace(val, "([^""])""([^""])", "$1$2")
                newVal = "=" & newVal.Replace(doubleDQ, """")
                ' Keeps collapsing doubled quotes while the quote count is odd and doubled quotes
                ' remain.
                Do While newVal.Count(Function(character) character = """"c) Mod 2 = 1 And newVal.Contains(doubleDQ)
                    newVal = newVal.Replace(doubleDQ, """")
                Loop
PartEvaluated:
                Dim assValue = application.Evaluate(newVal)
                ' Evaluation errors are only traced. The error value is still added to the array.
                Trace.WriteLineIf(UserValuesManager.IsError(assValue, False), String.Format("GetLongString() - Error evaluating '{0}'", newVal))
                arrayValue.Add(assValue)
            Next

            ' Join back together again
            retval = retval.Substring(0, 2) & IEnumerable_ToCSVString.ToCSVString(arrayValue,
                                                                          True,
                                                                          Int32.MaxValue,
                                                                          ApplicationInformation.ArrayColumnSeparator,
                                                                          "Nothing",
                                                                          Nothing) & "}"

        End If

        ' For arrays, retval has been rebuilt from its original two leading characters, the
        ' evaluated elements joined as CSV with the column separator, and a closing "}".
        Return retval

    End Function

    ''' <summary>
    ''' Passes each cached name to ICOMReference.Release before discarding the list. The next access
    ''' to LongStringNames then rebuilds it.
    ''' </summary>
    Private Sub ClearUpLongStringNames()

        ' first clean up the cached long string names to prevent double checking
        If Not _longStringNames Is Nothing Then
            _longStringNames.ForEach(AddressOf ICOMReference.Release)
            _longStringNames = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Removes the existing indexed PARAM names in the active workbook, then writes one name per
    ''' range. The counter advances for every item, so the input [range, text, range] produces
    ''' PARAM01 and PARAM03.
    ''' </summary>
    Public Shared Sub SaveAutomationRanges(ranges As IEnumerable, application As IApplication)

        Dim cntr As Integer

        ' Now write the new ranges
        DeleteIndexedNames(application.ActiveWorkbook, PARAM)
        cntr = 0
        For Each workRange In ranges
            cntr += 1
            If TypeOf workRange Is IRange Then
                Dim rangeToAdd As IRange = DirectCast(workRange, IRange)
                rangeToAdd.ToString()
                application.ActiveWorkbook.Names.Add(Name:=PARAM & cntr.ToString("00"), _
                                                     RefersTo:=workRange, _
                                                     Visible:=DataObject.ForceShowNames)
            End If
        Next workRange

    End Sub

    ''' <summary>
    ''' For each sheet, clears and rewrites its three indexed names under the same counter. The
    ''' usedRange reference lets GetSheetsToAutomate find the sheet again.
    ''' </summary>
    Public Shared Sub SaveSheetsToAutomate(sheets As IDictionary(Of IWorksheet, AutomationSheet), application As IApplication)
        Dim cntr As Integer = 0
        For Each sheetToAutomate In sheets.Keys
            cntr += 1
            DeleteIndexedName(application.ActiveWorkbook, "xdif_SheetToAutomate", cntr)
            DeleteIndexedName(application.ActiveWorkbook, "xdif_AutomationType", cntr)
            DeleteIndexedName(application.ActiveWorkbook, "xdif_AutomationOutputName", cntr)

            Dim usedRng As IRange = sheetToAutomate.UsedRange
            application.ActiveWorkbook.Names _
                        .Add(Name:=SheetToAutomateName(cntr),
                             RefersTo:=usedRng,
                             Visible:=DataObject.ForceShowNames)
            application.ActiveWorkbook.Names.Add(Name:=SheetAutomationTypeName(cntr),
                                                 RefersTo:=sheets(sheetToAutomate).OutputType.ToString,
                                                 Visible:=DataObject.ForceShowNames)
            ' The output name is stored only when it is set and differs from the sheet's own name.
            ' GetAutomationOutputSheetName reads this name when the sheets are loaded.
            If Not String.IsNullOrEmpty(sheets(sheetToAutomate).OutputName) AndAlso
                sheets(sheetToAutomate).OutputName <> sheetToAutomate.Name Then
                application.ActiveWorkbook.Names _
                            .Add(Name:=AutomationOutputSheetName(cntr),
                                 RefersTo:=sheets(sheetToAutomate).OutputName,
                                 Visible:=DataObject.ForceShowNames)
            End If
        Next sheetToAutomate
        ' The first unused index is passed to DeleteIndexedNames, so names left from an earlier,
        ' longer list are cleared past the last written entry.
        cntr += 1
        DeleteIndexedNames(application.ActiveWorkbook, "xdif_SheetToAutomate", cntr)
        DeleteIndexedNames(application.ActiveWorkbook, "xdif_AutomationType", cntr)
        DeleteIndexedNames(application.ActiveWorkbook, "xdif_AutomationOutputName", cntr)
    End Sub

    ''' <summary>
    ''' The temporary manager is created only to resolve its worksheet and name, and the Using block
    ''' disposes it afterwards.
    ''' </summary>
    Public Shared Sub SaveUserDefinedName(uniqueId As String, userDefinedName As String, application As IApplication)
        ' The UserDefinedName
        Using manager As New NameManager(uniqueId, application)
            manager.Worksheet.Names.Add(manager.UserDefinedNameName, userDefinedName, DataObject.ForceShowNames)
        End Using
    End Sub

    ''' <summary>
    ''' Creates one manager per destination name found on the worksheet.
    ''' </summary>
    Public Shared Function GetNameManagers(worksheet As IWorksheet) As IList(Of NameManager)
        Dim retval = New List(Of NameManager)
        For Each workName In GetDestinationNames(worksheet)
            retval.Add(New NameManager(workName, worksheet))
        Next
        Return retval
    End Function

    ''' <summary>
    ''' A temporary manager is built only to check the refresh mode. A second, new manager is added
    ''' when the mode is Automatic.
    ''' </summary>
    Public Shared Function GetAutoRefreshNameManagers(names As INames) As IList(Of NameManager)
        Dim retval = New List(Of NameManager)
        For Each workName In GetDestinationNames(names)
            Dim tempManager = New NameManager(workName, names)
            If tempManager.GetRefreshMode = RefreshUpdateMode.Automatic Then
                retval.Add(New NameManager(workName, names))
            End If
        Next
        Return retval
    End Function

    ''' <summary>
    ''' Deferred query over SourceObject. Entries can be Nothing, because SourceObject may be
    ''' Nothing (as GetSourceObjectDesc handles).
    ''' </summary>
    Public Shared Function GetInsightObjects(worksheet As IWorksheet) As IEnumerable(Of XDIFObjectBase)
        Return (From item In GetNameManagers(worksheet) Select item.SourceObject)
    End Function

    ''' <summary>
    ''' Reads SheetToAutomate01, 02 and so on, stopping at the first missing index. Entries that do
    ''' not resolve to a worksheet are skipped, but counting continues. Two entries for the same
    ''' sheet make Dictionary.Add throw.
    ''' </summary>
    Public Shared Function GetSheetsToAutomate(workbook As IWorkbook) As IDictionary(Of IWorksheet, AutomationSheet)
        Dim retval = New Dictionary(Of IWorksheet, AutomationSheet)
        Dim cntr = 1
        Do Until workbook.Names(SheetToAutomateName(cntr)) Is Nothing
            Dim sheet = IName_RefersToWorksheet.RefersToWorksheet(workbook.Names(SheetToAutomateName(cntr)))
            If Not sheet Is Nothing Then
                Dim automationType = GetSheetAutomationType(workbook, cntr)
                Dim automationOutputName = GetAutomationOutputSheetName(workbook, cntr)
                retval.Add(sheet, New AutomationSheet(sheet.Name, automationType, automationOutputName))
            End If
            cntr += 1
        Loop

        Return retval

    End Function

    ''' <summary>
    ''' Runs backwards over the worksheet's names, deleting and disposing those that end with
    ''' SUPPRESSIONONTRIGGERS or that contain the prefix followed by 18 digits anywhere in the name.
    ''' </summary>
    Public Shared Sub DeleteAllXdifNames(worksheet As IWorksheet)

        Dim proxies As INames = worksheet.Names
        Dim proxy As IName
        For cntr As Integer = proxies.Count - 1 To 0 Step -1
            proxy = proxies.Item(cntr)
            Dim workName = proxy.Name

            If workName.EndsWith(SUPPRESSIONONTRIGGERS, StringComparison.Ordinal) OrElse
                Regex.IsMatch(workName, XDIFPrefix & "[0-9]{18}") Then
                proxy.Delete()
                DirectCast(proxy, IDisposable).Dispose()
            End If
        Next cntr

    End Sub

    ''' <summary>
    ''' Removes every workbook name that starts with the prefix or PARAM, working backwards so
    ''' RemoveAt does not skip entries.
    ''' </summary>
    Public Shared Sub DeleteAllXdifNames(workbook As IWorkbook)
        For cntr As Integer = workbook.Names.Count - 1 To 0 Step -1
            Dim nameName = workbook.Names(cntr).Name
            If nameName.StartsWith(XDIFPrefix) OrElse
                nameName.StartsWith(PARAM) Then
                workbook.Names.RemoveAt(cntr)
            End If
        Next cntr
    End Sub

    ''' <summary>
    ''' Renames a per-object name by taking the 18 characters that start four characters after the
    ''' prefix's position and putting newUniqueId in their place. A new name is added in the
    ''' original's scope, optionally with a new value. The old name is deleted only for
    ''' worksheet-scoped names, and any other parent throws ArgumentException.
    ''' </summary>
    Friend Shared Function UpdateName(name As IName, newUniqueId As String, Optional newValue As Object = Nothing) As IName
        Dim nameValue = If(newValue Is Nothing, name.Value, newValue)
        Dim nameName = name.Name

        ' now change the unique id
        Dim start As Integer = nameName.IndexOf(XDIFPrefix) + 4
        ' Splice out the old unique ID and splice in the new one
        Dim newName = nameName.Remove(start, 18)
        newName = newName.Insert(start, newUniqueId)
        Dim parent = name.Parent
        Dim retval As Interfaces.Excel.IName
        If TypeOf parent Is IWorkbook Then
            retval = DirectCast(parent, IWorkbook).Names.Add(Name:=newName, _
                                                             RefersTo:=nameValue, _
                                                             Visible:=DataObject.ForceShowNames)
        ElseIf TypeOf parent Is IWorksheet Then
            retval = DirectCast(parent, IWorksheet).Names.Add(Name:=newName, _
                                                             RefersTo:=nameValue, _
                                                             Visible:=DataObject.ForceShowNames)
            name.Delete()
        Else
            Throw New ArgumentException("Type Not Supported")
        End If

        Return retval

    End Function

#End Region

End Class
End Namespace
