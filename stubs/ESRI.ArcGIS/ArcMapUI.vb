' Stand-in for the host's ArcObjects library (ESRI.ArcGIS.ArcMapUI): the map application and map document
' interfaces (implemented by the host stand-in) and the table of contents view.
Imports ESRI.ArcGIS.Carto

Namespace ESRI.ArcGIS.ArcMapUI

    ''' <summary>Marks the host application as the map application.</summary>
    Public Interface IMxApplication
    End Interface

    Public Interface IMxDocument
        ''' <summary>The map that has the focus (also while the layout is shown).</summary>
        ReadOnly Property FocusMap As IMap
        ''' <summary>The view of the document's window.</summary>
        ReadOnly Property ActiveView As IActiveView
        ''' <summary>The view now activated: the focus map, or the layout when that is shown.</summary>
        ReadOnly Property ActivatedView As IActiveView
        ReadOnly Property Maps As IMaps
        ReadOnly Property CurrentContentsView As IContentsView
        Sub AddLayer(ByVal inLayer As ILayer)
        ''' <summary>Redraws the table of contents.</summary>
        Sub UpdateContents()
    End Interface

    ''' <summary>The table of contents; SelectedItem is the layer (or Nothing) highlighted there.</summary>
    Public Interface IContentsView
        Property SelectedItem As Object
    End Interface

End Namespace
