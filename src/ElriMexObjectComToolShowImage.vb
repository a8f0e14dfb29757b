Imports System.IO
Imports AGSc = ArcMapClassElriMex.AGS.Common.modCommon

Partial Public Class ElriMexObject
    ''' <summary>
    ''' Opens a picture window for a layer; images are fetched on demand through GetDrawingImage.
    ''' </summary>
    Public Class ComToolShowImage
        Inherits ComToolBase

        Private mParamDelimiter As Char = ";"
        ''' <summary>
        ''' A value of "#" makes each Execute create a new folder under gElriMex.TempPath for the
        ''' image files. An empty string makes GetImage send no OutFileName and return images in
        ''' memory. After Execute has run, the field holds that folder path, so later Execute calls
        ''' still take the non-empty branch and create another folder.
        ''' </summary>
        Private mTmpDir As String = "#"
        ''' <summary>
        ''' Template built by Execute. GetDrawingImage builds its own template instead of reading
        ''' this field.
        ''' </summary>
        Private mParams As String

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
            MyBase.New(aDesc, enumComToolType.ToolHotlink Or enumComToolType.GloRequired, aMethID, 0)
        End Sub


#Region "Class ComToolShowImage Properties ..."

        Friend Overrides ReadOnly Property IsAvailable() As Boolean
            Get
                ' Returns True if either check passes. When neither passes, the getter ends
                ' without a Return and yields the Boolean default, False.
                If mGdObject._ComObject.IsLicenced("Image Server") Then Return True
                If mGdObject._ComObject.isBuildEG("G2310712") Then Return True
            End Get
        End Property

        Friend ReadOnly Property QryName() As Object
            Get
                ' Reads mQry, which is Nothing until Execute has assigned it.
                Return mQry.Name
            End Get
        End Property

#End Region

#Region "Class ComToolShowImage Funcs/Subs ..."

        Friend Overrides Function Execute(ByRef aFLayer As ESRI.ArcGIS.Carto.IFeatureLayer) _
                         As Integer

            ' mQry must be set before ComParamsBuild because the template embeds the database
            ' credentials.
            mQry = ElriMexQuery.GetQryFromFLayer(aFLayer)

            'TmpDir for ComServer
            If mTmpDir = "" Then 'User defined. Cleanup after last object
            Else 'mTmpDir = "#"  'Set new Tmp for every execution 
                ' The random file name keeps the folders of separate executions apart: oxGetImage_
                ' followed by a random eight.three name.
                mTmpDir = "oxGetImage_" & Path.GetRandomFileName
                mTmpDir = Path.Combine(gElriMex.TempPath, mTmpDir)
                IO.Directory.CreateDirectory(mTmpDir)
            End If

            ' Built after the folder is chosen, because the OutFileName line is only written when
            ' mTmpDir is not empty.
            mParams = CType(ComParamsBuild(), String)
            OxComToolFrmPicture.ShowPicture(aFLayer, Me)

            Return 0
        End Function

        Private Function ComParamsBuild() As Object
            ' This local mParams hides the field of the same name, so the result leaves here only
            ' through the return value.
            Dim mParams As String

            '* ProducePortalImage
            mParams = "[Params]"
            ' Values known now are filled in here. The literal "{0}", "{1}" and "{2}" strings are
            ' left as placeholders for the String.Format in GetImage, where {0} becomes the InvID,
            ' {1} the output file and {2} the GetHash value.
            mParams &= String.Format( _
            "{0}EXECUTE={1}{0}LAYOUT={2}{0}PageNumber={3}{0}Scale={4}{0}VersionName={5}", _
                vbNewLine, "ProducePortalImage", FormatLiteral(Me.Layout), ParamGlxPageNo, _
                FormatLiteral(ParamGlxScale), FormatLiteral(ParamGlxVersion), "{1}")
            ' With mTmpDir empty no OutFileName line is written at all, and the {1} argument in
            ' GetImage then goes unused.
            mParams += IIf(mTmpDir = "", "", _
                                    String.Format("{0}OutFileName={1}", vbNewLine, "{1}"))
            mParams += String.Format("{0}ArcElriMex={1}", vbNewLine, "{2}")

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
        ''' An existing file is reused only with aKeepIfExists and a temp folder. Files are named
        ''' ox&lt;InvID&gt;.emf.
        ''' </summary>
        Private Function GetImage(ByRef aInvID As String, _
                                  ByVal aParams As String, _
                                  Optional ByVal aKeepIfExists As Boolean = False) As Object
            Dim mComRes As Object
            Dim mComResType As Integer
            Dim mOutFile As String
            Dim mKeepIfExists As Boolean

            ' Example: with mTmpDir "T" and aInvID "42" the file is T\ox42.emf. Without a folder,
            ' the name stays empty and the keep flag is forced off, so the call always reaches
            ' ProduceData.
            If mTmpDir = "" Then
                mOutFile = ""
                mKeepIfExists = False
            Else
                mOutFile = Path.Combine(mTmpDir, String.Format("ox{0}.emf", aInvID))
                mKeepIfExists = aKeepIfExists
            End If

            If mKeepIfExists AndAlso File.Exists(mOutFile) Then
                Return mOutFile
            End If

            Dim mParams As String
            ' aParams is the ComParamsBuild template. This fills {0} with the ID, {1} with the
            ' file name and {2} with the daily hash, and passes RegHandle as a fourth value.
            mParams = String.Format( _
                            aParams, _
                            aInvID, _
                            mOutFile, _
                            GetHash(), _
                            mGdObject.RegHandle)

            'Lookup/Execute/Close needet
            mComResType = 9
            ' mComResType goes in as 9 and is read back after the call. Only 0 counts as success;
            ' any other value raises an ApplicationException carrying the type and the text of the
            ' returned object.
            mComRes = mGdObject._ComObject.ProduceData(mParams, mComResType)

            If mComResType = 0 Then
                Dim mImage As System.Drawing.Image

                ' Converted even when a file was written; in that case the path is returned
                ' instead of the image.
                mImage = ElriMex.ocElriMexApplication.convertToImage(mComRes)
                GetImage = IIf(mOutFile = "", mImage, mOutFile)
            Else
                GetImage = Nothing
                Throw New System.ApplicationException( _
                                    String.Format("ProduceData:: {0}-{1}", _
                                                  mComResType, mComRes.ToString))
            End If

        End Function

        ''' <summary>
        ''' Clears mTmpDir so the image comes back in memory, then restores it, also when GetImage
        ''' throws. Needs mQry set by an earlier Execute.
        ''' </summary>
        Public Function GetDrawingImage(ByVal aInvID As String) As System.Drawing.Image
            Dim mDir As String = mTmpDir
            mTmpDir = ""
            Try
                Dim mParams As String = CType(ComParamsBuild(), String)
                ' With mTmpDir empty, GetImage returns the converted Image rather than a path,
                ' which matches this method's return type.
                GetDrawingImage = GetImage(aInvID, mParams)
            Finally
                mTmpDir = mDir
            End Try
        End Function

        Private Function GetHash() As String
            ' The licence key is reversed ("ABC" becomes "CBA") and joined after an eight-digit
            ' yyyyMMdd day stamp with a hyphen. The MD5 therefore changes with each calendar day
            ' of the local clock.
            Dim mLicKey As String = StrReverse(mGdObject._ComObject.LicenceKey)
            Dim mDataStr As String = String.Format("{0}-{1}", DateTime.Now.ToString("yyyyMMdd"), mLicKey)
            GetHash = AGSc.GetMd5Hash(mDataStr)
        End Function

#End Region

    End Class

End Class
