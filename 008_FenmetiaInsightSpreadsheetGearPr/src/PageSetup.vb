Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' Print settings of an engine sheet; margins in points. PrintHeader prints the row and column
''' headings.
''' </summary>
Public Class PageSetup
    Inherits ExcelObject
    Implements IPageSetup

    ''' <summary>
    ''' The engine page setup that every property reads and writes directly. Nothing is cached in
    ''' this wrapper, so a change made on the engine object is seen on the next read here.
    ''' </summary>
    Private ReadOnly _pageSetup As SpreadsheetGear.IPageSetup

    Friend Sub New(ByVal pageSetup As SpreadsheetGear.IPageSetup)
        ' There is no null check. A Nothing argument is only noticed as a NullReferenceException
        ' when a property is first used.
        _pageSetup = pageSetup
    End Sub

    Public Overrides ReadOnly Property Application As IApplication
        Get
            ' Throws on every read, so code that holds only a PageSetup cannot reach the
            ' application through it.
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property AlignMarginsHeaderFooter As Boolean Implements IPageSetup.AlignMarginsHeaderFooter
        Get
            ' Each getter returns the engine's current value, and each setter writes at once.
            ' There is no batching and no undo.
            Return _pageSetup.AlignMarginsHeaderFooter
        End Get
        Set(value As Boolean)
            _pageSetup.AlignMarginsHeaderFooter = value
        End Set
    End Property

    Public Property BlackAndWhite As Boolean Implements IPageSetup.BlackAndWhite
        Get
            Return _pageSetup.BlackAndWhite
        End Get
        Set(value As Boolean)
            ' BlackAndWhite and the flags that follow pass the Boolean through unchanged.
            _pageSetup.BlackAndWhite = value
        End Set
    End Property

    Public Property CenterHorizontally As Boolean Implements IPageSetup.CenterHorizontally
        Get
            Return _pageSetup.CenterHorizontally
        End Get
        Set(value As Boolean)
            _pageSetup.CenterHorizontally = value
        End Set
    End Property

    Public Property CenterVertically As Boolean Implements IPageSetup.CenterVertically
        Get
            Return _pageSetup.CenterVertically
        End Get
        Set(value As Boolean)
            _pageSetup.CenterVertically = value
        End Set
    End Property

    Public Property DifferentFirstPageHeaderFooter As Boolean Implements IPageSetup.DifferentFirstPageHeaderFooter
        Get
            Return _pageSetup.DifferentFirstPageHeaderFooter
        End Get
        Set(value As Boolean)
            ' This only switches the engine flag. The header and footer texts below are the same
            ' properties whether or not this flag is on.
            _pageSetup.DifferentFirstPageHeaderFooter = value
        End Set
    End Property

    Public Property HeaderMargin As Double Implements IPageSetup.HeaderMargin
        Get
            ' Margins pass through unchanged and unchecked here, so any limits on them are the
            ' engine's. In points, 72 is one inch, so setting HeaderMargin to 36 puts the header
            ' half an inch from the edge.
            Return _pageSetup.HeaderMargin
        End Get
        Set(value As Double)
            _pageSetup.HeaderMargin = value
        End Set
    End Property

    Public Property FooterMargin As Double Implements IPageSetup.FooterMargin
        Get
            Return _pageSetup.FooterMargin
        End Get
        Set(value As Double)
            _pageSetup.FooterMargin = value
        End Set
    End Property

    Public Property BottomMargin As Double Implements IPageSetup.BottomMargin
        Get
            Return _pageSetup.BottomMargin
        End Get
        Set(value As Double)
            ' The four page margins work like HeaderMargin and FooterMargin. Each is a separate
            ' engine value, so changing one leaves the others as they are.
            _pageSetup.BottomMargin = value
        End Set
    End Property

    Public Property LeftMargin As Double Implements IPageSetup.LeftMargin
        Get
            Return _pageSetup.LeftMargin
        End Get
        Set(value As Double)
            _pageSetup.LeftMargin = value
        End Set
    End Property

    Public Property RightMargin As Double Implements IPageSetup.RightMargin
        Get
            Return _pageSetup.RightMargin
        End Get
        Set(value As Double)
            _pageSetup.RightMargin = value
        End Set
    End Property

    Public Property TopMargin As Double Implements IPageSetup.TopMargin
        Get
            Return _pageSetup.TopMargin
        End Get
        Set(value As Double)
            _pageSetup.TopMargin = value
        End Set
    End Property

    Public Property PrintGridlines As Boolean Implements IPageSetup.PrintGridlines
        Get
            Return _pageSetup.PrintGridlines
        End Get
        Set(value As Boolean)
            ' PrintGridlines and PrintHeader are independent flags, so either can be printed
            ' without the other.
            _pageSetup.PrintGridlines = value
        End Set
    End Property

    Public Property PrintHeader As Boolean Implements IPageSetup.PrintHeader
        Get
            ' This member forwards to the engine's PrintHeadings and has nothing to do with header
            ' text. The header text lives in LeftHeader, CenterHeader and RightHeader.
            Return _pageSetup.PrintHeadings
        End Get
        Set(value As Boolean)
            _pageSetup.PrintHeadings = value
        End Set
    End Property

    Public Property LeftHeader As String Implements IPageSetup.LeftHeader
        Get
            ' Header and footer strings are handed over as given. Any codes inside the text are
            ' interpreted by the engine, and Nothing goes straight to it.
            Return _pageSetup.LeftHeader
        End Get
        Set(value As String)
            _pageSetup.LeftHeader = value
        End Set
    End Property

    Public Property LeftFooter As String Implements IPageSetup.LeftFooter
        Get
            Return _pageSetup.LeftFooter
        End Get
        Set(value As String)
            _pageSetup.LeftFooter = value
        End Set
    End Property

    Public Property CenterHeader As String Implements IPageSetup.CenterHeader
        Get
            Return _pageSetup.CenterHeader
        End Get
        Set(value As String)
            _pageSetup.CenterHeader = value
        End Set
    End Property

    Public Property CenterFooter As String Implements IPageSetup.CenterFooter
        Get
            Return _pageSetup.CenterFooter
        End Get
        Set(value As String)
            _pageSetup.CenterFooter = value
        End Set
    End Property

    Public Property RightHeader As String Implements IPageSetup.RightHeader
        Get
            Return _pageSetup.RightHeader
        End Get
        Set(value As String)
            _pageSetup.RightHeader = value
        End Set
    End Property

    Public Property RightFooter As String Implements IPageSetup.RightFooter
        Get
            Return _pageSetup.RightFooter
        End Get
        Set(value As String)
            ' Each of the six header and footer slots is its own engine property. Setting
            ' RightFooter does not clear CenterFooter.
            _pageSetup.RightFooter = value
        End Set
    End Property

End Class
