''' <summary>
''' Plain data holder for a key name and value attached to a nominal within a company, plus a
''' display title; it does no checking of its own.
''' </summary>
Public Class DNomKey

    Private _Nominal As String
    Public Property Nominal() As String
        Get
            Return Me._Nominal
        End Get
        Set(ByVal value As String)
            Me._Nominal = value
        End Set
    End Property

    Private _KeyName As String
    Public Property KeyName() As String
        Get
            Return Me._KeyName
        End Get
        Set(ByVal value As String)
            Me._KeyName = value
        End Set
    End Property

    Private _KeyValue As String
    Public Property KeyValue() As String
        Get
            Return Me._KeyValue
        End Get
        Set(ByVal value As String)
            Me._KeyValue = value
        End Set
    End Property

    Private _CompanyCode As String
    Public Property CompanyCode() As String
        Get
            Return Me._CompanyCode
        End Get
        Set(ByVal value As String)
            Me._CompanyCode = value
        End Set
    End Property

    Private _Title As String
    Public Property Title() As String
        Get
            Return Me._Title
        End Get
        Set(ByVal value As String)
            Me._Title = value
        End Set
    End Property

    Public Sub New()

    End Sub


    ''' <summary>
    ''' Sets all five values through the properties, while the parameterless constructor leaves
    ''' every one of them Nothing.
    ''' </summary>
    Public Sub New(nominal As String, keyName As String, KeyValue As String, companyCode As String, title As String)
        Me.Nominal = nominal
        Me.KeyName = keyName
        Me.KeyValue = KeyValue
        Me.CompanyCode = companyCode
        Me.Title = title
    End Sub
End Class
