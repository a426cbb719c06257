Public Class MappingReferenceRangePickerEditor
	Inherits Fenmetia.Insight.NetSuite.Integration.RangePickerEditor

	Public Overrides Function EditValue(context As System.ComponentModel.ITypeDescriptorContext, provider As System.IServiceProvider, value As Object) As Object

		Dim mappingReference = DirectCast(value, MappingReference)

		mappingReference.Value = CStr(ShowRangePicker(provider, mappingReference.Value))

		Return context.PropertyDescriptor.Converter.ConvertToString(mappingReference)

	End Function

End Class
