' Defines the contract for an object edited through a property grid: it exposes a tag, title and
' help keyword, tracks changes and a spatial reference, and is refreshed, applied and notified of
' value edits.
Option Explicit On

Namespace AGS.CPropertyUI

    ''' <summary>Summary description for ICPropertySet.</summary>
    Public Interface ICPropertySet
        ReadOnly Property ObjTag() As Object
        ReadOnly Property ObjTitle() As String
        ReadOnly Property HlpKeyword() As String
        ReadOnly Property IsChanged() As Boolean
        Property SpatialReference() As ESRI.ArcGIS.Geometry.ISpatialReference
        Property HasSpatialReference() As Boolean

        Sub Refresh()
        Sub Apply()
        Sub OnPropertyValueChanged(ByVal s As Object, ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs)

    End Interface

End Namespace
