' Holds a drill-down's settings, taken from an IDrilldown source and then layered with later
' sources. The constructor copies a source's fields, and MergeWith overlays later sources while
' keeping the stored base in step. The table-dependent properties all resolve through Table, which
' either looks up a named table or builds one from the stored fields. Columns are wrapped and
' cached on first read, and Clone carries that cache across. GetCompareDrilldown joins two
' drill-downs and splits matching value columns into numbered pairs, and AddCompareColumns appends
' difference and percentage formula columns for the first pair it finds.
Imports System.Text.RegularExpressions
Imports Insight.Connections.Query

Namespace Fenmetia.Insight.Configuration
    Public Class DrillDown
        Inherits XDIFObjectBase
        Implements IDrilldown

        Private _tableName As String
        Private _caption As String
        Private _sheetName As String
        Private _AutoGenerateColumns As String
        Private _columnInfos As ColumnInfo()
        Private _showEmptyText As Boolean
        ''' <summary>
        ''' Starts at -1, but the constructor always overwrites it with the source's FaceId.
        ''' </summary>
        Private _faceId As Integer = -1

        Public Sub New(ByVal drilldown As IDrilldown)
            MyBase.New(drilldown)
            SetParent(drilldown.Parent)
            _tableName = drilldown.TableName
            _caption = drilldown.Caption
            _sheetName = drilldown.SheetName
            _AutoGenerateColumns = drilldown.AutoGenerateColumns
            If (drilldown.Columns IsNot Nothing) Then
                ' Column infos are stored in the order given by Order(), not in the source's
                ' order.
                _columnInfos = drilldown.Columns.Order()
            End If
            _showEmptyText = drilldown.ShowEmptyText
            ' The source is kept so that Table can build its table from it when no table name is
            ' set.
            _drillDownBase = drilldown

            _faceId = drilldown.FaceId
        End Sub
        ''' <summary>
        ''' Passes IDrilldown items to the typed overload; any other node only gets the base merge.
        ''' </summary>
        Friend Overrides Sub MergeWith(ByVal item As INamedConfigurationNode)
            Dim drill = TryCast(item, IDrilldown)
            If drill Is Nothing Then
                MyBase.MergeWith(item)
            Else
                MergeWith(drill)
            End If
        End Sub
        Public Overloads Sub MergeWith(ByVal item As IDrilldown)
            MyBase.MergeWith(item)
            ' A blank value in item never clears a value that is already set, and the same holds
            ' for the other text fields below.
            If (Not String.IsNullOrWhiteSpace(item.TableName)) Then
                _tableName = item.TableName
            End If
            If (Not String.IsNullOrWhiteSpace(item.Caption)) Then
                _caption = item.Caption
            End If
            ' A sheet name equal to DefaultName is ignored, so an item that only carries the
            ' default cannot replace an explicit name.
            If (Not String.IsNullOrWhiteSpace(item.SheetName)) AndAlso item.SheetName <> DefaultName Then
                _sheetName = item.SheetName
            End If
            If (Not String.IsNullOrWhiteSpace(item.AutoGenerateColumns)) Then
                _AutoGenerateColumns = item.AutoGenerateColumns
            End If
            If (item.Columns IsNot Nothing) Then
                If (_columnInfos Is Nothing) Then
                    _columnInfos = item.Columns
                Else
                    ' With existing columns, the item's columns are merged in rather than
                    ' replacing them.
                    _columnInfos = _columnInfos.MergeWith(item.Columns).ToArray()
                End If
            End If
            ' Unlike the text fields, this flag is always taken from item, even when item only has
            ' the default value.
            _showEmptyText = item.ShowEmptyText

            ' The base is kept in step. It is replaced by a merged copy, or, when absent or of
            ' another type, replaced by item.
            If (_drillDownBase IsNot Nothing) AndAlso (TypeOf (_drillDownBase) Is XDIFObjectBase) Then
                Dim baseCopy = CType(_drillDownBase, XDIFObjectBase).Clone()
                baseCopy.MergeWith(item)
                _drillDownBase = CType(baseCopy, IDrilldown)
            ElseIf (_drillDownBase IsNot Nothing) AndAlso (TypeOf (_drillDownBase) Is DrilldownInfo) Then
                _drillDownBase = CType(_drillDownBase, DrilldownInfo).GetMergedObject(item)
            Else
                _drillDownBase = item
            End If
        End Sub
        Private _drillDownBase As IDrilldown
        Public ReadOnly Property Table As ITable Implements IDrilldown.Table
            Get
                ' With a table name, the shared named table is returned and the local column,
                ' auto-generate and empty-text fields play no part. Without one, a new Table is
                ' built from the stored fields on every call.
                If Not String.IsNullOrEmpty(_tableName) Then
                    Return ConfigurationManager.Instance.Tables(_tableName)
                Else
                    Return New Table(_drillDownBase, _AutoGenerateColumns, _columnInfos, _showEmptyText)
                End If
            End Get
        End Property
        Public ReadOnly Property Columns As IList(Of Column)
            Get
                ' Built once on the first read from Table's column infos and then cached. Later
                ' changes to the table are not reflected, and with no column infos an empty list
                ' is cached.
                If _columns Is Nothing Then
                    _columns = New List(Of Column)
                    If IDrilldown_Columns IsNot Nothing Then
                        For Each col In IDrilldown_Columns
                            _columns.Add(New Column(col))
                        Next
                        _columns = _columns.Order().ToList()
                    End If
                End If
                Return _columns
            End Get
        End Property
        ''' <summary>
        ''' Tells Clone whether the column cache exists, so that reading it does not force it to be
        ''' built.
        ''' </summary>
        Protected ReadOnly Property IsColumnsCreated As Boolean
            Get
                Return _columns IsNot Nothing
            End Get
        End Property
        ''' <summary>
        ''' The cache behind Columns, which stays Nothing until that property is first read.
        ''' </summary>
        Dim _columns As List(Of Column)
        Public ReadOnly Property AutoGenerateColumns As String Implements IDrilldown.AutoGenerateColumns
            Get
                Return Table.AutoGenerateColumns
            End Get
        End Property
        ''' <summary>
        ''' The interface columns come from Table, so a named table overrides the stored
        ''' _columnInfos.
        ''' </summary>
        Private ReadOnly Property IDrilldown_Columns As ColumnInfo() Implements IListTableBase.Columns
            Get
                Return Table.Columns
            End Get
        End Property
        Public ReadOnly Property ShowEmptyText As Boolean Implements IDrilldown.ShowEmptyText
            Get
                Return Table.ShowEmptyText
            End Get
        End Property
        Public ReadOnly Property Caption As String Implements IDrilldown.Caption
            Get
                Return _caption
            End Get
        End Property
        Public ReadOnly Property SheetName As String Implements IDrilldown.SheetName
            Get
                ' An unset or empty sheet name falls back to DefaultName.
                If (String.IsNullOrEmpty(_sheetName)) Then
                    Return DefaultName
                Else
                    Return _sheetName
                End If
            End Get
        End Property
        Public ReadOnly Property TableName As String Implements IDrilldown.TableName
            Get
                Return _tableName
            End Get
        End Property
        Public ReadOnly Property FaceId As Integer Implements IDrilldown.FaceId
            Get
                Return _faceId
            End Get
        End Property

        Public Overrides Function Clone() As XDIFObjectBase
            ' The constructor copies the fields. The query and the column list are only copied
            ' when they already exist.
            Dim newDrilldown = New DrillDown(Me)
            If Me.IsQueryCreated Then
                newDrilldown.Query = Me.Query.Clone
            End If
            If Me.IsColumnsCreated Then
                ' Reading Columns on the new object builds its cache from the table, which is then
                ' replaced with this instance's current list so that columns added later, such as
                ' compare columns, carry over.
                newDrilldown.Columns.Clear()
                newDrilldown.Columns.AddRange(Me.Columns)
            End If
            Return newDrilldown
        End Function
        Public Sub AddCompareColumns()
            Dim col As Column = Nothing
            Dim compareColumn As Column = Nothing
            Dim firstColumn As Integer
            Dim secondColumn As Integer
            For i = 0 To Columns.Count - 1
                col = Columns(i)
                If Not String.IsNullOrEmpty(col.Name) Then
                    Dim searchRange = Columns.Skip(i + 1).ToList()
                    ' A later column matches when its CompareType is Value and its name, without
                    ' the last character, equals the same-length prefix of this name. For example,
                    ' "Sales1" at index 2 and "Sales2" at index 3 match on "Sales".
                    compareColumn = searchRange.FirstOrDefault(Function(c) (c.CompareType = CompareType.Value) AndAlso (Not String.IsNullOrEmpty(c.Name)) AndAlso (col.Name.Length >= c.Name.Length) AndAlso (c.Name.Substring(0, c.Name.Length - 1) = col.Name.Substring(0, c.Name.Length - 1)))

                    'Verglichene Spalte gefunden.
                    If compareColumn IsNot Nothing Then
                        ' Both positions are 1-based. In the example, firstColumn = 3 and
                        ' secondColumn = 2 + 0 + 2 = 4.
                        firstColumn = i + 1
                        secondColumn = i + searchRange.IndexOf(compareColumn) + 2
                        Exit For
                    End If
                End If
            Next

            If compareColumn IsNot Nothing Then
                Dim colInfoVarianz = New ColumnInfo() With {.Name = VarianceColumnName, .FooterAggregate = col.FooterAggregate, .HorizontalAlign = HorizontalAlign.Right}
                ' Format swaps the arguments, so with 3 and 4 the formula is "={$4}-{$3}", meaning
                ' the second column minus the first.
                colInfoVarianz.Formula = String.Format("={1}-{0}", "{$" & firstColumn & "}", "{$" & secondColumn & "}")
                ' The width is the largest of the two source widths and 12.
                colInfoVarianz.Width = {col.Width, compareColumn.Width, 12}.Max
                colInfoVarianz.ApplySourceFormat = col.ApplySourceFormat Or compareColumn.ApplySourceFormat
                Me.Columns.Add(New Column(colInfoVarianz))

                Dim colInfoVarianz_Prozent = New ColumnInfo() With {.Name = VariancePercentColumnName, .HeaderText = "%", .CellFormatString = "0.00%", .HorizontalAlign = HorizontalAlign.Right, .Width = 12}
                ' With 3 and 4 this gives =IF({$3}=0,"-",({$4}/{$3})-1), which shows "-" instead
                ' of dividing by zero.
                colInfoVarianz_Prozent.Formula = String.Format("=IF({0}=0,""-"",({1}/{0})-1)", "{$" & firstColumn & "}", "{$" & secondColumn & "}")
                colInfoVarianz_Prozent.FooterText = colInfoVarianz_Prozent.Formula
                Me.Columns.Add(New Column(colInfoVarianz_Prozent))
            End If
        End Sub
        Public Overrides Property Description As String
            Get
                Dim desc = MyBase.Description
                ' A description left at DefaultDescription is shown as DefaultName.
                If (desc.Equals(DefaultDescription)) Then
                    Return DefaultName
                Else
                    Return desc
                End If
            End Get
            Protected Set(value As String)
                MyBase.Description = value
            End Set
        End Property


        ''' <summary>
        ''' The compare column's clone gets the suffix 1 and the original's clone gets 2. For each
        ''' {name} reference in the compare column's formula, the column of that name in drillDown
        ''' is replaced in allColumns by two suffixed clones. Each new formula is then rewritten to
        ''' point at its own suffixed clone.
        ''' </summary>
        Private Shared Sub SplitColumnForCompare(ByVal originalColumn As Column, ByVal compareColumn As Column, ByVal drillDown As DrillDown, ByVal allColumns As ICollection(Of Column))
            Dim newColumns As New List(Of Column)
            newColumns.Add(compareColumn.Clone())
            newColumns.Add(originalColumn.Clone())
            For i = 0 To 1
                With newColumns(i)
                    .Name = .Name & (i + 1)
                End With
            Next
            allColumns.Remove(compareColumn)
            allColumns.AddRange(newColumns)

            ' The lazy pattern matches each brace pair separately, so "{A}-{B}" yields A and then
            ' B.
            Dim sourceMatch = Regex.Match(compareColumn.Formula, "\{(?<column>.*?)\}")

            While sourceMatch.Success
                Dim oldColumn = drillDown.Columns.FirstOrDefault(Function(c) c.Name = sourceMatch.Groups("column").Value)

                If (oldColumn IsNot Nothing) Then
                    allColumns.Remove(oldColumn)

                    For i = 0 To 1
                        Dim newColumn = oldColumn.Clone()
                        With newColumn
                            .Name = .Name & (i + 1)
                            ' The suffixed clones are given Value as their default compare type.
                            .DefaultCompareTypeTo(CompareType.Value)
                        End With
                        allColumns.Add(newColumn)

                        newColumns(i).SetFormula(newColumns(i).Formula.Replace("{" & oldColumn.Name & "}", "{" & newColumn.Name & "}"))
                    Next
                End If
                sourceMatch = sourceMatch.NextMatch
            End While
        End Sub
        Public Shared Function GetCompareDrilldown(ByVal drill1 As DrillDown, ByVal drill2 As DrillDown) As DrillDown
            If drill1 Is Nothing Then Throw New ArgumentNullException(NameOf(drill1))
            If drill2 Is Nothing Then Throw New ArgumentNullException(NameOf(drill2))

            ' drill1 supplies the base and its columns. Non-blank settings of drill2 then override
            ' it, and Options and Parameters are merged rather than replaced.
            Dim newDrill = CType(drill1.Clone, DrillDown)
            If (Not String.IsNullOrWhiteSpace(drill2.CategoryName)) Then newDrill.CategoryName = drill2.CategoryName
            If (Not String.IsNullOrWhiteSpace(drill2.ConnectionNo)) Then newDrill.ConnectionNo = drill2.ConnectionNo
            If (Not String.IsNullOrWhiteSpace(drill2.Description)) AndAlso drill2.Description <> drill2.DefaultName Then newDrill.Description = drill2.Description
            If (Not String.IsNullOrWhiteSpace(drill2.DisplayName)) Then newDrill.DisplayName = drill2.DisplayName
            If (drill2.Examples IsNot Nothing) Then newDrill.Examples = drill2.Examples
            If (newDrill.Options IsNot Nothing OrElse drill2.Options IsNot Nothing) Then
                newDrill.Options = New NamedConfigurationNodeCollection(Of NameValueConfigurationNode)(newDrill.Options.MergeWith(drill2.Options))
            End If
            If (drill2.PrefetchQueryInfo IsNot Nothing) Then newDrill.PrefetchQueryInfo = drill2.PrefetchQueryInfo
            If (drill2.QueryInfo IsNot Nothing) Then newDrill.QueryInfo = drill2.QueryInfo
            If (drill2.Remarks IsNot Nothing) Then newDrill.Remarks = drill2.Remarks
            If (drill2.ResultQueryInfo IsNot Nothing) Then newDrill.ResultQueryInfo = drill2.ResultQueryInfo
            If (Not String.IsNullOrWhiteSpace(drill2.ShortDescription)) Then newDrill.ShortDescription = drill2.ShortDescription
            If (newDrill.Parameters IsNot Nothing AndAlso drill2.Parameters IsNot Nothing) Then newDrill.Parameters.MergeWith(drill2.Parameters)

            'Alle nicht anzuzeigenden Spalten der neuen Vorlage entfernen.
            For i = newDrill.Columns.Count - 1 To 0 Step -1
                If Not newDrill.Columns(i).Visible Then newDrill.Columns.RemoveAt(i)
            Next

            If (drill1.Columns IsNot Nothing) AndAlso (drill2.Columns IsNot Nothing) Then
                For Each newColumn In drill2.Columns.Where(Function(c) c.Visible)
                    If newColumn.CompareType = CompareType.Value Then
                        Dim baseColumn = newDrill.Columns.FirstOrDefault(Function(c) (c.Visible) AndAlso (c.Name = newColumn.Name))
                        If baseColumn IsNot Nothing Then
                            ' drill2's column is passed as the original and drill1's as the
                            ' compare column, so drill1's values end up with suffix 1 and drill2's
                            ' with suffix 2.
                            SplitColumnForCompare(newColumn, baseColumn, drill1, newDrill.Columns)
                        End If
                    Else
                        ' A non-Value column from drill2 is only added when no drill1 column has
                        ' equal properties.
                        If Not drill1.Columns.Any(Function(c) c.ArePropertiesEqual(newColumn)) Then
                            newDrill.Columns.Add(newColumn)
                        End If
                    End If
                Next
            End If

            'Alle Spalten, die nicht mehr gebraucht werden, entfernen.
            For i = newDrill.Columns.Count - 1 To 0 Step -1
                Select Case newDrill.Columns(i).CompareType
                    Case CompareType.Value, CompareType.Equal
                        newDrill.Columns.RemoveAt(i)
                End Select
            Next

            Return newDrill
        End Function
    End Class
End Namespace
