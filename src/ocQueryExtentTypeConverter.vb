Imports System.ComponentModel

''' <summary>
''' PropertyGrid converter of ocQueryExtent: shown as its string form "(Xmin, Ymin), (Xmax, Ymax)"
''' and expandable to the four limits; a string in that form is read back through New(String).
''' </summary>
Public Class ocQueryExtentTypeConverter
	Inherits ExpandableObjectConverter

	Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As System.Type) As Boolean
		Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
	End Function

	Public Overrides Function CanConvertTo(context As ITypeDescriptorContext, destinationType As System.Type) As Boolean
		Return destinationType Is GetType(String) OrElse MyBase.CanConvertTo(context, destinationType)
	End Function

	Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object) As Object
		If TypeOf value Is String Then Return New ocQueryExtent(CStr(value))
		Return MyBase.ConvertFrom(context, culture, value)
	End Function

	Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object, destinationType As System.Type) As Object
		If destinationType Is GetType(String) AndAlso TypeOf value Is ocQueryExtent Then Return value.ToString
		Return MyBase.ConvertTo(context, culture, value, destinationType)
	End Function

End Class
