' Stand-in for the host's ArcObjects library (ESRI.ArcGIS.Geometry): points, envelopes, spatial references
' (projected/geographic from WKT or EPSG code, unknown) and projection between them, handed on to ProjNET.
Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports PN = ProjNet.CoordinateSystems
Imports PNT = ProjNet.CoordinateSystems.Transformations

Namespace ESRI.ArcGIS.Geometry

    ''' <summary>
    ''' Spatial references keep their ProjNET coordinate system and precision settings in
    ''' SpatialReferenceBase. The factory builds that system from WKT or from the fixed list of
    ''' codes in CoordinateSystemOf. Point and Envelope hold plain coordinates; NaN marks them as
    ''' empty. Their ProjectEx calls GeometryProjection.Transformation with the current and the
    ''' target reference and an optional geocentric translation. They apply the returned ProjNET
    ''' transform, or skip it when it is Nothing, and then always take the target reference.
    ''' </summary>
    Public Enum esriGeometryType
        esriGeometryNull = 0
        esriGeometryPoint = 1
        esriGeometryMultipoint = 2
        esriGeometryPolyline = 3
        esriGeometryPolygon = 4
        esriGeometryEnvelope = 5
        esriGeometryAny = 7
    End Enum

    Public Enum esriTransformDirection
        esriTransformForward = 0
        esriTransformReverse = 1
    End Enum

#Region "Spatial reference interfaces"
    Public Interface ISpatialReferenceInfo
        ReadOnly Property Name As String
        ''' <summary>EPSG code, 0 when the definition names none.</summary>
        ReadOnly Property FactoryCode As Integer
    End Interface

    Public Interface ISpatialReference
        Inherits ISpatialReferenceInfo
        Sub GetDomain(ByRef XMin As Double, ByRef XMax As Double, ByRef YMin As Double, ByRef YMax As Double)
        Sub SetDomain(XMin As Double, XMax As Double, YMin As Double, YMax As Double)
        Sub GetZDomain(ByRef outZMin As Double, ByRef outZMax As Double)
        Sub SetZDomain(inZMin As Double, inZMax As Double)
    End Interface

    Public Interface ISpatialReference2
        Inherits ISpatialReference
        Function IsXYPrecisionEqual(otherSR As ISpatialReference) As Boolean
        Function IsZPrecisionEqual(otherSR As ISpatialReference) As Boolean
    End Interface

    Public Interface ISpatialReference3
        Inherits ISpatialReference2
    End Interface

    Public Interface ISpatialReferenceResolution
        Property XYResolution(bStandardUnits As Boolean) As Double
        Property ZResolution(bStandardUnits As Boolean) As Double
    End Interface

    Public Interface ISpatialReferenceTolerance
        Property XYTolerance As Double
        Property ZTolerance As Double
    End Interface

    Public Interface IESRISpatialReferenceGEN
        ''' <summary>The definition as WKT; empty for an unknown coordinate system.</summary>
        Sub ExportToESRISpatialReference(ByRef str As String, ByRef cBytes As Integer)
    End Interface

    Public Interface IGeographicCoordinateSystem
        Inherits ISpatialReference
    End Interface

    Public Interface IGeographicCoordinateSystem2
        Inherits IGeographicCoordinateSystem
    End Interface

    Public Interface IProjectedCoordinateSystem
        Inherits ISpatialReference
        ReadOnly Property GeographicCoordinateSystem As IGeographicCoordinateSystem
    End Interface

    Public Interface IProjectedCoordinateSystem5
        Inherits IProjectedCoordinateSystem
    End Interface

    Public Interface IUnknownCoordinateSystem
        Inherits ISpatialReference
    End Interface

    Public Interface ISpatialReferenceFactory
        Function CreateProjectedCoordinateSystem(pcsType As Integer) As IProjectedCoordinateSystem
        Function CreateGeographicCoordinateSystem(gcsType As Integer) As IGeographicCoordinateSystem
        Function CreateSpatialReference(srID As Integer) As ISpatialReference
        ''' <summary>From a WKT (.prj) text; an empty text gives an unknown coordinate system.</summary>
        Sub CreateESRISpatialReference(spatialReferenceInfo As String, ByRef SpatialReference As ISpatialReference, ByRef cBytesRead As Integer)
        Function CreateESRISpatialReferenceFromPRJFile(prjFile As String) As ISpatialReference
    End Interface

    Public Interface ISpatialReferenceFactory2
        Inherits ISpatialReferenceFactory
    End Interface
#End Region

#Region "Spatial references"
    ''' <summary>
    ''' Common part of the coordinate system classes: a ProjNET coordinate system (Nothing when
    ''' unknown), its EPSG code and the XY/Z domains, resolutions and tolerances.
    ''' </summary>
    Public MustInherit Class SpatialReferenceBase
        Implements ISpatialReference3, ISpatialReferenceResolution, ISpatialReferenceTolerance, IESRISpatialReferenceGEN, IClone, IPersistStream

        Friend mCS As PN.CoordinateSystem
        Private mCode As Integer
        Private mXMin, mXMax, mYMin, mYMax, mZMin, mZMax, mXYRes, mZRes, mXYTol, mZTol As Double

        Protected Sub New()
            SetDefaultPrecision()
        End Sub

        Friend Sub Define(aCS As PN.CoordinateSystem, aCode As Integer)
            mCS = aCS
            mCode = If(aCode <> 0 OrElse aCS Is Nothing OrElse Not String.Equals(aCS.Authority, "EPSG", StringComparison.OrdinalIgnoreCase), aCode, CInt(aCS.AuthorityCode))
            SetDefaultPrecision()
        End Sub

        ''' <summary>Resolution 1e-9 (geographic) or 0.0001, tolerance 10 times that, domains of 2^53 steps around 0.</summary>
        Private Sub SetDefaultPrecision()
            mXYRes = If(TypeOf Me Is IGeographicCoordinateSystem, 0.000000001, 0.0001) : mZRes = 0.0001
            mXYTol = mXYRes * 10 : mZTol = mZRes * 10
            mXMax = mXYRes * 2 ^ 52 : mXMin = -mXMax : mYMin = mXMin : mYMax = mXMax
            mZMax = mZRes * 2 ^ 52 : mZMin = -mZMax
        End Sub

        Friend Shared Function FromCS(aCS As PN.CoordinateSystem, Optional aCode As Integer = 0) As SpatialReferenceBase
            Dim aSR As SpatialReferenceBase
            If TypeOf aCS Is PN.ProjectedCoordinateSystem Then
                aSR = New ProjectedCoordinateSystemClass
            ElseIf TypeOf aCS Is PN.GeographicCoordinateSystem Then
                aSR = New GeographicCoordinateSystemClass
            Else
                Throw New NotSupportedException("Unsupported coordinate system " & aCS.Name)
            End If
            aSR.Define(aCS, aCode)
            Return aSR
        End Function

        Public ReadOnly Property Name As String Implements ISpatialReferenceInfo.Name
            Get
                Return If(mCS Is Nothing, "Unknown", mCS.Name)
            End Get
        End Property

        Public ReadOnly Property FactoryCode As Integer Implements ISpatialReferenceInfo.FactoryCode
            Get
                Return mCode
            End Get
        End Property

        Public Sub GetDomain(ByRef XMin As Double, ByRef XMax As Double, ByRef YMin As Double, ByRef YMax As Double) Implements ISpatialReference.GetDomain
            XMin = mXMin : XMax = mXMax : YMin = mYMin : YMax = mYMax
        End Sub

        Public Sub SetDomain(XMin As Double, XMax As Double, YMin As Double, YMax As Double) Implements ISpatialReference.SetDomain
            mXMin = XMin : mXMax = XMax : mYMin = YMin : mYMax = YMax
        End Sub

        Public Sub GetZDomain(ByRef outZMin As Double, ByRef outZMax As Double) Implements ISpatialReference.GetZDomain
            outZMin = mZMin : outZMax = mZMax
        End Sub

        Public Sub SetZDomain(inZMin As Double, inZMax As Double) Implements ISpatialReference.SetZDomain
            mZMin = inZMin : mZMax = inZMax
        End Sub

        Public Function IsXYPrecisionEqual(otherSR As ISpatialReference) As Boolean Implements ISpatialReference2.IsXYPrecisionEqual
            Dim o As SpatialReferenceBase = TryCast(otherSR, SpatialReferenceBase)
            Return o IsNot Nothing AndAlso o.mXMin = mXMin AndAlso o.mXMax = mXMax AndAlso o.mYMin = mYMin AndAlso o.mYMax = mYMax AndAlso o.mXYRes = mXYRes AndAlso o.mXYTol = mXYTol
        End Function

        Public Function IsZPrecisionEqual(otherSR As ISpatialReference) As Boolean Implements ISpatialReference2.IsZPrecisionEqual
            Dim o As SpatialReferenceBase = TryCast(otherSR, SpatialReferenceBase)
            Return o IsNot Nothing AndAlso o.mZMin = mZMin AndAlso o.mZMax = mZMax AndAlso o.mZRes = mZRes AndAlso o.mZTol = mZTol
        End Function

        Public Property XYResolution(bStandardUnits As Boolean) As Double Implements ISpatialReferenceResolution.XYResolution
            Get
                Return mXYRes
            End Get
            Set(value As Double)
                mXYRes = value
            End Set
        End Property

        Public Property ZResolution(bStandardUnits As Boolean) As Double Implements ISpatialReferenceResolution.ZResolution
            Get
                Return mZRes
            End Get
            Set(value As Double)
                mZRes = value
            End Set
        End Property

        Public Property XYTolerance As Double Implements ISpatialReferenceTolerance.XYTolerance
            Get
                Return mXYTol
            End Get
            Set(value As Double)
                mXYTol = value
            End Set
        End Property

        Public Property ZTolerance As Double Implements ISpatialReferenceTolerance.ZTolerance
            Get
                Return mZTol
            End Get
            Set(value As Double)
                mZTol = value
            End Set
        End Property

        ''' <summary>
        ''' The text is the WKT that ProjNET writes for its own object, so names and layout can
        ''' differ from the ESRI-style WKT that ArcObjects exports for the same system.
        ''' </summary>
        Public Sub ExportToESRISpatialReference(ByRef str As String, ByRef cBytes As Integer) Implements IESRISpatialReferenceGEN.ExportToESRISpatialReference
            str = If(mCS Is Nothing, "", mCS.WKT)
            cBytes = str.Length
        End Sub

#Region "IClone"
        Public Function Clone() As IClone Implements IClone.Clone
            Dim aNew As SpatialReferenceBase = CType(Activator.CreateInstance(Me.GetType()), SpatialReferenceBase)
            aNew.Assign(Me)
            Return aNew
        End Function

        Public Sub Assign(src As IClone) Implements IClone.Assign
            Dim s As SpatialReferenceBase = CType(src, SpatialReferenceBase)
            mCS = s.mCS : mCode = s.mCode
            mXMin = s.mXMin : mXMax = s.mXMax : mYMin = s.mYMin : mYMax = s.mYMax : mZMin = s.mZMin : mZMax = s.mZMax
            mXYRes = s.mXYRes : mZRes = s.mZRes : mXYTol = s.mXYTol : mZTol = s.mZTol
        End Sub

        ''' <summary>Same kind and same coordinate system parameters (names, domains and resolution aside).</summary>
        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Dim o As SpatialReferenceBase = TryCast(other, SpatialReferenceBase)
            If o Is Nothing OrElse o.GetType() IsNot Me.GetType() Then Return False
            If mCS Is Nothing OrElse o.mCS Is Nothing Then Return mCS Is o.mCS
            Return mCS.EqualParams(o.mCS)
        End Function

        Public Function IsIdentical(other As IClone) As Boolean Implements IClone.IsIdentical
            Return other Is Me
        End Function
#End Region

#Region "IPersistStream"
        ''' <summary>One block: WKT (empty when unknown), EPSG code, domains, resolutions, tolerances.</summary>
        Public Sub Save(pstm As IStream, fClearDirty As Integer) Implements IPersistStream.Save
            ' The block layout (string, code, ten doubles) is this stub's own, so it matches
            ' ArcObjects' persisted form only by chance; streams saved there are not expected to
            ' load here.
            Using aMem As New MemoryStream, w As New BinaryWriter(aMem)
                w.Write(If(mCS Is Nothing, "", mCS.WKT)) : w.Write(mCode)
                For Each d As Double In {mXMin, mXMax, mYMin, mYMax, mZMin, mZMax, mXYRes, mZRes, mXYTol, mZTol}
                    w.Write(d)
                Next
                w.Flush()
                WriteBlock(pstm, aMem.ToArray())
            End Using
        End Sub

        Public Sub Load(pstm As IStream) Implements IPersistStream.Load
            Using r As New BinaryReader(New MemoryStream(ReadBlock(pstm)))
                Dim aWkt As String = r.ReadString()
                mCS = If(aWkt = "", Nothing, CType(New PN.CoordinateSystemFactory().CreateFromWkt(aWkt), PN.CoordinateSystem))
                mCode = r.ReadInt32()
                mXMin = r.ReadDouble() : mXMax = r.ReadDouble() : mYMin = r.ReadDouble() : mYMax = r.ReadDouble()
                mZMin = r.ReadDouble() : mZMax = r.ReadDouble()
                mXYRes = r.ReadDouble() : mZRes = r.ReadDouble() : mXYTol = r.ReadDouble() : mZTol = r.ReadDouble()
            End Using
        End Sub
#End Region

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class ProjectedCoordinateSystemClass
        Inherits SpatialReferenceBase
        Implements IProjectedCoordinateSystem5

        Public ReadOnly Property GeographicCoordinateSystem As IGeographicCoordinateSystem Implements IProjectedCoordinateSystem.GeographicCoordinateSystem
            Get
                Return CType(FromCS(CType(mCS, PN.ProjectedCoordinateSystem).GeographicCoordinateSystem), IGeographicCoordinateSystem)
            End Get
        End Property
    End Class

    Public Class GeographicCoordinateSystemClass
        Inherits SpatialReferenceBase
        Implements IGeographicCoordinateSystem2
    End Class

    Public Class UnknownCoordinateSystemClass
        Inherits SpatialReferenceBase
        Implements IUnknownCoordinateSystem
    End Class

    ''' <summary>
    ''' Creates spatial references from WKT or EPSG codes. Codes known here: 4326 WGS 84, 3857,
    ''' 326zz/327zz WGS 84 UTM, 4258 ETRS89, 258zz ETRS89 UTM (28-38), 4314 DHDN, 31466-31469 DHDN
    ''' Gauss-Krüger zones 2-5.
    ''' </summary>
    Public Class SpatialReferenceEnvironmentClass
        Implements ISpatialReferenceFactory2

        Private Const cEtrs89 As String = "GEOGCS[""ETRS89"",DATUM[""European_Terrestrial_Reference_System_1989"",SPHEROID[""GRS 1980"",6378137,298.257222101],TOWGS84[0,0,0,0,0,0,0]],PRIMEM[""Greenwich"",0],UNIT[""degree"",0.0174532925199433],AUTHORITY[""EPSG"",""4258""]]"
        Private Const cDhdn As String = "GEOGCS[""DHDN"",DATUM[""Deutsches_Hauptdreiecksnetz"",SPHEROID[""Bessel 1841"",6377397.155,299.1528128],TOWGS84[598.1,73.7,418.2,0.202,0.045,-2.455,6.7]],PRIMEM[""Greenwich"",0],UNIT[""degree"",0.0174532925199433],AUTHORITY[""EPSG"",""4314""]]"

        Private Shared Function TransverseMercator(aName As String, aGcs As String, aLon0 As Double, aScale As Double, aFalseEasting As Double, aCode As Integer) As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture,
                "PROJCS[""{0}"",{1},PROJECTION[""Transverse_Mercator""],PARAMETER[""latitude_of_origin"",0],PARAMETER[""central_meridian"",{2}],PARAMETER[""scale_factor"",{3}],PARAMETER[""false_easting"",{4}],PARAMETER[""false_northing"",0],UNIT[""metre"",1],AUTHORITY[""EPSG"",""{5}""]]",
                aName, aGcs, aLon0, aScale, aFalseEasting, aCode)
        End Function

        Friend Shared Function CoordinateSystemOf(aCode As Integer) As PN.CoordinateSystem
            Select Case aCode
                Case 4326 : Return PN.GeographicCoordinateSystem.WGS84
                Case 3857 : Return PN.ProjectedCoordinateSystem.WebMercator
                Case 32601 To 32660 : Return PN.ProjectedCoordinateSystem.WGS84_UTM(aCode - 32600, True)
                Case 32701 To 32760 : Return PN.ProjectedCoordinateSystem.WGS84_UTM(aCode - 32700, False)
                Case 4258 : Return FromWkt(cEtrs89)
                Case 4314 : Return FromWkt(cDhdn)
                Case 25828 To 25838
                    Return FromWkt(TransverseMercator("ETRS89 / UTM zone " & (aCode - 25800) & "N", cEtrs89, 6 * (aCode - 25800) - 183, 0.9996, 500000, aCode))
                Case 31466 To 31469
                    Dim aZone As Integer = aCode - 31464
                    Return FromWkt(TransverseMercator("DHDN / 3-degree Gauss-Kruger zone " & aZone, cDhdn, 3 * aZone, 1, aZone * 1000000 + 500000, aCode))
            End Select
            ' Any code outside the cases above ends here with an ArgumentException, whereas
            ' ArcObjects knows a far larger catalogue of codes and reports an unknown one as a COM
            ' error.
            Throw New ArgumentException("Unknown or unsupported spatial reference code " & aCode)
        End Function

        Friend Shared Function FromWkt(aWkt As String) As PN.CoordinateSystem
            Return CType(New PN.CoordinateSystemFactory().CreateFromWkt(aWkt), PN.CoordinateSystem)
        End Function

        Public Function CreateProjectedCoordinateSystem(pcsType As Integer) As IProjectedCoordinateSystem Implements ISpatialReferenceFactory.CreateProjectedCoordinateSystem
            Return CType(SpatialReferenceBase.FromCS(CType(CoordinateSystemOf(pcsType), PN.ProjectedCoordinateSystem), pcsType), IProjectedCoordinateSystem)
        End Function

        Public Function CreateGeographicCoordinateSystem(gcsType As Integer) As IGeographicCoordinateSystem Implements ISpatialReferenceFactory.CreateGeographicCoordinateSystem
            Return CType(SpatialReferenceBase.FromCS(CType(CoordinateSystemOf(gcsType), PN.GeographicCoordinateSystem), gcsType), IGeographicCoordinateSystem)
        End Function

        Public Function CreateSpatialReference(srID As Integer) As ISpatialReference Implements ISpatialReferenceFactory.CreateSpatialReference
            Return SpatialReferenceBase.FromCS(CoordinateSystemOf(srID), srID)
        End Function

        Public Sub CreateESRISpatialReference(spatialReferenceInfo As String, ByRef SpatialReference As ISpatialReference, ByRef cBytesRead As Integer) Implements ISpatialReferenceFactory.CreateESRISpatialReference
            If String.IsNullOrWhiteSpace(spatialReferenceInfo) Then
                SpatialReference = New UnknownCoordinateSystemClass
            Else
                SpatialReference = SpatialReferenceBase.FromCS(FromWkt(spatialReferenceInfo.Trim()))
            End If
            cBytesRead = If(spatialReferenceInfo, "").Length
        End Sub

        Public Function CreateESRISpatialReferenceFromPRJFile(prjFile As String) As ISpatialReference Implements ISpatialReferenceFactory.CreateESRISpatialReferenceFromPRJFile
            Dim aSR As ISpatialReference = Nothing
            CreateESRISpatialReference(File.ReadAllText(prjFile), aSR, 0)
            Return aSR
        End Function
    End Class
#End Region

#Region "Geographic transformations"
    Public Interface IGeoTransformation
        Inherits ISpatialReferenceInfo
        Sub GetSpatialReferences(ByRef fromSpatialReference As ISpatialReference, ByRef toSpatialReference As ISpatialReference)
        Sub PutSpatialReferences(fromSpatialReference As ISpatialReference, toSpatialReference As ISpatialReference)
    End Interface

    Public Interface IGeocentricTranslation
        Sub PutParameters(dx As Double, dy As Double, dz As Double)
        Sub GetParameters(ByRef dx As Double, ByRef dy As Double, ByRef dz As Double)
    End Interface

    ''' <summary>Shift by (dx, dy, dz) metres between the geocentric systems of two geographic systems.</summary>
    Public Class GeocentricTranslationClass
        Implements IGeoTransformation, IGeocentricTranslation
        Private mFrom, mTo As ISpatialReference
        Private mDx, mDy, mDz As Double

        Public Property Name As String = "" Implements ISpatialReferenceInfo.Name
        Public Property FactoryCode As Integer Implements ISpatialReferenceInfo.FactoryCode

        Public Sub GetSpatialReferences(ByRef fromSpatialReference As ISpatialReference, ByRef toSpatialReference As ISpatialReference) Implements IGeoTransformation.GetSpatialReferences
            fromSpatialReference = mFrom : toSpatialReference = mTo
        End Sub

        Public Sub PutSpatialReferences(fromSpatialReference As ISpatialReference, toSpatialReference As ISpatialReference) Implements IGeoTransformation.PutSpatialReferences
            mFrom = fromSpatialReference : mTo = toSpatialReference
        End Sub

        Public Sub PutParameters(dx As Double, dy As Double, dz As Double) Implements IGeocentricTranslation.PutParameters
            mDx = dx : mDy = dy : mDz = dz
        End Sub

        Public Sub GetParameters(ByRef dx As Double, ByRef dy As Double, ByRef dz As Double) Implements IGeocentricTranslation.GetParameters
            dx = mDx : dy = mDy : dz = mDz
        End Sub
    End Class

    Public Interface IGeoTransformationOperationSet
        ReadOnly Property Count As Integer
        ''' <summary>Adds the transformation for the direction (once per transformation object).</summary>
        Sub [Set](direction As esriTransformDirection, transformation As IGeoTransformation)
        Sub Reset()
        ''' <summary>transformation is Nothing after the last entry.</summary>
        Sub [Next](ByRef direction As esriTransformDirection, ByRef transformation As IGeoTransformation)
    End Interface

    Public Class GeoTransformationOperationSetClass
        Implements IGeoTransformationOperationSet
        Private ReadOnly mItems As New List(Of KeyValuePair(Of esriTransformDirection, IGeoTransformation))
        Private mPos As Integer

        Public ReadOnly Property Count As Integer Implements IGeoTransformationOperationSet.Count
            Get
                Return mItems.Count
            End Get
        End Property

        Public Sub [Set](direction As esriTransformDirection, transformation As IGeoTransformation) Implements IGeoTransformationOperationSet.Set
            mItems.RemoveAll(Function(i) i.Value Is transformation)
            mItems.Add(New KeyValuePair(Of esriTransformDirection, IGeoTransformation)(direction, transformation))
        End Sub

        Public Sub Reset() Implements IGeoTransformationOperationSet.Reset
            mPos = 0
        End Sub

        Public Sub [Next](ByRef direction As esriTransformDirection, ByRef transformation As IGeoTransformation) Implements IGeoTransformationOperationSet.Next
            If mPos < mItems.Count Then
                direction = mItems(mPos).Key : transformation = mItems(mPos).Value : mPos += 1
            Else
                transformation = Nothing
            End If
        End Sub
    End Class
#End Region

#Region "Geometry interfaces"
    Public Interface IGeometry
        ReadOnly Property GeometryType As esriGeometryType
        Property SpatialReference As ISpatialReference
        ReadOnly Property IsEmpty As Boolean
        Sub SetEmpty()
        ''' <summary>A new envelope around the geometry.</summary>
        ReadOnly Property Envelope As IEnvelope
        ''' <summary>Projects the coordinates from the current into the new spatial reference.</summary>
        Sub Project(newReferenceSystem As ISpatialReference)
    End Interface

    Public Interface IGeometry2
        Inherits IGeometry
        Sub ProjectEx(newReferenceSystem As ISpatialReference, direction As esriTransformDirection, GeoTransformation As IGeoTransformation, bAngularDensify As Boolean, maxSegmentLength As Double, maxDeviation As Double)
    End Interface

    Public Interface IZAware
        Property ZAware As Boolean
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X As Double
        Property Y As Double
        Property Z As Double
        Sub PutCoords(X As Double, Y As Double)
        Sub QueryCoords(ByRef X As Double, ByRef Y As Double)
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
        Property XMin As Double
        Property YMin As Double
        Property XMax As Double
        Property YMax As Double
        ''' <summary>Setting keeps the centre.</summary>
        Property Width As Double
        Property Height As Double
        Sub PutCoords(XMin As Double, YMin As Double, XMax As Double, YMax As Double)
        Sub QueryCoords(ByRef XMin As Double, ByRef YMin As Double, ByRef XMax As Double, ByRef YMax As Double)
        Sub Union(inEnvelope As IEnvelope)
        ''' <summary>asRatio: scale width/height by dx/dy about the centre; else grow each side by dx/dy.</summary>
        Sub Expand(dx As Double, dy As Double, asRatio As Boolean)
        Sub CenterAt(p As IPoint)
    End Interface
#End Region

#Region "Projection"
    ''' <summary>Builds the ProjNET transformation between two spatial references.</summary>
    Friend Module GeometryProjection
        ''' <summary>
        ''' Nothing when nothing is to be done: a side without a coordinate system (unknown or
        ''' Nothing) or equal systems. A geocentric translation puts its shift on the source datum
        ''' (reversed for the reverse direction) and none on the target datum.
        ''' </summary>
        Friend Function Transformation(aFrom As ISpatialReference, aTo As ISpatialReference, aGeoTrans As IGeoTransformation, aDirection As esriTransformDirection) As PNT.MathTransform
            Dim sFrom As SpatialReferenceBase = TryCast(aFrom, SpatialReferenceBase), sTo As SpatialReferenceBase = TryCast(aTo, SpatialReferenceBase)
            If sFrom Is Nothing OrElse sTo Is Nothing OrElse sFrom.mCS Is Nothing OrElse sTo.mCS Is Nothing Then Return Nothing
            Dim csFrom As PN.CoordinateSystem = sFrom.mCS, csTo As PN.CoordinateSystem = sTo.mCS
            Dim aShift As IGeocentricTranslation = TryCast(aGeoTrans, IGeocentricTranslation)
            If aShift IsNot Nothing Then
                Dim dx, dy, dz As Double, f As Double = If(aDirection = esriTransformDirection.esriTransformReverse, -1, 1)
                aShift.GetParameters(dx, dy, dz)
                csFrom = WithShift(csFrom, New PN.Wgs84ConversionInfo(f * dx, f * dy, f * dz, 0, 0, 0, 0))
                csTo = WithShift(csTo, New PN.Wgs84ConversionInfo())
            ElseIf csFrom.EqualParams(csTo) Then
                Return Nothing
            End If
            ' Without a geocentric translation, ProjNET builds a datum shift from each side's
            ' TOWGS84 parameters when the datums differ, as between DHDN and ETRS89. ArcObjects'
            ' Project applies no datum transformation unless ProjectEx is given one.
            Return New PNT.CoordinateTransformationFactory().CreateFromCoordinateSystems(csFrom, csTo).MathTransform
        End Function

        Private Function WithShift(aCS As PN.CoordinateSystem, aShift As PN.Wgs84ConversionInfo) As PN.CoordinateSystem
            Dim aCopy As PN.CoordinateSystem = SpatialReferenceEnvironmentClass.FromWkt(aCS.WKT)
            Dim aGcs As PN.GeographicCoordinateSystem = If(TryCast(aCopy, PN.GeographicCoordinateSystem), CType(aCopy, PN.ProjectedCoordinateSystem).GeographicCoordinateSystem)
            aGcs.HorizontalDatum.Wgs84Parameters = aShift
            If TypeOf aCopy Is PN.ProjectedCoordinateSystem Then CType(aCopy, PN.ProjectedCoordinateSystem).HorizontalDatum.Wgs84Parameters = aShift
            Return aCopy
        End Function
    End Module
#End Region

#Region "Point"
    Public Class Point
        Implements IPoint, IGeometry2, IZAware, IClone

        Private mX As Double = Double.NaN, mY As Double = Double.NaN, mZ As Double = Double.NaN

        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
        Public Property ZAware As Boolean Implements IZAware.ZAware

        Public Property X As Double Implements IPoint.X
            Get
                Return mX
            End Get
            Set(value As Double)
                mX = value
            End Set
        End Property

        Public Property Y As Double Implements IPoint.Y
            Get
                Return mY
            End Get
            Set(value As Double)
                mY = value
            End Set
        End Property

        Public Property Z As Double Implements IPoint.Z
            Get
                Return mZ
            End Get
            Set(value As Double)
                mZ = value
            End Set
        End Property

        Public Sub PutCoords(X As Double, Y As Double) Implements IPoint.PutCoords
            mX = X : mY = Y
        End Sub

        Public Sub QueryCoords(ByRef X As Double, ByRef Y As Double) Implements IPoint.QueryCoords
            X = mX : Y = mY
        End Sub

        Public ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
            Get
                Return esriGeometryType.esriGeometryPoint
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
            Get
                Return Double.IsNaN(mX) OrElse Double.IsNaN(mY)
            End Get
        End Property

        Public Sub SetEmpty() Implements IGeometry.SetEmpty
            mX = Double.NaN : mY = Double.NaN : mZ = Double.NaN
        End Sub

        Public ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
            Get
                Dim aEnv As New EnvelopeClass With {.SpatialReference = SpatialReference}
                If Not IsEmpty Then aEnv.PutCoords(mX, mY, mX, mY)
                Return aEnv
            End Get
        End Property

        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            ProjectEx(newReferenceSystem, esriTransformDirection.esriTransformForward, Nothing, False, 0, 0)
        End Sub

        Public Sub ProjectEx(newReferenceSystem As ISpatialReference, direction As esriTransformDirection, GeoTransformation As IGeoTransformation, bAngularDensify As Boolean, maxSegmentLength As Double, maxDeviation As Double) Implements IGeometry2.ProjectEx
            Dim t As PNT.MathTransform = Transformation(SpatialReference, newReferenceSystem, GeoTransformation, direction)
            If t IsNot Nothing AndAlso Not IsEmpty Then
                Dim xy As Double() = t.Transform(New Double() {mX, mY})
                mX = xy(0) : mY = xy(1)
            End If
            SpatialReference = newReferenceSystem
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Dim aNew As IClone = CType(Activator.CreateInstance(Me.GetType()), IClone)
            aNew.Assign(Me)
            Return aNew
        End Function

        Public Sub Assign(src As IClone) Implements IClone.Assign
            Dim p As Point = CType(src, Point)
            mX = p.mX : mY = p.mY : mZ = p.mZ : ZAware = p.ZAware : SpatialReference = p.SpatialReference
        End Sub

        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Dim p As Point = TryCast(other, Point)
            Return p IsNot Nothing AndAlso p.mX.Equals(mX) AndAlso p.mY.Equals(mY) AndAlso p.mZ.Equals(mZ)
        End Function

        Public Function IsIdentical(other As IClone) As Boolean Implements IClone.IsIdentical
            Return other Is Me
        End Function
    End Class

    Public Class PointClass
        Inherits Point
    End Class
#End Region

#Region "Envelope"
    Public Class Envelope
        Implements IEnvelope, IGeometry2, IClone

        Private mXMin As Double = Double.NaN, mYMin As Double = Double.NaN, mXMax As Double = Double.NaN, mYMax As Double = Double.NaN

        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference

        Public Property XMin As Double Implements IEnvelope.XMin
            Get
                Return mXMin
            End Get
            Set(value As Double)
                mXMin = value
            End Set
        End Property

        Public Property YMin As Double Implements IEnvelope.YMin
            Get
                Return mYMin
            End Get
            Set(value As Double)
                mYMin = value
            End Set
        End Property

        Public Property XMax As Double Implements IEnvelope.XMax
            Get
                Return mXMax
            End Get
            Set(value As Double)
                mXMax = value
            End Set
        End Property

        Public Property YMax As Double Implements IEnvelope.YMax
            Get
                Return mYMax
            End Get
            Set(value As Double)
                mYMax = value
            End Set
        End Property

        Public Property Width As Double Implements IEnvelope.Width
            Get
                Return If(IsEmpty, 0, mXMax - mXMin)
            End Get
            Set(value As Double)
                Dim c As Double = (mXMin + mXMax) / 2
                mXMin = c - value / 2 : mXMax = c + value / 2
            End Set
        End Property

        Public Property Height As Double Implements IEnvelope.Height
            Get
                Return If(IsEmpty, 0, mYMax - mYMin)
            End Get
            Set(value As Double)
                Dim c As Double = (mYMin + mYMax) / 2
                mYMin = c - value / 2 : mYMax = c + value / 2
            End Set
        End Property

        Public Sub PutCoords(XMin As Double, YMin As Double, XMax As Double, YMax As Double) Implements IEnvelope.PutCoords
            mXMin = Math.Min(XMin, XMax) : mXMax = Math.Max(XMin, XMax)
            mYMin = Math.Min(YMin, YMax) : mYMax = Math.Max(YMin, YMax)
        End Sub

        Public Sub QueryCoords(ByRef XMin As Double, ByRef YMin As Double, ByRef XMax As Double, ByRef YMax As Double) Implements IEnvelope.QueryCoords
            XMin = mXMin : YMin = mYMin : XMax = mXMax : YMax = mYMax
        End Sub

        Public Sub Union(inEnvelope As IEnvelope) Implements IEnvelope.Union
            If inEnvelope Is Nothing OrElse inEnvelope.IsEmpty Then Return
            If IsEmpty Then
                PutCoords(inEnvelope.XMin, inEnvelope.YMin, inEnvelope.XMax, inEnvelope.YMax)
            Else
                PutCoords(Math.Min(mXMin, inEnvelope.XMin), Math.Min(mYMin, inEnvelope.YMin), Math.Max(mXMax, inEnvelope.XMax), Math.Max(mYMax, inEnvelope.YMax))
            End If
        End Sub

        Public Sub Expand(dx As Double, dy As Double, asRatio As Boolean) Implements IEnvelope.Expand
            If IsEmpty Then Return
            If asRatio Then
                Width = Width * dx : Height = Height * dy
            Else
                PutCoords(mXMin - dx, mYMin - dy, mXMax + dx, mYMax + dy)
            End If
        End Sub

        Public Sub CenterAt(p As IPoint) Implements IEnvelope.CenterAt
            Dim w As Double = Width, h As Double = Height
            PutCoords(p.X - w / 2, p.Y - h / 2, p.X + w / 2, p.Y + h / 2)
        End Sub

        Public ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
            Get
                Return esriGeometryType.esriGeometryEnvelope
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
            Get
                Return Double.IsNaN(mXMin) OrElse Double.IsNaN(mYMin) OrElse Double.IsNaN(mXMax) OrElse Double.IsNaN(mYMax)
            End Get
        End Property

        Public Sub SetEmpty() Implements IGeometry.SetEmpty
            mXMin = Double.NaN : mYMin = Double.NaN : mXMax = Double.NaN : mYMax = Double.NaN
        End Sub

        Public ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
            Get
                Return CType(Clone(), IEnvelope)
            End Get
        End Property

        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            ProjectEx(newReferenceSystem, esriTransformDirection.esriTransformForward, Nothing, False, 0, 0)
        End Sub

        ''' <summary>The new envelope bounds the projected boundary, taken at 16 points per side.</summary>
        Public Sub ProjectEx(newReferenceSystem As ISpatialReference, direction As esriTransformDirection, GeoTransformation As IGeoTransformation, bAngularDensify As Boolean, maxSegmentLength As Double, maxDeviation As Double) Implements IGeometry2.ProjectEx
            ' bAngularDensify, maxSegmentLength and maxDeviation are ignored here. ArcObjects uses
            ' them to densify the boundary before projecting, while this code always samples it at
            ' fixed steps.
            Dim t As PNT.MathTransform = Transformation(SpatialReference, newReferenceSystem, GeoTransformation, direction)
            If t IsNot Nothing AndAlso Not IsEmpty Then
                Dim aNew As New Envelope
                For i As Integer = 0 To 16
                    Dim fx As Double = mXMin + (mXMax - mXMin) * i / 16, fy As Double = mYMin + (mYMax - mYMin) * i / 16
                    For Each c As Double() In {New Double() {fx, mYMin}, New Double() {fx, mYMax}, New Double() {mXMin, fy}, New Double() {mXMax, fy}}
                        Dim xy As Double() = t.Transform(c)
                        aNew.Union(New Envelope With {.XMin = xy(0), .XMax = xy(0), .YMin = xy(1), .YMax = xy(1)})
                    Next
                Next
                PutCoords(aNew.mXMin, aNew.mYMin, aNew.mXMax, aNew.mYMax)
            End If
            SpatialReference = newReferenceSystem
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Dim aNew As IClone = CType(Activator.CreateInstance(Me.GetType()), IClone)
            aNew.Assign(Me)
            Return aNew
        End Function

        Public Sub Assign(src As IClone) Implements IClone.Assign
            Dim e As Envelope = CType(src, Envelope)
            mXMin = e.mXMin : mYMin = e.mYMin : mXMax = e.mXMax : mYMax = e.mYMax : SpatialReference = e.SpatialReference
        End Sub

        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Dim e As Envelope = TryCast(other, Envelope)
            Return e IsNot Nothing AndAlso e.mXMin.Equals(mXMin) AndAlso e.mYMin.Equals(mYMin) AndAlso e.mXMax.Equals(mXMax) AndAlso e.mYMax.Equals(mYMax)
        End Function

        Public Function IsIdentical(other As IClone) As Boolean Implements IClone.IsIdentical
            Return other Is Me
        End Function
    End Class

    Public Class EnvelopeClass
        Inherits Envelope
    End Class
#End Region

End Namespace
