' Stand-in for the host's ArcObjects library (ESRI.ArcGIS.CartoUI): the datum checker, which reports the
' geographic coordinate systems of a map and a layer in a report window.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.CartoUI
    Public Class DatumChecker
        Private ReadOnly mLines As New List(Of String)

        ''' <summary>Starts a new report.</summary>
        Public Sub AddLayerReset()
            mLines.Clear()
        End Sub

        ''' <summary>Adds the map's and the layer's coordinate systems to the report and shows it.</summary>
        Public Sub AddLayerCheck(ByVal pMap As IMap, ByVal pLayer As ILayer, ByVal flags As Integer)
            Dim gds As IGeoDataset = TryCast(pLayer, IGeoDataset)
            mLines.Add(String.Format("Map ""{0}"": {1}", pMap.Name, Describe(pMap.SpatialReference)))
            mLines.Add(String.Format("Layer ""{0}"": {1}", pLayer.Name, Describe(If(gds Is Nothing, Nothing, gds.SpatialReference))))
            mLines.Add("The map holds no geographic transformation between these geographic coordinate systems.")
            mLines.Add("")
            Dim frm As New System.Windows.Forms.Form With {.Name = "DatumChecker", .Text = "Datum Check", .Width = 560, .Height = 260}
            frm.Controls.Add(New System.Windows.Forms.TextBox With {.Multiline = True, .ReadOnly = True, .Dock = System.Windows.Forms.DockStyle.Fill,
                                                                     .ScrollBars = System.Windows.Forms.ScrollBars.Vertical, .Text = String.Join(vbCrLf, mLines)})
            frm.Show()
        End Sub

        Private Shared Function Describe(ByVal sr As ISpatialReference) As String
            If sr Is Nothing Then Return "no spatial reference"
            Dim gcs As ISpatialReference = Nothing
            If TypeOf sr Is IProjectedCoordinateSystem5 Then
                gcs = CType(sr, IProjectedCoordinateSystem5).GeographicCoordinateSystem
            ElseIf TypeOf sr Is IGeographicCoordinateSystem2 Then
                gcs = sr
            End If
            Return If(gcs Is Nothing, sr.Name & " (no geographic coordinate system)", String.Format("{0}, geographic coordinate system {1}", sr.Name, gcs.Name))
        End Function
    End Class
End Namespace
