''' <summary>
''' Marked serializable so sheet choices can be persisted; Selected and IsValid start as False.
''' </summary>
<Serializable()> _
Public Class BudgetUploadSheet

    ''' <summary>
    ''' The only constructor assigns the sheet name through the Name property and stores it
    ''' unchanged, with no check for Nothing or empty text.
    ''' </summary>
    Sub New(sheetName As String)
        Name = sheetName
    End Sub

    Private _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Private _Selected As Boolean
    ''' <summary>
    ''' Selected and IsValid are independent flags, so setting one never changes the other.
    ''' </summary>
    Public Property Selected() As Boolean
        Get
            Return _Selected
        End Get
        Set(value As Boolean)
            _Selected = value
        End Set
    End Property

    Private _IsValid As Boolean
    Public Property IsValid() As Boolean
        Get
            Return _IsValid
        End Get
        Set(value As Boolean)
            _IsValid = value
        End Set
    End Property


End Class
