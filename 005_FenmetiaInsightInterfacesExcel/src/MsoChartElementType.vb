Public Enum MsoChartElementType
    ''' <summary>
    ''' Floor, wall, plot area and up/down bars each use just two codes: the block base for None and
    ''' base plus one for Show, so 1201 turns the floor on.
    ''' </summary>
    msoElementChartFloorNone = 1200
    msoElementChartFloorShow = 1201
    ''' <summary>
    ''' Title values start at 0, so a field of this type left unset equals
    ''' msoElementChartTitleNone rather than matching no member.
    ''' </summary>
    msoElementChartTitleAboveChart = 2
    msoElementChartTitleCenteredOverlay = 1
    msoElementChartTitleNone = 0
    msoElementChartWallNone = 1100
    msoElementChartWallShow = 1101
    ''' <summary>
    ''' Data label codes run None 200, Show 201, then positions Center 202, InsideEnd 203,
    ''' InsideBase 204, OutSideEnd 205, Left 206, Right 207, Top 208, Bottom 209 and BestFit 210.
    ''' </summary>
    msoElementDataLabelBestFit = 210
    msoElementDataLabelBottom = 209
    msoElementDataLabelCenter = 202
    msoElementDataLabelInsideBase = 204
    msoElementDataLabelInsideEnd = 203
    msoElementDataLabelLeft = 206
    msoElementDataLabelNone = 200
    msoElementDataLabelOutSideEnd = 205
    msoElementDataLabelRight = 207
    msoElementDataLabelShow = 201
    msoElementDataLabelTop = 208
    ''' <summary>
    ''' WithLegendKeys at 502 is a separate third state one above Show 501, not a value combined
    ''' with it.
    ''' </summary>
    msoElementDataTableNone = 500
    msoElementDataTableShow = 501
    msoElementDataTableWithLegendKeys = 502
    ''' <summary>
    ''' Error bar kinds are numbered StandardError 701, Percentage 702 and StandardDeviation 703, an
    ''' order that differs from the alphabetical listing here.
    ''' </summary>
    msoElementErrorBarNone = 700
    msoElementErrorBarPercentage = 702
    msoElementErrorBarStandardDeviation = 703
    msoElementErrorBarStandardError = 701
    ''' <summary>
    ''' Legend positions count up from None 100 as Right, Top, Left and Bottom, then the two overlay
    ''' forms RightOverlay 105 and LeftOverlay 106.
    ''' </summary>
    msoElementLegendBottom = 104
    msoElementLegendLeft = 103
    msoElementLegendLeftOverlay = 106
    msoElementLegendNone = 100
    msoElementLegendRight = 101
    msoElementLegendRightOverlay = 105
    msoElementLegendTop = 102
    ''' <summary>
    ''' DropHiLoLine 804 is its own code; adding DropLine 801 and HiLoLine 802 would give 1603,
    ''' which matches no member.
    ''' </summary>
    msoElementLineDropHiLoLine = 804
    msoElementLineDropLine = 801
    msoElementLineHiLoLine = 802
    msoElementLineNone = 800
    msoElementLineSeriesLine = 803
    msoElementPlotAreaNone = 1000
    msoElementPlotAreaShow = 1001
    ''' <summary>
    ''' Axis settings share the 300-379 block: axis titles 300-327, gridlines 328-347 and axes
    ''' 348-371. The Thousands, Millions, Billions and LogScale values for category axes sit
    ''' apart at 372-379, after the series axis.
    ''' </summary>
    msoElementPrimaryCategoryAxisBillions = 374
    msoElementPrimaryCategoryAxisLogScale = 375
    msoElementPrimaryCategoryAxisMillions = 373
    msoElementPrimaryCategoryAxisNone = 348
    msoElementPrimaryCategoryAxisReverse = 351
    msoElementPrimaryCategoryAxisShow = 349
    msoElementPrimaryCategoryAxisThousands = 372
    msoElementPrimaryCategoryAxisTitleAdjacentToAxis = 301
    msoElementPrimaryCategoryAxisTitleBelowAxis = 302
    msoElementPrimaryCategoryAxisTitleHorizontal = 305
    msoElementPrimaryCategoryAxisTitleNone = 300
    msoElementPrimaryCategoryAxisTitleRotated = 303
    msoElementPrimaryCategoryAxisTitleVertical = 304
    msoElementPrimaryCategoryAxisWithoutLabels = 350
    ''' <summary>
    ''' Every gridline group uses four consecutive codes in the order None, Minor, Major,
    ''' MinorMajor, here 332 through 335.
    ''' </summary>
    msoElementPrimaryCategoryGridLinesMajor = 334
    msoElementPrimaryCategoryGridLinesMinor = 333
    msoElementPrimaryCategoryGridLinesMinorMajor = 335
    msoElementPrimaryCategoryGridLinesNone = 332
    ''' <summary>
    ''' Value axes put their scale codes right after None and Show, Thousands to LogScale at 354-357
    ''' here and 364-367 on the secondary axis, and have no WithoutLabels or Reverse codes.
    ''' </summary>
    msoElementPrimaryValueAxisBillions = 356
    msoElementPrimaryValueAxisLogScale = 357
    msoElementPrimaryValueAxisMillions = 355
    msoElementPrimaryValueAxisNone = 352
    msoElementPrimaryValueAxisShow = 353
    msoElementPrimaryValueAxisThousands = 354
    msoElementPrimaryValueAxisTitleAdjacentToAxis = 307
    msoElementPrimaryValueAxisTitleBelowAxis = 308
    msoElementPrimaryValueAxisTitleHorizontal = 311
    msoElementPrimaryValueAxisTitleNone = 306
    msoElementPrimaryValueAxisTitleRotated = 309
    msoElementPrimaryValueAxisTitleVertical = 310
    msoElementPrimaryValueGridLinesMajor = 330
    msoElementPrimaryValueGridLinesMinor = 329
    msoElementPrimaryValueGridLinesMinorMajor = 331
    msoElementPrimaryValueGridLinesNone = 328
    ''' <summary>
    ''' For the secondary category axis, None is 358, Show 359, WithoutLabels 360 and Reverse
    ''' 361, while its scale values sit at 376-379.
    ''' </summary>
    msoElementSecondaryCategoryAxisBillions = 378
    msoElementSecondaryCategoryAxisLogScale = 379
    msoElementSecondaryCategoryAxisMillions = 377
    msoElementSecondaryCategoryAxisNone = 358
    msoElementSecondaryCategoryAxisReverse = 361
    msoElementSecondaryCategoryAxisShow = 359
    msoElementSecondaryCategoryAxisThousands = 376
    msoElementSecondaryCategoryAxisTitleAdjacentToAxis = 313
    msoElementSecondaryCategoryAxisTitleBelowAxis = 314
    msoElementSecondaryCategoryAxisTitleHorizontal = 317
    msoElementSecondaryCategoryAxisTitleNone = 312
    msoElementSecondaryCategoryAxisTitleRotated = 315
    msoElementSecondaryCategoryAxisTitleVertical = 316
    msoElementSecondaryCategoryAxisWithoutLabels = 360
    msoElementSecondaryCategoryGridLinesMajor = 342
    msoElementSecondaryCategoryGridLinesMinor = 341
    msoElementSecondaryCategoryGridLinesMinorMajor = 343
    msoElementSecondaryCategoryGridLinesNone = 340
    msoElementSecondaryValueAxisBillions = 366
    msoElementSecondaryValueAxisLogScale = 367
    msoElementSecondaryValueAxisMillions = 365
    msoElementSecondaryValueAxisNone = 362
    msoElementSecondaryValueAxisShow = 363
    msoElementSecondaryValueAxisThousands = 364
    msoElementSecondaryValueAxisTitleAdjacentToAxis = 319
    msoElementSecondaryValueAxisTitleBelowAxis = 320
    msoElementSecondaryValueAxisTitleHorizontal = 323
    msoElementSecondaryValueAxisTitleNone = 318
    msoElementSecondaryValueAxisTitleRotated = 321
    msoElementSecondaryValueAxisTitleVertical = 322
    msoElementSecondaryValueGridLinesMajor = 338
    msoElementSecondaryValueGridLinesMinor = 337
    msoElementSecondaryValueGridLinesMinorMajor = 339
    msoElementSecondaryValueGridLinesNone = 336
    msoElementSeriesAxisGridLinesMajor = 346
    msoElementSeriesAxisGridLinesMinor = 345
    msoElementSeriesAxisGridLinesMinorMajor = 347
    msoElementSeriesAxisGridLinesNone = 344
    ''' <summary>
    ''' Series axis codes 368-371 follow the category axis order None, Show, without labels,
    ''' Reverse, but the series axis has no scale codes.
    ''' </summary>
    msoElementSeriesAxisNone = 368
    msoElementSeriesAxisReverse = 371
    msoElementSeriesAxisShow = 369
    ''' <summary>
    ''' The series axis title has only None, Rotated, Vertical and Horizontal at 324-327, with no
    ''' AdjacentToAxis or BelowAxis codes.
    ''' </summary>
    msoElementSeriesAxisTitleHorizontal = 327
    msoElementSeriesAxisTitleNone = 324
    msoElementSeriesAxisTitleRotated = 325
    msoElementSeriesAxisTitleVertical = 326
    msoElementSeriesAxisWithoutLabeling = 370
    ''' <summary>
    ''' Trendline choices are numbered Linear 601, Exponential 602, LinearForecast 603 and
    ''' TwoPeriodMovingAverage 604, with None at 600.
    ''' </summary>
    msoElementTrendlineAddExponential = 602
    msoElementTrendlineAddLinear = 601
    msoElementTrendlineAddLinearForecast = 603
    msoElementTrendlineAddTwoPeriodMovingAverage = 604
    msoElementTrendlineNone = 600
    msoElementUpDownBarsNone = 900
    msoElementUpDownBarsShow = 901
End Enum
