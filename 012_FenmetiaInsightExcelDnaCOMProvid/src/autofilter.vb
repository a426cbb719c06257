' Wraps a COM AutoFilter, passing FilterMode and ShowAllData straight through and returning its
' range and filters as child wrapper objects obtained through GetChildObject.
Imports Fenmetia.Insight.Interfaces.Excel

Public Class AutoFilter
    Inherits ExcelObject
    Implements IAutoFilter

    Public Sub New(COMAutoFilter As Object, parent As ExcelObject)
        MyBase.New(COMAutoFilter, parent)
    End Sub

#Region "COM Object"

#Region "IAutoFilter"

    Public ReadOnly Property FilterMode As Boolean Implements IAutoFilter.FilterMode
        Get
            Return COMObject.FilterMode
        End Get
    End Property

    Public ReadOnly Property Range As IRange Implements IAutoFilter.Range
        Get
            ' Range and Filters come back wrapped through GetChildObject, while FilterMode returns
            ' the raw COM value unchanged.
            Return GetChildObject(Of Range)(COMObject.Range)
        End Get
    End Property

    Public Sub ShowAllData() Implements IAutoFilter.ShowAllData
        COMObject.ShowAllData()
    End Sub

    Public ReadOnly Property Filters As IFilters Implements IAutoFilter.Filters
        Get
            Return GetChildObject(Of Filters)(COMObject.filters)
        End Get
    End Property

#End Region

#End Region

End Class
