' Wraps a multi-line licence text and derives its parts from it. The value after the colon on the
' first line becomes the build, the value on the second line becomes the dongle, and each line
' starting with a dash becomes a module. The constructor parses build and dongle once and keeps
' the raw text, while Key, Modules, Level and Version re-parse that text on every read. BuildComp
' orders two build strings, and the attached converter shows the structure as one expandable line.
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Namespace ElriMex
	''' <summary>
	''' Die Struktur ocLicence hält die Lizenzinformationen von ElriMex.
	''' </summary>
	<TypeConverter(GetType(ocLicenceTypConverter))>
	Public Structure ocLicence

		Private _LicenceInfo As String
		Private _Build As String
		Private _Dongle As String

		''' <summary>
		''' Gibt den Lizenzstring (alle Informationen in Box-Form) von ElriMex zurück
		''' </summary>
		<Browsable(False)>
		Public ReadOnly Property Key As String
			Get
				' For an empty licence Casual fails inside its Try, so Key is an empty string.
				Key = Casual(_LicenceInfo, ControlChars.NewLine)
			End Get
		End Property

		''' <summary>
		''' Gibt die Build-Version des ElriMex-Produkts an.
		''' </summary>
		Public ReadOnly Property Build As String
			Get
				Build = _Build
			End Get
		End Property

		''' <summary>
		''' Gibt die Modulbezeichnung des ElriMex-Produkts an.
		''' </summary>
		Public ReadOnly Property Dongle As String
			Get
				Dongle = _Dongle
			End Get
		End Property

		''' <summary>
		''' Gibt die Moduebezeichnung des ElriMex-Produkts an.
		''' </summary>
		Public ReadOnly Property Modules As String
			Get
				Modules = extractModulesToString(_LicenceInfo)
			End Get
		End Property

		''' <summary>
		''' Gibt die Modulbezeichnung als Liste des ElriMex-Produkts an.
		''' </summary>
		<Browsable(False)>
		Public ReadOnly Property Level As List(Of String)
			Get
				Level = extractModules(_LicenceInfo)
			End Get
		End Property

		''' <summary>
		''' Gibt Lizenzversion des ElriMex-Produkts an.
		''' </summary>
		<Browsable(False)>
		Public ReadOnly Property Version As String
			Get
				Version = String.Format("Build: {0}; Modules: {1}", _Build, Modules)
			End Get
		End Property

		''' <summary>
		''' Erstellt eine neue ocLicence.
		''' </summary>
		''' <param name="aLicenceInfo">Im Format gespeicherter Registry-Pfad</param>
		Public Sub New(aLicenceInfo As String)
			' With no text, Modules and Level come out empty and the build is taken from
			' Registry.getBuild instead of the text.
			If String.IsNullOrEmpty(aLicenceInfo) Then
				_LicenceInfo = ""
				_Build = Registry.getBuild()
				_Dongle = ""
			Else
				_LicenceInfo = aLicenceInfo
				_Build = extractBuild(aLicenceInfo)
				_Dongle = extractDongle(aLicenceInfo)
			End If
		End Sub

		''' <summary>
		''' Wandelt die Struktur in einen String um.
		''' </summary>
		''' <returns>Lizenzversion</returns>
		Public Overrides Function ToString() As String
			ToString = Replace(_LicenceInfo, ControlChars.NewLine, ",")
		End Function

		''' <summary>
		''' Sucht in aKeyLicence nach Wert in der 1. Zeile nach dem ersten Doppelpunkt. 
		''' </summary>
		''' <param name="Expression">Box-Text aus Registry</param>
		''' <param name="Delimiter">Trennzeichen im Registry-String (Standard - Leerzeichen)</param>
		''' <returns>Wert des Key Keyname oder default, falls keine Übereinstimmung gefunden wurde</returns>
		Friend Shared Function Casual(Expression As String, Optional Delimiter As String = " ") As String

			' Any exception yields an empty string, for example a null or empty Expression, or an
			' Expression without Delimiter.
			Try
				Dim anyMatch As System.Text.RegularExpressions.Match
				Dim anyRegEx = New Regex("([.^:]*):(\s*)(?<val>\w+)")
				' The search starts at the second character and NextMatch skips the first hit, so
				' the value comes from the second colon; in "Build: A1" CrLf "Dongle: D7" that is
				' "D7".
				anyMatch = anyRegEx.Match(Expression, 1).NextMatch

				' IIf evaluates both arguments, so Split(...)(1) runs even when the regex matched.
				' The chosen text is returned reversed, so "D7" becomes "7D".
				Casual = StrReverse(IIf(anyMatch.Success, anyMatch.Groups("val").Value, Split(Expression, Delimiter)(1).ToString.Trim))
			Catch ex As Exception
				Casual = ""
			End Try

		End Function

		''' <summary>
		''' Takes the word characters after the first colon on the first line that is followed by
		''' optional whitespace and a word character; "Build: A1230115 x" gives "A1230115", and no
		''' such colon gives an empty string.
		''' </summary>
		Friend Shared Function extractBuild(ByVal aLicenceInfo As String) As String
			Dim anyResult As String = ""

			If Not String.IsNullOrEmpty(aLicenceInfo) Then

				Dim Lines() = Split(aLicenceInfo, ControlChars.NewLine)

				If Lines.Length > 0 Then
					Dim anyMatch As Match = Regex.Match(Lines(0), "([.^:]*):(\s*)(?<val>\w+)", RegexOptions.IgnoreCase)
					If anyMatch.Success Then
						anyResult = anyMatch.Groups("val").Value
					End If
				End If

			End If

			Return anyResult
		End Function

		''' <summary>
		''' Same rule as extractBuild, applied to the second line; a one-line text gives an empty
		''' string.
		''' </summary>
		Friend Shared Function extractDongle(ByVal aLicenceInfo As String) As String
			Dim anyResult As String = ""


			If Not String.IsNullOrEmpty(aLicenceInfo) Then

				Dim Lines() = Split(aLicenceInfo, ControlChars.NewLine)

				If Lines.Length > 1 Then
					Dim anyMatch As Match = Regex.Match(Lines(1), "([.^:]*):(\s*)(?<val>\w+)", RegexOptions.IgnoreCase)
					If anyMatch.Success Then
						anyResult = anyMatch.Groups("val").Value
					End If
				End If

			End If

			Return anyResult
		End Function

		''' <summary>
		''' Collects each line starting with a dash: the text after the dash and any whitespace,
		''' made of word characters, spaces, hyphens and slashes, up to the CR of CrLf. "...CrLf-
		''' Base CrLf- Plot/3D" gives Base and Plot/3D; the first line never counts because the
		''' match needs a preceding line feed.
		''' </summary>
		Friend Shared Function extractModules(ByVal aLicenceInfo As String) As List(Of String)
			Dim anyModulList As New List(Of String)
			Dim anyMatch As System.Text.RegularExpressions.Match

			If Not String.IsNullOrEmpty(aLicenceInfo) Then

				anyMatch = Regex.Match(aLicenceInfo, "(?:(\n-\s*)(?<val>[-/ \w]+))", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
				While anyMatch.Success
					anyModulList.Add(anyMatch.Groups("val").Value)
					anyMatch = anyMatch.NextMatch()
				End While

			End If

			Return anyModulList

		End Function

		''' <summary>
		''' Gives "Base, Plot/3D" for the example above.
		''' </summary>
		Friend Shared Function extractModulesToString(ByVal aLicenceInfo As String) As String
			If String.IsNullOrEmpty(aLicenceInfo) Then
				extractModulesToString = ""
			Else
				extractModulesToString = String.Join(", ", extractModules(aLicenceInfo).ToArray)
			End If
		End Function

		''' <summary>
		''' Rewrites each build from the word character, no, mm and yy groups into yy, mm, no and
		''' compares the results as text, returning -1, 0 or 1. "A1230115" becomes "1501123" and
		''' "B0450216" becomes "1602045", so the first sorts lower. Builds that differ only in their
		''' leading character compare equal.
		''' </summary>
		Friend Shared Function BuildComp(ByVal aBuild1 As String, ByVal aBuild2 As String) As Integer

			Dim anyPattern As String = "(?<cz>\w{1})(?<no>\d{3})(?<mm>\d{2})(?<yy>\d{2})"
			Dim anyReplace As String = "${yy}${mm}${no}"

			' A null argument makes Regex.Match throw before this check.
			If Not Regex.Match(aBuild1, anyPattern, RegexOptions.IgnoreCase).Success _
			Then Throw New ArgumentException(String.Format("Argument aBuild1 »{0}« ist keine ElriMex-Buildnummer!", aBuild1))
			If Not Regex.Match(aBuild2, anyPattern, RegexOptions.IgnoreCase).Success _
			Then Throw New ArgumentException(String.Format("Argument aBuild2 »{0}« ist keine ElriMex-Buildnummer!", aBuild2))

			' The pattern is not anchored, so any text around the build stays in the compared
			' strings.
			BuildComp = StrComp(Regex.Replace(aBuild1, anyPattern, anyReplace), Regex.Replace(aBuild2, anyPattern, anyReplace), CompareMethod.Text)

		End Function

	End Structure

	Public Class ocLicenceTypConverter
		Inherits ExpandableObjectConverter

		Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As System.Type) As Boolean
			Return MyBase.CanConvertFrom(context, sourceType)
		End Function

		Public Overrides Function CanConvertTo(context As ITypeDescriptorContext, destinationType As System.Type) As Boolean
			If destinationType Is GetType(ocLicence) Then
				Return True
			Else
				Return MyBase.CanConvertTo(context, destinationType)
			End If
		End Function

		''' <summary>
		''' A value that fails the cast to String falls back to the base conversion, while Nothing
		''' reaches the constructor as empty text.
		''' </summary>
		Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object) As Object
			Try
				ConvertFrom = New ocLicence(CType(value, String))
			Catch
				ConvertFrom = MyBase.ConvertFrom(context, culture, value)
			End Try
		End Function

		Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object, destinationType As System.Type) As Object

			Dim ExtInfo As New ocLicence
			' The result is a string such as "Build: A1, Dongle: D7, Modules: Base, Plot/3D", and
			' the {0} slot supplies the commas.
			If (destinationType Is GetType(ocLicence)) AndAlso TypeOf value Is ocLicence Then
				ExtInfo = DirectCast(value, ocLicence)
				Return String.Format("Build: {1}{0} Dongle: {2}{0} Modules: {3}", ",", ExtInfo.Build, ExtInfo.Dongle, ExtInfo.Modules)
			Else
				Return MyBase.ConvertTo(context, culture, value, destinationType)
			End If

		End Function

	End Class

End Namespace
