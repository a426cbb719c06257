' Reads the settings of one workbook object, which are stored as defined names made of a prefix,
' the object's unique id and a suffix. Each value is the result of evaluating the name's formula
' through its worksheet or through the application. Most instance readers have a shared twin that
' builds a temporary NameManager from a unique id and an application and calls the instance
' method. Missing names give fixed defaults: False for flags, 0 for counts, -1 for the column hash
' and Nothing for names and objects. The destination-range helpers narrow a target range to the
' cells taken by a list's select items when those items form one unbroken line, and SourceObject
' caches the object that the stored type and key resolve to.
Imports System.Text.RegularExpressions
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Partial Public Class NameManager
    Implements IDisposable

    ''' <summary>
    ''' Resolves the select items for a list-like source from its connection's DB model, then passes
    ''' them to the three-argument overload. Pivot and PivotChild objects, non-list sources and
    ''' sources without a connection keep the target unchanged.
    ''' </summary>
    Private Function getFixedDestinationRange(target As IRange, sourceObject As XDIFObjectBase) As IRange
        Dim result As IRange = target

        If TypeOf (sourceObject) Is IList Then

            If Object_In.[In]([GetObjectType](), {XDIFObjectType.Pivot, XDIFObjectType.PivotChild}) Then

                Return result

            End If

            ' The stored user values become the argument collection for the connection lookup, so
            ' the connection can depend on this object's parameters.
            Dim args = Application.CreateArgumentCollection([GetUserValues]())

            Dim conn = ConnectionManager.GetConnection(sourceObject, args)

            ' Without a connection the DB model cannot be read, so no narrowing is possible.
            If conn Is Nothing Then

                Return result

            End If

            Dim dbModel = conn.GetDBModel()

            Dim selectItems = GetSelectItems(dbModel)

            Return getFixedDestinationRange(target, sourceObject, selectItems)

        Else

            Return result

        End If


    End Function

    ''' <summary>
    ''' Narrows the target to the span of the select items. Example: a List target covering rows 4
    ''' to 10 and columns 2 to 3, with items at rows 5, 6 and 7, gives rows 5 to 7 and columns 2 to
    ''' 3. Any failed check returns the target as passed.
    ''' </summary>
    Private Function getFixedDestinationRange(target As IRange, sourceObject As XDIFObjectBase, selectItems As SelectItemCollection) As IRange

        Dim result As IRange = target

        If TypeOf (sourceObject) Is IList Then

            Dim objectType = [GetObjectType]()

            ' Popup is excluded here as well as the pivot types, unlike in the first overload.
            If Object_In.[In](objectType, {XDIFObjectType.Pivot, XDIFObjectType.PivotChild, XDIFObjectType.Popup}) Then

                Return result

            End If

            Dim args = Application.CreateArgumentCollection([GetUserValues]())

            Dim conn = ConnectionManager.GetConnection(sourceObject, args)

            ' The connection is only checked for existence here, and a missing one stops the
            ' narrowing even when select items were supplied.
            If conn Is Nothing Then

                Return result

            End If

            If selectItems Is Nothing OrElse selectItems.Count = 0 Then

                Return result

            End If

            'Only fix if all items are in the same row / column
            If Not selectItems.All(Function(item) item.Range IsNot Nothing) Then
                ' The row and column checks below read Range.Row and Range.Column, so an item
                ' without a range stops the process before those reads.
                Return result
            End If

            If Not AreSelectItemsInLineWithRange(selectItems, target) Then
                Return result

            End If

            ' Both spans start from the target, and only the span that matches the object type is
            ' replaced later.
            Dim columnFirst = target.ColumnFirst
            Dim columnLast = target.ColumnLast
            Dim rowFirst = target.RowFirst
            Dim rowLast = target.RowLast

            'Check that every item follows in the same row / column
            If objectType = XDIFObjectType.List Then

                ' List items must sit on strictly consecutive rows in collection order. Rows 5, 6,
                ' 7 pass, but 5, 7 or 6, 5 return the target.
                Dim row = selectItems(0).Range.Row


                For i = 1 To selectItems.Count - 1

                    If selectItems(i).Range.Row = row + 1 Then
                        row = selectItems(i).Range.Row
                    Else
                        Return result
                    End If

                Next

            Else

                ' All other types must sit on strictly consecutive columns, checked the same way.
                Dim column = selectItems(0).Range.Column

                For i = 1 To selectItems.Count - 1

                    If selectItems(i).Range.Column = column + 1 Then
                        column = selectItems(i).Range.Column
                    Else
                        Return result
                    End If

                Next

            End If

            ' List replaces the row span and Filter or Popup replace the column span. Any other
            ' type keeps both spans, so the result is the target's own bounds rebuilt as a new
            ' range.
            Select Case objectType
                Case XDIFObjectType.List
                    rowFirst = selectItems.First.Range.Row
                    rowLast = selectItems.Last.Range.Row
                Case XDIFObjectType.Filter, XDIFObjectType.Popup
                    columnFirst = selectItems.First.Range.Column
                    columnLast = selectItems.Last.Range.Column
                Case Else

            End Select

            ' The arguments are passed in the order first row, last row, first column, last
            ' column.
            result = Worksheet.Range(rowFirst, rowLast, columnFirst, columnLast)

            Return result

        Else

            Return result

        End If

    End Function


    ''' <summary>
    ''' Fixing defaults to on.
    ''' </summary>
    Public Shared Function GetDestinationRange(uniqueId As String, application As IApplication) As IRange

        Return GetDestinationRange(uniqueId, application, True)

    End Function

    Public Shared Function GetDestinationRange(uniqueId As String, application As IApplication, fixIfRequired As Boolean) As IRange

        ' The manager is disposed once the instance call returns. The returned range is not owned
        ' by the manager.
        Using manager As New NameManager(uniqueId, application)

            Return manager.GetDestinationRange(fixIfRequired)

        End Using

    End Function


    Friend Function GetObjectIName() As IName
        ' The source object's name is the prefix, the id and "_SourceObject", looked up only among
        ' this worksheet's names.
        Dim fullObjectName As String = XDIFPrefix + UniqueId + "_SourceObject"
        Return Worksheet.Names.Item(fullObjectName)

    End Function

    Friend Shared Function GetObjectIName(uniqueId As String, application As IApplication) As IName

        Dim manager As New NameManager(uniqueId, application)

        Return manager.GetObjectIName

    End Function

    Public Function GetObjectName() As String
        ' Builds a second manager through the shared GetObjectIName instead of calling this
        ' instance's GetObjectIName. It evaluates the name's formula to get the object key as
        ' text.
        Return Convert.ToString(Application.Evaluate(GetObjectIName(UniqueId, Application).Value))

    End Function

    Public Shared Function GetObjectName(uniqueId As String, application As IApplication) As String

        Dim manager As New NameManager(uniqueId, application)

        Return Convert.ToString(application.Evaluate(manager.GetObjectIName.Value))

    End Function

    Public Function GetUserDefinedName() As String
        ' This suffix uses a double underscore, unlike the single-underscore suffixes of the other
        ' settings.
        Dim fullObjectName As String = XDIFPrefix + UniqueId + "__userDefinedName"
        Dim name = Worksheet.Names.Item(fullObjectName)

        If name Is Nothing Then
            Return Nothing
        End If

        Return GetUserDefinedName(name)

    End Function

    Public Shared Function GetUserDefinedName(uniqueId As String, application As IApplication) As String
        Dim fullObjectName As String = XDIFPrefix + uniqueId + "__userDefinedName"
        ' The worksheet is found through a temporary manager, because a shared method has no
        ' instance worksheet.
        Dim name = GetWorksheet(uniqueId, application).Names.Item(fullObjectName)

        If name Is Nothing Then
            Return Nothing
        End If

        Return GetUserDefinedName(name)

    End Function


    ''' <summary>
    ''' Evaluates the name in its own scope: sheet-scoped names through their parent worksheet,
    ''' other names through the name's application. A Nothing name returns Nothing.
    ''' </summary>
    Public Shared Function GetUserDefinedName(name As IName) As String

        Dim result As String = Nothing

        If name Is Nothing = False Then

            Dim udName As Object = Nothing

            If TypeOf name.Parent Is IWorksheet Then
                udName = CType(name.Parent, IWorksheet).Evaluate(name.Value)
            Else
                udName = name.Application.Evaluate(name.Value)
            End If

            ' The evaluated Object is assigned to a String, so a non-string result is converted
            ' implicitly here.
            result = udName


        End If

        Return result

    End Function

    Public Function GetNewUserDefinedName() As String

        Return GetUniqueUserDefinedName(SourceObject.DisplayName, Worksheet)

    End Function


    ''' <summary>
    ''' Collects the user-defined names already on the worksheet, then adds a numeric suffix until
    ''' the candidate is unused. Example: "Sales" with "Sales 1" and "Sales 2" taken gives "Sales
    ''' 3".
    ''' </summary>
    Public Shared Function GetUniqueUserDefinedName(userDefinedName As String, worksheet As IWorksheet) As String

        Dim result = userDefinedName
        Dim counter As Integer = 1

        Dim userNames As New List(Of String)

        For Each name In worksheet.Names

            If NameIsUserDefinedName(name) Then

                userNames.Add(GetUserDefinedName(name))

            End If

        Next

        ' The suffix is always added, so the first candidate is "Name 1" even when the bare name
        ' is free.
        result &= " " & counter

        While userNames.Contains(result)

            counter += 1

            ' Removes the previous counter and its space before adding the new one. Going from 9
            ' to 10, two characters are cut from "Sales 9" and " 10" is added, giving "Sales 10".
            result = result.Substring(0, result.Length - ((counter - 1).ToString.Length + 1)) & " " & counter.ToString

        End While

        Return result

    End Function


    ''' <summary>
    ''' Builds display text: Pivot and PivotChild share one label, List and Filter share another,
    ''' and any other type uses its enum member name.
    ''' </summary>
    Public Function GetObjectTypeString() As String

        Dim result As String = String.Empty
        Dim objectType = GetObjectType()

        Select Case objectType

            Case XDIFObjectType.Pivot, XDIFObjectType.PivotChild
                result = "Pivot Table"

            Case XDIFObjectType.List, XDIFObjectType.Filter
                result = "List"

            Case XDIFObjectType.Popup
                result = "Popup"

            Case Else
                result = objectType.ToString

        End Select

        Return result

    End Function

    ''' <summary>
    ''' A missing "_ObjectType" name leaves the enum at its default zero value.
    ''' </summary>
    Public Function GetObjectType() As XDIFObjectType

        Dim fullObjectName As String = XDIFPrefix + UniqueId + "_ObjectType"
        Dim name As IName = Worksheet.Names.Item(fullObjectName)
        Dim type As XDIFObjectType = Nothing

        If IsNothing(name) = False Then

            Dim XDiffType As Object = Nothing

            ' Sheet-scoped names are evaluated on their sheet, other names through this manager's
            ' Application.
            If TypeOf name.Parent Is IWorksheet Then
                XDiffType = CType(name.Parent, IWorksheet).Evaluate(name.Value)
            Else
                XDiffType = Me.Application.Evaluate(name.Value)
            End If

            Dim nameValue As String = XDiffType.ToString

            ' type.GetType() yields the XDIFObjectType type. Enum.Parse throws when the evaluated
            ' text matches no member.
            type = [Enum].Parse(type.GetType, nameValue)

        End If

        Return type

    End Function

    Public Shared Function GetObjectType(uniqueId As String, application As IApplication) As XDIFObjectType

        Return New NameManager(uniqueId, application).GetObjectType()

    End Function

    ''' <summary>
    ''' Returns an empty nullable when there is no plane name. The stored name is always evaluated
    ''' on this worksheet, whatever its scope.
    ''' </summary>
    Public Function GetPlane() As Plane?

        Dim result As New Plane?

        Dim name = GetPlaneName()

        If name IsNot Nothing Then

            Dim planeText As String = Worksheet.Evaluate(name.Value).ToString()

            result = [Enum].Parse(GetType(Plane), planeText)

        End If

        Return result

    End Function

    Public Function GetObjectTypeName() As String

        Dim fullObjectName As String = XDIFPrefix + UniqueId + "_ObjectType"

        ' The name must exist, because its Name is read without a check. The returned value is the
        ' full defined-name text, not its value.
        Return Worksheet.Names.Item(fullObjectName).Name

    End Function

    Public Shared Function GetObjectTypeName(uniqueId As String, application As IApplication) As String

        Return New NameManager(uniqueId, application).GetObjectTypeName()

    End Function

    ''' <summary>
    ''' Unlike the other overloads, this one returns the IName itself, found through the shared name
    ''' builder.
    ''' </summary>
    Public Shared Function GetObjectTypeName(worksheet As IWorksheet, uniqueId As String) As IName

        Dim name As String = NameManager.ObjectTypeName(uniqueId)
        Dim theName = worksheet.Names.Item(name)

        Return theName

    End Function


    ''' <summary>
    ''' The evaluated value is upper-cased and compared to "TRUE", so any letter case of true
    ''' counts. Any other text, or a missing name, gives False. The flag readers below follow the
    ''' same pattern.
    ''' </summary>
    Public Function GetApplyDefaultTableStyleParam() As Boolean

        If Worksheet.Names.Item(Me.ApplyDefaultTableStyleName) IsNot Nothing Then

            Return Application.Evaluate(Worksheet.Names.Item(Me.ApplyDefaultTableStyleName).Value).ToString().ToUpper = "TRUE"

        Else

            Return False

        End If

    End Function

    Public Shared Function GetApplyDefaultTableStyleParam(uniqueId As String, application As IApplication) As Boolean

        Return New NameManager(uniqueId, application).GetApplyDefaultTableStyleParam()

    End Function

    ''' <summary>
    ''' A missing name gives -1. CType throws on text that is not numeric, whereas the count readers
    ''' below fall back to 0.
    ''' </summary>
    Public Function GetColumnHashCode() As Integer

        If Worksheet.Names.Item(Me.ColumnHashCodeName) IsNot Nothing Then

            Return CType(Application.Evaluate(Worksheet.Names.Item(Me.ColumnHashCodeName).Value).ToString(), Integer)

        Else

            Return -1

        End If

    End Function

    Public Shared Function GetColumnHashCode(uniqueId As String, application As IApplication) As Integer

        Return New NameManager(uniqueId, application).GetColumnHashCode()

    End Function

    Public Function GetShowColumnHeaders() As Boolean

        If Worksheet.Names.Item(Me.ShowColumnHeaders) IsNot Nothing Then

            Return Application.Evaluate(Worksheet.Names.Item(Me.ShowColumnHeaders).Value).ToString().ToUpper = "TRUE"

        Else

            Return False

        End If

    End Function

    Public Shared Function GetShowColumnHeaders(uniqueId As String, application As IApplication) As Boolean

        Return New NameManager(uniqueId, application).GetShowColumnHeaders()

    End Function

    Public Function GetAutoFormat() As Boolean

        If Worksheet.Names.Item(Me.AutoFormat) IsNot Nothing Then

            Return Application.Evaluate(Worksheet.Names.Item(Me.AutoFormat).Value).ToString().ToUpper = "TRUE"

        Else

            Return False

        End If

    End Function


    ''' <summary>
    ''' The shared name differs from the instance GetAutoFormat it calls.
    ''' </summary>
    Public Shared Function GetTableAutoFormat(uniqueId As String, application As IApplication) As Boolean

        Return New NameManager(uniqueId, application).GetAutoFormat()

    End Function

    Public Function GetAutoFilter() As Boolean

        If Worksheet.Names.Item(Me.AutoFilter) IsNot Nothing Then

            Return Application.Evaluate(Worksheet.Names.Item(Me.AutoFilter).Value).ToString().ToUpper = "TRUE"

        Else

            Return False

        End If


    End Function

    Public Shared Function GetAutoFilter(uniqueId As String, application As IApplication) As Boolean

        Return New NameManager(uniqueId, application).GetAutoFilter()

    End Function

    ''' <summary>
    ''' Integer.TryParse leaves val at 0 when it fails, so a missing name and text that cannot be
    ''' parsed both give 0.
    ''' </summary>
    Public Function GetDataRowCount() As Integer

        Dim val As Integer
        If Worksheet.Names.Item(Me.DataRowCountName) IsNot Nothing Then

            Integer.TryParse(Application.Evaluate(Worksheet.Names.Item(Me.DataRowCountName).Value).ToString(), val)

        Else

            val = 0

        End If

        Return val

    End Function

    Public Function GetAboveLeft() As Boolean

        If Worksheet.Names.Item(Me.AboveLeftName) IsNot Nothing Then

            Return Application.Evaluate(Worksheet.Names.Item(Me.AboveLeftName).Value).ToString().ToUpper = "TRUE"

        Else

            Return False

        End If


    End Function

    Public Shared Function GetAboveLeft(uniqueId As String, application As IApplication) As Boolean

        Return New NameManager(uniqueId, application).GetAboveLeft()

    End Function

    ''' <summary>
    ''' Takes the worksheet directly and returns the IName found through the shared name builder,
    ''' not an evaluated value.
    ''' </summary>
    Public Shared Function GetAboveLeftName(worksheet As IWorksheet, uniqueId As String) As IName

        Dim name = NameManager.AboveLeftName(uniqueId)
        Dim theName = worksheet.Names.Item(name)

        Return theName


    End Function

    Public Shared Function GetAboveLeftCellsName(worksheet As IWorksheet, uniqueId As String) As IName

        Dim name = NameManager.AboveLeftCellsName(uniqueId)
        Dim theName = worksheet.Names.Item(name)

        Return theName

    End Function

    ''' <summary>
    ''' Reads the count with the same TryParse pattern, so a missing name or text that cannot be
    ''' parsed gives 0.
    ''' </summary>
    Public Function GetAboveLeftCells() As Integer

        Dim val As Integer
        If Worksheet.Names.Item(Me.AboveLeftCellsName) IsNot Nothing Then

            Integer.TryParse(Application.Evaluate(Worksheet.Names.Item(Me.AboveLeftCellsName).Value).ToString(), val)

        Else

            val = 0

        End If

        Return val

    End Function

    Public Shared Function GetAboveLeftCells(uniqueId As String, application As IApplication) As Integer

        Return New NameManager(uniqueId, application).GetAboveLeftCells()

    End Function

    Public Shared Function GetBelowRightName(worksheet As IWorksheet, uniqueId As String) As IName

        Dim name = NameManager.BelowRightName(uniqueId)
        Dim theName = worksheet.Names.Item(name)

        Return theName

    End Function


    Public Function GetBelowRight() As Boolean

        If Worksheet.Names.Item(Me.BelowRightName) IsNot Nothing Then

            Return Application.Evaluate(Worksheet.Names.Item(Me.BelowRightName).Value).ToString().ToUpper = "TRUE"

        Else

            Return False

        End If

    End Function

    Public Shared Function GetBelowRight(uniqueId As String, application As IApplication) As Boolean

        Return New NameManager(uniqueId, application).GetBelowRight()

    End Function

    Public Shared Function GetBelowRightCellsName(worksheet As IWorksheet, uniqueId As String) As IName

        Dim name = NameManager.BelowRightCellsName(uniqueId)
        Dim theName = worksheet.Names.Item(name)

        Return theName


    End Function

    ''' <summary>
    ''' Reads the count with the same TryParse pattern, so a missing name or text that cannot be
    ''' parsed gives 0.
    ''' </summary>
    Public Function GetBelowRightCells() As Integer
        Dim val As Integer

        If Worksheet.Names.Item(Me.BelowRightCellsName) IsNot Nothing Then

            Integer.TryParse(Application.Evaluate(Worksheet.Names.Item(Me.BelowRightCellsName).Value).ToString(), val)

        Else

            val = 0

        End If

        Return val

    End Function

    Public Shared Function GetBelowRightCells(uniqueId As String, application As IApplication) As Integer

        Return New NameManager(uniqueId, application).GetBelowRightCells()

    End Function

    ''' <summary>
    ''' The version rule is applied first. After that, only a String result from the stored mode
    ''' name is parsed. A missing name or a non-string result falls back to type defaults, for
    ''' example Manual for a List and Automatic for a Popup.
    ''' </summary>
    Public Function GetRefreshMode() As RefreshUpdateMode

        Dim smartViewVersion = GetSavedSmartViewVersion()
        Dim objectType = GetObjectType()

        ' Pivots saved by 4.9 or earlier, such as 3.2 or 3.10, match and are always Automatic,
        ' whatever the saved name says. A version like 4.10 does not match.
        If (smartViewVersion.Major < 4 OrElse (smartViewVersion.Major = 4 AndAlso smartViewVersion.Minor <= 9)) AndAlso
            (objectType = XDIFObjectType.Pivot OrElse objectType = XDIFObjectType.PivotChild) Then

            Return RefreshUpdateMode.Automatic

        End If


        Dim value As Object = Nothing

        Dim nameObj = Worksheet.Names.Item(RefreshModeName)
        If nameObj IsNot Nothing Then
            value = Application.Evaluate(nameObj.Value)
        End If

        If TypeOf (value) Is String Then

            ' Enum.Parse throws when the stored text names no RefreshUpdateMode member.
            Return [Enum].Parse(GetType(RefreshUpdateMode), value.ToString)

        Else

            If objectType = XDIFObjectType.Popup OrElse
                objectType = XDIFObjectType.Pivot OrElse
                objectType = XDIFObjectType.PivotChild Then

                Return RefreshUpdateMode.Automatic

            End If

            Return RefreshUpdateMode.Manual

        End If


    End Function

    Public Shared Function GetRefreshMode(uniqueId As String, application As IApplication) As RefreshUpdateMode

        Dim manager As New NameManager(uniqueId, application)

        Return manager.GetRefreshMode()

    End Function


    ''' <summary>
    ''' String-valued names are read through GetLongString using the name's Name, so text spread
    ''' over several names is rejoined. Other values pass their raw Value. Each value is then
    ''' resolved by UserValuesManager.
    ''' </summary>
    Public Function GetResolvedUserValues() As IEnumerable(Of Object)

        Dim result As New List(Of Object)

        For Each name As IName In GetUserValueNames(Worksheet, UniqueId)

            If TypeOf name.Value Is String Then
                result.Add(UserValuesManager.ResolveValue(GetLongString(name.Name), Nothing, False))
            Else
                result.Add(UserValuesManager.ResolveValue(name.Value, Nothing, False))
            End If

        Next

        Return result

    End Function

    Public Shared Function GetResolvedUserValues(uniqueId As String, application As IApplication) As IEnumerable(Of Object)

        Dim manager As New NameManager(uniqueId, application)

        Return manager.GetResolvedUserValues()


    End Function


    ''' <summary>
    ''' Evaluates the source object name to get a key, then chooses the manager by the stored object
    ''' type. A missing name returns Nothing, and a type not listed throws NotImplementedException.
    ''' </summary>
    Public Function GetSourceObject() As XDIFObjectBase
        Dim name As IName = GetObjectIName()

        If name Is Nothing Then
            Return Nothing
        End If

        Dim value As String = Application.Evaluate(name.Value).ToString()


        Select Case GetObjectType()

            Case XDIFObjectType.List, XDIFObjectType.Filter, XDIFObjectType.Popup, XDIFObjectType.Pivot, XDIFObjectType.FlattenedPivotTable, XDIFObjectType.PivotChild, XDIFObjectType.HeaderRowList, XDIFObjectType.HeaderColumnList, XDIFObjectType.ValidationList
                Return ListManager.GetList(value)

            Case XDIFObjectType.Table
                Return TableManager.Tables(value)

            Case XDIFObjectType.Visualisation
                Return VisualisationManager.Visualisations(value)

            Case Else
                Throw New System.NotImplementedException()

        End Select

    End Function

    ''' <summary>
    ''' Lazily caches GetSourceObject. A Nothing result is not cached, so each access repeats the
    ''' lookup until an object is found.
    ''' </summary>
    Public ReadOnly Property SourceObject As XDIFObjectBase
        Get
            If _sourceObject Is Nothing Then
                _sourceObject = GetSourceObject()
            End If
            Return _sourceObject
        End Get
    End Property

    Public Shared Function GetSourceObject(uniqueId As String, application As IApplication) As XDIFObjectBase

        Dim manager As New NameManager(uniqueId, application)

        Return manager.SourceObject


    End Function
    ''' <summary>
    ''' Returns text forms of the user values. Error text becomes "=". With removeQuotes, string
    ''' values lose their double quotes unless the stripped text evaluates to an error; for example
    ''' a quoted 5 becomes "5". Other values are rejoined from long-string parts when there are at
    ''' least two.
    ''' </summary>
    Public Function GetUnresolvedUserValues(Optional removeQuotes As Boolean = False) As IList(Of String)

        Dim result As New List(Of String)

        For Each uvName As IName In GetUserValueNames(Worksheet, UniqueId)

            Dim value As String

            'Error text
            If Regex.IsMatch(uvName.Value, xlErrorRegex) Then
                value = "="

            ElseIf removeQuotes AndAlso TypeOf uvName.Value Is String Then

                'Strip quotes
                Dim str = uvName.Value.ToString.Replace("""", "")

                ' The stripped text is evaluated through ExcelProviders.Application, not this
                ' manager's Application.
                If UserValuesManager.IsError(ExcelProviders.Application.Evaluate(str), False) Then
                    value = uvName.Value.ToString

                Else
                    value = str

                End If

            Else

                Dim longNames = Me.GetLongStringNames(uvName.Name)

                If longNames.HasAtLeast(2) Then
                    value = GetLongString(longNames, Application)

                Else
                    value = uvName.Value.ToString

                End If

            End If

            result.Add(value)


        Next

        Return result

    End Function

    ''' <summary>
    ''' Gets raw user object values
    ''' </summary>
    ''' <remarks>Does not handle spillover long strings. </remarks>
    Public Function GetUserObjects() As IEnumerable(Of Object)

        Dim result As New List(Of Object)

        For Each uvName As IName In GetUserValueNames(Worksheet, UniqueId)

            Dim value As Object

            'Error text
            If Regex.IsMatch(uvName.Value, xlErrorRegex) Then
                value = "="
            Else
                value = Application.Evaluate(uvName.Value)
            End If

            result.Add(value)

        Next

        Return result

    End Function

    Public Shared Function GetUnresolvedUserValues(uniqueId As String, application As IApplication, Optional removeQuotes As Boolean = False) As IList(Of String)

        Dim manager As New NameManager(uniqueId, application)

        Return manager.GetUnresolvedUserValues(removeQuotes)

    End Function

    Public Shared Function GetUserValues(uniqueId As String, application As IApplication) As IEnumerable(Of Object)

        Dim manager As New NameManager(uniqueId, application)

        Return manager.GetUserValues()

    End Function


    ''' <summary>
    ''' Uses the cached _names collection when present, otherwise the worksheet. The value readers
    ''' in this file always query the worksheet directly.
    ''' </summary>
    Public Function GetUserValueNames() As IList(Of IName)

        If _names Is Nothing Then

            Return GetUserValueNames(Worksheet, UniqueId)

        Else

            Return GetUserValueNames(_names, UniqueId)

        End If

    End Function

    ''' <summary>
    ''' Evaluates each user value. Range results are replaced by the formula text, string results
    ''' are rebuilt through GetLongString, and numbers or booleans are returned as evaluated.
    ''' </summary>
    Public Function GetUserValues() As IEnumerable(Of Object)

        Dim result As New List(Of Object)

        For Each uvName As IName In GetUserValueNames(Worksheet, UniqueId)

            Dim value As Object

            'Error text
            If Regex.IsMatch(uvName.Value, xlErrorRegex) Then
                value = "="
            Else
                value = Application.Evaluate(uvName.Value)

                If TypeOf value Is IRange Then

                    'Avoid range evaluation pulling values from ranges e.g. for numeric columns in the schedule defintions
                    value = uvName.Value

                ElseIf TypeOf value Is String Then

                    value = GetLongString(uvName.Name)

                End If

            End If

            result.Add(value)

        Next

        Return result

    End Function

    ''' <summary>
    ''' Lists the parameter names in the order the parameter-name names are returned.
    ''' </summary>
    Public Function GetParameterNames() As IList(Of String)

        Dim result As New List(Of String)

        For Each uvName As IName In GetParameterNameNames(Worksheet, UniqueId)

            ' A name's value is its formula (="Region"); the parameter's name is what it gives.
            result.Add(Convert.ToString(Worksheet.Evaluate(uvName.Value)))

        Next

        Return result


    End Function

    ''' <summary>
    ''' Looks the name up on the worksheet's Parent names rather than on the sheet, unlike the other
    ''' lookups here.
    ''' </summary>
    Public Function GetValidationListName() As IName
        Dim name As String = NameManager.ValidationListRangeName(UniqueId)

        Return Me.Worksheet.Parent.Names.Item(name)

    End Function

    Public Shared Function GetValidationListName(uniqueId As String, application As IApplication) As IName

        Dim nameManager As New NameManager(uniqueId, application)

        Return nameManager.GetValidationListName()

    End Function


    ''' <summary>
    ''' Exposes the worksheet that a manager resolves for the given id.
    ''' </summary>
    Public Shared Function GetWorksheet(uniqueId As String, application As IApplication) As IWorksheet

        Dim manager As New NameManager(uniqueId, application)

        Return manager.Worksheet

    End Function


End Class
End Namespace
