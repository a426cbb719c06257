Imports Fenmetia.Insight.Interfaces.Excel

Namespace Fenmetia.Insight
''' <summary>
''' Represents a collection of Filter informations for a given Range.
''' </summary>
''' <remarks></remarks>
Public Structure FilterInfo
    ''' <summary>
    ''' As a structure, copies are independent. The default has Field 0, Nothing for both criteria,
    ''' and On False.
    ''' </summary>
    Private _Criteria1 As Object
    Private _Criteria2 As Object
    Private _Operator As XlAutoFilterOperator
    Private _Field As Integer
    Private _On As Boolean

    ''' <summary>
    ''' Gest or sets the Criteria1 for the FilterInfo.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Criteria1() As Object
        Get
            Return _Criteria1
        End Get
        Set(ByVal value As Object)
            _Criteria1 = value
        End Set
    End Property

    ''' <summary>
    ''' Gest or sets the Criteria2 for the FilterInfo.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Criteria2() As Object
        Get
            Return _Criteria2
        End Get
        Set(ByVal value As Object)
            _Criteria2 = value
        End Set
    End Property

    ''' <summary>
    ''' Gest or sets the Operator for the FilterInfo.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property [Operator]() As XlAutoFilterOperator
        Get
            Return _Operator
        End Get
        Set(ByVal value As XlAutoFilterOperator)
            _Operator = value
        End Set
    End Property

    ''' <summary>
    ''' Gest or sets the Field for the FilterInfo.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Field() As Integer
        Get
            Return _Field
        End Get
        Set(ByVal value As Integer)
            _Field = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value that indicates if the FilterInfo is on or off.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property [On]() As Boolean
        Get
            Return _On
        End Get
        Set(ByVal value As Boolean)
            _On = value
        End Set
    End Property

    Public Sub New( _
                    ByVal field As Integer, _
                    ByVal criteria1 As Object, _
                    ByVal criteria2 As Object, _
                    ByVal [operator] As XlAutoFilterOperator, _
                    ByVal [on] As Boolean)
        Me._Field = field
        Me._Criteria1 = criteria1
        Me._Criteria2 = criteria2
        Me._Operator = [operator]
        Me._On = [on]
    End Sub

    Public Sub New(ByVal filter As IFilter)
        ' Field is not read from the filter and stays 0, so callers must set it afterwards.
        Me.Criteria1 = filter.Criteria1
        Me.Criteria2 = filter.Criteria2
        Me.[Operator] = filter.[Operator]
        Me.[On] = filter.[On]
    End Sub
End Structure
End Namespace
