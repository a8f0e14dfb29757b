' Holds a rectangular extent as four coordinates, given directly or parsed from text, and writes
' them back in the same bracketed form, so ToString output can be passed to New(String). The
' fields are public and also exposed through read-only properties. Nothing checks that the minimum
' values lie below the maximum ones.
Imports System.ComponentModel

<TypeConverter(GetType(ocQueryExtentTypeConverter))> _
Public Class ocQueryExtent

	Public _Xmax As Double
	Public _Xmin As Double
	Public _Ymax As Double
	Public _Ymin As Double

	''' <summary>
	''' The ByRef arguments are only read, never written back.
	''' </summary>
	Public Sub New(ByRef aXmin As Double, ByRef aYmin As Double, ByRef aXmax As Double, ByRef aYmax As Double)
		_Xmax = aXmax
		_Xmin = aXmin
		_Ymax = aYmax
		_Ymin = aYmin
	End Sub

	Public Sub New(ByVal value As String)
		Try
			' Expects "(Xmin, Ymin),(Xmax, Ymax)". Parentheses are stripped and exactly four
			' comma-separated numbers must remain, read with "." as the decimal point as
			' ToString writes them.
			Dim coords() As String = value.Replace("(", "").Replace(")", "").Split(New Char() {","c})
			If coords.Length <> 4 Then Throw New ApplicationException("Exception Occured")

			' "(1.5, 2),(3, 4.25)" gives Xmin 1.5, Ymin 2, Xmax 3 and Ymax 4.25; Double.Parse
			' accepts the spaces around each number.
			_Xmin = Double.Parse(coords(0), Globalization.CultureInfo.InvariantCulture)
			_Ymin = Double.Parse(coords(1), Globalization.CultureInfo.InvariantCulture)
			_Xmax = Double.Parse(coords(2), Globalization.CultureInfo.InvariantCulture)
			_Ymax = Double.Parse(coords(3), Globalization.CultureInfo.InvariantCulture)

		Catch ex As Exception
			' Every failure, including a null value or an unparsable number, surfaces as this same
			' ArgumentException.
			Throw New ArgumentException("Format-Error ""(Xmin, Ymin),(Xmax, Ymax)""!")
		End Try
	End Sub

	<Description("Right limit of QueryExtent")> _
	Public ReadOnly Property Xmax() As Double
		Get
			Return _Xmax
		End Get
	End Property
	<Description("Left limit of QueryExtent")> _
	Public ReadOnly Property Xmin() As Double
		Get
			Return _Xmin
		End Get
	End Property
	<Description("Top limit of QueryExtent")> _
	Public ReadOnly Property Ymax() As Double
		Get
			Return _Ymax
		End Get
	End Property
	<Description("Bottom limit of QueryExtent")> _
	Public ReadOnly Property Ymin() As Double
		Get
			Return _Ymin
		End Get
	End Property

	Public Overrides Function ToString() As String
		' Three decimals with "." as the separator, as New(String) reads them.
		Const anyFormatString As String = "F3"
		' Digits beyond the third decimal are rounded, so 1.23456 is written as 1.235, and a round
		' trip through New(String) loses that precision.
		Dim anyCulture As New System.Globalization.CultureInfo("en-GB")

		Return String.Format("({0}, {1}), ({2}, {3})", _
		_Xmin.ToString(anyFormatString, anyCulture), _
		_Ymin.ToString(anyFormatString, anyCulture), _
		_Xmax.ToString(anyFormatString, anyCulture), _
		_Ymax.ToString(anyFormatString, anyCulture))

	End Function
End Class
