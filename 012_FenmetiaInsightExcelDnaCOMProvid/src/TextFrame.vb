''' <summary>
''' Exposes a shape's legacy text frame. Alignment, orientation and the four inner margins read and
''' write straight through to the COM object, and Characters returns a wrapped slice of the frame's
''' text.
''' </summary>
Public Class TextFrame
    Inherits ExcelObject
    Implements Interfaces.Excel.ITextFrame

    Public Sub New(COMTextFrame As Object, parent As ExcelObject)
        MyBase.New(COMTextFrame, parent)
    End Sub

    Public Function Characters(Optional start As Object = Nothing, Optional Length As Object = Nothing) As Interfaces.Excel.ICharacters Implements Interfaces.Excel.ITextFrame.Characters
        ' Both optional arguments are Nothing when omitted, and both go through
        ' MissingHelper.Resolve before the COM call. Unlike the VBComponents indexer, start is not
        ' shifted, so it keeps Excel's one-based counting: Characters(1, 3) covers the first three
        ' characters.
        Return Me.GetChildObject(Of Characters)(COMObject.Characters(MissingHelper.Resolve(start), MissingHelper.Resolve(Length)))
    End Function

    Public Property HorizontalAlignment As Interfaces.Excel.xlHAlign Implements Interfaces.Excel.ITextFrame.HorizontalAlignment
        Get
            ' Alignment and orientation values cross to COM as the enum's underlying numbers, so
            ' they must match Excel's own constants.
            Return COMObject.HorizontalAlignment
        End Get
        Set(value As Interfaces.Excel.xlHAlign)
            COMObject.HorizontalAlignment = value
        End Set
    End Property

    Public Property MarginBottom As Single Implements Interfaces.Excel.ITextFrame.MarginBottom
        Get
            ' Margins are Single values in points and are passed without conversion, so fractions
            ' survive, unlike the Integer positions on Shape.
            Return COMObject.MarginBottom
        End Get
        Set(value As Single)
            COMObject.MarginBottom = value
        End Set
    End Property

    Public Property MarginLeft As Single Implements Interfaces.Excel.ITextFrame.MarginLeft
        Get
            Return COMObject.MarginLeft
        End Get
        Set(value As Single)
            COMObject.MarginLeft = value
        End Set
    End Property

    Public Property MarginRight As Single Implements Interfaces.Excel.ITextFrame.MarginRight
        Get
            Return COMObject.MarginRight
        End Get
        Set(value As Single)
            COMObject.MarginRight = value
        End Set
    End Property

    Public Property MarginTop As Single Implements Interfaces.Excel.ITextFrame.MarginTop
        Get
            Return COMObject.MarginTop
        End Get
        Set(value As Single)
            COMObject.MarginTop = value
        End Set
    End Property

    Public Property Orientation As Interfaces.Excel.msoTextOrientation Implements Interfaces.Excel.ITextFrame.Orientation
        Get
            Return COMObject.Orientation
        End Get
        Set(value As Interfaces.Excel.msoTextOrientation)
            COMObject.Orientation = value
        End Set
    End Property

    Public Property VerticalAlignment As Interfaces.Excel.xlVAlign Implements Interfaces.Excel.ITextFrame.VerticalAlignment
        Get
            Return COMObject.VerticalAlignment
        End Get
        Set(value As Interfaces.Excel.xlVAlign)
            COMObject.VerticalAlignment = value
        End Set
    End Property
End Class
