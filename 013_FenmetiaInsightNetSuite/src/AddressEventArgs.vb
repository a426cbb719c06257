''' <summary>
''' Event data holding an address string and an optional detail string; the one-argument constructor
''' sets Detail to an empty string, while the parameterless one leaves both properties Nothing.
''' </summary>
Public Class AddressEventArgs
	Inherits EventArgs

#Region "Constructors"
	Public Sub New()
	End Sub

	Public Sub New(ByVal address As String)
		Me.New(address, "")
	End Sub

	Public Sub New(ByVal address As String, ByVal detail As String)
		Me.New()
		Me.Address = address
		Me.Detail = detail
	End Sub
#End Region

#Region "Properties"
	Public Property Address() As String
		Get
			Return _Address
		End Get
		Set(ByVal value As String)
			_Address = Value
		End Set
	End Property
	Private _Address As String

	Public Property Detail() As String
		Get
			Return _Detail
		End Get
		Set(ByVal value As String)
			_Detail = Value
		End Set
	End Property
	Private _Detail As String
#End Region
End Class
