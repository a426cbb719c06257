Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' The engine draws no charts; every member of these types throws NotImplementedException.
''' </summary>
Public Class ChartFormat
	Inherits ExcelObject
	Implements IChartFormat

    ''' <summary>
    ''' Because this is an override, callers that walk up from a chart format to its application
    ''' through an ExcelObject reference also hit the exception.
    ''' </summary>
    Public Overrides ReadOnly Property Application As IApplication
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' Fill and Line throw instead of returning Nothing, so a caller cannot test them for Nothing
    ''' to detect the missing feature and has to catch the exception instead.
    ''' </summary>
    Public ReadOnly Property Fill As IFillFormat Implements IChartFormat.Fill
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public ReadOnly Property Line As ILineFormat Implements IChartFormat.Line
        Get
            Throw New NotImplementedException()
        End Get
    End Property
End Class

''' <summary>
''' Each of the four colour properties throws on both get and set, so no value passed to a setter is
''' stored or range-checked.
''' </summary>
Public Class ColorFormat
	Inherits ExcelObject
	Implements IColorFormat

    Public Overrides ReadOnly Property Application As IApplication
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property Brightness As Single Implements IColorFormat.Brightness
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Single)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' RGB is declared as Long, the 64-bit Visual Basic type, though no value of it is ever read or
    ''' written here.
    ''' </summary>
    Public Property RGB As Long Implements IColorFormat.RGB
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Long)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property TintAndShade As Single Implements IColorFormat.TintAndShade
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Single)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property ObjectThemeColor As MsoThemeColorIndex Implements IColorFormat.ObjectThemeColor
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As MsoThemeColorIndex)
            Throw New NotImplementedException()
        End Set
    End Property
End Class

Public Class DataLabels
	Inherits ExcelObject
	Implements IDataLabels

    Public Overrides ReadOnly Property Application As IApplication
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' Count throws, so an index loop such as For i = 1 To labels.Count fails before its first
    ''' pass.
    ''' </summary>
    Public ReadOnly Property Count As Integer Implements IDataLabels.Count
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' As the Default property, labels(i) calls this getter, so indexed access fails for every
    ''' index, including out-of-range ones, since no bounds check runs.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As IDataLabel Implements IDataLabels.Item
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' For Each over a DataLabels calls this method, so the loop throws before yielding any label.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator(Of IDataLabel) Implements IEnumerable(Of IDataLabel).GetEnumerator
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' The non-generic enumerator is private and reachable only through the IEnumerable interface,
    ''' for example by late-bound or untyped enumeration, and it throws just like the generic one.
    ''' </summary>
    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Throw New NotImplementedException()
    End Function
End Class

Public Class DataLabel
	Inherits ExcelObject
	Implements IDataLabel

    Public Overrides ReadOnly Property Application As IApplication
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property Caption As String Implements IDataLabel.Caption
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public ReadOnly Property Font As IFont Implements IDataLabel.Font
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Property Left As Double Implements IDataLabel.Left
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Double)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property Orientation As xlOrientation Implements IDataLabel.Orientation
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As xlOrientation)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property Position As xlDataLabelPosition Implements IDataLabel.Position
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As xlDataLabelPosition)
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' Brackets are needed because Select is a Visual Basic keyword; callers still write
    ''' label.Select() and get the exception.
    ''' </summary>
    Public Sub [Select]() Implements IDataLabel.Select
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Both Left and Top throw, so moving a label by reading Top and adding an offset fails on the
    ''' read.
    ''' </summary>
    Public Property Top As Double Implements IDataLabel.Top
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Double)
            Throw New NotImplementedException()
        End Set
    End Property
End Class
