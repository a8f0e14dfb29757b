Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.Display

Namespace AGS.ArcGIS
Module modArcGIS
    ''' <summary>
    ''' Checks whether the map holds a transformation between the geographic systems under the
    ''' layer's and the map's spatial references, and opens a datum report for the layer when it
    ''' does not. Nothing happens when either reference is neither projected nor geographic, or when
    ''' both share one geographic system.
    ''' </summary>
    Public Sub CheckGeoTransformation(ByVal aMap As IMap, ByVal aLayer As ILayer)

        Dim aGeoDataset As IGeoDataset
        ' The layer must implement IGeoDataset; this assignment casts it and fails for a layer
        ' that does not.
        aGeoDataset = aLayer


        Dim svrSpatialReference3 As ISpatialReference3
        Dim cltSpatialReference3 As ISpatialReference3

        Dim svSourceGCS As IGeographicCoordinateSystem2
        Dim clSourceGCS As IGeographicCoordinateSystem2


        Dim clProjCoordSystem As IProjectedCoordinateSystem5
        Dim svrProjCoordSystem As IProjectedCoordinateSystem5

        Dim aMapGeoTrans As IMapGeographicTransformations
        Dim aMapGeoTransOpSet As IGeoTransformationOperationSet

        ' The map must implement IMapGeographicTransformations; the set read here is the map's own
        ' list of transformations.
        aMapGeoTrans = aMap
        aMapGeoTransOpSet = aMapGeoTrans.GeographicTransformations

        ' A projected system is reduced to its geographic system, because datum transformations
        ' run between geographic systems, so two projections on the same datum need none.
        If TypeOf aMap.SpatialReference Is IProjectedCoordinateSystem5 Then
            svrProjCoordSystem = aMap.SpatialReference
            svSourceGCS = svrProjCoordSystem.GeographicCoordinateSystem
        ElseIf TypeOf aMap.SpatialReference Is IGeographicCoordinateSystem2 Then
            svSourceGCS = aMap.SpatialReference
        End If

        If TypeOf aGeoDataset.SpatialReference Is IProjectedCoordinateSystem5 Then
            clProjCoordSystem = aGeoDataset.SpatialReference
            clSourceGCS = clProjCoordSystem.GeographicCoordinateSystem
        ElseIf TypeOf aGeoDataset.SpatialReference Is IGeographicCoordinateSystem2 Then
            clSourceGCS = aGeoDataset.SpatialReference
        End If


        ' Any other kind of spatial reference leaves its side Nothing and ends the check without a
        ' report.
        If svSourceGCS Is Nothing Or clSourceGCS Is Nothing Then
            Return
        End If

        ' We need to get a handle of the gcs object with IClone
        Dim gcs As IClone
        gcs = svSourceGCS

        ' We also need to get a handle of the gcs object with IClone
        Dim gcs2 As IClone
        gcs2 = clSourceGCS

        ' Check whether Clone gcs and Clone gcs2 are equal.
        ' If the two Geographic coordinate Systems are the same, a geographic transformation is not required.
        If gcs.IsEqual(gcs2) Then
            Return
        End If

        Dim bFound As Boolean = False
        Dim aGeoTransformation As IGeoTransformation
        Dim eTransDirection As esriTransformDirection

        ' the following loop checks if the geographic transformations of the map exist
        aMapGeoTransOpSet.Reset()
        aMapGeoTransOpSet.Next(eTransDirection, aGeoTransformation)
        ' The loop ends at the end of the set or at the first matching entry.
        While (Not aGeoTransformation Is Nothing And bFound = False)
            aGeoTransformation.GetSpatialReferences(svrSpatialReference3, cltSpatialReference3)

            Dim svrGeoCoordSystem As IClone
            svrGeoCoordSystem = svrSpatialReference3

            Dim cltGeoCoordSystem As IClone
            cltGeoCoordSystem = cltSpatialReference3

            ' GetSpatialReferences returns the from side first and the to side second. A match is
            ' a forward entry from the layer's system to the map's, or a reverse entry from the
            ' map's system to the layer's; an entry in the wrong direction for its pair does not
            ' count.
            bFound = ((eTransDirection = esriTransformDirection.esriTransformForward) And svrGeoCoordSystem.IsEqual(gcs2) And cltGeoCoordSystem.IsEqual(gcs)) Or _
                    ((eTransDirection = esriTransformDirection.esriTransformReverse) And svrGeoCoordSystem.IsEqual(gcs) And cltGeoCoordSystem.IsEqual(gcs2))

            ' Advancing after a match does no harm here, since only bFound is read after the loop.
            aMapGeoTransOpSet.Next(eTransDirection, aGeoTransformation)
        End While

        If bFound = False Then
            ' DatumChecker opens a reports window listing the datum information of all Arc- Map layers and ArcCatalog data sets
            Dim aDatumCheck As DatumChecker = New DatumChecker()
            aDatumCheck.AddLayerReset()
            aDatumCheck.AddLayerCheck(aMap, aLayer, 0)
        End If

    End Sub
    ''' <summary>
    ''' Looks up the map's transformation between the geographic systems under aFromSpatialReference
    ''' and aToSpatialReference. outGeoTransformation stays Nothing, with a forward direction, when
    ''' none is needed, when either reference has no geographic system, or when no entry matches.
    ''' The ByRef inputs are only read.
    ''' </summary>
    Public Sub FindGeoTransformation(ByRef aMap As IMap, ByRef aFromSpatialReference As ISpatialReference, ByRef aToSpatialReference As ISpatialReference, ByRef outDirection As esriTransformDirection, ByRef outGeoTransformation As IGeoTransformation)

        ' Defaults come first so every early Return leaves defined outputs.
        outDirection = esriTransformDirection.esriTransformForward
        outGeoTransformation = Nothing


        Dim svrSpatialReference3 As ISpatialReference3
        Dim cltSpatialReference3 As ISpatialReference3

        Dim svSourceGCS As IGeographicCoordinateSystem2
        Dim clSourceGCS As IGeographicCoordinateSystem2

        Dim clProjCoordSystem As IProjectedCoordinateSystem5
        Dim svrProjCoordSystem As IProjectedCoordinateSystem5

        Dim aMapGeoTrans As IMapGeographicTransformations
        Dim aMapGeoTransOpSet As IGeoTransformationOperationSet

        aMapGeoTrans = aMap
        aMapGeoTransOpSet = aMapGeoTrans.GeographicTransformations

        If TypeOf aToSpatialReference Is IProjectedCoordinateSystem5 Then
            svrProjCoordSystem = aToSpatialReference
            svSourceGCS = svrProjCoordSystem.GeographicCoordinateSystem
        ElseIf TypeOf aToSpatialReference Is IGeographicCoordinateSystem2 Then
            svSourceGCS = aToSpatialReference
        Else
            svSourceGCS = Nothing
        End If

        If TypeOf aFromSpatialReference Is IProjectedCoordinateSystem5 Then
            clProjCoordSystem = aFromSpatialReference
            clSourceGCS = clProjCoordSystem.GeographicCoordinateSystem
        ElseIf TypeOf aFromSpatialReference Is IGeographicCoordinateSystem2 Then
            clSourceGCS = aFromSpatialReference
        Else
            clSourceGCS = Nothing
        End If

        If svSourceGCS Is Nothing Or clSourceGCS Is Nothing Then
            Return
        End If

        ' We need to get a handle of the gcs object with IClone
        Dim gcs As IClone
        gcs = svSourceGCS

        ' We also need to get a handle of the gcs object with IClone
        Dim gcs2 As IClone
        gcs2 = clSourceGCS

        ' Check whether Clone gcs and Clone gcs2 are equal.
        ' If the two Geographic coordinate Systems are the same, a geographic transformation is not required.
        If gcs.IsEqual(gcs2) Then
            Return
        End If

        svrSpatialReference3 = Nothing
        cltSpatialReference3 = Nothing
        Dim aGeoTransformation As IGeoTransformation = Nothing

        Dim bFound As Boolean = False
        Dim eCurrentTransformDirection As esriTransformDirection

        ' the following loop checks if the geographic transformations of the map exist
        aMapGeoTransOpSet.Reset()
        aMapGeoTransOpSet.Next(eCurrentTransformDirection, aGeoTransformation)
        While (Not aGeoTransformation Is Nothing And bFound = False)
            aGeoTransformation.GetSpatialReferences(svrSpatialReference3, cltSpatialReference3)

            Dim svrGeoCoordSystem As IClone
            svrGeoCoordSystem = svrSpatialReference3

            Dim cltGeoCoordSystem As IClone
            cltGeoCoordSystem = cltSpatialReference3

            ' From takes the layer's role and To the map's: a forward entry must run From to To, a
            ' reverse entry To to From.
            bFound = ((eCurrentTransformDirection = esriTransformDirection.esriTransformForward) And svrGeoCoordSystem.IsEqual(gcs2) And cltGeoCoordSystem.IsEqual(gcs)) Or _
                    ((eCurrentTransformDirection = esriTransformDirection.esriTransformReverse) And svrGeoCoordSystem.IsEqual(gcs) And cltGeoCoordSystem.IsEqual(gcs2))

            ' The set is advanced only on a miss, so at loop exit the variables still hold the
            ' matching entry and its direction.
            If Not bFound Then
                aMapGeoTransOpSet.Next(eCurrentTransformDirection, aGeoTransformation)
            End If
        End While

        If bFound Then
            outDirection = eCurrentTransformDirection
            outGeoTransformation = aGeoTransformation
        End If

    End Sub

    ''' <summary>
    ''' Same lookup with the layer's spatial reference as the from side and the map's as the to
    ''' side.
    ''' </summary>
    Public Sub FindGeoTransformation(ByVal aMap As IMap, ByVal aLayer As ILayer, ByRef outDirection As esriTransformDirection, ByRef outGeoTransformation As IGeoTransformation)

        Dim aGeoDataset As IGeoDataset
        ' The layer must implement IGeoDataset; this assignment casts it.
        aGeoDataset = aLayer

        outDirection = esriTransformDirection.esriTransformForward
        outGeoTransformation = Nothing


        Dim svrSpatialReference3 As ISpatialReference3
        Dim cltSpatialReference3 As ISpatialReference3

        Dim svSourceGCS As IGeographicCoordinateSystem2
        Dim clSourceGCS As IGeographicCoordinateSystem2


        Dim clProjCoordSystem As IProjectedCoordinateSystem5
        Dim svrProjCoordSystem As IProjectedCoordinateSystem5

        Dim aMapGeoTrans As IMapGeographicTransformations
        Dim aMapGeoTransOpSet As IGeoTransformationOperationSet

        aMapGeoTrans = aMap
        aMapGeoTransOpSet = aMapGeoTrans.GeographicTransformations

        If TypeOf aMap.SpatialReference Is IProjectedCoordinateSystem5 Then
            svrProjCoordSystem = aMap.SpatialReference
            svSourceGCS = svrProjCoordSystem.GeographicCoordinateSystem
        ElseIf TypeOf aMap.SpatialReference Is IGeographicCoordinateSystem2 Then
            svSourceGCS = aMap.SpatialReference
        End If

        If TypeOf aGeoDataset.SpatialReference Is IProjectedCoordinateSystem5 Then
            clProjCoordSystem = aGeoDataset.SpatialReference
            clSourceGCS = clProjCoordSystem.GeographicCoordinateSystem
        ElseIf TypeOf aGeoDataset.SpatialReference Is IGeographicCoordinateSystem2 Then
            clSourceGCS = aGeoDataset.SpatialReference
        End If

        If svSourceGCS Is Nothing Or clSourceGCS Is Nothing Then
            Return
        End If

        ' We need to get a handle of the gcs object with IClone
        Dim gcs As IClone
        gcs = svSourceGCS

        ' We also need to get a handle of the gcs object with IClone
        Dim gcs2 As IClone
        gcs2 = clSourceGCS

        ' Check whether Clone gcs and Clone gcs2 are equal.
        ' If the two Geographic coordinate Systems are the same, a geographic transformation is not required.
        If gcs.IsEqual(gcs2) Then
            Return
        End If

        Dim bFound As Boolean = False
        Dim aGeoTransformation As IGeoTransformation
        Dim eCurrentTransformDirection As esriTransformDirection

        ' the following loop checks if the geographic transformations of the map exist
        aMapGeoTransOpSet.Reset()
        aMapGeoTransOpSet.Next(eCurrentTransformDirection, aGeoTransformation)
        While (Not aGeoTransformation Is Nothing And bFound = False)
            aGeoTransformation.GetSpatialReferences(svrSpatialReference3, cltSpatialReference3)

            Dim svrGeoCoordSystem As IClone
            svrGeoCoordSystem = svrSpatialReference3

            Dim cltGeoCoordSystem As IClone
            cltGeoCoordSystem = cltSpatialReference3

            bFound = ((eCurrentTransformDirection = esriTransformDirection.esriTransformForward) And svrGeoCoordSystem.IsEqual(gcs2) And cltGeoCoordSystem.IsEqual(gcs)) Or _
                    ((eCurrentTransformDirection = esriTransformDirection.esriTransformReverse) And svrGeoCoordSystem.IsEqual(gcs) And cltGeoCoordSystem.IsEqual(gcs2))

            If Not bFound Then
                aMapGeoTransOpSet.Next(eCurrentTransformDirection, aGeoTransformation)
            End If
        End While

        If bFound Then
            outDirection = eCurrentTransformDirection
            outGeoTransformation = aGeoTransformation
        End If

    End Sub

End Module
End Namespace
