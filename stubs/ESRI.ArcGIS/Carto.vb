' Stand-in for the host's ArcObjects library (ESRI.ArcGIS.Carto): maps with layers, active view (extent, scale),
' feature layers with selection and layer extensions, graphics layers with picture elements, layer files.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display

Namespace ESRI.ArcGIS.Carto

#Region "Enums"
    Public Enum esriAnchorPointEnum
        esriTopLeftCorner = 0
        esriTopMidPoint = 1
        esriTopRightCorner = 2
        esriLeftMidPoint = 3
        esriCenterPoint = 4
        esriRightMidPoint = 5
        esriBottomLeftCorner = 6
        esriBottomMidPoint = 7
        esriBottomRightCorner = 8
    End Enum
    <Flags> Public Enum esriViewDrawPhase
        esriViewNone = 0
        esriViewBackground = 1
        esriViewGeography = 2
        esriViewGeoSelection = 4
        esriViewGraphics = 8
        esriViewGraphicSelection = 16
        esriViewForeground = 32
    End Enum
#End Region

#Region "Interfaces"
    Public Interface ILayer
        Property Name As String
        Property Visible As Boolean
        ReadOnly Property Valid As Boolean
        Property SpatialReference As ISpatialReference
        ReadOnly Property AreaOfInterest As IEnvelope
    End Interface
    Public Interface ILayer2 : Inherits ILayer : End Interface
    Public Interface ILayerExtensions
        ReadOnly Property ExtensionCount As Integer
        ReadOnly Property Extension(ByVal Index As Integer) As Object
        Sub AddExtension(ByVal ext As Object)
        Sub RemoveExtension(ByVal Index As Integer)
    End Interface
    Public Interface ILayerGeneralProperties
        Property LayerDescription As String
    End Interface
    Public Interface IFeatureRenderer
        Property Label As String
    End Interface
    ''' <summary>IMap.Layers picks feature layers by this interface's ID.</summary>
    <Guid("E156D7E5-22AF-11D3-9F99-00C04F6BC78E")>
    Public Interface IFeatureLayer : Inherits ILayer
        Property FeatureClass As IFeatureClass
        Property Selectable As Boolean
        Property DisplayField As String
    End Interface
    Public Interface IFeatureLayer2 : Inherits IFeatureLayer
        ReadOnly Property ShapeType As esriGeometryType
    End Interface
    Public Interface IGeoFeatureLayer : Inherits IFeatureLayer
        Property Renderer As IFeatureRenderer
    End Interface
    Public Interface IFeatureSelection
        Property SelectionSet As ISelectionSet
        Sub Clear()
        Sub Add(ByVal Feature As IFeature)
        Sub SelectFeatures(ByVal Filter As IQueryFilter, ByVal Method As esriSelectionResultEnum, ByVal justOne As Boolean)
    End Interface
    Public Interface IDisplayString
        Function FindDisplayString(ByVal pObject As IRow) As String
    End Interface
    Public Interface IEnumLayer
        Function [Next]() As ILayer
        Sub Reset()
    End Interface

    Public Interface IMap
        Property Name As String
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(ByVal Index As Integer) As ILayer
        ''' <summary>Layers implementing the interface whose ID uid holds; all layers without uid.</summary>
        Function Layers(Optional ByVal uid As IUID = Nothing, Optional ByVal recursive As Boolean = False) As IEnumLayer
        Sub AddLayer(ByVal Layer As ILayer)
        Sub DeleteLayer(ByVal Layer As ILayer)
        Property MapScale As Double
        Property SpatialReference As ISpatialReference
        ReadOnly Property BasicGraphicsLayer As IGraphicsLayer
        ReadOnly Property SelectionCount As Integer
        Sub ClearSelection()
    End Interface
    Public Interface IMaps
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(ByVal Index As Integer) As IMap
        Sub Add(ByVal Map As IMap)
        Sub Remove(ByVal Map As IMap)
    End Interface
    Public Interface IMapAdmin2
        Sub FireChangeFeatureClass(ByVal oldClass As IFeatureClass, ByVal newClass As IFeatureClass)
    End Interface
    Public Interface IMapGeographicTransformations
        ReadOnly Property GeographicTransformations As IGeoTransformationOperationSet
    End Interface
    Public Interface IActiveView
        ''' <summary>Visible extent; setting it keeps MapScale consistent with the view's pixel size.</summary>
        Property Extent As IEnvelope
        ReadOnly Property FullExtent As IEnvelope
        Sub Refresh()
        Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope)
        ReadOnly Property ScreenDisplay As IScreenDisplay
        ReadOnly Property FocusMap As IMap
    End Interface
    Public Interface IActiveViewEvents_Event
        Event ItemAdded(ByVal Item As Object)
        Event ItemDeleted(ByVal Item As Object)
        Event ViewRefreshed(ByVal view As IActiveView, ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope)
    End Interface
    Public Interface IMapDocument
        ReadOnly Property ActiveView As IActiveView
    End Interface

    Public Interface IGraphicsLayer
        ReadOnly Property AssociatedLayer As ILayer
    End Interface
    Public Interface ICompositeLayer
        ReadOnly Property Count As Integer
        ReadOnly Property Layer(ByVal Index As Integer) As ILayer
    End Interface
    Public Interface ICompositeGraphicsLayer2
        Function AddLayer(ByVal Name As String, ByVal pFeatureLayer As ILayer) As IGraphicsLayer
        Function FindLayer(ByVal Name As String) As IGraphicsLayer
    End Interface
    Public Interface IGraphicsContainer
        Sub AddElement(ByVal Element As IElement, ByVal zorder As Integer)
        Sub DeleteAllElements()
        Sub Reset()
        Function [Next]() As IElement
    End Interface
    Public Interface IElement
        Property Geometry As IGeometry
    End Interface
    Public Interface IElementProperties3
        Property Name As String
        Property SpatialReference As ISpatialReference
        Property AutoTransform As Boolean
    End Interface
    Public Interface IPictureElement3
        Property SavePictureInDocument As Boolean
        Property MaintainAspectRatio As Boolean
        Sub ImportPictureFromFile(ByVal Path As String)
        ''' <summary>Picture size in points; 0 before a picture is imported.</summary>
        Sub QueryIntrinsicSize(ByRef widthPoints As Double, ByRef heightPoints As Double)
    End Interface
    Public Interface IPictureElement4 : Inherits IPictureElement3 : End Interface

    Public Interface ILayerFile
        ReadOnly Property Filename As String
        Function IsLayerFile(ByVal Path As String) As Boolean
        Sub Open(ByVal Path As String)
        Sub [New](ByVal Path As String)
        ReadOnly Property Layer As ILayer
        Sub ReplaceContents(ByVal Layer As ILayer)
        Sub Save(ByVal Path As String)
        Sub Close()
    End Interface
#End Region

#Region "Map"
    Public Class MapsClass
        Implements IMaps
        Private ReadOnly mMaps As New List(Of IMap)
        Public ReadOnly Property Count As Integer Implements IMaps.Count
            Get
                Return mMaps.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal Index As Integer) As IMap Implements IMaps.Item
            Get
                Return mMaps(Index)
            End Get
        End Property
        Public Sub Add(ByVal Map As IMap) Implements IMaps.Add
            mMaps.Add(Map)
        End Sub
        Public Sub Remove(ByVal Map As IMap) Implements IMaps.Remove
            mMaps.Remove(Map)
        End Sub
    End Class

    ''' <summary>
    ''' A map and its data view. The first layer added with a spatial reference gives the map its
    ''' reference when it has none, and the first with features gives the view its extent.
    ''' </summary>
    Public Class MapClass
        Implements IMap, IActiveView, IMapAdmin2, IMapGeographicTransformations, IActiveViewEvents_Event
        Private ReadOnly mLayers As New List(Of ILayer)
        Private ReadOnly mScreen As New ScreenDisplayClass
        Private ReadOnly mGraphics As New CompositeGraphicsLayerClass With {.Name = "Basic Graphics"}
        Private ReadOnly mGeoTrans As IGeoTransformationOperationSet = New GeoTransformationOperationSetClass
        Public Event ItemAdded(ByVal Item As Object) Implements IActiveViewEvents_Event.ItemAdded
        Public Event ItemDeleted(ByVal Item As Object) Implements IActiveViewEvents_Event.ItemDeleted
        Public Event ViewRefreshed(ByVal view As IActiveView, ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope) Implements IActiveViewEvents_Event.ViewRefreshed

        Public Property Name As String = "Layers" Implements IMap.Name
        Public ReadOnly Property LayerCount As Integer Implements IMap.LayerCount
            Get
                Return mLayers.Count
            End Get
        End Property
        Public ReadOnly Property Layer(ByVal Index As Integer) As ILayer Implements IMap.Layer
            Get
                Return mLayers(Index)
            End Get
        End Property
        ''' <summary>This stand-in has no group layers, so recursive adds nothing.</summary>
        Public Function Layers(Optional ByVal uid As IUID = Nothing, Optional ByVal recursive As Boolean = False) As IEnumLayer Implements IMap.Layers
            Dim want As Guid = Guid.Empty
            If uid IsNot Nothing AndAlso uid.Value IsNot Nothing Then want = New Guid(CStr(uid.Value))
            Return New EnumLayer(mLayers.Where(Function(l) want = Guid.Empty OrElse l.GetType().GetInterfaces().Any(Function(t) t.GUID = want)).ToList())
        End Function
        Public Sub AddLayer(ByVal Layer As ILayer) Implements IMap.AddLayer
            mLayers.Insert(0, Layer)
            Dim gds As IGeoDataset = TryCast(Layer, IGeoDataset)
            If gds IsNot Nothing Then
                If SpatialReference Is Nothing Then SpatialReference = gds.SpatialReference
                Dim ext As IEnvelope = gds.Extent
                If Extent.IsEmpty AndAlso ext IsNot Nothing AndAlso Not ext.IsEmpty Then Extent = ext
            End If
            RaiseEvent ItemAdded(Layer)
        End Sub
        Public Sub DeleteLayer(ByVal Layer As ILayer) Implements IMap.DeleteLayer
            If mLayers.Remove(Layer) Then RaiseEvent ItemDeleted(Layer)
        End Sub
        Public Property MapScale As Double Implements IMap.MapScale
            Get
                Return mScreen.DisplayTransformation.ScaleRatio
            End Get
            Set(value As Double)
                mScreen.DisplayTransformation.ScaleRatio = value
            End Set
        End Property
        Public Property SpatialReference As ISpatialReference Implements IMap.SpatialReference
            Get
                Return mScreen.DisplayTransformation.SpatialReference
            End Get
            Set(value As ISpatialReference)
                mScreen.DisplayTransformation.SpatialReference = value
            End Set
        End Property
        Public ReadOnly Property BasicGraphicsLayer As IGraphicsLayer Implements IMap.BasicGraphicsLayer
            Get
                Return mGraphics
            End Get
        End Property
        Public ReadOnly Property SelectionCount As Integer Implements IMap.SelectionCount
            Get
                Return mLayers.OfType(Of IFeatureSelection).Sum(Function(l) l.SelectionSet.Count)
            End Get
        End Property
        Public Sub ClearSelection() Implements IMap.ClearSelection
            For Each l As IFeatureSelection In mLayers.OfType(Of IFeatureSelection)()
                l.Clear()
            Next
        End Sub
        ''' <summary>Feature layers still on the old class are moved to the new one; the view is redrawn.</summary>
        Public Sub FireChangeFeatureClass(ByVal oldClass As IFeatureClass, ByVal newClass As IFeatureClass) Implements IMapAdmin2.FireChangeFeatureClass
            For Each l As IFeatureLayer In mLayers.OfType(Of IFeatureLayer)()
                If oldClass IsNot Nothing AndAlso l.FeatureClass Is oldClass Then l.FeatureClass = newClass
            Next
            Refresh()
        End Sub
        Public ReadOnly Property GeographicTransformations As IGeoTransformationOperationSet Implements IMapGeographicTransformations.GeographicTransformations
            Get
                Return mGeoTrans
            End Get
        End Property

        Public Property Extent As IEnvelope Implements IActiveView.Extent
            Get
                Return mScreen.DisplayTransformation.VisibleBounds
            End Get
            Set(value As IEnvelope)
                mScreen.DisplayTransformation.VisibleBounds = value
            End Set
        End Property
        ''' <summary>Union of the layers' extents.</summary>
        Public ReadOnly Property FullExtent As IEnvelope Implements IActiveView.FullExtent
            Get
                Return EnvelopeUtil.Union(mLayers.OfType(Of IGeoDataset).Select(Function(g) CType(g.Extent, IGeometry)), SpatialReference)
            End Get
        End Property
        Public Sub Refresh() Implements IActiveView.Refresh
            RaiseEvent ViewRefreshed(Me, CType(63, esriViewDrawPhase), Nothing, Nothing)
        End Sub
        Public Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope) Implements IActiveView.PartialRefresh
            RaiseEvent ViewRefreshed(Me, phase, data, envelope)
        End Sub
        Public ReadOnly Property ScreenDisplay As IScreenDisplay Implements IActiveView.ScreenDisplay
            Get
                Return mScreen
            End Get
        End Property
        Public ReadOnly Property FocusMap As IMap Implements IActiveView.FocusMap
            Get
                Return Me
            End Get
        End Property

        Private Class EnumLayer
            Implements IEnumLayer
            Private ReadOnly mList As List(Of ILayer)
            Private mPos As Integer
            Sub New(ByVal list As List(Of ILayer))
                mList = list
            End Sub
            Public Function [Next]() As ILayer Implements IEnumLayer.Next
                If mPos >= mList.Count Then Return Nothing
                mPos += 1
                Return mList(mPos - 1)
            End Function
            Public Sub Reset() Implements IEnumLayer.Reset
                mPos = 0
            End Sub
        End Class
    End Class
#End Region

#Region "Feature layer"
    Public Class SimpleRendererClass
        Implements IFeatureRenderer
        Public Property Label As String = "" Implements IFeatureRenderer.Label
    End Class

    ''' <summary>
    ''' A feature layer: its feature class, selection (IDs of that class), extensions and display field.
    ''' Assigning a feature class clears the selection and fills an empty name and display field.
    ''' </summary>
    Public Class FeatureLayerClass
        Implements ILayer2, IFeatureLayer2, IGeoFeatureLayer, IFeatureSelection, ILayerExtensions, IGeoDataset,
                   IDisplayString, ILayerGeneralProperties, IDataset, IPersistStream
        Private mFClass As IFeatureClass
        Private mSel As ISelectionSet = New MemorySelectionSet(Nothing)
        Private ReadOnly mExt As New List(Of Object)
        Friend StoredShapeType As esriGeometryType

        Public Property Name As String = "" Implements ILayer.Name
        Public Property Visible As Boolean = True Implements ILayer.Visible
        Public ReadOnly Property Valid As Boolean Implements ILayer.Valid
            Get
                Return mFClass IsNot Nothing
            End Get
        End Property
        Public Property SpatialReference As ISpatialReference Implements ILayer.SpatialReference
        Public ReadOnly Property AreaOfInterest As IEnvelope Implements ILayer.AreaOfInterest
            Get
                Return Extent
            End Get
        End Property
        Public Property FeatureClass As IFeatureClass Implements IFeatureLayer.FeatureClass
            Get
                Return mFClass
            End Get
            Set(value As IFeatureClass)
                If value IsNot mFClass Then mSel = New MemorySelectionSet(value)
                mFClass = value
                If value Is Nothing Then Exit Property
                If Name = "" Then Name = CType(value, IDataset).Name
                If value.FindField(DisplayField) < 0 Then
                    DisplayField = value.OIDFieldName
                    For k As Integer = value.Fields.FieldCount - 1 To 0 Step -1
                        If value.Fields.Field(k).Type = esriFieldType.esriFieldTypeString Then DisplayField = value.Fields.Field(k).Name
                    Next
                End If
            End Set
        End Property
        Public Property Selectable As Boolean = True Implements IFeatureLayer.Selectable
        Public Property DisplayField As String = "" Implements IFeatureLayer.DisplayField
        Public ReadOnly Property ShapeType As esriGeometryType Implements IFeatureLayer2.ShapeType
            Get
                Return If(mFClass Is Nothing, StoredShapeType, mFClass.ShapeType)
            End Get
        End Property
        Public Property Renderer As IFeatureRenderer = New SimpleRendererClass Implements IGeoFeatureLayer.Renderer
        Public Property LayerDescription As String = "" Implements ILayerGeneralProperties.LayerDescription

#Region "Selection"
        Public Property SelectionSet As ISelectionSet Implements IFeatureSelection.SelectionSet
            Get
                Return mSel
            End Get
            Set(value As ISelectionSet)
                mSel = value
            End Set
        End Property
        Public Sub Clear() Implements IFeatureSelection.Clear
            mSel = New MemorySelectionSet(mFClass)
        End Sub
        Public Sub Add(ByVal Feature As IFeature) Implements IFeatureSelection.Add
            mSel.Add(Feature.OID)
        End Sub
        Public Sub SelectFeatures(ByVal Filter As IQueryFilter, ByVal Method As esriSelectionResultEnum, ByVal justOne As Boolean) Implements IFeatureSelection.SelectFeatures
            If mFClass Is Nothing Then Exit Sub
            Dim ids As New List(Of Integer)
            Dim cur As IFeatureCursor = mFClass.Search(Filter, False)
            Dim f As IFeature = cur.NextFeature()
            Do While f IsNot Nothing AndAlso Not (justOne AndAlso ids.Count = 1)
                ids.Add(f.OID) : f = cur.NextFeature()
            Loop
            ' Only New and Subtract are handled as in ArcObjects; any other method, including
            ' esriSelectionResultAnd and esriSelectionResultXor, adds the found IDs to the current
            ' selection, whereas ArcObjects keeps only the intersection or the symmetric
            ' difference for those two.
            Dim sel As MemorySelectionSet = If(Method = esriSelectionResultEnum.esriSelectionResultNew, New MemorySelectionSet(mFClass), CType(mSel, MemorySelectionSet))
            For Each i As Integer In ids
                If Method = esriSelectionResultEnum.esriSelectionResultSubtract Then sel.IDs.Remove(i) Else sel.IDs.Add(i)
            Next
            mSel = sel
        End Sub
        ''' <summary>Value of the display field as text; the object ID when the field is missing.</summary>
        Public Function FindDisplayString(ByVal pObject As IRow) As String Implements IDisplayString.FindDisplayString
            Dim idx As Integer = pObject.Fields.FindField(DisplayField)
            If idx < 0 Then Return CStr(pObject.OID)
            Dim v As Object = pObject.Value(idx)
            Return If(v Is Nothing OrElse IsDBNull(v), "", CStr(v))
        End Function
#End Region

#Region "Extensions"
        Public ReadOnly Property ExtensionCount As Integer Implements ILayerExtensions.ExtensionCount
            Get
                Return mExt.Count
            End Get
        End Property
        Public ReadOnly Property Extension(ByVal Index As Integer) As Object Implements ILayerExtensions.Extension
            Get
                Return mExt(Index)
            End Get
        End Property
        Public Sub AddExtension(ByVal ext As Object) Implements ILayerExtensions.AddExtension
            mExt.Add(ext)
        End Sub
        Public Sub RemoveExtension(ByVal Index As Integer) Implements ILayerExtensions.RemoveExtension
            mExt.RemoveAt(Index)
        End Sub
#End Region

#Region "IGeoDataset / IDataset (of the feature class)"
        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                If mFClass IsNot Nothing Then Return CType(mFClass, IGeoDataset).Extent
                Return EnvelopeUtil.Union(New IGeometry() {}, SpatialReference)
            End Get
        End Property
        Private ReadOnly Property GeoSpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                If SpatialReference Is Nothing AndAlso mFClass IsNot Nothing Then Return CType(mFClass, IGeoDataset).SpatialReference
                Return SpatialReference
            End Get
        End Property
        Private ReadOnly Property DsName As String Implements IDataset.Name
            Get
                Return CType(mFClass, IDataset).Name
            End Get
        End Property
        Private ReadOnly Property DsType As esriDatasetType Implements IDataset.Type
            Get
                Return CType(mFClass, IDataset).Type
            End Get
        End Property
        Private ReadOnly Property DsWorkspace As IWorkspace Implements IDataset.Workspace
            Get
                Return CType(mFClass, IDataset).Workspace
            End Get
        End Property
        ''' <summary>A layer neither deletes nor renames its data.</summary>
        Private Function CanDelete() As Boolean Implements IDataset.CanDelete, IDataset.CanRename
            Return False
        End Function
        Private Sub Delete() Implements IDataset.Delete
            Throw New COMException("A layer cannot delete its data")
        End Sub
        Private Sub Rename(ByVal aName As String) Implements IDataset.Rename
            Throw New COMException("A layer cannot rename its data")
        End Sub
#End Region

#Region "IPersistStream (the layer file text as one block)"
        ''' <summary>
        ''' fClearDirty is ignored because this stub keeps no dirty flag, unlike the COM
        ''' IPersistStream contract, where a nonzero value clears it after saving.
        ''' </summary>
        Public Sub Save(ByVal pstm As IStream, ByVal fClearDirty As Integer) Implements IPersistStream.Save
            WriteBlock(pstm, System.Text.Encoding.UTF8.GetBytes(LayerFileClass.ToText(Me)))
        End Sub
        Public Sub Load(ByVal pstm As IStream) Implements IPersistStream.Load
            mExt.Clear()
            LayerFileClass.FromText(System.Text.Encoding.UTF8.GetString(ReadBlock(pstm)), Me)
        End Sub
#End Region
    End Class
#End Region

#Region "Graphics"
    ''' <summary>Graphics layer holding elements, and sub-layers (each tied to an associated layer).</summary>
    Public Class CompositeGraphicsLayerClass
        Implements ILayer, IGraphicsLayer, ICompositeGraphicsLayer2, ICompositeLayer, IGraphicsContainer, ILayerGeneralProperties, IGeoDataset
        Private ReadOnly mSubs As New List(Of CompositeGraphicsLayerClass)
        Private ReadOnly mElements As New List(Of IElement)
        Private mPos As Integer
        Private mAssoc As ILayer

        Public Property Name As String = "" Implements ILayer.Name
        Public Property Visible As Boolean = True Implements ILayer.Visible
        Public ReadOnly Property Valid As Boolean = True Implements ILayer.Valid
        Public Property SpatialReference As ISpatialReference Implements ILayer.SpatialReference
        Public ReadOnly Property AreaOfInterest As IEnvelope Implements ILayer.AreaOfInterest
            Get
                Return Extent
            End Get
        End Property
        Public Property LayerDescription As String = "" Implements ILayerGeneralProperties.LayerDescription
        Public ReadOnly Property AssociatedLayer As ILayer Implements IGraphicsLayer.AssociatedLayer
            Get
                Return mAssoc
            End Get
        End Property
        Public Function AddLayer(ByVal aName As String, ByVal pFeatureLayer As ILayer) As IGraphicsLayer Implements ICompositeGraphicsLayer2.AddLayer
            Dim sl As New CompositeGraphicsLayerClass With {.Name = aName}
            sl.mAssoc = pFeatureLayer
            mSubs.Add(sl)
            Return sl
        End Function
        Public Function FindLayer(ByVal aName As String) As IGraphicsLayer Implements ICompositeGraphicsLayer2.FindLayer
            Return mSubs.FirstOrDefault(Function(s) s.Name = aName)
        End Function
        Public ReadOnly Property Count As Integer Implements ICompositeLayer.Count
            Get
                Return mSubs.Count
            End Get
        End Property
        Public ReadOnly Property Layer(ByVal Index As Integer) As ILayer Implements ICompositeLayer.Layer
            Get
                Return mSubs(Index)
            End Get
        End Property
        Public Sub AddElement(ByVal Element As IElement, ByVal zorder As Integer) Implements IGraphicsContainer.AddElement
            mElements.Add(Element)
        End Sub
        Public Sub DeleteAllElements() Implements IGraphicsContainer.DeleteAllElements
            mElements.Clear()
        End Sub
        Public Sub Reset() Implements IGraphicsContainer.Reset
            mPos = 0
        End Sub
        Public Function [Next]() As IElement Implements IGraphicsContainer.Next
            If mPos >= mElements.Count Then Return Nothing
            mPos += 1
            Return mElements(mPos - 1)
        End Function
        ''' <summary>Union of the elements' geometries.</summary>
        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Return EnvelopeUtil.Union(mElements.Select(Function(e) e.Geometry), GeoSpatialReference)
            End Get
        End Property
        Private ReadOnly Property GeoSpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                If SpatialReference Is Nothing AndAlso TypeOf mAssoc Is IGeoDataset Then Return CType(mAssoc, IGeoDataset).SpatialReference
                Return SpatialReference
            End Get
        End Property
    End Class

    ''' <summary>Picture element; the size comes from an EMF header or, for other images, from the bitmap.</summary>
    Public Class EmfPictureElement
        Implements IElement, IElementProperties3, IPictureElement4
        Private mW, mH As Double
        Public Property Geometry As IGeometry Implements IElement.Geometry
        Public Property Name As String = "" Implements IElementProperties3.Name
        Public Property SpatialReference As ISpatialReference Implements IElementProperties3.SpatialReference
        Public Property AutoTransform As Boolean Implements IElementProperties3.AutoTransform
        Public Property SavePictureInDocument As Boolean Implements IPictureElement3.SavePictureInDocument
        Public Property MaintainAspectRatio As Boolean Implements IPictureElement3.MaintainAspectRatio
        ''' <summary>The file the picture was imported from.</summary>
        Public Property PictureFile As String
        Public Sub ImportPictureFromFile(ByVal Path As String) Implements IPictureElement3.ImportPictureFromFile
            Dim b As Byte() = File.ReadAllBytes(Path)
            If b.Length >= 44 AndAlso BitConverter.ToInt32(b, 0) = 1 AndAlso BitConverter.ToInt32(b, 40) = &H464D4520 Then
                ' EMF header: frame rectangle (left, top, right, bottom) in 0.01 mm at offset 24
                mW = (BitConverter.ToInt32(b, 32) - BitConverter.ToInt32(b, 24)) / 2540.0 * 72
                mH = (BitConverter.ToInt32(b, 36) - BitConverter.ToInt32(b, 28)) / 2540.0 * 72
            Else
                Using ms As New MemoryStream(b), img As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
                    mW = img.Width * 72 / img.HorizontalResolution : mH = img.Height * 72 / img.VerticalResolution
                End Using
            End If
            PictureFile = Path
        End Sub
        Public Sub QueryIntrinsicSize(ByRef widthPoints As Double, ByRef heightPoints As Double) Implements IPictureElement3.QueryIntrinsicSize
            widthPoints = mW : heightPoints = mH
        End Sub
    End Class
#End Region

#Region "Layer file"
    ''' <summary>
    ''' A feature layer in a plain text file of this stand-in's own: a header line, then "key=value" lines
    ''' for the layer, then one "[Extension]" block of "key=value" lines per property-set extension.
    ''' The feature class is found again by workspace PathName and dataset name, when still open.
    ''' </summary>
    Public Class LayerFileClass
        Implements ILayerFile
        Private Const Header As String = "# layer file (ArcObjects stand-in) 1"
        Private mPath As String
        Private mLayer As ILayer

        Public ReadOnly Property Filename As String Implements ILayerFile.Filename
            Get
                Return mPath
            End Get
        End Property
        Public Function IsLayerFile(ByVal Path As String) As Boolean Implements ILayerFile.IsLayerFile
            If Not File.Exists(Path) Then Return False
            Using r As New StreamReader(Path)
                Return r.ReadLine() = Header
            End Using
        End Function
        Public Sub Open(ByVal Path As String) Implements ILayerFile.Open
            If Not IsLayerFile(Path) Then Throw New COMException(String.Format("{0} is not a layer file", Path))
            mLayer = FromText(File.ReadAllText(Path))
            mPath = Path
        End Sub
        Public Sub [New](ByVal Path As String) Implements ILayerFile.[New]
            mPath = Path : mLayer = Nothing
        End Sub
        Public ReadOnly Property Layer As ILayer Implements ILayerFile.Layer
            Get
                Return mLayer
            End Get
        End Property
        Public Sub ReplaceContents(ByVal aLayer As ILayer) Implements ILayerFile.ReplaceContents
            mLayer = aLayer
        End Sub
        Public Sub Save(ByVal Path As String) Implements ILayerFile.Save
            If String.IsNullOrEmpty(Path) Then Path = mPath
            File.WriteAllText(Path, ToText(mLayer))
            mPath = Path
        End Sub
        Public Sub Close() Implements ILayerFile.Close
            mPath = Nothing : mLayer = Nothing
        End Sub

        ''' <summary>The layer as text (feature layers only).</summary>
        Public Shared Function ToText(ByVal aLayer As ILayer) As String
            Dim fl As FeatureLayerClass = TryCast(aLayer, FeatureLayerClass)
            ' Any other kind of layer is refused here, whereas an ArcObjects layer file can hold
            ' any layer.
            If fl Is Nothing Then Throw New NotSupportedException("Only feature layers can be written")
            Dim sb As New System.Text.StringBuilder(Header & vbLf)
            Dim put As Action(Of String, Object) = Sub(k, v) sb.Append(k).Append("="c).Append(Esc(CStr(v))).Append(vbLf)
            put("Name", fl.Name) : put("Visible", fl.Visible) : put("Selectable", fl.Selectable)
            put("DisplayField", fl.DisplayField) : put("ShapeType", CInt(fl.ShapeType))
            put("Description", fl.LayerDescription) : put("Renderer", If(fl.Renderer Is Nothing, "", fl.Renderer.Label))
            Dim ds As IDataset = TryCast(fl.FeatureClass, IDataset)
            If ds IsNot Nothing Then put("Workspace", ds.Workspace.PathName) : put("Dataset", ds.Name)
            For i As Integer = 0 To fl.ExtensionCount - 1
                Dim ps As IPropertySet = TryCast(fl.Extension(i), IPropertySet)
                If ps Is Nothing Then Continue For
                sb.Append("[Extension]").Append(vbLf)
                Dim names As Object = Nothing, values As Object = Nothing
                ps.GetAllProperties(names, values)
                For j As Integer = 0 To ps.Count - 1
                    put(CStr(names(j)), values(j))
                Next
            Next
            Return sb.ToString()
        End Function

        ''' <summary>A feature layer read from text written by ToText (into fl when given).</summary>
        Public Shared Function FromText(ByVal aText As String, Optional ByVal fl As FeatureLayerClass = Nothing) As ILayer
            If fl Is Nothing Then fl = New FeatureLayerClass
            Dim ps As IPropertySet = Nothing
            Dim ws As String = "", dsName As String = ""
            For Each ln As String In aText.Split(ChrW(10)).Skip(1).Select(Function(l) l.TrimEnd(ChrW(13)))
                If ln = "[Extension]" Then ps = New PropertySetClass : fl.AddExtension(ps) : Continue For
                Dim p As Integer = ln.IndexOf("="c)
                If p < 0 Then Continue For
                Dim k As String = ln.Substring(0, p), v As String = Unesc(ln.Substring(p + 1))
                If ps IsNot Nothing Then ps.SetProperty(k, v) : Continue For
                Select Case k
                    Case "Name" : fl.Name = v
                    Case "Visible" : fl.Visible = CBool(v)
                    Case "Selectable" : fl.Selectable = CBool(v)
                    Case "DisplayField" : fl.DisplayField = v
                    Case "ShapeType" : fl.StoredShapeType = CType(CInt(v), esriGeometryType)
                    Case "Description" : fl.LayerDescription = v
                    Case "Renderer" : fl.Renderer = New SimpleRendererClass With {.Label = v}
                    Case "Workspace" : ws = v
                    Case "Dataset" : dsName = v
                End Select
            Next
            ' The feature class is reattached only when MemoryWorkspace.Find still knows the saved
            ' workspace and the dataset exists in it; otherwise the layer keeps no feature class
            ' and Valid is False, whereas ArcObjects reopens the data source from the connection
            ' stored in the file.
            Dim mws As MemoryWorkspace = MemoryWorkspace.Find(ws)
            If mws IsNot Nothing AndAlso mws.NameExists(esriDatasetType.esriDTFeatureClass, dsName) Then fl.FeatureClass = mws.OpenFeatureClass(dsName)
            Return fl
        End Function

        Private Shared Function Esc(ByVal s As String) As String
            Return s.Replace("\", "\\").Replace(vbCr, "\r").Replace(vbLf, "\n")
        End Function
        Private Shared Function Unesc(ByVal s As String) As String
            Dim sb As New System.Text.StringBuilder
            Dim i As Integer = 0
            Do While i < s.Length
                If s(i) = "\"c AndAlso i + 1 < s.Length Then
                    i += 1
                    sb.Append(If(s(i) = "n"c, vbLf, If(s(i) = "r"c, vbCr, s(i).ToString())))
                Else
                    sb.Append(s(i))
                End If
                i += 1
            Loop
            Return sb.ToString()
        End Function
    End Class
#End Region

End Namespace
