Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.Linq

Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
Partial Public Class NameManager
    Implements IDisposable

#Region " Constants "

#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Rebuilds the list in sheet order. Every row or column in the spanned range that no item
    ''' covers becomes a skipped placeholder.
    ''' </summary>
    Private Function fixSelectItems(ByVal orderedCollection As IEnumerable(Of SelectItem)) As SelectItemCollection
        'we have some select items that were moved
        'we will need to make sure that the collection retains the structure of the spreadsheet
        'so if users want to insert a column within our range of data, that SI is skipped
        Dim selectItems As New SelectItemCollection

        'get the destination range to deal with moved SIs if any
        Dim destRange As IRange = GetDestinationRange(False)

        ' This query is lazy and runs again at each Any, For Each and First below.
        Dim withRange = From si In orderedCollection Where si.Range IsNot Nothing

        If withRange.Any Then
            '1. create a list of rangeinfo + select item
            Dim riToSiDic As New Dictionary(Of RangeInfo, SelectItem)

            For Each si In withRange
                riToSiDic.Add(New RangeInfo(si.Range), si)
            Next

            '2. check columns/rows between the first col/row and the last col/row
            Select Case GetObjectType()
                ' Tables lay select items out along rows. Every other object type lays them out
                ' along columns.
                Case XDIFObjectType.Table 'loop through rows
                    'fix skipped rows
                    Dim firstRowToTest As Integer = riToSiDic.Keys.First.RowFirst
                    ' The scan runs from the first key's first row to the last key's last row. Key
                    ' order is the order of orderedCollection, so that collection must be ordered
                    ' by position.
                    For rowToTest As Integer = firstRowToTest To riToSiDic.Keys.Last.RowLast
                        'temp var
                        Dim overlappingRangeInfos = From ri In riToSiDic.Keys Where ri.IsOverlapingOnRow(rowToTest)

                        If Not overlappingRangeInfos.Any Then
                            'add a skipped select item
                            Dim skipSelectItem = SelectItem.GetSkippedSelectItem
                            ' The row is taken relative to the first item's range. For example, if
                            ' the first row is 5 and row 7 is tested, this is Rows(3).
                            skipSelectItem.Range = withRange.First.Range.Rows(rowToTest - firstRowToTest + 1)
                            ' The alias is made unique only against the items added so far, so the
                            ' order of adding matters.
                            skipSelectItem.ColumnAlias = selectItems.GetUniqueColumnAlias(skipSelectItem)
                            selectItems.Add(skipSelectItem)
                        Else
                            For Each ri In overlappingRangeInfos
                                'add the item
                                selectItems.Add(riToSiDic(ri))
                            Next
                        End If
                    Next

                Case Else 'loop through columns
                    Dim firstColToTest As Integer = riToSiDic.Keys.First.ColumnFirst
                    For colToTest As Integer = firstColToTest To riToSiDic.Keys.Last.ColumnLast
                        'temp var
                        Dim overlappingRangeInfos = From ri In riToSiDic.Keys Where ri.IsOverlapingOnColumn(colToTest)

                        If Not overlappingRangeInfos.Any Then
                            'add a skipped select item
                            Dim skipSelectItem = SelectItem.GetSkippedSelectItem
                            ' The column is taken relative to the first item's range. For example,
                            ' if the first column is 3 and column 5 is tested, this is Columns(3).
                            skipSelectItem.Range = withRange.First.Range.Columns(colToTest - firstColToTest + 1)
                            skipSelectItem.ColumnAlias = selectItems.GetUniqueColumnAlias(skipSelectItem)
                            selectItems.Add(skipSelectItem)
                        Else
                            For Each ri In overlappingRangeInfos
                                'add the item
                                selectItems.Add(riToSiDic(ri))
                            Next
                        End If
                    Next
            End Select

            '3. add skipped select items as skipped over the gaps
            'NOTE: this was moved within the previous task since we need concise code when we look at where records overlap

        Else 'just add whatever we could gather
            ' No item has a range, so the given order is kept with no placeholders.
            selectItems.AddRange(orderedCollection)
            For Each selectItem In selectItems
                selectItem.Range = Nothing
            Next
        End If

        Return selectItems
    End Function

    ''' <summary>
    ''' All existing select item names are deleted first, so positions left over from a longer
    ''' earlier list do not survive.
    ''' </summary>
    Public Sub SaveSelectItems(ByVal selectItems As IEnumerable(Of SelectItem))
        'delete all SI names
        DeleteSelectItemNames()

        'keep track of any errors thrown
        Dim lastException As System.Runtime.InteropServices.COMException = Nothing

        'save for current SIs.  We do not need to check that we don't exceed 32,000 records number since every select item has 3 or 4 assigned names
        For position As Integer = 1 To selectItems.Count
            Dim selectItem = selectItems(position - 1)

            Try
                SaveSelectItem(selectItem, position)
            Catch comEx As System.Runtime.InteropServices.COMException
                'this value is entered into a hidden name manager
                'we should not care when the user puts anything in the WB as it is overwritten automatically
                lastException = comEx
            End Try
        Next

        ' Every item is still attempted after a COM failure. Only the last exception is rethrown,
        ' so earlier ones are lost.
        If lastException IsNot Nothing Then Throw lastException
    End Sub

    ''' <summary>
    ''' Visible, type, column name, formula and group are always written for a position. Range,
    ''' aggregate, path and alias are written only when present.
    ''' </summary>
    Public Sub SaveSelectItem(ByVal selectItem As SelectItem, ByVal position As Integer)
        With Worksheet.Names
            '1. save visible
            .Add(SelectItemVisibleName(position), selectItem.Visible, DataObject.ForceShowNames)

            '2. save SI type
            .Add(SelectItemTypeName(position), selectItem.Type.ToString, DataObject.ForceShowNames)

            '3. save SI range - only for moved SIs
            If selectItem.Range IsNot Nothing Then
                ' The range is written only for items that have one. On load, positions without a
                ' range read back as Nothing.
                .Add(SelectItemRangeName(position), selectItem.Range, DataObject.ForceShowNames)
            End If

            '4. save aggregates
            If Not String.IsNullOrWhiteSpace(selectItem.DBAggregate) Then
                .Add(SelectItemAggregateName(position), selectItem.DBAggregate, DataObject.ForceShowNames)
            End If

            '5. save column name and formula.
            If selectItem.IsSkipped Or selectItem.IsFunction Then
                '5.a. for skipped or formulas, we only save the formula (columnName is set to "=")
                .Add(SelectItemColumnName(position), "=", DataObject.ForceShowNames)
                .Add(SelectItemPathName(position), "=", DataObject.ForceShowNames)

                'save formula
                Dim strFormula As String = selectItem.Formula
                If String.IsNullOrWhiteSpace(strFormula) Then
                    ' An empty formula is stored as "=".
                    strFormula = "="
                ElseIf strFormula.Length > MaxFormulaLength Then
                    ' Formulas longer than MaxFormulaLength are stored in quotes without being
                    ' resolved.
                    strFormula = strFormula.ApplyDoubleQuotes
                Else
                    ' The formula is resolved first. If it gives an error, or a collection made
                    ' only of errors, it is stored in quotes so the name keeps it as text.
                    Dim objFormula As Object = UserValuesManager.ResolveValue(strFormula, Nothing, False)
                    If UserValuesManager.IsError(objFormula, False) Then
                        strFormula = strFormula.ApplyDoubleQuotes
                    ElseIf TypeOf objFormula Is ICollection AndAlso CType(objFormula, ICollection).Cast(Of Object).All(Function(obj) UserValuesManager.IsError(obj, False)) Then
                        strFormula = strFormula.ApplyDoubleQuotes
                    End If
                End If

                'save
                SaveLongString(SelectItemFormulaName(position), strFormula, DataObject.ForceShowNames)

                'save the column name if it can help
                If Not String.IsNullOrWhiteSpace(selectItem.Column.Name) Then
                    ' Names.Add on an existing name redefines it, so this replaces the "=" column
                    ' name written above for this position.
                    .Add(SelectItemColumnName(position), selectItem.Column.Name, DataObject.ForceShowNames)
                End If
            Else
                '5.b. all other ones we save columnname
                SaveLongString(SelectItemColumnName(position), selectItem.Column.Name, DataObject.ForceShowNames)

                'save the column path
                If Not String.IsNullOrWhiteSpace(selectItem.TablePathStr) Then
                    .Add(SelectItemPathName(position), selectItem.TablePathStr, DataObject.ForceShowNames)
                End If

                'save the formula = to clear any formulas from past runs of the query
                .Add(SelectItemFormulaName(position), "=", DataObject.ForceShowNames)
            End If

            '6. save alias name
            If Not String.IsNullOrWhiteSpace(selectItem.ColumnAlias) Then
                Try
                    ' A failure to store the alias is ignored, so the group name is still written.
                    .Add(SelectItemAlias(position), selectItem.ColumnAlias, DataObject.ForceShowNames)
                Catch
                End Try
            End If

            '7. save group name
            If String.IsNullOrEmpty(selectItem.Group) Then
                ' An empty group is stored as "=" so that every position has a group name.
                .Add(SelectItemGroupName(position), "=", DataObject.ForceShowNames)
            Else
                .Add(SelectItemGroupName(position), selectItem.Group, DataObject.ForceShowNames)
            End If
        End With
    End Sub

    Public Sub DeleteSelectItemNames()
        If Worksheet IsNot Nothing Then
            With Worksheet.Names
                ' Walks backwards because deleting a name shifts the indexes of the names after
                ' it.
                For nameIdx As Integer = .Count - 1 To 0 Step -1
                    Dim name = .Item(nameIdx)
                    ' A name needs both this query's UniqueId and a select item suffix, so names
                    ' belonging to other queries on the sheet are kept.
                    If name.Name.Contains(UniqueId) AndAlso selectItemSuffixes.Any(Function(suffix) name.Name.Contains(suffix)) Then
                        name.Delete()
                    End If
                Next
            End With
        End If
    End Sub

    Private Function GetSelectItemColumnNames(ByVal names As LazyNamesCollection) As IEnumerable(Of String)
        Dim selectItemColumns As New List(Of String)
        For Each nameToLoad In GetSelectItemColumnNameNames(names)
            'compute the index for this value
            Dim nameIndex As Integer = Integer.Parse(nameToLoad.Name.Substring(nameToLoad.Name.IndexOf(_selectItemColumnNameSuffix) + _selectItemColumnNameSuffix.Length, 2))
            'add until we reach that index value
            While nameIndex > selectItemColumns.Count + 1
                ' Pads missing positions with Nothing so that list index i holds position i + 1.
                selectItemColumns.Add(Nothing)
            End While
            'set that value - resolving the user values
            Dim objValue As Object = ExcelProviders.Application.Evaluate(nameToLoad.Value)

            ' A leading "'@" loses its apostrophe.
            If objValue.ToString.StartsWith("'@") Then objValue = objValue.ToString.Substring(1)

            ' Values of 250 characters or more are read back from their parts through
            ' GetLongString.
            If objValue.ToString.Length < 250 Then
                selectItemColumns.Add(objValue.ToString)
            Else
                'get value in the single strings
                selectItemColumns.Add(GetLongString(nameToLoad.Name))
            End If
        Next

        Return selectItemColumns
    End Function

    Private Function GetSelectItemColumnNameNames(ByVal names As LazyNamesCollection) As IList(Of IName)
        Dim selectItemColumnNames As New List(Of IName)
        If Worksheet IsNot Nothing Then
            For Each name In names
                If NameIsSelectItemColumnName(name) Then
                    selectItemColumnNames.Add(name)
                End If
            Next
        End If
        Return selectItemColumnNames
    End Function

    Private Function NameIsSelectItemColumnName(ByVal name As IName) As Boolean
        Dim nameStr = name.Name
        ' Contains would also match user value names and string part names, so those are excluded
        ' explicitly.
        Return nameStr.Contains(SelectItemColumnName) And Not nameStr.Contains(SelectItemUserValueName) And Not nameStr.Contains(_stringPartSuffix)
    End Function

    Private Function GetSelectItemVisibility(ByVal names As LazyNamesCollection) As IEnumerable(Of Boolean)
        Dim selectItemVisibility As New List(Of Boolean)
        For Each nameToLoad In GetSelectItemVisibleNames(names)
            'compute the index for this value
            Dim nameIndex As Integer = Integer.Parse(nameToLoad.Name.Substring(nameToLoad.Name.IndexOf(_selectItemVisibleSuffix) + _selectItemVisibleSuffix.Length))
            'add until we reach that index value
            While nameIndex > selectItemVisibility.Count + 1
                ' Positions with no visibility name default to hidden.
                selectItemVisibility.Add(False)
            End While
            'set that value
            Dim objValue As Object = ExcelProviders.Application.Evaluate(nameToLoad.Value)
            ' CBool throws if the evaluated value cannot convert to Boolean.
            selectItemVisibility.Add(CBool(objValue))
        Next

        Return selectItemVisibility
    End Function

    Private Function GetSelectItemVisibleNames(ByVal names As LazyNamesCollection) As IList(Of IName)
        Dim selectItemVisibleNames As New List(Of IName)
        If Worksheet IsNot Nothing Then
            For Each name In names
                If NameIsSelectItemVisible(name) Then
                    selectItemVisibleNames.Add(name)
                End If
            Next
        End If
        Return selectItemVisibleNames
    End Function

    Private Function NameIsSelectItemVisible(ByVal name As IName) As Boolean
        Return name.Name.Contains(SelectItemVisibleName) And Not name.Name.Contains(SelectItemUserValueName)
    End Function

    Private Function GetSelectItemFormulaStrings(ByVal names As LazyNamesCollection) As IEnumerable(Of String)
        Dim selectItemFormulas As New List(Of String)
        For Each nameToLoad In GetSelectItemFormulaStringNames(names)
            'compute the index for this value
            Dim nameIndex As Integer = Integer.Parse(nameToLoad.Name.Substring(nameToLoad.Name.IndexOf(_selectItemColumnFormulaSuffix) + _selectItemColumnFormulaSuffix.Length))
            'add until we reach that index value
            While nameIndex > selectItemFormulas.Count + 1
                selectItemFormulas.Add(Nothing)
            End While

            'set that value - check that it is not a multi-cell name
            Dim formulaNames = GetLongStringNames(nameToLoad.Name)

            ' A single, non-empty part that is not a quoted string is used as is. Multi-part
            ' values and formulas stored in quotes are rebuilt through GetLongString.
            If formulaNames.HasAtMost(1) AndAlso Not String.IsNullOrEmpty(formulaNames.First.Value) AndAlso Not formulaNames.First.Value.TrimStart("="c).StartsWith("""") Then
                selectItemFormulas.Add(formulaNames.Single.Value)
            Else
                'get value in the single strings
                selectItemFormulas.Add(GetLongString(formulaNames, Application))
            End If
        Next

        Return selectItemFormulas
    End Function

    Private Function GetSelectItemFormulaStringNames(ByVal names As LazyNamesCollection) As IList(Of IName)
        Dim selectItemFormulaNames As New List(Of IName)
        If Worksheet IsNot Nothing Then
            For Each name In names
                If NameIsSelectItemFormulaString(name) Then
                    selectItemFormulaNames.Add(name)
                End If
            Next
        End If
        Return selectItemFormulaNames
    End Function

    Private Function NameIsSelectItemFormulaString(ByVal name As IName) As Boolean
        ' Excludes user value names and string part names, which also contain the formula name.
        Return name.Name.Contains(SelectItemFormulaName) AndAlso Not name.Name.Contains(SelectItemUserValueName) AndAlso Not name.Name.Contains(_stringPartSuffix)
    End Function

    Private Function GetSelectItemAliases(ByVal names As LazyNamesCollection) As IEnumerable(Of String)
        Dim selectItemAliases As New List(Of String)
        For Each nameToLoad In GetSelectItemAliasNames(names)
            'compute the index for this value
            Dim nameIndex As Integer = Integer.Parse(nameToLoad.Name.Substring(nameToLoad.Name.IndexOf(_selectItemAliasSuffix) + _selectItemAliasSuffix.Length))
            'add until we reach that index value
            While nameIndex > selectItemAliases.Count + 1
                selectItemAliases.Add(Nothing)
            End While
            'set that value - resolving the user values
            Dim objValue As Object = ExcelProviders.Application.Evaluate(nameToLoad.Value)
            selectItemAliases.Add(objValue.ToString)
        Next

        Return selectItemAliases
    End Function

    Private Function GetSelectItemAliasNames(ByVal names As LazyNamesCollection) As IList(Of IName)
        Dim selectItemAliasNames As New List(Of IName)
        If Worksheet IsNot Nothing Then
            For Each name In names
                If NameIsSelectItemAlias(name) Then
                    selectItemAliasNames.Add(name)
                End If
            Next
        End If
        Return selectItemAliasNames
    End Function

    Private Function NameIsSelectItemAlias(ByVal name As IName) As Boolean
        Return name.Name.Contains(SelectItemAlias) And Not name.Name.Contains(SelectItemUserValueName)
    End Function

    Friend Function GetSelectItemPaths(ByVal names As LazyNamesCollection) As IEnumerable(Of String)
        Dim selectItemPaths As New List(Of String)
        For Each nameToLoad In GetSelectItemPathNames(names)
            'compute the index for this value
            Dim nameIndex As Integer = Integer.Parse(nameToLoad.Name.Substring(nameToLoad.Name.IndexOf(_selectItemPathSuffix) + _selectItemPathSuffix.Length))
            'add until we reach that index value
            While nameIndex > selectItemPaths.Count + 1
                selectItemPaths.Add(Nothing)
            End While
            'set that value - resolving the user values
            Dim objValue As Object = ExcelProviders.Application.Evaluate(nameToLoad.Value)
            selectItemPaths.Add(objValue.ToString)
        Next

        Return selectItemPaths
    End Function

    Private Function GetSelectItemPathNames(ByVal names As LazyNamesCollection) As IList(Of IName)
        Dim selectItemPaths As New List(Of IName)
        If Worksheet IsNot Nothing Then
            For Each name In names
                If NameIsSelectItemPath(name) Then
                    selectItemPaths.Add(name)
                End If
            Next
        End If
        Return selectItemPaths
    End Function

    Private Function NameIsSelectItemPath(ByVal name As IName) As Boolean
        Return name.Name.Contains(SelectItemPathName)
    End Function
    Public Function GetSelectItemRanges() As IEnumerable(Of IRange)
        Return GetSelectItemRanges(New LazyNamesCollection(Worksheet.Names))
    End Function
    Friend Function GetSelectItemRanges(ByVal names As LazyNamesCollection) As IEnumerable(Of IRange)
        Dim selectItemRanges As New List(Of IRange)
        Dim selectItemRangesDic As New Dictionary(Of Integer, IRange)

        For Each nameToLoad In GetSelectItemRangeNames(names)
            Dim objValue As Object = ExcelProviders.Application.Evaluate(nameToLoad.Value)
            If TypeOf objValue Is IRange Then
                ' The position is read from the last two characters of the name, so a range name
                ' ending in "07" loads as position 7.
                Dim nameIndex As Integer = Integer.Parse(nameToLoad.Name.Substring(nameToLoad.Name.Length - 2))
                ' Dictionary.Add throws if two range names give the same position.
                selectItemRangesDic.Add(nameIndex, CType(objValue, IRange))
            End If
        Next

        ' The last key read is treated as the highest position, so range names must arrive in
        ' position order. With no ranges, LastOrDefault gives 0 and the loop does not run. Missing
        ' positions get Nothing, so list index i holds position i + 1.
        For positionToLoad As Integer = 1 To selectItemRangesDic.Keys.LastOrDefault
            If selectItemRangesDic.ContainsKey(positionToLoad) Then
                selectItemRanges.Add(selectItemRangesDic(positionToLoad))
            Else
                selectItemRanges.Add(Nothing)
            End If
        Next

        Return selectItemRanges
    End Function

    Private Function GetSelectItemRangeNames(ByVal names As LazyNamesCollection) As IEnumerable(Of IName)
        Dim selectItemRangeNames As New List(Of IName)
        If Worksheet IsNot Nothing Then
            For Each name In names
                If NameIsSelectItemRange(name) Then
                    selectItemRangeNames.Add(name)
                End If
            Next
        End If
        Return selectItemRangeNames
    End Function

    Private Function NameIsSelectItemRange(ByVal name As IName) As Boolean
        Return name.Name.Contains(SelectItemRangeName)
    End Function

    Friend Function GetSelectItemTypes(ByVal names As LazyNamesCollection) As IEnumerable(Of QueryItemType)
        Dim selectItemTypes As New List(Of QueryItemType)
        For Each nameToLoad In GetSelectItemTypeNames(names)
            'compute the index for this value
            Dim nameIndex As Integer = Integer.Parse(nameToLoad.Name.Substring(nameToLoad.Name.IndexOf(_selectItemTypeSuffix) + _selectItemTypeSuffix.Length))
            'add until we reach that index value
            While nameIndex > selectItemTypes.Count + 1
                ' Missing positions get the default QueryItemType value.
                selectItemTypes.Add(Nothing)
            End While

            Dim selectItemType As QueryItemType
            ' A stored type that does not parse falls back to the default QueryItemType value.
            If Not [Enum].TryParse(ExcelProviders.Application.Evaluate(nameToLoad.Value).ToString, selectItemType) Then selectItemType = Nothing

            selectItemTypes.Add(selectItemType)
        Next

        Return selectItemTypes
    End Function

    Private Function GetSelectItemTypeNames(ByVal names As LazyNamesCollection) As IList(Of IName)
        Dim selectItemTypeNames As New List(Of IName)
        If Worksheet IsNot Nothing Then
            For Each name In names
                If NameIsSelectItemType(name) Then selectItemTypeNames.Add(name)
            Next
        End If
        Return selectItemTypeNames
    End Function

    Private Function NameIsSelectItemType(ByVal name As IName) As Boolean
        Return name.Name.Contains(SelectItemTypeName)
    End Function
#End Region

End Class
End Namespace
