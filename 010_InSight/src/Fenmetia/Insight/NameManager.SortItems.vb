' Stores and reads back the sort settings of a query as worksheet-level defined names, and also
' reads select-item groups and aggregates from names. Each sort item is written as four names
' (column, alias, table path, order), built from a shared prefix, the instance's `_uniqueId`, a
' kind suffix and a two-digit position. `SaveSortItems` first clears every existing sort name and
' then writes the new set. `GetSortItems` collects each kind into its own list and pairs them by
' position. Names are found by substring matching, and their text comes from evaluating each
' name's stored value through the Excel application.
Option Strict On

Imports Fenmetia.Insight.Configuration
Imports Fenmetia.Insight.Interfaces.Excel
Imports System.Text.RegularExpressions


Namespace Fenmetia.Insight
    Partial Public Class NameManager
        Implements IDisposable

        ''' <summary>
        ''' Pairs an id string with a worksheet; both are fixed at construction and exposed
        ''' read-only.
        ''' </summary>
        Friend Class Duplicate
            Public Sub New(uniqueId As String, worksheet As IWorksheet)
                _uniqueId = uniqueId
                _worksheet = worksheet
            End Sub
            Public ReadOnly Property UniqueId As String
                Get
                    Return _uniqueId
                End Get
            End Property
            Public ReadOnly Property WorkSheet As IWorksheet
                Get
                    Return _worksheet
                End Get
            End Property
            Private _uniqueId As String
            Private _worksheet As IWorksheet
        End Class

#Region "SelectItem Name Constants"

#End Region

        ''' <summary>
        ''' Places each group at the slot given by the number after the group suffix. Gaps are
        ''' filled with Nothing, so a group numbered 3 that is read first lands at list position 2
        ''' after two Nothing entries. A number not above the current count is simply appended, so
        ''' the result follows the numbering only when names come in ascending order.
        ''' </summary>
        Friend Function GetSelectItemGroups(names As LazyNamesCollection) As IEnumerable(Of String)
            Dim groups As New List(Of String)
            For Each groupName In GetSelectItemGroupNames(names)
                ' Integer.Parse throws if the text after the suffix is not a whole number.
                Dim index = Integer.Parse(groupName.Name.Substring(groupName.Name.IndexOf(_selectItemGroupSuffix) + _selectItemGroupSuffix.Length))
                Do While index > groups.Count + 1
                    groups.Add(Nothing)
                Loop
                ' Evaluate turns the name's stored formula into its value; any "=" characters are
                ' then removed from the text.
                Dim group = ExcelProviders.Application.Evaluate(groupName.Value)
                group = group.ToString().Replace("=", "")
                groups.Add(group.ToString())
            Next
            Return groups
        End Function

        Private Function GetSelectItemGroupNames(names As LazyNamesCollection) As IList(Of IName)
            Dim groupNames As New List(Of IName)
            ' With no worksheet the result is empty, even if the collection holds matching names.
            If Worksheet IsNot Nothing Then
                For Each name In names
                    If NameIsSelectItemGroup(name) Then
                        groupNames.Add(name)
                    End If
                Next
            End If
            Return groupNames
        End Function

        Private Function NameIsSelectItemGroup(name As IName) As Boolean
            Return name.Name.Contains(SelectItemGroupName)
        End Function


        ''' <summary>
        ''' Uses the same slot-padding scheme as GetSelectItemGroups, keyed on the aggregate suffix,
        ''' but keeps the evaluated text unchanged.
        ''' </summary>
        Private Function GetSelectItemAggregates(names As LazyNamesCollection) As IEnumerable(Of String)
            Dim groups As New List(Of String)
            For Each groupName In GetSelectItemAggregateNames(names)
                Dim index = Integer.Parse(groupName.Name.Substring(groupName.Name.IndexOf(_selectItemDBAggregateSuffix) + _selectItemDBAggregateSuffix.Length))
                Do While index > groups.Count + 1
                    groups.Add(Nothing)
                Loop
                Dim group = ExcelProviders.Application.Evaluate(groupName.Value)
                groups.Add(group.ToString())
            Next
            Return groups
        End Function

        Private Function GetSelectItemAggregateNames( _
                names As LazyNamesCollection) _
                  As IList(Of IName)
            Dim groupNames As New List(Of IName)
            If Worksheet IsNot Nothing Then
                For Each name In names
                    If NameIsSelectItemAggregate(name) Then
                        groupNames.Add(name)
                    End If
                Next
            End If
            Return groupNames
        End Function

        ''' <summary>
        ''' Excludes user-value names, which would otherwise also contain the aggregate base name.
        ''' And evaluates both sides here.
        ''' </summary>
        Private Function NameIsSelectItemAggregate(name As IName) As Boolean
            Return name.Name.Contains(SelectItemAggregateName) And _
               Not name.Name.Contains(SelectItemUserValueName)
        End Function

#Region "SortItem Name Management"
        ''' <summary>
        ''' Appends the position as at least two digits: 3 gives "…03", 12 gives "…12", and 100
        ''' gives "…100".
        ''' </summary>
        Private ReadOnly Property [SortItemColumnName](index As Integer) As String
            Get
                Return Me.SortItemColumnName & index.ToString("00")
            End Get
        End Property
        ''' <summary>
        ''' The base name with no number. Because matching uses Contains, it also matches every
        ''' numbered name of this kind.
        ''' </summary>
        Private ReadOnly Property SortItemColumnName As String
            Get
                Return XDIFPrefix & _uniqueId & _SortItemColumnNameSuffix
            End Get
        End Property
        Private ReadOnly Property [SortItemAlias](index As Integer) As String
            Get
                Return Me.SortItemAlias & index.ToString("00")
            End Get
        End Property
        Private ReadOnly Property SortItemAlias As String
            Get
                Return XDIFPrefix & _uniqueId & _SortItemAliasSuffix
            End Get
        End Property
        Private ReadOnly Property SortItemPathName As String
            Get
                Return XDIFPrefix & _uniqueId & _SortItemPathSuffix
            End Get
        End Property
        Private ReadOnly Property SortItemPathName(index As Integer) As String
            Get
                Return Me.SortItemPathName & index.ToString("00")
            End Get
        End Property
        Private ReadOnly Property SortItemOrderByName As String
            Get
                Return XDIFPrefix & _uniqueId & _sortItemOrderBySuffix
            End Get
        End Property
        Private ReadOnly Property SortItemOrderByName(index As Integer) As String
            Get
                Return Me.SortItemOrderByName & index.ToString("00")
            End Get
        End Property
        ''' <summary>
        ''' Deleting first means a shorter list leaves no leftover higher-numbered names from an
        ''' earlier save. Positions are 1-based, so the first item is written as "…01" in all four
        ''' kinds, each with the ForceShowNames visibility flag.
        ''' </summary>
        Public Sub SaveSortItems(SortItems As IEnumerable(Of SortItem))
            DeleteSortItemNames()
            ' Count is taken once; the loop then reads items by zero-based position.
            Dim Count = SortItems.Count
            For I = 1 To Count
                Dim sortItem = SortItems(I - 1)
                With Worksheet.Names
                    .Add(SortItemColumnName(I), sortItem.Column.Name,
                         DataObject.ForceShowNames)
                    .Add(SortItemAlias(I), sortItem.ColumnAlias,
                         DataObject.ForceShowNames)
                    .Add(SortItemPathName(I), sortItem.TablePathStr,
                         DataObject.ForceShowNames)
                    .Add(SortItemOrderByName(I), sortItem.Sort,
                         DataObject.ForceShowNames)
                End With
            Next
        End Sub
        ''' <summary>
        ''' Rebuilds the sort items from the four name lists, matching entries by their position in
        ''' each list. The number of items follows the column-name list, so the alias, path and
        ''' order lists must be at least as long and in the same order. Each path is resolved table
        ''' by table against the model, and the column is taken from the last table in the path.
        ''' </summary>
        Public Function GetSortItems(model As DBModel) As SortItemCollection

            Dim sortItems As New SortItemCollection
            ' One lazy collection is shared by all four reads, so the sheet's names are wrapped
            ' once.
            Dim names As New LazyNamesCollection(Worksheet.Names)

            Dim columnAliases = GetSortItemAliases(names)
            Dim columnNames = GetSortItemColumnNames(names)
            Dim paths = GetSortItemPaths(names)
            Dim order As IEnumerable(Of String) = GetSortItemOrderByList(names)
            For I = 0 To columnNames.Count - 1
                Dim tables As New List(Of DBTable)
                ' Path items without a schema fall back to the model's default schema.
                Dim PathColl = PathItemCollection.Parse(paths(I), model.DefaultSchema)
                Dim ColumnName = columnNames(I)
                Dim alias_ = columnAliases(I)
                For Each PathItem In PathColl
                    Dim dbTable = model.GetTable(PathItem.Schema, PathItem.TableName, PathItem.AliasName)
                    ' A table the model does not know is created holding only this column name, so
                    ' the lookup below can still find it.
                    If dbTable Is Nothing Then
                        dbTable = model.CreateDBTable(PathItem.TableName, New String() {ColumnName})
                    End If
                    tables.Add(dbTable)
                Next
                ' The path must yield at least one table, since Last is taken; the alias picks the
                ' column among possible duplicates.
                Dim Column = tables.Last.GetColumn(ColumnName, alias_)
                Dim SortItem As New SortItem(Column, tables, order(I))
                sortItems.Add(SortItem)
            Next

            Return sortItems

        End Function

        ''' <summary>
        ''' Removes every sheet name whose text contains any of the four base sort names for this
        ''' unique id, numbered or not.
        ''' </summary>
        Public Sub DeleteSortItemNames()
            If Worksheet IsNot Nothing Then
                ' Walks from the end so that deleting a name does not shift the positions of names
                ' not yet visited.
                For I = Worksheet.Names.Count - 1 To 0 Step -1
                    Dim name = Worksheet.Names(I)
                    Dim NameName = name.Name
                    ' Matches on substrings: any name containing one of the four sort base names
                    ' (prefix, unique id and suffix together) is removed.
                    If (NameName.Contains(SortItemColumnName)) _
                           Or (NameName.Contains(SortItemOrderByName)) _
                           Or (NameName.Contains(SortItemPathName)) _
                           Or (NameName.Contains(SortItemAlias)) Then
                        name.Delete()
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Builds a temporary manager for the given id only to clear its sort names, and disposes
        ''' it when done.
        ''' </summary>
        Public Shared Sub DeleteSortItemNames(uniqueId As String, application As IApplication)
            Using nm As New NameManager(uniqueId, application)
                nm.DeleteSortItemNames()
            End Using
        End Sub

        ''' <summary>
        ''' Values follow the order in which the collection yields the names, not their numeric
        ''' suffix; GetSortItems relies on this order matching across the four kinds.
        ''' </summary>
        Private Function GetSortItemColumnNames(names As LazyNamesCollection) As IEnumerable(Of String)
            Dim groups As New List(Of String)
            For Each groupName In GetSortItemColumnNameNames(names)
                Dim group = ExcelProviders.Application.Evaluate(groupName.Value)
                groups.Add(group.ToString())
            Next
            Return groups
        End Function

        Private Function GetSortItemColumnNameNames(names As LazyNamesCollection) As IEnumerable(Of IName)
            Dim groupNames As New List(Of IName)
            If Worksheet IsNot Nothing Then
                For Each name In names
                    If NameIsSortItemColumnName(name) Then
                        groupNames.Add(name)
                    End If
                Next
            End If
            Return groupNames
        End Function

        ''' <summary>
        ''' User-value names are excluded even when they contain the column base name.
        ''' </summary>
        Private Function NameIsSortItemColumnName(name As IName) As Boolean
            Return (name.Name.Contains(SortItemColumnName) And _
                   Not name.Name.Contains(SelectItemUserValueName))
        End Function


        ''' <summary>
        ''' Each alias is the evaluated text of its name, in collection order.
        ''' </summary>
        Private Function GetSortItemAliases(names As LazyNamesCollection) As IEnumerable(Of String)
            Dim groups As New List(Of String)
            For Each groupName In GetSortItemAliasNames(names)
                Dim group = ExcelProviders.Application.Evaluate(groupName.Value)
                groups.Add(group.ToString())
            Next
            Return groups
        End Function

        Private Function GetSortItemAliasNames(names As LazyNamesCollection) As IEnumerable(Of IName)
            Dim groupNames As New List(Of IName)
            If Worksheet IsNot Nothing Then
                For Each name In names
                    If NameIsSortItemAlias(name) Then
                        groupNames.Add(name)
                    End If
                Next
            End If
            Return groupNames
        End Function

        Private Function NameIsSortItemAlias(name As IName) As Boolean
            Return (name.Name.Contains(SortItemAlias) And _
                   Not name.Name.Contains(SelectItemUserValueName))
        End Function

        ''' <summary>
        ''' Each entry is the text form of a table path, later handed to PathItemCollection.Parse.
        ''' </summary>
        Friend Function GetSortItemPaths(names As LazyNamesCollection) As IEnumerable(Of String)
            Dim groups As New List(Of String)
            For Each groupName In GetSortItemPathNames(names)
                Dim group = ExcelProviders.Application.Evaluate(groupName.Value)
                groups.Add(group.ToString())
            Next
            Return groups
        End Function

        Private Function GetSortItemPathNames(names As LazyNamesCollection) As IEnumerable(Of IName)
            Dim groupNames As New List(Of IName)
            If Worksheet IsNot Nothing Then
                For Each name In names
                    If NameIsSortItemPath(name) Then
                        groupNames.Add(name)
                    End If
                Next
            End If
            Return groupNames
        End Function

        ''' <summary>
        ''' Contains also matches the unnumbered base name, so any name holding it is counted as a
        ''' path.
        ''' </summary>
        Private Function NameIsSortItemPath(name As IName) As Boolean
            Return name.Name.Contains(SortItemPathName)
        End Function

        ''' <summary>
        ''' Returns a List so callers can index the order values by position.
        ''' </summary>
        Friend Function GetSortItemOrderByList(names As LazyNamesCollection) As List(Of String)
            Dim groups As New List(Of String)
            For Each groupName In GetSortItemOrderByListNames(names)
                Dim group = ExcelProviders.Application.Evaluate(groupName.Value)
                groups.Add(group.ToString())
            Next
            Return groups
        End Function

        Private Function GetSortItemOrderByListNames(names As LazyNamesCollection) As IEnumerable(Of IName)
            Dim groupNames As New List(Of IName)
            If Worksheet IsNot Nothing Then
                For Each name In names
                    If NameIsSortItemOrderBy(name) Then
                        groupNames.Add(name)
                    End If
                Next
            End If
            Return groupNames
        End Function

        ''' <summary>
        ''' Matches any name containing the order-by base name, with no user-value exclusion.
        ''' </summary>
        Private Function NameIsSortItemOrderBy(name As IName) As Boolean
            Return name.Name.Contains(SortItemOrderByName)
        End Function
#End Region

    End Class

End Namespace
