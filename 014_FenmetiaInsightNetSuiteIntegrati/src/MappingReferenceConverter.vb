' Converts MappingReference values to and from text for a property grid, and lets the grid expand
' a reference into its Type and Value parts. In text form, an internal or external id carries a
' bracketed marker before the value, and a name is the bare value; parsing reverses this. Both
' parsing and CreateInstance attach the EntityColumn of a SheetMappingPropertyDescriptor in the
' context when one is present, so rebuilt references keep their column.
Imports System.ComponentModel
Imports System.Globalization

Public Class MappingReferenceConverter
	Inherits TypeConverter

	Protected Const INTERNALID_PREFIX As String = "[InternalId]"
	Protected Const EXTERNALID_PREFIX As String = "[ExternalId]"

	Public Overloads Overrides Function CanConvertTo(context As ITypeDescriptorContext, destinationType As Type) As Boolean
		If (destinationType Is GetType(String)) Then
			Return True
		End If
		Return MyBase.CanConvertTo(context, destinationType)
	End Function

	Public Overloads Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
		If (culture Is Nothing) Then
			culture = CultureInfo.CurrentCulture
		End If

		Dim separator As String = culture.TextInfo.ListSeparator + " "

		If (TypeOf value Is MappingReference AndAlso destinationType Is GetType(String)) Then

			Dim itm = DirectCast(value, MappingReference)

			' For example, an InternalId reference with Value 42 becomes "[InternalId] 42". Name,
			' and any other type, gives the value with no prefix.
			Select Case itm.Type
				Case MappingReferenceType.InternalId
					Return String.Format("{0} {1}", INTERNALID_PREFIX, itm.Value)
				Case MappingReferenceType.ExternalId
					Return String.Format("{0} {1}", EXTERNALID_PREFIX, itm.Value)
				Case Else
					Return itm.Value
			End Select

		End If

		Return MyBase.ConvertTo(context, culture, value, destinationType)

	End Function

	Public Overloads Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
		If (sourceType Is GetType(String)) Then
			Return True
		End If
		Return MyBase.CanConvertFrom(context, sourceType)
	End Function

	Public Overloads Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object

		If (TypeOf value Is String) Then
			Dim s As String = CType(value, String)

			' The internal marker is tested first, so it wins if both appear. The marker's length
			' is then cut from the start of the string, and the Trim below removes the space that
			' ConvertTo wrote. "[ExternalId] A-7" thus yields type ExternalId and value "A-7".
			Dim inid As Integer = s.IndexOf(INTERNALID_PREFIX)
			Dim exid As Integer = s.IndexOf(EXTERNALID_PREFIX)

			Dim typ As MappingReferenceType = MappingReferenceType.Name
			If inid > -1 Then
				s = s.Substring(INTERNALID_PREFIX.Length)
				typ = MappingReferenceType.InternalId
			ElseIf exid > -1 Then
				s = s.Substring(EXTERNALID_PREFIX.Length)
				typ = MappingReferenceType.ExternalId
			End If


			' Text parsed without a context, or outside a sheet-mapping descriptor, yields a
			' reference with no column.
			Dim col As EntityColumn = Nothing
			If context IsNot Nothing Then
				Dim descriptor = TryCast(context.PropertyDescriptor, SheetMappingPropertyDescriptor)
				If descriptor IsNot Nothing Then
					col = descriptor.Column
				End If
			End If

			Return New MappingReference(s.Trim, typ, col)

		End If

		Return MyBase.ConvertFrom(context, culture, value)

	End Function

	''' <summary>
	''' Exposing MappingReference's own properties, ordered Type then Value, lets the grid show them
	''' as child rows. Because GetCreateInstanceSupported returns True, any child edit rebuilds the
	''' whole reference through CreateInstance.
	''' </summary>
	Public Overrides Function GetProperties(context As ITypeDescriptorContext, value As Object, attributes() As Attribute) As PropertyDescriptorCollection
		Return TypeDescriptor.GetProperties(GetType(MappingReference), attributes).Sort(New String() {"Type", "Value"})
	End Function

	Public Overrides Function GetPropertiesSupported(context As ITypeDescriptorContext) As Boolean
		Return True
	End Function

	Public Overrides Function CreateInstance(context As ITypeDescriptorContext, propertyValues As IDictionary) As Object
		If (propertyValues Is Nothing) Then
			Throw New ArgumentNullException("propertyValues")
		End If

		' The dictionary holds the current child values keyed by property name. A missing Column
		' is taken from the descriptor, as in ConvertFrom.
		Dim value As Object = propertyValues("Value")
		Dim typ As Object = propertyValues("Type")
		Dim col As Object = propertyValues("Column")

		If col Is Nothing Then
			Dim descriptor = TryCast(context.PropertyDescriptor, SheetMappingPropertyDescriptor)
			If descriptor IsNot Nothing Then
				col = descriptor.Column
			End If
		End If


		Return New MappingReference(CStr(value), CType(typ, MappingReferenceType), DirectCast(col, EntityColumn))
	End Function

	Public Overrides Function GetCreateInstanceSupported(context As ITypeDescriptorContext) As Boolean
		Return True
	End Function

End Class
