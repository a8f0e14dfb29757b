' Collects the currently selected features of a feature layer into records holding the object ID,
' the key field value and the display label. GetObjList walks the layer's selection set with a
' cursor and returns an ArrayList of ObjRecord values, releasing the cursor when it is done.
Option Explicit On

Imports ADODB

Imports System.Collections

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcCatalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry


Module OxComToolModul

    Friend Structure ObjRecord
        Public Property OID As Long
        Public Property Key As Object
        Public Property Val As String
        Public Sub New(ByVal aOID As Long, ByVal aKey As Object, ByVal aVal As String)
            OID = aOID
            Key = aKey
            Val = aVal
        End Sub

    End Structure

    Friend Function GetObjList(ByRef aFLayer As IFeatureLayer, ByVal aKeyFieldName As String) As ArrayList

        ' A missing layer yields Nothing rather than an empty list; an empty selection yields an
        ' empty list.
        If aFLayer Is Nothing Then Return Nothing
        Dim aRet As ArrayList = New ArrayList

        Dim aFLayer2 As IFeatureLayer2 = aFLayer
        Dim aOIDIdx As Integer = aFLayer2.FeatureClass.FindField(aFLayer2.FeatureClass.OIDFieldName)
        ' The index is used without a check, so the key field name must exist in the layer's
        ' feature class.
        Dim aKeyIdx As Integer = aFLayer2.FeatureClass.FindField(aKeyFieldName)

        Dim aDisplayString As IDisplayString = aFLayer2

        Dim aFCursor As IFeatureCursor
        Dim aFeature As IFeature
        Dim aKey As Object
        Dim aDisplayLabel As String

        Dim aFSelect As IFeatureSelection = aFLayer2
        aFSelect.SelectionSet.Search(Nothing, False, aFCursor)
        aFeature = aFCursor.NextFeature
        While aFeature IsNot Nothing
            aKey = aFeature.Value(aKeyIdx)
            ' The label comes from the layer's display expression, the same text the layer shows
            ' for that feature.
            aDisplayLabel = aDisplayString.FindDisplayString(aFeature)
            aRet.Add(New ObjRecord(aFeature.Value(aOIDIdx), aKey, aDisplayLabel))
            aFeature = aFCursor.NextFeature
        End While
        AGS.agsCommon.Release(aFCursor)

        Return aRet


    End Function

End Module
