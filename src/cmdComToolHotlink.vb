Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' ArcMap tool: a click on a feature of an ElriMex layer selects that feature and runs the
''' hotlink tool selected in cboComTools on its layer.
''' </summary>
<ComClass(cmdComToolHotlink.ClassId, cmdComToolHotlink.InterfaceId, cmdComToolHotlink.EventsId), _
 ProgId("ArcMapClassElriMex.cmdComToolHotlink")> _
Public NotInheritable Class cmdComToolHotlink
    Inherits BaseTool

#Region "COM GUIDs"
    ''' <summary>
    ''' ComClass uses these GUIDs for the COM class, interface and events; ClassId is also the CLSID
    ''' whose registry key RegisterFunction files under the ArcMap commands category.
    ''' </summary>
    Public Const ClassId As String = "c6307b5e-7f4d-4daf-9f29-8e3f4b5c6d71"
    Public Const InterfaceId As String = "c6307b5e-7f4d-4daf-9f29-8e3f4b5c6d72"
    Public Const EventsId As String = "c6307b5e-7f4d-4daf-9f29-8e3f4b5c6d73"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub
#End Region

    ''' <summary>
    ''' Set in OnCreate; OnMouseUp takes the document from it, so clicks rely on OnCreate having run
    ''' with a hook.
    ''' </summary>
    Private mApplication As IApplication

    Public Sub New()
        ' When the extension is not yet loaded the texts stay unset; category and name are set
        ' either way.
        Dim xtn As ElriMexExtension = ElriMexExtension.GetElriMexExtension
        m_category = "ElriMex"
        If xtn IsNot Nothing Then
            m_caption = xtn.GetResTerm("cmdComToolHotlink_Caption")
            m_message = xtn.GetResTerm("cmdComToolHotlink_Message")
            m_toolTip = xtn.GetResTerm("cmdComToolHotlink_ToolTip")
        End If
        m_name = "ElriMex_cmdComToolHotlink"
        ' A missing bitmap is only traced, so the tool is still created, without an image.
        Try
            m_bitmap = My.Resources.cmdComToolHotlink_16
        Catch ex As System.Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then Return
        mApplication = CType(hook, IApplication)
        ' The tool can be enabled only when hosted by ArcMap.
        m_enabled = TypeOf hook Is IMxApplication
    End Sub

    ''' <summary>Enabled while the selected tool is a usable hotlink tool.</summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' The combo box is the last one the host created; until one exists the tool stays
            ' disabled.
            Dim aCbo As cboComTools = cboComTools.GetCboComTools
            If Not m_enabled OrElse aCbo Is Nothing OrElse Not aCbo.ToolsEnabled Then Return False
            Dim aTool As ElriMexObject.ComToolBase = aCbo.SelectedTool
            ' Type is a set of flags, so any tool whose flags include ToolHotlink qualifies; a
            ' positive GloExclamation disables it.
            Return aTool IsNot Nothing AndAlso (aTool.Type And enumComToolType.ToolHotlink) <> 0 AndAlso aTool.GloExclamation <= 0
        End Get
    End Property

    ''' <summary>
    ''' Selects the first feature of a selectable ElriMex layer within 3 pixels of the click and
    ''' runs the hotlink on that layer. Without ElriMex layers (the list is Nothing) a click does nothing.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pMxDoc As IMxDocument = CType(mApplication.Document, IMxDocument)
        Dim pView As IActiveView = pMxDoc.ActiveView
        Dim pEnv As IEnvelope = New EnvelopeClass
        Dim pPoint As IPoint = pView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
        ' The tolerance is the map distance of 3 pixels to the right: if a pixel covers 0.5 map
        ' units, aTol is 1.5 and the envelope below is 3 by 3 units centred on the click.
        Dim aTol As Double = Math.Abs(pView.ScreenDisplay.DisplayTransformation.ToMapPoint(X + 3, Y).X - pPoint.X)
        pEnv.PutCoords(pPoint.X - aTol, pPoint.Y - aTol, pPoint.X + aTol, pPoint.Y + aTol)
        ' Layers are tried in the order of the list, and the first one with a hit wins.
        For Each pFLayer As IFeatureLayer In If(gElriMex.App.SelectableElriMexLayers, New List(Of IFeatureLayer))
            Dim pFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass
            pFilter.Geometry = pEnv
            Dim pSel As IFeatureSelection = CType(pFLayer, IFeatureSelection)
            ' With a new selection each layer tried replaces its selection, so layers before the
            ' hit end with none; justOne limits the hit to a single feature.
            pSel.SelectFeatures(pFilter, ESRI.ArcGIS.Geodatabase.esriSelectionResultEnum.esriSelectionResultNew, True)
            If pSel.SelectionSet.Count > 0 Then
                ' The view is redrawn so the new selection shows before the selected tool runs on
                ' the layer.
                pView.Refresh()
                cboComTools.GetCboComTools.SelectedTool.Execute(pFLayer)
                Return
            End If
        Next
    End Sub
End Class
