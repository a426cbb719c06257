Imports Fenmetia.Insight.Interfaces.Excel

''' <summary>
''' The engine keeps no borders; every member throws NotImplementedException.
''' </summary>
Public Class Border
	Inherits ExcelObject
	Implements IBorder

    ''' <summary>
    ''' Being an override, this is reached through virtual dispatch, so even code that holds a
    ''' Border as a plain ExcelObject and only asks for its Application gets the exception.
    ''' </summary>
    Public Overrides ReadOnly Property Application As IApplication
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    ''' <summary>
    ''' Getter and setter both throw, so a read-modify-write such as copying a colour index from one
    ''' border to another fails on the read before any assignment runs.
    ''' </summary>
    Public Property ColorIndex As Integer Implements IBorder.ColorIndex
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As Integer)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property LineStyle As xlLineStyle Implements IBorder.LineStyle
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As xlLineStyle)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Property Weight As xlBorderWeight Implements IBorder.Weight
        Get
            Throw New NotImplementedException()
        End Get
        Set(value As xlBorderWeight)
            Throw New NotImplementedException()
        End Set
    End Property
End Class
