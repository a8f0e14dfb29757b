Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry

Namespace AGS
''' <summary>
''' Small ArcObjects helpers shared by the extension's classes.
''' </summary>
Module agsCommon

    ''' <summary>
    ''' Returns a copy made through IClone, or Nothing for Nothing.
    ''' </summary>
    Public Function CloneMe(ByVal aObject As IClone) As Object
        If aObject Is Nothing Then Return Nothing
        Return aObject.Clone
    End Function

    ''' <summary>
    ''' True when both are Nothing or both describe the same spatial reference (IClone.IsEqual);
    ''' False when only one is Nothing.
    ''' </summary>
    Public Function CompareSpatialReferences(ByVal aSRef1 As ISpatialReference, ByVal aSRef2 As ISpatialReference) As Boolean
        If aSRef1 Is Nothing OrElse aSRef2 Is Nothing Then Return aSRef1 Is aSRef2
        Return CType(aSRef1, IClone).IsEqual(CType(aSRef2, IClone))
    End Function

    ''' <summary>
    ''' Sets the host's mouse cursor, Nothing meaning the hourglass (2). The cursor holds while the
    ''' returned object is alive.
    ''' </summary>
    Public Function SetMouseCursor(ByVal aCursor As Object) As Object
        Dim pCursor As IMouseCursor = New MouseCursorClass
        pCursor.SetCursor(If(aCursor, 2))
        Return pCursor
    End Function

    ''' <summary>
    ''' Releases a COM object until its wrapper count is zero; managed objects are left to the
    ''' garbage collector.
    ''' </summary>
    Public Sub Release(ByVal aObject As Object)
        If aObject IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(aObject) Then
            Do While System.Runtime.InteropServices.Marshal.ReleaseComObject(aObject) > 0
            Loop
        End If
    End Sub

    ''' <summary>
    ''' See AGS.ArcGIS.modArcGIS.CheckGeoTransformation, which does the work.
    ''' </summary>
    Public Sub CheckGeoTransformation(ByVal aMap As IMap, ByVal aLayer As ILayer)
        ArcGIS.modArcGIS.CheckGeoTransformation(aMap, aLayer)
    End Sub

End Module
End Namespace
