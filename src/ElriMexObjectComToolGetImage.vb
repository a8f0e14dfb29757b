' Runs a selection tool that fetches one image per selected object from the COM server and places
' the images on the map. After a dialog sets the request and placement parameters, it builds a
' parameter template once and fills it per object. Each object goes to ProduceData, and the
' returned file path or data is stored in the object's FKey.Tag. A new graphics sublayer is then
' created and described by a parameter text. A spatial reference is chosen: the query's own, one
' obtained by projection, or the map's with a geographic transformation. Each image is inserted at
' its feature's position.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Text.RegularExpressions
Imports System.IO
Imports AGSc = ArcMapClassElriMex.AGS.Common.modCommon
Imports AGSa = ArcMapClassElriMex.AGS.ArcGIS.modArcGIS
Imports AGCa = ArcMapClassElriMex.AGS.agsCommon

Partial Public Class ElriMexObject
    Public Class ComToolGetImage
        Inherits ComToolBase

        Private mCnt As Integer
        Private mParamDelimiter As Char = ";"
        ''' <summary>
        ''' "#" asks for a fresh temporary folder per run. After the first run this holds that
        ''' folder's path, which is still not empty, so each later run also gets a new folder.
        ''' </summary>
        Private mTmpDir As String = "#"

        Private mMap As ESRI.ArcGIS.Carto.IMap
        Friend ReadOnly Property Map() As ESRI.ArcGIS.Carto.IMap
            Get
                Return mMap
            End Get
        End Property

        ''' <summary>
        ''' The name for the new graphics sublayer, plus the request and placement values. GetParams
        ''' writes the placement values into the layer description. The defaults are a size of 100,
        ''' the top-left anchor and zero offsets.
        ''' </summary>
        Friend LyrName As String
        Friend OutPageCount As Integer
        Friend ParamGlxVersion As String = ""
        Friend ParamGlxScale As String = "0"
        Friend ParamGlxPageNo As Integer = 1
        Friend ParamImgType As Integer = 21
        Friend ParamImgResolution As Integer = 0
        Friend ParamImgCompression As Integer = 50
        Friend ParamGraSize As Double = 100.0
        Friend ParamGraAnchorPnt As ESRI.ArcGIS.Carto.esriAnchorPointEnum = ESRI.ArcGIS.Carto.esriAnchorPointEnum.esriTopLeftCorner
        Friend ParamGraXOffset As Double = 0
        Friend ParamGraYOffset As Double = 0

        Sub New(ByVal aDesc As Integer, _
                ByVal aMethID As Integer)
            MyBase.New(aDesc, enumComToolType.ToolSelection, aMethID, 0)
        End Sub


#Region "Class ComToolGetImage Properties ..."

        ''' <summary>
        ''' The value starts as False and becomes True when isBuildEG succeeds for the given build
        ''' string. Otherwise it stays False.
        ''' </summary>
        Friend Overrides ReadOnly Property IsAvailable() As Boolean
            Get

                IsAvailable = False
                If IsAvailable And mGdObject._ComObject.IsLicenced("Image Server") Then Return True
                If mGdObject._ComObject.isBuildEG("G2310712") Then Return True

            End Get
        End Property

        Friend ReadOnly Property QryName() As Object
            Get
                Return mQry.Name
            End Get
        End Property

#End Region

#Region "Class ComToolGetImage Funcs/Subs ..."

        ''' <summary>
        ''' An empty selection (with its message) and a cancelled dialog end without images; any
        ''' other failure ends in a message box. Files fetched so far stay on disk, and the result
        ''' is always 0.
        ''' </summary>
        Friend Overrides Function Execute(ByRef aFLayer As ESRI.ArcGIS.Carto.IFeatureLayer) _
                        As Integer

            Dim aDirection As ESRI.ArcGIS.Geometry.esriTransformDirection
            Dim aGeoTrans As ESRI.ArcGIS.Geometry.IGeoTransformation

            Dim mMxDoc As ESRI.ArcGIS.Carto.IMapDocument

            mMxDoc = ElriMexModule.gElriMex.Application.Document
            mMap = mMxDoc.ActiveView.FocusMap

            ' These run before the Try, so a failure here propagates to the caller instead of
            ' showing a message box.
            mQry = ElriMexQuery.GetQryFromFLayer(aFLayer)
            mKeyList = SetKeyList(aFLayer)

            Try
                If mKeyList.Count = 0 Then
                    MsgBox(gElriMex.GetResTerm("comToolMsg_0020001"), _
                           vbExclamation + vbOKOnly, gElriMex.GetResTitle(, Me.Text))
                    Return 0
                End If

                ' Finds the direction and transformation between the layer and the map; no
                ' transformation leaves aGeoTrans as Nothing.
                AGSa.FindGeoTransformation(mMap, aFLayer, aDirection, aGeoTrans)

                Dim mPosition As System.Drawing.Rectangle
                mPosition = ElriMexModule.gElriMex.GetActiveViewRectangle
                Dim mFrmCTGetImage As frmComToolGetImage
                mFrmCTGetImage = New frmComToolGetImage
                mFrmCTGetImage.Help.HelpNamespace = ElriMexModule.gElriMex.GetResHelp
                mFrmCTGetImage.Text = gElriMex.GetResTitle(, Me.Text)
                mFrmCTGetImage.Icon = System.Drawing.Icon.FromHandle( _
                    My.Resources.cmdComToolSelection_16.GetHicon())
                mFrmCTGetImage.ShowIcon = True
                ' The form gets this tool through Tag.
                mFrmCTGetImage.Tag = Me
                mFrmCTGetImage.StartPosition = System.Windows.Forms.FormStartPosition.Manual
                mFrmCTGetImage.Left = mPosition.Left
                mFrmCTGetImage.Top = mPosition.Top
                ' Any result other than OK disposes the form and ends without images.
                If System.Windows.Forms.DialogResult.OK = mFrmCTGetImage.ShowDialog Then
                Else
                    mFrmCTGetImage.Dispose()
                    Return 0
                End If
                mFrmCTGetImage.Dispose()

                '* TmpDir for ComServer
                If mTmpDir = "" Then 'User defined. Cleanup after last object
                Else 'mTmpDir = "#"  'Set new Tmp for every execution 
                    ' The folder name gets a random part from GetRandomFileName, so runs do not
                    ' share files.
                    mTmpDir = "anGetImage_" & Path.GetRandomFileName
                    mTmpDir = Path.Combine(gElriMex.TempPath, mTmpDir)
                    IO.Directory.CreateDirectory(mTmpDir)
                End If

                '* Get Images
                mCnt = 0
                ' A template: {0} is the InvID, {1} the output file, {2} the hash and {3} the
                ' registry handle, filled per object in GetImage. The values in it have their
                ' braces doubled for that second String.Format.
                Dim mParamStr As String = CType(ComParamsBuild(), String)
                For Each mFKey As FKey In mKeyList
                    ' Tag holds the file path, or the returned data when there is no folder. A
                    ' failed object raises an error that ends the loop, and the images fetched
                    ' before it stay on disk.
                    mFKey.Tag = GetImage(mFKey.InvID, mParamStr)
                Next

                '* Graphic Layer
                Dim mBasicGraphicsLayer As ESRI.ArcGIS.Carto.ICompositeGraphicsLayer2
                mBasicGraphicsLayer = mMap.BasicGraphicsLayer

                Dim mGLayer As ESRI.ArcGIS.Carto.IGraphicsLayer
                ' The new sublayer of the map's basic graphics layer is linked to the feature
                ' layer and named LyrName.
                mGLayer = mBasicGraphicsLayer.AddLayer(LyrName, aFLayer)

                Dim mLayerProperties As ESRI.ArcGIS.Carto.ILayerGeneralProperties
                mLayerProperties = mGLayer
                mLayerProperties.LayerDescription = GetParams()

                '* Get Spatial Reference for import Graphic
                Dim mSR As ESRI.ArcGIS.Geometry.ISpatialReference
                ' When the query's spatial reference matches the map's, no projection is needed.
                ' Otherwise the code either projects each non-empty shape or applies the found
                ' geographic transformation to all keys.
                If AGCa.CompareSpatialReferences(mQry.SpatialReference, mMap.SpatialReference) Then
                    mSR = mQry.SpatialReference
                Else
                    If aGeoTrans Is Nothing Then
                        mSR = mQry.SpatialReference
                        'GRA_FCOUT with spat.ref.defined from first element
                        For Each mFKey As FKey In mKeyList.FindAll(Function(aFKey As FKey) Not aFKey.ShapeIsEmpty)
                            ' Each projection returns a reference, and the last non-empty shape's
                            ' result is the one used.
                            mSR = mFKey.Project(mQry.SpatialReference, mMap.SpatialReference)
                        Next
                    Else
                        Dim mSrTmp1 As ISpatialReference3
                        Dim mSrTmp2 As ISpatialReference3
                        aGeoTrans.GetSpatialReferences(mSrTmp1, mSrTmp2)
                        'GRA_FCOUT with spat.ref. from the object/layer (reg.SR)
                        mSR = mMap.SpatialReference
                        'Here set the SR property of the shape to a SR with Unit=Meter
                        For Each mFKey As FKey In mKeyList
                            ' Every key is projected, including those with empty shapes, and the
                            ' map's spatial reference is used for inserting.
                            mFKey.ProjectEx(mQry.SpatialReference, mSR, aDirection, aGeoTrans)
                        Next
                    End If
                End If

                '* GRA_FCOUT insert Image Set _
                'the ShapeFileds aSR to the Envelope of Output
                For Each mFKey As FKey In mKeyList
                    ' Each image is placed with the same size, anchor and offsets, taken from the
                    ' parameter fields.
                    mFKey.InsertImage(mSR, mGLayer, _
                                   ParamGraSize, ParamGraAnchorPnt, ParamGraXOffset, ParamGraYOffset)
                Next
                ' The view is refreshed once, after all the images are inserted.
                mMxDoc.ActiveView.Refresh()

            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, gElriMex.GetResTitle(, Me.Text))
            End Try

            Return 0
        End Function

        Private Function ComParamsBuild() As Object
            Dim mParams As String

            '* ProducePortalImage
            mParams = "[Params]"
            ' Placeholders such as "{1}" are passed as arguments, and String.Format does not
            ' reparse arguments. They therefore appear verbatim in the template and are filled per
            ' object in GetImage.
            mParams &= String.Format( _
            "{0}EXECUTE={1}{0}LAYOUT={2}{0}PageNumber={3}{0}Scale={4}{0}VersionName={5}", _
                vbNewLine, "ProducePortalImage", FormatLiteral(Me.Layout), ParamGlxPageNo, _
                FormatLiteral(ParamGlxScale), FormatLiteral(ParamGlxVersion), "{1}")
            ' Without a folder the OutFileName line is left out, and the image comes back as data.
            mParams += IIf(mTmpDir = "", "", _
                                    String.Format("{0}OutFileName={1}", vbNewLine, "{1}"))
            mParams += String.Format("{0}ArcElriMex={1}", vbNewLine, "{2}")

            ' Database name, user and password have their braces doubled so the per-object format
            ' keeps them unchanged.
            mParams &= String.Format( _
                "{0}[Database]{0}Name={1}{0}Username={2}{0}Password={3}", _
                    vbNewLine, FormatLiteral(mQry.Database.Name), FormatLiteral(mQry.Database.AppUsr), FormatLiteral(mQry.Database.AppPwd))

            '*Objects
            mParams += String.Format("{0}[Objects]{0}ObjectID1={1}", vbNewLine, "{0}")

            '*Image
            mParams &= String.Format( _
                "{0}[Image]{0}ImageType={1}{0}Resolution={2}{0}Compression={3}", _
                    vbNewLine, ParamImgType, ParamImgResolution, ParamImgCompression)

            ComParamsBuild = mParams
        End Function

        ''' <summary>
        ''' Layer description text. The first line is "INF=ArcElriMex.&lt;Name&gt;;&lt;sortable
        ''' timestamp&gt;", followed by QRY=name;GUID, SRN, GLO and GRA=size;anchor;x;y, separated
        ''' by CR LF.
        ''' </summary>
        Private Function GetParams() As String
            Dim mParams As String

            mParams = ""
            ' The first line reads "INF=ArcElriMex." followed by the tool name, the delimiter and
            ' a sortable timestamp. For &H25 the tool name is "comToolName_0025".
            mParams &= String.Format("{0}{2}={3}.{4}{1}{5:s}", _
                                    "", mParamDelimiter, "INF", "ArcElriMex", _
                                    Me.Name, DateTime.Now)
            mParams += String.Format("{0}{2}={3}{1}{4}", _
                                    vbNewLine, mParamDelimiter, "QRY", _
                                    mQry.Name, mQry.GUID)
            mParams += String.Format("{0}{2}={3}", _
                                     vbNewLine, mParamDelimiter, "SRN", _
                                     mQry.SpatialReference.Name)
            mParams += String.Format("{0}{2}={3}", _
                                     vbNewLine, mParamDelimiter, "GLO", _
                                     Me.Layout)
            ' With the defaults, and the enum formatted by name, the line is
            ' "GRA=100;esriTopLeftCorner;0;0".
            mParams += String.Format("{0}{2}={3}{1}{4}{1}{5}{1}{6}", _
                                     vbNewLine, mParamDelimiter, "GRA", _
                                     ParamGraSize, ParamGraAnchorPnt, ParamGraXOffset, ParamGraYOffset)

            GetParams = mParams
        End Function

        Private Sub SetParams(ByVal aParamString As String)
            Dim mLine As String
            Dim mMtchKeyVal As Match
            Dim mRegexSection As Regex
            Dim mRegexKeyVal As Regex

            mRegexSection = New Regex("(\s*)\[(?<sec>\S+)\](\s*)")
            mRegexKeyVal = New Regex("(\s*)(?<key>\w+)(\s*)=(\s*)(?<val>.+)(\s*)")

            Dim mArr() As String
            mArr = Split(aParamString, vbNewLine)
            For Each mLine In mArr
                mMtchKeyVal = mRegexKeyVal.Match(mLine)
                If mMtchKeyVal.Success Then
                    ' Keys are upper-cased first, so "gra" and "GRA" reach the same case.
                    Select Case mMtchKeyVal.Groups("key").Value.ToUpper
                        Case "GDB"
                        Case "QRY"
                        Case "GLO"
                        Case "GRA"
                        Case Else
                    End Select
                End If
            Next
        End Sub

        Private Function GetImage(ByRef aInvID As String, ByVal aParams As String) As Object
            Dim mComRes As Object
            Dim mComResType As Integer
            Dim mOutFile As String

            If mTmpDir = "" Then
                mOutFile = ""
            Else
                ' Example: InvID "K12" gives "anK12.emf" inside the run's temporary folder.
                mOutFile = Path.Combine(mTmpDir, String.Format("an{0}.emf", aInvID))
            End If

            Dim mParams As String
            mParams = String.Format( _
                            aParams, _
                            aInvID, _
                            mOutFile, _
                            GetHash(), _
                            mGdObject.RegHandle)

            'Lookup/Execute/Close needet
            mComResType = 9
            ' The type is set to 9 before the call. After the call, only 0 is treated as success.
            mComRes = mGdObject._ComObject.ProduceData(mParams, mComResType)

            If mComResType = 0 Then
                ' The result is the file path when a folder is used, otherwise the returned data.
                ' Any other type raises an error showing the type and the result text.
                GetImage = IIf(mOutFile = "", mComRes, mOutFile)
            Else
                GetImage = Nothing
                Throw New System.ApplicationException( _
                                    String.Format("ProduceData:: {0}-{1}", _
                                                  mComResType, mComRes.ToString))
            End If

        End Function

        Private Function GetHash() As String
            ' MD5 of the date as yyyyMMdd, a hyphen and the licence key reversed, so the hash
            ' changes each day.
            Dim mLicKey As String = StrReverse(mGdObject._ComObject.LicenceKey)
            Dim mDataStr As String = String.Format("{0}-{1}", DateTime.Now.ToString("yyyyMMdd"), mLicKey)
            GetHash = AGSc.GetMd5Hash(mDataStr)
        End Function

        ''' <summary>
        ''' Replaces the base handler, so a settings reload does not reread this tool's layout.
        ''' </summary>
        Public Overrides Sub OnSettingsChanged(ByVal Sender As Object, _
                                               ByVal Names As Object)
            Dim mArrPropNames() As String

            Try
                mArrPropNames = CType(Names, String())
                If mArrPropNames.Contains(PropName) Then
                End If
            Catch ex As Exception
            End Try
        End Sub

#End Region

    End Class


End Class
