' Holds the settings of one chart, stored as named values on the worksheet and keyed by a unique
' id. Each getter loads its value on first use through a NameManager built from the id and the
' application, then keeps it in a field. A setter replaces the kept value. Save pulls every unread
' setting through these getters, has the manager delete the chart's existing names, then writes
' each setting back as a name on the active sheet. Price and highlight entries are numbered by
' their position in the lists.
Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
    Public NotInheritable Class DataChart

        ''' <summary>
        ''' This is the key passed to every NameManager, so it decides which set of sheet names the
        ''' lazy getters read and Save replaces.
        ''' </summary>
        Protected _uniqueId As String
        ''' <summary>
        ''' Each reference field below starts as Nothing, meaning not yet loaded, and the matching
        ''' getter fills it from the sheet on first access.
        ''' </summary>
        Private _itemRange As IRange
        Private _quantityRange As IRange
        Private _seriesNames As List(Of Object)
        Private _priceRanges As List(Of IRange)
        Private _hightlightRanges As List(Of IRange)
        Private _highlightColours As List(Of Integer)
        Private _highlightSeriesNames As List(Of Object)
        Private _seriesColours As List(Of Integer)
        Private _hasQuartiles As Boolean
        Private _showLabels As Boolean
        ''' <summary>
        ''' Booleans cannot be Nothing, so these flags record whether HasQuartiles and ShowLabels
        ''' hold a loaded or assigned value rather than the default False.
        ''' </summary>
        Private _hasQuartilesRead As Boolean
        Private _showLabelsRead As Boolean
        Private _chartTitle As Object
        Private _sortCode As String
        Private _version As String

        ''' <summary>
        ''' Supplies both the NameManager lookups and the ActiveSheet that Save writes to.
        ''' </summary>
        Private _application As IApplication

        ''' <summary>
        ''' Changing the id before a property is first read makes that read, and any later Save, use
        ''' the new id's names. Values already loaded are kept.
        ''' </summary>
        Public Property UniqueId As String
            Get
                Return _uniqueId
            End Get
            Set(value As String)
                _uniqueId = value
            End Set
        End Property

        Public Property ItemRange As IRange
            Get
                ' Nothing marks an unloaded value, so assigning Nothing through the setter makes
                ' the next get read the sheet again. The other reference properties below follow
                ' the same pattern.
                If _itemRange Is Nothing Then
                    ' A new manager is built for each load from the current id, so no manager is
                    ' held between calls.
                    Dim manager As New NameManager(_uniqueId, _application)
                    _itemRange = manager.GetChartItemRange
                End If
                Return _itemRange
            End Get
            Set(value As IRange)
                _itemRange = value
            End Set
        End Property

        Public Property QuantityRange As IRange
            Get
                If _quantityRange Is Nothing Then
                    Dim manager As New NameManager(_uniqueId, _application)
                    _quantityRange = manager.GetChartQuantityRange
                End If
                Return _quantityRange
            End Get
            Set(value As IRange)
                _quantityRange = value
            End Set
        End Property

        Public Property SeriesNames As List(Of Object)
            Get
                If _seriesNames Is Nothing Then
                    Dim manager As New NameManager(_uniqueId, _application)
                    _seriesNames = manager.GetChartSeriesNames
                End If
                Return _seriesNames
            End Get
            Set(value As List(Of Object))
                _seriesNames = value
            End Set
        End Property

        Public Property PriceRanges As List(Of IRange)
            Get
                If _priceRanges Is Nothing Then
                    Dim manager As New NameManager(_uniqueId, _application)
                    _priceRanges = manager.GetChartPriceRanges
                End If
                Return _priceRanges
            End Get
            Set(value As List(Of IRange))
                _priceRanges = value
            End Set
        End Property

        Public Property HighlightRanges As List(Of IRange)
            Get
                If _hightlightRanges Is Nothing Then
                    Dim manager As New NameManager(_uniqueId, _application)
                    _hightlightRanges = manager.GetChartHighlightRanges
                End If
                Return _hightlightRanges
            End Get
            Set(value As List(Of IRange))
                _hightlightRanges = value
            End Set
        End Property

        Public Property HighlightColours As List(Of Integer)
            Get
                If _highlightColours Is Nothing Then
                    Dim manager As New NameManager(_uniqueId, _application)
                    _highlightColours = manager.GetChartHighlightColours
                End If
                Return _highlightColours
            End Get
            Set(value As List(Of Integer))
                _highlightColours = value
            End Set
        End Property

        Public Property HighlightSeriesNames As List(Of Object)
            Get
                If _highlightSeriesNames Is Nothing Then
                    Dim manager As New NameManager(_uniqueId, _application)
                    _highlightSeriesNames = manager.GetChartHighlightSeriesNames
                End If
                Return _highlightSeriesNames
            End Get
            Set(value As List(Of Object))
                _highlightSeriesNames = value
            End Set
        End Property

        Public Property SeriesColours As List(Of Integer)
            Get
                If _seriesColours Is Nothing Then
                    Dim manager As New NameManager(_uniqueId, _application)
                    _seriesColours = manager.GetChartSeriesColours
                End If
                Return _seriesColours
            End Get
            Set(value As List(Of Integer))
                _seriesColours = value
            End Set
        End Property

        ''' <summary>
        ''' The sheet is read on the first get only, unless a value was already passed to the
        ''' setter or constructor, which is then kept.
        ''' </summary>
        Public Property HasQuartiles As Boolean
            Get
                If Not _hasQuartilesRead Then
                    Dim manager As New NameManager(_uniqueId, _application)
                    _hasQuartiles = manager.GetChartHasQuartiles
                    _hasQuartilesRead = True
                End If
                Return _hasQuartiles
            End Get
            Set(value As Boolean)
                _hasQuartiles = value
                _hasQuartilesRead = True
            End Set
        End Property

        ''' <summary>
        ''' Like HasQuartiles, this reads the sheet on the first get only and keeps any value set
        ''' earlier.
        ''' </summary>
        Public Property ShowLabels As Boolean
            Get
                If Not _showLabelsRead Then
                    Dim manager As New NameManager(_uniqueId, _application)
                    _showLabels = manager.GetChartShowLabels
                    _showLabelsRead = True
                End If
                Return _showLabels
            End Get
            Set(value As Boolean)
                _showLabels = value
                _showLabelsRead = True
            End Set
        End Property

        ''' <summary>
        ''' The title is held as Object, so whatever the manager returns is kept and later saved as
        ''' it is.
        ''' </summary>
        Public Property ChartTitle As Object
            Get
                If _chartTitle Is Nothing Then
                    Dim manager As New NameManager(_uniqueId, _application)
                    _chartTitle = manager.GetChartTitle
                End If
                Return _chartTitle
            End Get
            Set(value As Object)
                _chartTitle = value
            End Set
        End Property

        Public Property SortCode As String
            Get
                ' Only Nothing triggers a read. An empty string already counts as a loaded code,
                ' and the same holds for Version.
                If _sortCode Is Nothing Then
                    Dim manager As New NameManager(_uniqueId, _application)
                    _sortCode = manager.GetChartSortCode()
                End If
                Return _sortCode
            End Get
            Set(value As String)
                _sortCode = value
            End Set
        End Property

        Public Property Version As String
            Get
                If _version Is Nothing Then
                    Dim manager As New NameManager(_uniqueId, _application)
                    _version = manager.GetChartVersion
                End If
                Return _version
            End Get
            Set(value As String)
                _version = value
            End Set
        End Property

        ''' <summary>
        ''' Stores only the id and the application, so every setting is then read lazily from the
        ''' sheet.
        ''' </summary>
        Public Sub New(uniqueId As String, application As IApplication)
            _uniqueId = uniqueId
            _application = application
        End Sub

        Public Sub New(application As IApplication)
            ' The id is the current DateTime tick count written as a decimal string, so instances
            ' created at different ticks get different ids.
            Me.New(DateTime.Now.Ticks.ToString, application)
        End Sub

        ''' <summary>
        ''' Every field is set directly, so these getters return the given values without touching
        ''' the sheet, HasQuartiles and ShowLabels included.
        ''' </summary>
        Public Sub New(uniqueId As String, itemRange As IRange, quantityRange As IRange,
                       priceRanges As List(Of IRange),
                       seriesColours As List(Of Integer), hasQuartiles As Boolean, chartTitle As Object,
                       seriesNames As List(Of Object), highlightRanges As List(Of IRange),
                       highlightColours As List(Of Integer), highlightSeriesNames As List(Of Object),
                       sortCode As String, showLabels As Boolean, versionNo As String)
            ' The application is taken from itemRange, so itemRange must not be Nothing here, or
            ' the call throws before any field is set.
            Me.New(uniqueId, itemRange.Application)

            _itemRange = itemRange
            _quantityRange = quantityRange
            _priceRanges = priceRanges
            _seriesColours = seriesColours
            _hasQuartiles = hasQuartiles
            _hasQuartilesRead = True
            _chartTitle = chartTitle
            _seriesNames = seriesNames
            _hightlightRanges = highlightRanges
            _highlightColours = highlightColours
            _highlightSeriesNames = highlightSeriesNames
            _sortCode = sortCode
            _showLabels = showLabels
            _showLabelsRead = True
            _version = versionNo

        End Sub

        ''' <summary>
        ''' Rewrites the chart's whole set of names: old names are removed and each setting is added
        ''' again, so the sheet ends up matching the fields.
        ''' </summary>
        Public Sub Save()
            ' This manager only supplies the name strings and the deletion. The getters called
            ' next build their own managers.
            Dim manager As New NameManager(_uniqueId, _application)
            ' Every setting not yet read is loaded from the sheet before the names are deleted.
            _version = Version
            _itemRange = ItemRange
            _quantityRange = QuantityRange
            _seriesNames = SeriesNames
            _priceRanges = PriceRanges
            _hightlightRanges = HighlightRanges
            _highlightColours = HighlightColours
            _highlightSeriesNames = HighlightSeriesNames
            _seriesColours = SeriesColours
            ' HasQuartiles and ShowLabels load through their flags here, so a value that was never
            ' read or set still comes from the sheet instead of defaulting to False.
            _hasQuartiles = HasQuartiles
            _showLabels = ShowLabels
            _chartTitle = ChartTitle
            _sortCode = SortCode
            manager.DeleteObjectNames
            ' Every field was loaded above, so the settings are written straight from their
            ' fields rather than saved as Nothing.
            _application.ActiveSheet.Names.Add(manager.ChartVersionName, Version, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' Each Names.Add passes ForceShowNames as the visibility argument and Nothing for the
            ' remaining optional arguments. The names go onto whichever sheet is active when Save
            ' runs.
            _application.ActiveSheet.Names.Add(manager.ChartItemRangeName, _itemRange, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            _application.ActiveSheet.Names.Add(manager.ChartQuantityRangeName, _quantityRange, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            'now loop through the price ranges, series colours and series names and save them with an index
            Dim index As Integer = 1
            ' The price-range count drives this loop, so SeriesColours and SeriesNames need at
            ' least as many entries. A shorter list throws ArgumentOutOfRangeException partway
            ' through, after earlier names are already written, and extra entries in them are not
            ' saved.
            For Each range In _priceRanges
                ' The index is formatted with at least two digits. The third range gets the base
                ' name followed by 03, the twelfth by 12, and a hundredth by 100.
                Dim rangeName As String = manager.ChartPriceRangeName & index.ToString("00")
                _application.ActiveSheet.Names.Add(rangeName, range, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                Dim seriesColourName As String = manager.ChartSeriesColourName & index.ToString("00")
                ' index - 1 turns the one-based suffix into the zero-based list position, so
                ' suffix 01 pairs with element 0 of each list.
                _application.ActiveSheet.Names.Add(seriesColourName, _seriesColours(index - 1), DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                Dim seriesNameName As String = manager.ChartSeriesNameName & index.ToString("00")
                _application.ActiveSheet.Names.Add(seriesNameName, _seriesNames(index - 1), DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                index += 1

            Next

            ' do the same for the highlights
            index = 1
            ' The same pairing rule applies to highlights: HighlightColours and
            ' HighlightSeriesNames must have at least as many entries as HighlightRanges.
            ' Numbering restarts at 01 because index was reset.
            For Each range In _hightlightRanges
                Dim rangeName As String = manager.ChartHighlightRangeName & index.ToString("00")
                _application.ActiveSheet.Names.Add(rangeName, range, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                Dim seriesColourName As String = manager.ChartHighlightColourName & index.ToString("00")
                _application.ActiveSheet.Names.Add(seriesColourName, _highlightColours(index - 1), DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                Dim seriesNameName As String = manager.ChartHighlightSeriesNameName & index.ToString("00")
                _application.ActiveSheet.Names.Add(seriesNameName, _highlightSeriesNames(index - 1), DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                index += 1

            Next

            ' These settings come from fields loaded at the top of Save, so a value that was never
            ' changed is written back as it was read.
            _application.ActiveSheet.Names.Add(manager.ChartHasQuartilesName, _hasQuartiles, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            _application.ActiveSheet.Names.Add(manager.ChartShowLabelsName, _showLabels, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            _application.ActiveSheet.Names.Add(manager.ChartTitleName, _chartTitle, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            ' The sort code is the last name written. If any earlier Add throws, this name and any
            ' later ones are not written back after the deletion.
            _application.ActiveSheet.Names.Add(manager.ChartSortCode, _sortCode, DataObject.ForceShowNames, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)


        End Sub
    End Class
End Namespace
