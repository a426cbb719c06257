' Stores and reads a report object's settings as Excel defined names on a worksheet, and rebuilds
' its select items from those names. Budget settings are written to the active sheet as numbered
' range names plus scalar names. Each select-item property lives in its own family of names, built
' from a shared prefix, the unique id, a per-property suffix and a two-digit index. GetSelectItems
' reads every family through one LazyNamesCollection and joins the lists by position into
' SelectItem objects. It then reorders them by where their ranges sit on the sheet. Dispose runs
' ClearUpLongStringNames once, and only when disposing explicitly.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Partial Public Class NameManager
    Implements IDisposable

#Region "Budget Settings"
#End Region

    ''' <summary>
    ''' Budget ranges are cleared first so that names from an earlier, longer list cannot survive.
    ''' Budget and period are written only when supplied. The nominal/account setting and both
    ''' lengths are always written, even when the range lists are Nothing.
    ''' </summary>
    Public Shared Sub SaveBudgetRanges(nominalRanges As ICollection(Of IRange), accountRanges As ICollection(Of IRange), nomAccountSetting As String, budget As IRange, period As IRange, nominalLength As Integer, accountLength As Integer)
        ClearBudgetRanges(ExcelProviders.Application)

        If nominalRanges IsNot Nothing Then
            For uvs As Integer = 0 To nominalRanges.Count - 1
                Dim nr As Object = nominalRanges(uvs)
                ' A string that ExcelReferenceManager does not recognise as a reference goes
                ' through GetNameFriendlyString before it is stored. Range objects and recognised
                ' references are stored as given.
                If TypeOf nr Is String AndAlso Not ExcelReferenceManager.ContainsReference(nr.ToString()) Then
                    nr = GetNameFriendlyString(nr)
                End If

                ' Numbering starts at 01: uvs = 2 gives _nominalRangeName & "03". The "00" format
                ' pads to two digits, so index 99 gives "100" with three digits.
                ExcelProviders.Application.ActiveSheet.Names.Add(_nominalRangeName & (uvs + 1).ToString("00"), nr, DataObject.ForceShowNames)
            Next
        End If

        If accountRanges IsNot Nothing Then
            For uvs As Integer = 0 To accountRanges.Count - 1
                Dim ar As Object = accountRanges(uvs)
                If TypeOf ar Is String AndAlso Not ExcelReferenceManager.ContainsReference(ar.ToString()) Then
                    ar = GetNameFriendlyString(ar)
                End If
                ExcelProviders.Application.ActiveSheet.Names.Add(_accountRangeName & (uvs + 1).ToString("00"), ar, DataObject.ForceShowNames)
            Next
        End If

        If budget IsNot Nothing Then ExcelProviders.Application.ActiveSheet.Names.Add(_budgetRangeName, budget, DataObject.ForceShowNames)

        If period IsNot Nothing Then ExcelProviders.Application.ActiveSheet.Names.Add(_periodRangeName, period, DataObject.ForceShowNames)

        ExcelProviders.Application.ActiveSheet.Names.Add(_nomAccountSettingName, nomAccountSetting, DataObject.ForceShowNames)

        ExcelProviders.Application.ActiveSheet.Names.Add(_nomLengthName, nominalLength, DataObject.ForceShowNames)
        ExcelProviders.Application.ActiveSheet.Names.Add(_accLengthName, accountLength, DataObject.ForceShowNames)
    End Sub

#Region "Select Statement Things"
    ''' <summary>
    ''' Builds a throwaway NameManager for the given id and application and returns its list for the
    ''' index.
    ''' </summary>
    Public Shared Function GetSelectItemUserValuesList(uniqueId As String, application As IApplication, index As Integer) As IList(Of String)
        Dim nm As New NameManager(uniqueId, application)
        Return nm.GetSelectItemUserValueList(index)
    End Function

    ''' <summary>
    ''' Each matching name's value is evaluated in the application. A range result is reduced to its
    ''' address with both row and column absolute. Any other result is added as ToString, in the
    ''' order the worksheet enumerates its names.
    ''' </summary>
    Public Function GetSelectItemUserValueList(index As Integer) As IList(Of String)
        Dim toReturn As New List(Of String)()

        'Add in any select item range names
        For Each r As IName In GetSelectItemUserValueListNames(Worksheet, index)
            Dim v As Object = Application.Evaluate(r.Value)

            If TypeOf v Is IRange Then
                v = DirectCast(v, IRange).Address(True, True)
            End If

            toReturn.Add(v.ToString())
        Next

        Return toReturn
    End Function

    ''' <summary>
    ''' Returns an empty list when no worksheet was found, so callers can iterate without a null
    ''' check.
    ''' </summary>
    Private Function GetSelectItemUserValueListNames(worksheet As IWorksheet, index As Integer) As IList(Of IName)
        Dim toReturn As New List(Of IName)

        If worksheet IsNot Nothing Then
            For Each n As IName In worksheet.Names
                If NameIsSelectItemUserValue(n, index) Then toReturn.Add(n)
            Next
        End If

        Return toReturn
    End Function

    Private Function NameIsSelectItemUserValue(name As IName, index As Integer) As Boolean
        With name.Name
            ' Substring tests, not equality. The name must contain both the indexed column name
            ' (base & "01" for index 1) and the user-value marker.
            Return .Contains(SelectItemColumnName & index.ToString("00")) And .Contains(SelectItemUserValueName)
        End With
    End Function

    ''' <summary>
    ''' NOTE: Because of the restricions of Excel names, the select items can be messed up if a formula is used with quotes (")
    ''' WHEN PARSING, this function uses the xlErrorRegex to enable the formulae to work around this, but unsure about the side effects - needs testing
    ''' </summary>
    ''' <param name="index">Select Item index</param>
    ''' <returns>List of string, one entry for each user value</returns>
    Public Function GetSelectItemUnresolvedUserValueList(index As Integer, Optional removeQuotes As Boolean = False) As IList(Of String)
        ' Names whose value matches xlErrorRegex come back as "=". GetSelectItems later turns "="
        ' into an empty function formula. With removeQuotes, double quotes are stripped and the
        ' stripped text is kept only if evaluating it gives no error; otherwise the raw value is
        ' returned.
        Dim l As New List(Of String)

        For Each n As IName In GetSelectItemUserValueListNames(Worksheet, index)
            If Regex.IsMatch(n.Value, xlErrorRegex) Then
                l.Add("=")
            ElseIf removeQuotes AndAlso TypeOf n.Value Is String Then
                Dim t As String = n.Value.ToString().Replace("""", "")

                If UserValuesManager.IsError(ExcelProviders.Application.Evaluate(t), False) Then
                    l.Add(n.Value.ToString())
                Else
                    l.Add(t)
                End If
            Else
                l.Add(n.Value.ToString())
            End If
        Next

        Return l
    End Function

    ''' <summary>
    ''' Scans every name on the sheet and returns True as soon as any name contains the id as a
    ''' substring.
    ''' </summary>
    Private Shared Function WorksheetContainsUniqueId(worksheet As IWorksheet, uniqueId As String) As Boolean
        With worksheet.Names
            For i As Integer = 0 To .Count - 1
                If .Item(i).Name.Contains(uniqueId) Then Return True
            Next
        End With

        Return False
    End Function

    ''' <summary>
    ''' Searches the active workbook first and only then the other open workbooks. It skips the one
    ''' whose name matches the active workbook and stops at the first hit. The result comes from the
    ''' ByRef worksheet, not the inner call's return.
    ''' </summary>
    Private Function TryFindWorksheet(uniqueId As String, ByRef result As IWorksheet) As Boolean
        Dim active = Application.ActiveWorkbook
        If Not TryFindWorksheet(uniqueId, active, result) Then
            For Each wb In Application.Workbooks
                If wb.Name <> active.Name Then
                    If TryFindWorksheet(uniqueId, wb, result) Then Exit For
                End If
            Next
        End If
        Return result IsNot Nothing
    End Function

    ''' <summary>
    ''' Prefers the first sheet that has a destination-range name. Only when none does is the first
    ''' sheet with a name containing the unique id used. The found sheet is returned as a clone.
    ''' </summary>
    Private Function TryFindWorksheet(uniqueId As String, workbook As IWorkbook, ByRef result As IWorksheet) As Boolean
        '2016-10-21 changed function to find the sheet with the dest range
        Dim r = workbook.Worksheets.FirstOrDefault(Function(ws) ws.Names.Any() AndAlso (ws.Names(DestinationRangeName) IsNot Nothing))
        If r Is Nothing Then
            r = workbook.Worksheets.FirstOrDefault(Function(ws) WorksheetContainsUniqueId(ws, uniqueId))
        End If

        result = If(r Is Nothing, Nothing, r.Clone())

        Return result IsNot Nothing
    End Function

#End Region

#Region "IDisposable Support"

    ''' <summary>
    ''' disposedValue is set after the check, so later calls do nothing. Names are cleared only on
    ''' an explicit Dispose (disposing = True).
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ClearUpLongStringNames()
            End If
        End If
        disposedValue = True

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Tells the garbage collector not to run a finalizer for this instance, because cleanup
        ' has already run.
        GC.SuppressFinalize(Me)
    End Sub

#End Region


#Region "Select Item Selection"
    ' === GET SELECT ITEM VALUES
    Public Function GetDataObject() As DataObject
        ' Delegates to the factory, passing this manager's unique id, its object type and the
        ' application.
        Return DataObjectFactory.GetDataObject(UniqueId, Me.GetObjectType(), Application)
    End Function

#Region "Select Item Get values"
    ''' <summary>
    ''' Each name property comes in two forms. The base form is XDIFPrefix &amp; _uniqueId &amp;
    ''' suffix. The indexed form appends the two-digit index, so index 3 gives base &amp; "03".
    ''' </summary>
    Private ReadOnly Property SelectItemAggregateName(index As Integer) As String
        Get
            Return Me.SelectItemAggregateName & index.ToString("00")
        End Get
    End Property

    Private ReadOnly Property SelectItemAggregateName As String
        Get
            Return XDIFPrefix & _uniqueId & _selectItemDBAggregateSuffix
        End Get
    End Property

    Private ReadOnly Property SelectItemFormulaName(index As Integer) As String
        Get
            Return Me.SelectItemFormulaName & index.ToString("00")
        End Get
    End Property

    Private ReadOnly Property SelectItemFormulaName As String
        Get
            Return XDIFPrefix & _uniqueId & _selectItemColumnFormulaSuffix
        End Get
    End Property

    Private ReadOnly Property SelectItemTypeName(index As Integer) As String
        Get
            Return Me.SelectItemTypeName & index.ToString("00")
        End Get
    End Property

    Private ReadOnly Property SelectItemTypeName As String
        Get
            Return XDIFPrefix & _uniqueId & _selectItemTypeSuffix
        End Get
    End Property

    Private ReadOnly Property SelectItemRangeName(index As Integer) As String
        Get
            Return Me.SelectItemRangeName & index.ToString("00")
        End Get
    End Property

    Private ReadOnly Property SelectItemRangeName As String
        Get
            Return XDIFPrefix & _uniqueId & _selectItemRangeSuffix
        End Get
    End Property

    Private ReadOnly Property SelectItemColumnName(index As Integer) As String
        Get
            Return Me.SelectItemColumnName & index.ToString("00")
        End Get
    End Property

    Private ReadOnly Property SelectItemColumnName As String
        Get
            Return XDIFPrefix & _uniqueId & _selectItemColumnNameSuffix
        End Get
    End Property

    Private ReadOnly Property SelectItemAlias(index As Integer) As String
        Get
            Return Me.SelectItemAlias & index.ToString("00")
        End Get
    End Property

    Private ReadOnly Property SelectItemAlias As String
        Get
            Return XDIFPrefix & _uniqueId & _selectItemAliasSuffix
        End Get
    End Property

    Private ReadOnly Property SelectItemVisibleName(index As Integer) As String
        Get
            Return Me.SelectItemVisibleName & index.ToString("00")
        End Get
    End Property

    Private ReadOnly Property SelectItemVisibleName As String
        Get
            Return XDIFPrefix & _uniqueId & _selectItemVisibleSuffix
        End Get
    End Property

    Private ReadOnly Property SelectItemGroupName As String
        Get
            Return XDIFPrefix & _uniqueId & _selectItemGroupSuffix
        End Get
    End Property

    Private ReadOnly Property SelectItemGroupName(index As Integer) As String
        Get
            Return Me.SelectItemGroupName & index.ToString("00")
        End Get
    End Property

    Private ReadOnly Property SelectItemPathName As String
        Get
            Return XDIFPrefix & _uniqueId & _selectItemPathSuffix
        End Get
    End Property

    Private ReadOnly Property SelectItemPathName(index As Integer) As String
        Get
            Return Me.SelectItemPathName & index.ToString("00")
        End Get
    End Property

    Private ReadOnly Property SelectItemFormatStringName As String
        Get
            Return XDIFPrefix & _uniqueId & _selectItemFormatStringSuffix
        End Get
    End Property

    Private ReadOnly Property SelectItemFormatStringName(index As Integer) As String
        Get
            Return Me.SelectItemFormatStringName & index.ToString("00")
        End Get
    End Property

    ''' <summary>
    ''' Reads nine parallel sequences from one shared lazy name collection. The column-name sequence
    ''' sets the loop count, and every other sequence is indexed by the same i. Each family must
    ''' therefore hold at least as many entries as there are column names, in matching order.
    ''' </summary>
    Public Function GetSelectItems(model As DBModel) As SelectItemCollection
        Dim toReturn As New SelectItemCollection
        Dim ln As New LazyNamesCollection(Worksheet.Names)
        Dim sdnm As IEnumerable(Of String) = GetSelectItemAliases(ln)
        Dim cnsi As IEnumerable(Of Boolean) = GetSelectItemVisibility(ln)
        Dim cn As IEnumerable(Of String) = GetSelectItemColumnNames(ln)
        Dim pp As IEnumerable(Of String) = GetSelectItemPaths(ln)
        Dim q As IEnumerable(Of QueryItemType) = GetSelectItemTypes(ln)
        Dim g As IEnumerable(Of String) = GetSelectItemGroups(ln)
        Dim sif As IEnumerable(Of String) = GetSelectItemFormulaStrings(ln)
        Dim sir As IEnumerable(Of IRange) = GetSelectItemRanges(ln)
        Dim sia As IEnumerable(Of String) = GetSelectItemAggregates(ln)

        For i As Integer = 0 To cn.Count - 1
            'We should pass on some information about the columns here
            Dim tabs As New List(Of DBTable)
            Dim cName As String = cn(i)

            ' A stored path is parsed against the model's default schema, resolving each step to a
            ' table.
            If pp(i) IsNot Nothing Then
                For Each p In PathItemCollection.Parse(pp(i), model.DefaultSchema)
                    Dim t = model.GetTable(p.Schema, p.TableName, p.AliasName)
                    If t Is Nothing Then
                        ' When the model has no such table, a new one is created holding only this
                        ' column's name.
                        t = model.CreateDBTable(p.TableName, {cName})
                    End If
                    tabs.Add(t)
                Next
            End If

            Dim si As SelectItem

            Select Case q(i)
                Case QueryItemType.Column, QueryItemType.CustomDBQuery
                    Dim c As String = sdnm(i)
                    Dim db As DBColumn = Nothing

                    ' The column is looked up on the last table of the path. Without a path, a
                    ' List source object supplies the column definition, matched by name with the
                    ' model's case sensitivity. db stays Nothing when there is no path and either
                    ' the column name is blank or the source is not a List.
                    If tabs.Any() Then
                        db = tabs.Last.GetColumn(cName, c, model.CaseSensitive)
                    ElseIf Not String.IsNullOrWhiteSpace(cName) AndAlso TypeOf SourceObject Is Configuration.List Then
                        'We don't have any table, so this column must be a list that's not been sent by anything. Set the properties from the List
                        For Each col In DirectCast(SourceObject, Configuration.List).Columns
                            If col.Name.Equals(cName, StringHelper.GetOrdinalComparison(model.CaseSensitive)) Then
                                db = New DBColumn(col)
                                Exit For
                            End If
                        Next

                        ' No List column matched, so a bare column is built from the name and
                        ' alias.
                        If db Is Nothing Then
                            db = New DBColumn(cName, c, Nothing)
                        End If
                    End If

                    si = New SelectItem(db, tabs, g(i), False)
                    si.Visible = cnsi(i)

                    si.Range = sir(i)
                    si.DBAggregate = sia(i)

                Case QueryItemType.SkippedColumn
                    si = SelectItem.GetSkippedSelectItem(sdnm(i))
                Case QueryItemType.[Function]
                    Dim f = sif(i)
                    ' "=" is the placeholder written for error values (see
                    ' GetSelectItemUnresolvedUserValueList), so it becomes an empty formula.
                    If f = "=" Then f = String.Empty

                    si = SelectItem.GetFunctionSelectItem(sdnm(i), g(i), f)
                Case Else
                    ' Any type other than column, custom query, skipped column or function throws
                    ' NotSupportedException.
                    Throw New NotSupportedException(sif(i) & " not supported")
            End Select

            ' Every kind of item, including skipped and function items, gets its stored range
            ' here.
            si.Range = sir(i)

            toReturn.Add(si)
        Next

        ' Reordering happens only when at least one item has a range. Otherwise the stored name
        ' order is kept.
        If toReturn.Any(Function(item) item.Range IsNot Nothing) Then toReturn = ReorderAndFixSelectItems(toReturn)

        Return toReturn

    End Function

    ''' <summary>
    ''' Only visible items are sorted and passed through fixSelectItems. The loop then puts back
    ''' items from the original list: each hidden item is inserted at its original index. Each
    ''' visible item missing from the result is hidden and inserted when a function formula in the
    ''' result has a token equal to its alias and no item in the result carries that alias.
    ''' </summary>
    Private Function ReorderAndFixSelectItems(target As SelectItemCollection) As SelectItemCollection
        Dim sis As IEnumerable(Of SelectItem)
        Dim toReturn As SelectItemCollection

        'Reorder by the target range. All controls, vert from top, horiz from left, and for lazy loops we need to make sure that we add things to the collection
        'in the right order so that we get the cols in the correct order! We don't want to butcher assumptions we've made upstream, so we shouldn't put the formulas 
        'at the beginning even though they need to be in the list first. Not sure how to get around this....
        sis = target.GetVisibleSelectItems
        Select Case Me.GetObjectType
            Case XDIFObjectType.List
                ' Items without a range sort as -1 and come first. RowFirst values 5, none, 3 give
                ' the order none, 3, 5. OrderBy is stable, so ties keep their stored order.
                sis = sis.OrderBy(Function(item) If(item.Range Is Nothing, -1, item.Range.RowFirst))
            Case Else
                sis = sis.OrderBy(Function(item) If(item.Range Is Nothing, -1, item.Range.ColumnFirst))
        End Select

        toReturn = fixSelectItems(sis)

        'Now we have all of the visible objects at the start of the collection, need to go through the original list and make sure that the aliased things that
        'refer to the column aliases are included when the alias column is Missing
        For i As Integer = 0 To target.Count - 1
            ' Hidden items start out marked for reinsertion. Visible ones are reinserted only if
            ' the function check below marks them.
            Dim skip As Boolean = Not target(i).Visible

            If Not skip AndAlso Not toReturn.Contains(target(i)) Then
                'Only bother with functions that aren't present in the collection and are marked as selected.
                For Each itm In toReturn.Where(Function(si) si.IsFunction).ToArray()
                    Dim ac As ICollection(Of String) = StringHelper.GetTokens(itm.Formula)

                    For Each s In ac
                        ' The item is hidden and reinserted when a function formula uses its alias
                        ' as a token and nothing in the result carries that alias.
                        If s = target(i).ColumnAlias AndAlso toReturn.GetByColumnAlias(s) Is Nothing Then
                            skip = True
                            target(i).Visible = False
                        End If
                    Next
                Next
            End If

            If skip Then
                'Ok, this is important, need to include it!
                If i <= toReturn.Count - 1 Then
                    toReturn.Insert(i, target(i))
                Else
                    toReturn.Add(target(i))
                End If
            End If
        Next

        Return toReturn
    End Function

    ''' <summary>
    ''' True only when every item lines up with the target, so an empty sequence gives True.
    ''' </summary>
    Private Function AreSelectItemsInLineWithRange(selectItems As IEnumerable(Of SelectItem), target As IRange) As Boolean
        Dim objectType As XDIFObjectType = Me.GetObjectType()

        If (selectItems.All(Function(sit) IsSelectItemInLineWithRange(sit, target, objectType))) Then
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Each item must have a Range, because it is read without a check. For List objects, the
    ''' item's first column must be cf or cf + 1 and its last column cl - 1 or cl. Target columns 2
    ''' to 6 accept first 2 or 3 and last 5 or 6. Other object types apply the same one-cell
    ''' tolerance to rows.
    ''' </summary>
    Private Function IsSelectItemInLineWithRange(selectItem As SelectItem, target As IRange, objectType As XDIFObjectType) As Boolean
        Dim cf As Integer = target.ColumnFirst
        Dim cl As Integer = target.ColumnLast
        Dim rf As Integer = target.RowFirst
        Dim rl As Integer = target.RowLast

        Select Case objectType
            Case XDIFObjectType.List
                Return (selectItem.Range.ColumnFirst >= cf AndAlso selectItem.Range.ColumnFirst <= cf + 1) AndAlso (selectItem.Range.ColumnLast <= cl AndAlso selectItem.Range.ColumnLast >= cl - 1)
            Case Else
                Return (selectItem.Range.RowFirst >= rf AndAlso selectItem.Range.RowFirst <= rf + 1) AndAlso (selectItem.Range.RowLast <= rl AndAlso selectItem.Range.RowLast >= rl - 1)
        End Select
    End Function


#End Region


#End Region
End Class
End Namespace
