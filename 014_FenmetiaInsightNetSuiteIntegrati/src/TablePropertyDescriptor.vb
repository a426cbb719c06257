' Describes a dynamic, writable string property of a TableSheetMapping, routing reads and writes
' by name through the mapping's GetPropertyValue and SetPropertyValue. The name given to the base
' constructor is also kept in PropertyName as the lookup key. Values are never marked for
' serialization.
Imports System.ComponentModel

Public Class TablePropertyDescriptor
	Inherits PropertyDescriptor

	Private _PropertyName As String

	Public ReadOnly Property PropertyName As String
		Get
			Return Me._PropertyName
		End Get
	End Property

	''' <summary>
	''' Friend, so only code in this assembly creates these descriptors.
	''' </summary>
	Friend Sub New(ByVal propertyName As String, ByVal attributes As Attribute())
		MyBase.New(propertyName, attributes)
		Me._PropertyName = propertyName
	End Sub

	Public Overrides ReadOnly Property ComponentType As Type
		Get
			Return GetType(TableSheetMapping)
		End Get
	End Property

	Public Overrides ReadOnly Property IsReadOnly As Boolean
		Get
			Return False
		End Get
	End Property

	Public Overrides ReadOnly Property PropertyType As System.Type
		Get
			Return GetType(String)
		End Get
	End Property

	''' <summary>
	''' Resetting does nothing, and CanResetValue returns the default False.
	''' </summary>
	Public Overrides Sub ResetValue(ByVal component As Object)

	End Sub

	Public Overrides Sub SetValue(ByVal component As Object, ByVal value As System.Object)
		' The component must be a TableSheetMapping, or the cast throws; the same holds for
		' GetValue.
		DirectCast(component, TableSheetMapping).SetPropertyValue(Me.PropertyName, value)
	End Sub

	Public Overrides Function CanResetValue(ByVal component As System.Object) As Boolean
	End Function

	Public Overrides Function GetValue(ByVal component As Object) As Object
		Return DirectCast(component, TableSheetMapping).GetPropertyValue(Me.PropertyName)
	End Function

	Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
		Return False
	End Function

End Class
