' Exposes print layout settings through the IPageSetup interface: margins, left, center and right
' header and footer text, page centering, and gridline and heading printing. Each property
' forwards its get and set to a late-bound COM object stored by the ExcelObject base. The member
' is resolved by name at run time, and the returned value is converted to the declared Boolean,
' Double or String type. No values are stored locally, so a read right after a write returns
' whatever the COM object reports rather than the value passed in.
Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' Page setup class.
''' </summary>
Public Class PageSetup
    Inherits ExcelObject
    Implements IPageSetup

    ''' <summary>
    ''' Creates a page setup object.
    ''' </summary>
    ''' <param name="COMObj">COM object for page setup.</param>
    Public Sub New(COMObj As Object)
        ' This overload creates the wrapper without a parent and hands the base class only the COM
        ' reference, unlike AutoCorrect, which always takes one.
        MyBase.New(COMObj)
    End Sub

    ''' <summary>
    ''' Creates a page setup object.
    ''' </summary>
    ''' <param name="COMObj">COM object for page setup.</param>
    ''' <param name="parent">Parent object.</param>
    Public Sub New(COMObj As Object, parent As ExcelObject)
        ' This overload links the wrapper to a parent ExcelObject, which the base class records
        ' alongside the COM reference.
        MyBase.New(COMObj, parent)
    End Sub

    ''' <inheritdoc/>
    Public Property AlignMarginsHeaderFooter As Boolean Implements IPageSetup.AlignMarginsHeaderFooter
        Get
            ' Boolean settings such as this one pass through as they are; any COM error during the
            ' late-bound call propagates to the caller.
            Return MyBase.COMObject.AlignMarginsHeaderFooter
        End Get
        Set(value As Boolean)
            MyBase.COMObject.AlignMarginsHeaderFooter = value
        End Set
    End Property

    ''' <inheritdoc/>
    Public Property BlackAndWhite As Boolean Implements IPageSetup.BlackAndWhite
        Get
            Return MyBase.COMObject.BlackAndWhite
        End Get
        Set(value As Boolean)
            MyBase.COMObject.BlackAndWhite = value
        End Set
    End Property

    ''' <inheritdoc/>
    Public Property BottomMargin As Double Implements IPageSetup.BottomMargin
        Get
            ' Margin values travel as Double with no range or unit checks here, so a negative or
            ' oversized value is left for the COM object to accept or reject.
            Return MyBase.COMObject.BottomMargin
        End Get
        Set(value As Double)
            MyBase.COMObject.BottomMargin = value
        End Set
    End Property

    ''' <inheritdoc/>
    Public Property CenterFooter As String Implements IPageSetup.CenterFooter
        Get
            ' Header and footer text is passed unchanged in both directions; this class does no
            ' escaping or validation, so any formatting codes inside the string are interpreted,
            ' if at all, by the COM object.
            Return MyBase.COMObject.CenterFooter
        End Get
        Set(value As String)
            ' A value of Nothing is passed straight to the COM setter; no null check happens here.
            MyBase.COMObject.CenterFooter = value
        End Set
    End Property

    ''' <inheritdoc/>
    Public Property CenterHeader As String Implements IPageSetup.CenterHeader
        Get
            Return MyBase.COMObject.CenterHeader
        End Get
        Set(value As String)
            MyBase.COMObject.CenterHeader = value
        End Set
    End Property

    ''' <inheritdoc/>
    Public Property CenterHorizontally As Boolean Implements IPageSetup.CenterHorizontally
        Get
            Return MyBase.COMObject.CenterHorizontally
        End Get
        Set(value As Boolean)
            MyBase.COMObject.CenterHorizontally = value
        End Set
    End Property

    ''' <inheritdoc/>
    Public Property CenterVertically As Boolean Implements IPageSetup.CenterVertically
        Get
            Return MyBase.COMObject.CenterVertically
        End Get
        Set(value As Boolean)
            MyBase.COMObject.CenterVertically = value
        End Set
    End Property

    ''' <inheritdoc/>
    Public Property DifferentFirstPageHeaderFooter As Boolean Implements IPageSetup.DifferentFirstPageHeaderFooter
        Get
            Return MyBase.COMObject.DifferentFirstPageHeaderFooter
        End Get
        Set(value As Boolean)
            MyBase.COMObject.DifferentFirstPageHeaderFooter = value
        End Set
    End Property

    ''' <inheritdoc/>
    Public Property FooterMargin As Double Implements IPageSetup.FooterMargin
        Get
            Return MyBase.COMObject.FooterMargin
        End Get
        Set(value As Double)
            MyBase.COMObject.FooterMargin = value
        End Set
    End Property

    ''' <inheritdoc/>
    Public Property HeaderMargin As Double Implements IPageSetup.HeaderMargin
        Get
            Return MyBase.COMObject.HeaderMargin
        End Get
        Set(value As Double)
            MyBase.COMObject.HeaderMargin = value
        End Set
    End Property

    ''' <inheritdoc/>
    Public Property LeftFooter As String Implements IPageSetup.LeftFooter
        Get
            Return MyBase.COMObject.LeftFooter
        End Get
        Set(value As String)
            MyBase.COMObject.LeftFooter = value
        End Set
    End Property

    ''' <inheritdoc/>
    Public Property LeftHeader As String Implements IPageSetup.LeftHeader
        Get
            Return MyBase.COMObject.LeftHeader
        End Get
        Set(value As String)
            MyBase.COMObject.LeftHeader = value
        End Set
    End Property

    ''' <inheritdoc/>
    Public Property LeftMargin As Double Implements IPageSetup.LeftMargin
        Get
            Return MyBase.COMObject.LeftMargin
        End Get
        Set(value As Double)
            MyBase.COMObject.LeftMargin = value
        End Set
    End Property

    ''' <inheritdoc/>
    Public Property PrintGridlines As Boolean Implements IPageSetup.PrintGridlines
        Get
            Return MyBase.COMObject.PrintGridlines
        End Get
        Set(value As Boolean)
            MyBase.COMObject.PrintGridlines = value
        End Set
    End Property

    ''' <inheritdoc/>
    Public Property PrintHeader As Boolean Implements IPageSetup.PrintHeader
        Get
            ' This property reads and writes the COM member PrintHeadings, not one named
            ' PrintHeader, so it controls whatever that member controls on the COM object.
            Return MyBase.COMObject.PrintHeadings
        End Get
        Set(value As Boolean)
            ' The setter uses the same PrintHeadings member as the getter, so a value written here
            ' is read back through the same COM setting.
            MyBase.COMObject.PrintHeadings = value
        End Set
    End Property

    ''' <inheritdoc/>
    Public Property RightFooter As String Implements IPageSetup.RightFooter
        Get
            Return MyBase.COMObject.RightFooter
        End Get
        Set(value As String)
            MyBase.COMObject.RightFooter = value
        End Set
    End Property

    ''' <inheritdoc/>
    Public Property RightHeader As String Implements IPageSetup.RightHeader
        Get
            Return MyBase.COMObject.RightHeader
        End Get
        Set(value As String)
            MyBase.COMObject.RightHeader = value
        End Set
    End Property

    ''' <inheritdoc/>
    Public Property RightMargin As Double Implements IPageSetup.RightMargin
        Get
            Return MyBase.COMObject.RightMargin
        End Get
        Set(value As Double)
            MyBase.COMObject.RightMargin = value
        End Set
    End Property

    ''' <inheritdoc/>
    Public Property TopMargin As Double Implements IPageSetup.TopMargin
        Get
            ' Like every property here, the value is fetched from the COM object on each access,
            ' so repeated reads in a loop each cost a separate COM call.
            Return MyBase.COMObject.TopMargin
        End Get
        Set(value As Double)
            MyBase.COMObject.TopMargin = value
        End Set
    End Property
End Class
