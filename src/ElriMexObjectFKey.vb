Partial Public Class ElriMexObject
    ''' <summary>
    ''' Key of one selected feature: object ID, a cloned shape, project, location and sample IDs,
    ''' display name, and a Tag for per-feature results.
    ''' </summary>
    Public Class FKey

        ''' <summary>
        ''' Object ID given at construction. It has no setter, so it stays fixed for the life of the
        ''' key.
        ''' </summary>
        Private _ObjID As String
        ''' <summary>
        ''' Private clone of the feature shape. Project and ProjectEx change it in place, and the
        ''' picture methods read its envelope.
        ''' </summary>
        Private _Shape As ESRI.ArcGIS.Geometry.IGeometry
        Private _PrjID As String
        Private _LocID As String
        Private _InvID As String
        Private _DName As String
        ''' <summary>
        ''' Any object. The picture methods treat a String value as the path of a picture file to
        ''' import.
        ''' </summary>
        Private _Tag As Object

        Public Sub New(ByVal aObjID As String, _
                       ByVal aShape As ESRI.ArcGIS.Geometry.IGeometry)
            _ObjID = aObjID
            ' Cloned so that projecting this key leaves the feature's geometry unchanged.
            _Shape = CType(AGS.agsCommon.CloneMe( _
                                CType(aShape, ESRI.ArcGIS.esriSystem.IClone)), _
                                ESRI.ArcGIS.Geometry.IGeometry)
            ' The display name defaults to the object ID until the caller sets it.
            Me.DName = aObjID
            Me.Tag = Nothing
        End Sub

        Public ReadOnly Property ObjID() As String
            Get
                Return _ObjID
            End Get
        End Property

        Public ReadOnly Property ShapeIsEmpty() As Boolean
            Get
                ' Reads the clone, so it reports the state after any projection.
                Return _Shape.IsEmpty
            End Get
        End Property

        ''' <summary>
        ''' Overwrites the shape's reference with aFromSR, then projects the shape in place and
        ''' returns the resulting reference.
        ''' </summary>
        Public Function Project(ByRef aFromSR As ESRI.ArcGIS.Geometry.ISpatialReference, _
                                ByVal aToSR As ESRI.ArcGIS.Geometry.ISpatialReference) As Object
            Dim pGeometry As ESRI.ArcGIS.Geometry.IGeometry2

            ' The IGeometry2 reference points to the same clone, so the projection below is kept
            ' in _Shape.
            pGeometry = _Shape
            ' Any reference the shape had is replaced, so aFromSR is taken as the system its
            ' stored coordinates are in.
            pGeometry.SpatialReference = aFromSR
            ' No empty-shape check is made here, unlike in ProjectEx. After Project the geometry
            ' carries aToSR, which is what the return value reads.
            pGeometry.Project(aToSR)

            Project = pGeometry.SpatialReference
        End Function

        Public Sub ProjectEx(ByRef aFromSR As ESRI.ArcGIS.Geometry.ISpatialReference, _
                             ByVal aToSR As ESRI.ArcGIS.Geometry.ISpatialReference, _
                             ByVal aDirection As ESRI.ArcGIS.Geometry.esriTransformDirection, _
                             ByRef aGeoTrans As ESRI.ArcGIS.Geometry.IGeoTransformation)
            Dim pGeometry As ESRI.ArcGIS.Geometry.IGeometry2

            ' Empty shapes are left unprojected.
            If Not _Shape.IsEmpty Then
                pGeometry = _Shape
                pGeometry.SpatialReference = aFromSR
                ' Densification is off: bAngularDensify is False and both the segment length and
                ' the deviation angle are 0. aDirection chooses which way aGeoTrans is applied.
                pGeometry.ProjectEx(aToSR, aDirection, aGeoTrans, False, 0, 0)
            End If

        End Sub

        ''' <summary>
        ''' Places the picture without keeping its aspect ratio. An empty or absent shape adds
        ''' nothing.
        ''' </summary>
        Public Sub GraphicAddToLayer(ByRef aGLayer As ESRI.ArcGIS.Carto.IGraphicsLayer, _
                                ByVal aSize As Double, _
                                Optional ByVal aAnchorPnt As ESRI.ArcGIS.Carto.esriAnchorPointEnum = ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriTopLeftCorner, _
                                Optional ByVal aXOffset As Double = 0, _
                                Optional ByVal aYOffset As Double = 0)

            If _Shape.IsEmpty Then
                Exit Sub
            End If

            Dim mShpOut As ESRI.ArcGIS.Geometry.IGeometry
            Dim mGraElement As ESRI.ArcGIS.Carto.IElement
            Dim mGraContainer As ESRI.ArcGIS.Carto.IGraphicsContainer
            Dim mPicElement As ESRI.ArcGIS.Carto.IPictureElement3
            Dim mEnvOut As ESRI.ArcGIS.Geometry.IEnvelope
            Dim mGraDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset

            Dim mWidth, mHeight As Double
            Dim mNewWidth, mNewHeight As Double

            mGraContainer = aGLayer
            mGraDataset = aGLayer
            ' An EMF picture element. The intrinsic size read below comes from whatever picture is
            ' imported into it.
            mPicElement = New ESRI.ArcGIS.Carto.EmfPictureElement
            mEnvOut = New ESRI.ArcGIS.Geometry.Envelope

            ' The picture data is kept in the map document itself rather than as a reference to
            ' the file.
            mPicElement.SavePictureInDocument = True
            ' Off here, so the picture is stretched to the envelope computed below. InsertImage
            ' turns it on.
            mPicElement.MaintainAspectRatio = False

            If TypeOf Me.Tag Is String Then
                ' A Tag that is not a String imports nothing.
                mPicElement.ImportPictureFromFile(CType(Me.Tag, String))
            End If

            mPicElement.QueryIntrinsicSize(mWidth, mHeight)

            'Die Picturebox hat eine andere Proportion, muss angepasst werden
            If mWidth < mHeight Then
                ' The longer intrinsic side becomes aSize and the other side keeps the ratio.
                ' Example: 200 wide by 400 high with aSize 100 gives 50 by 100.
                mNewWidth = (aSize * mWidth) / mHeight
                mNewHeight = aSize
            Else
                ' Equal sides also land here: 300 by 300 with aSize 100 gives 100 by 100, and 400
                ' by 200 gives 100 by 50.
                mNewWidth = aSize
                mNewHeight = (aSize * mHeight) / mWidth
            End If

            Dim mXC As Double
            Dim mYC As Double
            ' The anchor point is the envelope centre plus the offsets, in the shape's map units.
            mXC = (_Shape.Envelope.XMin + _Shape.Envelope.XMax) / 2 + aXOffset
            mYC = (_Shape.Envelope.YMin + _Shape.Envelope.YMax) / 2 + aYOffset
            ' Each case puts the named corner or edge midpoint of the picture on (mXC, mYC), with
            ' Y growing upward.
            Select Case aAnchorPnt
                Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriTopLeftCorner
                    ' The anchor names the picture corner placed on the point. Example: point
                    ' (1000,2000) with 50×100 gives (1000,1900)-(1050,2000).
                    mEnvOut.PutCoords(mXC, mYC - mNewHeight, mXC + mNewWidth, mYC)
                Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriTopMidPoint
                    ' Centred horizontally and hanging below the point. Example: point (0,0) with
                    ' 50 by 100 gives (-25,-100)-(25,0).
                    mEnvOut.PutCoords(mXC - mNewWidth / 2, mYC - mNewHeight, mXC + mNewWidth / 2, mYC)
                Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriTopRightCorner
                    mEnvOut.PutCoords(mXC - mNewWidth, mYC - mNewHeight, mXC, mYC)

                Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriLeftMidPoint
                    mEnvOut.PutCoords(mXC, mYC - mNewHeight / 2, mXC + mNewWidth, mYC + mNewHeight / 2)
                Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriCenterPoint
                    ' Point (0,0) with 50 by 100 gives (-25,-50)-(25,50).
                    mEnvOut.PutCoords(mXC - mNewWidth / 2, mYC - mNewHeight / 2, mXC + mNewWidth / 2, mYC + mNewHeight / 2)
                Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriRightMidPoint
                    mEnvOut.PutCoords(mXC - mNewWidth, mYC - mNewHeight / 2, mXC, mYC + mNewHeight / 2)

                Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriBottomLeftCorner
                    ' Bottom anchors put the picture above the point. Example: (0,0) with 50 by
                    ' 100 gives (0,0)-(50,100).
                    mEnvOut.PutCoords(mXC, mYC, mXC + mNewWidth, mYC + mNewHeight)
                Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriBottomMidPoint
                    mEnvOut.PutCoords(mXC - mNewWidth / 2, mYC, mXC + mNewWidth / 2, mYC + mNewHeight)
                Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriBottomRightCorner
                    mEnvOut.PutCoords(mXC - mNewWidth, mYC, mXC, mYC + mNewHeight)

                Case Else
                    ' Values outside the nine anchors fall back to the top-left layout.
                    mEnvOut.PutCoords(mXC, mYC - mNewHeight, mXC + mNewWidth, mYC)
            End Select

            mShpOut = mEnvOut
            mGraElement = mPicElement
            ' The envelope becomes the element's geometry, which fixes where the picture is drawn.
            mGraElement.Geometry = mShpOut
            mGraContainer.AddElement(mGraElement, 0)

            ' Released after AddElement, once the container has taken the element.
            AGS.agsCommon.Release(mPicElement)

        End Sub

        ''' <summary>
        ''' Places the picture like GraphicAddToLayer, but keeps the aspect ratio, names the element
        ''' after DName and ties it to aSR with AutoTransform, so it follows the map's reference.
        ''' </summary>
        Public Sub InsertImage(ByRef aSR As ESRI.ArcGIS.Geometry.ISpatialReference, _
                                ByRef aGLayer As ESRI.ArcGIS.Carto.IGraphicsLayer, _
                                ByVal aSize As Double, _
                                Optional ByVal aAnchorPnt As ESRI.ArcGIS.Carto.esriAnchorPointEnum = ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriTopLeftCorner, _
                                Optional ByVal aXOffset As Double = 0, _
                                Optional ByVal aYOffset As Double = 0)

            If _Shape.IsEmpty Then
                Exit Sub
            End If

            Dim mShpOut As ESRI.ArcGIS.Geometry.IGeometry
            Dim mGraElement As ESRI.ArcGIS.Carto.IElement
            Dim mGraContainer As ESRI.ArcGIS.Carto.IGraphicsContainer
            Dim mElmtProps As ESRI.ArcGIS.Carto.IElementProperties3
            Dim mPicElement As ESRI.ArcGIS.Carto.IPictureElement4
            Dim mEnvOut As ESRI.ArcGIS.Geometry.IEnvelope

            Dim mWidth, mHeight As Double
            Dim mNewWidth, mNewHeight As Double

            ' Only the container interface is taken from the layer here.
            mGraContainer = aGLayer
            mPicElement = New ESRI.ArcGIS.Carto.EmfPictureElement
            mEnvOut = New ESRI.ArcGIS.Geometry.Envelope

            mPicElement.SavePictureInDocument = True
            ' Kept on here, unlike in GraphicAddToLayer. The sizes computed below already follow
            ' the intrinsic ratio.
            mPicElement.MaintainAspectRatio = True

            If TypeOf Me.Tag Is String Then
                mPicElement.ImportPictureFromFile(CType(Me.Tag, String))
            End If

            mPicElement.QueryIntrinsicSize(mWidth, mHeight)

            'Die Picturebox hat eine andere Proportion, muss angepasst werden
            If mWidth < mHeight Then
                ' Same sizing as GraphicAddToLayer. Example: 400 by 200 with aSize 50 gives 50 by
                ' 25.
                mNewWidth = (aSize * mWidth) / mHeight
                mNewHeight = aSize
            Else
                mNewWidth = aSize
                mNewHeight = (aSize * mHeight) / mWidth
            End If

            Dim mXC As Double
            Dim mYC As Double
            ' Same centre-plus-offset anchor as GraphicAddToLayer. Example: envelope X from 0 to
            ' 10 with aXOffset 5 gives mXC 10.
            mXC = (_Shape.Envelope.XMin + _Shape.Envelope.XMax) / 2 + aXOffset
            mYC = (_Shape.Envelope.YMin + _Shape.Envelope.YMax) / 2 + aYOffset
            Select Case aAnchorPnt
                Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriTopLeftCorner
                    ' The picture lies below and to the right of the point. Example: (10,20) with
                    ' 50 by 25 gives (10,-5)-(60,20).
                    mEnvOut.PutCoords(mXC, mYC - mNewHeight, mXC + mNewWidth, mYC)
                Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriTopMidPoint
                    mEnvOut.PutCoords(mXC - mNewWidth / 2, mYC - mNewHeight, mXC + mNewWidth / 2, mYC)
                Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriTopRightCorner
                    mEnvOut.PutCoords(mXC - mNewWidth, mYC - mNewHeight, mXC, mYC)

                Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriLeftMidPoint
                    mEnvOut.PutCoords(mXC, mYC - mNewHeight / 2, mXC + mNewWidth, mYC + mNewHeight / 2)
                Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriCenterPoint
                    mEnvOut.PutCoords(mXC - mNewWidth / 2, mYC - mNewHeight / 2, mXC + mNewWidth / 2, mYC + mNewHeight / 2)
                Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriRightMidPoint
                    ' Example: point (10,20) with 50 by 25 gives (-40,7.5)-(10,32.5).
                    mEnvOut.PutCoords(mXC - mNewWidth, mYC - mNewHeight / 2, mXC, mYC + mNewHeight / 2)

                Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriBottomLeftCorner
                    mEnvOut.PutCoords(mXC, mYC, mXC + mNewWidth, mYC + mNewHeight)
                Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriBottomMidPoint
                    mEnvOut.PutCoords(mXC - mNewWidth / 2, mYC, mXC + mNewWidth / 2, mYC + mNewHeight)
                Case ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriBottomRightCorner
                    ' The picture lies above and to the left of the point.
                    mEnvOut.PutCoords(mXC - mNewWidth, mYC, mXC, mYC + mNewHeight)

                Case Else
                    mEnvOut.PutCoords(mXC, mYC - mNewHeight, mXC + mNewWidth, mYC)
            End Select

            mShpOut = mEnvOut
            mGraElement = mPicElement
            mGraElement.Geometry = mShpOut
            mElmtProps = mGraElement
            mElmtProps.SpatialReference = aSR
            mElmtProps.AutoTransform = True
            mElmtProps.Name = Me.DName
            mGraContainer.AddElement(mGraElement, 0)

            ' Released only after the container has taken the element, as in GraphicAddToLayer.
            AGS.agsCommon.Release(mPicElement)

        End Sub

#Region "PrjID/LocID/InvID/DisplayName ..."

        ''' <summary>
        ''' PrjID, LocID and InvID store values without any check. They stay Nothing until a caller
        ''' sets them.
        ''' </summary>
        Public Property PrjID() As String
            Get
                Return _PrjID
            End Get
            Set(ByVal Value As String)
                _PrjID = Value
            End Set
        End Property


        Public Property LocID() As String
            Get
                Return _LocID
            End Get
            Set(ByVal Value As String)
                _LocID = Value
            End Set
        End Property


        Public Property InvID() As String
            Get
                Return _InvID
            End Get
            Set(ByVal Value As String)
                _InvID = Value
            End Set
        End Property


        ''' <summary>
        ''' The constructor sets this to the object ID. InsertImage uses it as the element name.
        ''' </summary>
        Public Property DName() As String
            Get
                Return _DName
            End Get
            Set(ByVal Value As String)
                _DName = Value
            End Set
        End Property
#End Region

#Region "Tag (object for user data) ..."

        ''' <summary>
        ''' A String Tag is the picture file path read by GraphicAddToLayer and InsertImage. Other
        ''' values are left to callers.
        ''' </summary>
        Public Property Tag() As Object
            Get
                Return _Tag
            End Get
            Set(ByVal Value As Object)
                _Tag = Value
            End Set
        End Property
#End Region

    End Class

End Class
