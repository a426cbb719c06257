' Minimal ITypeDescriptorContext that carries only an instance and a property descriptor, for
' calling type converters outside a designer. It offers no container or services, treats change
' notification as a no-op, and always allows a change. Converters given this context can therefore
' rely only on Instance and PropertyDescriptor.
Imports System.ComponentModel

Public Class SheetMappingTypeDescriptorContext

	Implements System.ComponentModel.ITypeDescriptorContext

	Private _Instance As Object

	Public Sub New(ByVal instance As Object, ByVal propertyDescriptor As PropertyDescriptor)
		Me._Instance = instance
		Me._PropertyDescriptor = propertyDescriptor
	End Sub

	Public ReadOnly Property Container As System.ComponentModel.IContainer Implements ITypeDescriptorContext.Container
		Get
			Return Nothing
		End Get
	End Property

	Public ReadOnly Property Instance As Object Implements ITypeDescriptorContext.Instance
		Get
			Return Me._Instance
		End Get
	End Property

	Private _PropertyDescriptor As PropertyDescriptor

	''' <summary>
	''' MappingReferenceConverter takes its column from this when it is a
	''' SheetMappingPropertyDescriptor.
	''' </summary>
	Public ReadOnly Property PropertyDescriptor As System.ComponentModel.PropertyDescriptor Implements ITypeDescriptorContext.PropertyDescriptor
		Get
			Return Me._PropertyDescriptor
		End Get
	End Property

	Public Sub OnComponentChanged() Implements ITypeDescriptorContext.OnComponentChanged

	End Sub

	Public Function OnComponentChanging() As Boolean Implements ITypeDescriptorContext.OnComponentChanging
		Return True
	End Function

	Public Function GetService(serviceType As Type) As Object Implements ITypeDescriptorContext.GetService
		Return Nothing
	End Function

End Class
