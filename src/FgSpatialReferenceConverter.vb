Imports System.ComponentModel
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' Shows an ESRI spatial reference in the PropertyGrid as "Name [EPSG code]" and reads one back
''' from text: an EPSG code ("31467", or the text shown) or the path of a .prj file (WKT).
''' </summary>
Public Class FgSpatialReferenceConverter
    Inherits TypeConverter

    Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
        Return sourceType Is GetType(String) OrElse MyBase.CanConvertFrom(context, sourceType)
    End Function

    Public Overrides Function CanConvertTo(context As ITypeDescriptorContext, destinationType As Type) As Boolean
        Return destinationType Is GetType(String) OrElse MyBase.CanConvertTo(context, destinationType)
    End Function

    Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
        If TypeOf value Is String Then Return CreateSpatialReference(CStr(value))
        Return MyBase.ConvertFrom(context, culture, value)
    End Function

    Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
        If destinationType Is GetType(String) AndAlso TypeOf value Is ISpatialReference Then
            Dim pSRef As ISpatialReference = CType(value, ISpatialReference)
            ' Spatial references without a factory code (e.g. unknown or from a .prj file) show their name only.
            If pSRef.FactoryCode > 0 Then Return String.Format("{0} [EPSG {1}]", pSRef.Name, pSRef.FactoryCode)
            Return pSRef.Name
        ElseIf destinationType Is GetType(String) AndAlso value Is Nothing Then
            Return ""
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

    ''' <summary>
    ''' An existing file is read as .prj file (WKT); otherwise the text must be an EPSG code, alone or
    ''' at the end as "[EPSG code]". Anything else throws ArgumentException.
    ''' </summary>
    Public Shared Function CreateSpatialReference(ByVal aText As String) As ISpatialReference
        Dim pFactory As ISpatialReferenceFactory2 = New SpatialReferenceEnvironmentClass
        aText = aText.Trim
        If IO.File.Exists(aText) Then Return pFactory.CreateESRISpatialReferenceFromPRJFile(aText)

        Dim aMatch As Match = Regex.Match(aText, "^(?:.*\[EPSG\s+)?(\d+)\]?$")
        If Not aMatch.Success Then Throw New ArgumentException(String.Format("»{0}« is neither an EPSG code nor a .prj file!", aText))
        Return pFactory.CreateSpatialReference(CInt(aMatch.Groups(1).Value))
    End Function
End Class
