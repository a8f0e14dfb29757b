' Stand-in for the host's ArcObjects library (ESRI.ArcGIS.Display): the screen display of a map view and its
' transformation between device pixels and map coordinates (visible bounds, scale).
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Display
    Public Structure tagRECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

    Public Interface IDisplayTransformation
        ''' <summary>Visible map area; a new value is widened to the device frame's aspect around its centre.</summary>
        Property VisibleBounds As IEnvelope
        ''' <summary>The view's pixel rectangle; changing it keeps centre and pixel size.</summary>
        Property DeviceFrame As tagRECT
        ''' <summary>Dots per inch of the device.</summary>
        Property Resolution As Double
        ''' <summary>Map scale 1:n, from pixel size, Resolution and the map units in metres.</summary>
        Property ScaleRatio As Double
        Property SpatialReference As ISpatialReference
        Function ToMapPoint(ByVal X As Integer, ByVal Y As Integer) As IPoint
        Sub FromMapPoint(ByVal mapPoint As IPoint, ByRef X As Integer, ByRef Y As Integer)
    End Interface

    Public Interface IScreenDisplay
        Property hWnd As Integer
        ReadOnly Property DisplayTransformation As IDisplayTransformation
    End Interface

    Public Class ScreenDisplayClass
        Implements IScreenDisplay
        Private ReadOnly mTrans As New DisplayTransformationClass
        Public Property hWnd As Integer Implements IScreenDisplay.hWnd
        Public ReadOnly Property DisplayTransformation As IDisplayTransformation Implements IScreenDisplay.DisplayTransformation
            Get
                Return mTrans
            End Get
        End Property
    End Class

    Public Class DisplayTransformationClass
        Implements IDisplayTransformation
        Private mFrame As tagRECT = New tagRECT With {.right = 800, .bottom = 600}
        Private mCX, mCY, mPixel As Double ' centre and map units per pixel; mPixel = 0: no bounds yet
        Private mSR As ISpatialReference
        ''' <summary>Metres per map unit: a degree at the equator for geographic systems, else 1.</summary>
        Friend MetersPerUnit As Double = 1

        Private ReadOnly Property W As Integer
            Get
                Return Math.Max(1, mFrame.right - mFrame.left)
            End Get
        End Property
        Private ReadOnly Property H As Integer
            Get
                Return Math.Max(1, mFrame.bottom - mFrame.top)
            End Get
        End Property

        Public Property VisibleBounds As IEnvelope Implements IDisplayTransformation.VisibleBounds
            Get
                Dim env As IEnvelope = New Envelope()
                If mPixel > 0 Then env.PutCoords(mCX - W * mPixel / 2, mCY - H * mPixel / 2, mCX + W * mPixel / 2, mCY + H * mPixel / 2) Else env.SetEmpty()
                env.SpatialReference = mSR
                Return env
            End Get
            Set(value As IEnvelope)
                If value Is Nothing OrElse value.IsEmpty Then Exit Property
                mCX = (value.XMin + value.XMax) / 2 : mCY = (value.YMin + value.YMax) / 2
                mPixel = Math.Max((value.XMax - value.XMin) / W, (value.YMax - value.YMin) / H)
                If mPixel <= 0 Then mPixel = 1 / W
            End Set
        End Property
        Public Property DeviceFrame As tagRECT Implements IDisplayTransformation.DeviceFrame
            Get
                Return mFrame
            End Get
            Set(value As tagRECT)
                mFrame = value
            End Set
        End Property
        Public Property Resolution As Double = 96 Implements IDisplayTransformation.Resolution
        Public Property ScaleRatio As Double Implements IDisplayTransformation.ScaleRatio
            Get
                Return mPixel * MetersPerUnit * Resolution / 0.0254
            End Get
            Set(value As Double)
                If value <= 0 Then Throw New ArgumentOutOfRangeException("ScaleRatio")
                mPixel = value * 0.0254 / (Resolution * MetersPerUnit)
            End Set
        End Property
        Public Property SpatialReference As ISpatialReference Implements IDisplayTransformation.SpatialReference
            Get
                Return mSR
            End Get
            Set(value As ISpatialReference)
                mSR = value
                MetersPerUnit = If(TypeOf value Is IGeographicCoordinateSystem2, 6378137 * Math.PI / 180, 1)
            End Set
        End Property
        Public Function ToMapPoint(ByVal X As Integer, ByVal Y As Integer) As IPoint Implements IDisplayTransformation.ToMapPoint
            Dim p As IPoint = New Point()
            p.X = mCX + (X - (mFrame.left + mFrame.right) / 2) * mPixel
            p.Y = mCY - (Y - (mFrame.top + mFrame.bottom) / 2) * mPixel
            p.SpatialReference = mSR
            Return p
        End Function
        Public Sub FromMapPoint(ByVal mapPoint As IPoint, ByRef X As Integer, ByRef Y As Integer) Implements IDisplayTransformation.FromMapPoint
            If mPixel <= 0 Then X = 0 : Y = 0 : Exit Sub
            ' A far point is clamped to a million pixels off the frame, which Integer and the drawing still take.
            X = CInt(Math.Max(-1000000.0, Math.Min(1000000.0, Math.Round((mapPoint.X - mCX) / mPixel + (mFrame.left + mFrame.right) / 2))))
            Y = CInt(Math.Max(-1000000.0, Math.Min(1000000.0, Math.Round((mCY - mapPoint.Y) / mPixel + (mFrame.top + mFrame.bottom) / 2))))
        End Sub
    End Class
End Namespace
