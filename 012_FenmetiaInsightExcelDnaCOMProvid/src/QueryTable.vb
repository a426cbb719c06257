''' <summary>
''' Exposes an Excel query table's settings as typed properties. Each getter and setter goes
''' straight to the late-bound COM object, with nothing cached, so every read shows the current COM
''' state. For CommandType and RefreshStyle, late binding converts between the interface
''' enumerations and the COM values. Refresh passes its background flag through and returns the COM
''' result.
''' </summary>
Public Class QueryTable
    Inherits ExcelObject
    Implements Interfaces.Excel.IQueryTable

    Public Sub New(COMQueryTable As Object, parent As ExcelObject)
        MyBase.New(COMQueryTable, parent)
    End Sub

#Region " Properties "

    Public Property AdjustColumnWidth As Boolean Implements Interfaces.Excel.IQueryTable.AdjustColumnWidth
        Get
            Return COMObject.AdjustColumnWidth
        End Get
        Set
            COMObject.AdjustColumnWidth = Value
        End Set
    End Property

    Public Property BackgroundQuery As Boolean Implements Interfaces.Excel.IQueryTable.BackgroundQuery
        Get
            Return COMObject.BackgroundQuery
        End Get
        Set
            ' This is the stored setting; the argument of the same name on Refresh is separate and
            ' is passed with each call.
            COMObject.BackgroundQuery = Value
        End Set
    End Property

    Public Property CommandText As String Implements Interfaces.Excel.IQueryTable.CommandText
        Get
            Return COMObject.CommandText
        End Get
        Set
            COMObject.CommandText = Value
        End Set
    End Property

    Public Property CommandType As Interfaces.Excel.xlCmdType Implements Interfaces.Excel.IQueryTable.CommandType
        Get
            ' COM returns an Object, which late binding converts to xlCmdType; the setter passes
            ' the enum value back unchanged.
            Return COMObject.CommandType
        End Get
        Set
            COMObject.CommandType = Value
        End Set
    End Property

    Public Property FillAdjacentFormulas As Boolean Implements Interfaces.Excel.IQueryTable.FillAdjacentFormulas
        Get
            Return COMObject.FillAdjacentFormulas
        End Get
        Set
            COMObject.FillAdjacentFormulas = Value
        End Set
    End Property

    Public Property PreserveColumnInfo As Boolean Implements Interfaces.Excel.IQueryTable.PreserveColumnInfo
        Get
            Return COMObject.PreserveColumnInfo
        End Get
        Set
            COMObject.PreserveColumnInfo = Value
        End Set
    End Property

    Public Property PreserveFormatting As Boolean Implements Interfaces.Excel.IQueryTable.PreserveFormatting
        Get
            Return COMObject.PreserveFormatting
        End Get
        Set
            COMObject.PreserveFormatting = Value
        End Set
    End Property


    Public Function Refresh(Optional BackgroundQuery As Boolean = False) As Boolean Implements Interfaces.Excel.IQueryTable.Refresh
        ' The optional argument defaults to False, so a call with no argument still passes False
        ' to COM instead of leaving it out, whatever the BackgroundQuery property holds.
        Return COMObject.Refresh(BackgroundQuery)
    End Function

    Public Property RefreshOnFileOpen As Boolean Implements Interfaces.Excel.IQueryTable.RefreshOnFileOpen
        Get
            Return COMObject.RefreshOnFileOpen
        End Get
        Set
            COMObject.RefreshOnFileOpen = Value
        End Set
    End Property

    Public Property RefreshPeriod As Integer Implements Interfaces.Excel.IQueryTable.RefreshPeriod
        Get
            Return COMObject.RefreshPeriod
        End Get
        Set
            ' The Integer is passed unchanged and no range is checked here, so any limit on the
            ' value comes from COM.
            COMObject.RefreshPeriod = Value
        End Set
    End Property

    Public Property RefreshStyle As Interfaces.Excel.xlCellInsertionMode Implements Interfaces.Excel.IQueryTable.RefreshStyle
        Get
            ' As with CommandType, late binding converts the COM value to xlCellInsertionMode on
            ' the way out.
            Return COMObject.RefreshStyle
        End Get
        Set
            COMObject.RefreshStyle = Value
        End Set
    End Property

    Public Property RowNumbers As Boolean Implements Interfaces.Excel.IQueryTable.RowNumbers
        Get
            Return COMObject.RowNumbers
        End Get
        Set
            COMObject.RowNumbers = Value
        End Set
    End Property

    Public Property SaveData As Boolean Implements Interfaces.Excel.IQueryTable.SaveData
        Get
            Return COMObject.SaveData
        End Get
        Set
            COMObject.SaveData = Value
        End Set
    End Property
#End Region

End Class
