''' <summary>Summary description for IComTool.</summary>
Public Interface IComTool
    ''' <summary>
    ''' The layer is passed ByRef, so an implementation may replace the caller's reference.
    ''' </summary>
    Function Execute(ByRef aFLayer As ESRI.ArcGIS.Carto.IFeatureLayer) As Integer
End Interface
