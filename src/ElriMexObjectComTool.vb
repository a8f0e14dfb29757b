' Defines the tool base that runs one ElriMex method against the features selected in a linked
' layer. Each tool carries a descriptor number, type flags, a method ID and a layout path, and the
' layout is stored in the settings under a key built from the descriptor. Execute reads the
' layer's query and selected features into a key list. It asks the shared ElriMexObject to select
' or create a selection in the COM server, raises the ElriMex window, and runs the method. Errors
' end in a message box with focus returned. A settings reload refreshes the layout.
Imports System.IO

Partial Public Class ElriMexObject
    Public Class ComToolBase
        Implements IComTool

        Private _Type As enumComToolType
        Private _Desc As Integer
        Private _Name As String
        Private _Text As String
        Private _Layout As String
        Private _MethID As Integer
        Private _MethSubID As Integer

        ''' <summary>
        ''' Set by each Execute and read by SetKeyList and the derived image tool. mQry must be set
        ''' before SetKeyList runs, because SetKeyList looks up field names through it.
        ''' </summary>
        Protected mPropName As String
        Protected mGdObject As ElriMexObject
        Protected mQry As ElriMexQuery
        Protected mKeyList As List(Of FKey)

        Sub New(ByVal aDesc As Integer, _
                ByVal aType As enumComToolType, _
                ByVal aMethID As Integer, _
                ByVal aMethSubID As Integer)

            _Desc = aDesc
            ' Name and settings key come from the descriptor as four hex digits. &H24 gives
            ' "comToolName_0024" and "comToolSettings_0024".
            _Name = "comToolName_" & _Desc.ToString("X4")

            _Type = aType

            _MethID = aMethID
            _MethSubID = aMethSubID

            _Text = gElriMex.GetResTerm("comToolText_" & _Desc.ToString("X4"))
            ' When the resource term is missing, the text becomes "ElriMex Tool 0024" for &H24.
            _Text = IIf(Not _Text Is Nothing, _Text, "ElriMex Tool " & _Desc.ToString("X4"))

            Try
                ' A failed read leaves the layout empty instead of stopping construction.
                _Layout = ElriMexXtn.ocSettings.GetProperty(PropName)
            Catch ex As Exception
                _Layout = String.Empty
            End Try

            Dim mSet As ElriMexXtn.ocSettings

            mSet = ElriMexXtn.ocSettings.GetSelf()
            ' Registered on the object that GetSelf returns. When settings are reloaded,
            ' OnSettingsChanged updates this tool's layout.
            AddHandler mSet.SettingsLoaded, _
                New ElriMexXtn.ocSettings.SettingsLoadedEventHandler( _
                                                          AddressOf Me.OnSettingsChanged)

            ' Taken once at construction; a tool built before any ElriMexObject exists holds
            ' Nothing.
            mGdObject = ElriMexObject.GetElriMexObject()
        End Sub

        Protected Friend ReadOnly Property XtnID() As String
            Get
                XtnID = ElriMexBase.Item.ExtensionUID.Value.ToString
            End Get
        End Property

#Region "Class ComToolBase Properties ..."

        Protected Friend ReadOnly Property PropName() As String
            Get
                PropName = "comToolSettings_" & _Desc.ToString("X4")
            End Get
        End Property

        Friend Overridable ReadOnly Property IsAvailable() As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Property Type() As enumComToolType
            Get
                Return _Type
            End Get
            Set(ByVal value As enumComToolType)
                _Type = value
            End Set
        End Property

        Friend ReadOnly Property Group() As String
            Get
                ' The flags are tested in order, so a type carrying both the hotlink and the
                ' selection flag reports "Hotlink Tool".
                If (_Type And enumComToolType.JumpHotlink) Then
                    Return "Hotlink Tool"
                ElseIf (_Type And enumComToolType.ToolSelection) Then
                    Return "Selection Tool"
                Else
                    Return "COM-Tool"
                End If
            End Get
        End Property

        Friend ReadOnly Property Desc() As Integer
            Get
                Return _Desc
            End Get
        End Property

        Friend Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal Value As String)
                _Name = Value
            End Set
        End Property

        Public ReadOnly Property Text() As String
            Get
                Return _Text
            End Get
        End Property

        Friend Property Layout() As String
            Get
                Return _Layout
            End Get
            Set(ByVal value As String)
                _Layout = value
                Try
                    ' Errors while saving are ignored. The new value still stays in memory for
                    ' this tool.
                    ElriMexXtn.ocSettings.SetProperty(PropName, _Layout)
                Catch ex As Exception
                End Try
            End Set
        End Property

        Friend ReadOnly Property GloExclamation() As Short
            Get
                ' Returns -1 when no layout is required, 1 when none is set, 2 when the file does
                ' not exist and 0 when it exists. JumpHotlink Or GloRequired with an empty Layout
                ' gives 1.
                If (Type And enumComToolType.GloRequired) Then

                    If Layout = "" Then
                        GloExclamation = 1
                    Else
                        Dim fInfo As FileInfo

                        fInfo = New FileInfo(Layout)

                        If fInfo.Exists Then
                            GloExclamation = 0
                        Else
                            GloExclamation = 2
                        End If
                    End If
                Else
                    GloExclamation = -1
                End If
            End Get
        End Property

        Friend Property MethID() As Integer
            Get
                Return _MethID
            End Get
            Set(ByVal Value As Integer)
                _MethID = Value
            End Set
        End Property

        Friend Property MethSubID() As Integer
            Get
                Return _MethSubID
            End Get
            Set(ByVal Value As Integer)
                _MethSubID = Value
            End Set
        End Property

#End Region

#Region "Class ComToolBase Virtual Funcs/Subs ..."

        ''' <summary>
        ''' Returns 0 in every shown path; outcomes are reported through message boxes. The query
        ''' and key list are read inside the Try, so a layer without a query also ends in the
        ''' message box.
        ''' </summary>
        Friend Overridable Function Execute(ByRef aFLayer As ESRI.ArcGIS.Carto.IFeatureLayer) _
                            As Integer Implements IComTool.Execute

            Dim mRetVal As Integer = 0
            Dim mHWnd As IntPtr
            Dim mComRes As Integer

            Try
                mQry = ElriMexQuery.GetQryFromFLayer(aFLayer)
                mKeyList = SetKeyList(aFLayer)

                'SelectObject im COM-Server, löst ObjectManager aus, aktuelles Fenster verliert Focus.
                If _Type And enumComToolType.ToolHotlink Then
                    'Sel. Obj/Prj
                    If mQry.PrjID <> mQry.Database.PrjID Then
                        mComRes = mGdObject.SelectObject(mQry, mKeyList(0).PrjID, mKeyList(0).LocID, mKeyList(0).InvID)
                    Else
                        If mKeyList.Count = 1 Then
                            mComRes = mGdObject.CreateObjectSelection(mQry, mKeyList, False)
                        Else
                            Throw New System.ApplicationException( _
                                String.Format("Unerwarteter Fehler im Hotlink-Tool{0}" & _
                                            "(Desc, MethID: {2},{3}){0}" & _
                                            "{0}" & _
                                            "{1} Elemente sind in der Liste enthalten!{0}" & _
                                            "(Genau ein Element muss die Liste enthalten.)", _
                                            vbNewLine, mKeyList.Count.ToString, _
                                            Desc, MethID))
                        End If
                    End If
                ElseIf (_Type And enumComToolType.ToolSelection) Then
                    'Sel. Items/Prj/Items
                    Select Case _MethID
                        ' Method 5 needs at least two keys and sends them as location objects.
                        ' Every other method sends the InvIDs as they are.
                        Case 5
                            If mKeyList.Count < 2 Then
                                Throw New System.ApplicationException( _
                                    gElriMex.GetResTerm("comToolMsg_0024001"))
                            Else
                                mComRes = mGdObject.CreateObjectSelection(mQry, mKeyList, True)
                            End If
                        Case Else
                            mComRes = mGdObject.CreateObjectSelection(mQry, mKeyList, False)
                    End Select
                End If

                ' The window that had focus is kept, so the catch can give focus back if a later
                ' step fails.
                mHWnd = mGdObject.ComObjectToTop()

                '* Join methods with params and excecute
                Select Case _MethID
                    ' Methods 1, 3 and 5 run without parameters, and 2 and 4 receive the layout
                    ' path. 0 and -1 run nothing here, so only the selection above takes effect.
                    Case 1, 3, 5
                        mComRes = mGdObject._ComObject.ExecuteMethodParams(_MethID, "")
                    Case 2, 4
                        mComRes = mGdObject._ComObject.ExecuteMethodParams(_MethID, _Layout)
                    Case -1 'Default Config/Layout
                    Case 0  'Separate Config/Layout (Desc)

                End Select

                'Check MessageBox MethID 5 only
                If MethID = 5 Then
                    ' A result of 1 from method 5 gets its own message, naming this tool's text.
                    If 1 = mComRes Then
                        Throw New System.ApplicationException( _
                            String.Format(gElriMex.GetResTerm("comToolMsg_0024002"), vbNewLine, Me.Text))
                    End If
                End If

                'Allgemeine Fehlerbearbeitung
                If MethID > 0 Then
                    ' For positive methods any other nonzero result raises the server's own error
                    ' text.
                    If Not (0 = mComRes) Then
                        Throw New System.ApplicationException(mGdObject._ComObject.ExceptionMsg)
                    End If
                End If
            Catch ex As Exception
                ' Focus goes back only when ComObjectToTop has run. Failures before that leave the
                ' handle at zero, and focus is not moved.
                If Not mHWnd = IntPtr.Zero Then SetForegroundWindow(mHWnd)
                MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, gElriMex.GetResTitle(, Me.Text))
            End Try

            Execute = mRetVal
        End Function

        ''' <summary>
        ''' A value for a text that String.Format fills once more: its braces doubled.
        ''' </summary>
        Protected Shared Function FormatLiteral(ByVal aValue As Object) As String
            ' "a{b}" becomes "a{{b}}", which a later String.Format turns back into "a{b}". Nothing
            ' gives an empty string.
            Return Convert.ToString(aValue).Replace("{", "{{").Replace("}", "}}")
        End Function

        ''' <summary>
        ''' Builds one FKey per selected feature, holding the object ID, the shape and the display
        ''' string. Project, location and inventory IDs come from the query's field names, and a
        ''' field missing from the class leaves that FKey value at its default. An empty selection
        ''' yields an empty list.
        ''' </summary>
        Protected Function SetKeyList(ByVal pTopElriMexLayerWithSelection As ESRI.ArcGIS.Carto.IFeatureLayer) _
                            As List(Of FKey)

            Dim i_FeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim o_FeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
            Dim i_Feature As ESRI.ArcGIS.Geodatabase.IFeature
            Dim i_FeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer2
            Dim i_FeatureSelection As ESRI.ArcGIS.Carto.IFeatureSelection
            Dim i_SelSet As ESRI.ArcGIS.Geodatabase.ISelectionSet
            Dim i_DisplayString As ESRI.ArcGIS.Carto.IDisplayString

            Dim mLstFKey As New List(Of FKey)
            Dim mFKey As FKey

            Dim mIdxOID As Integer
            Dim mIdxSHP As Integer
            Dim mIdxPRJ As Integer
            Dim mIdxLOC As Integer
            Dim mIdxINV As Integer
            Dim mDisplayField As String

            i_FeatureClass = pTopElriMexLayerWithSelection.FeatureClass
            i_FeatureLayer = pTopElriMexLayerWithSelection

            'display field
            i_DisplayString = pTopElriMexLayerWithSelection
            mDisplayField = i_FeatureLayer.DisplayField

            mIdxOID = i_FeatureClass.FindField(i_FeatureClass.OIDFieldName)
            mIdxSHP = i_FeatureClass.FindField(i_FeatureClass.ShapeFieldName)
            mIdxPRJ = i_FeatureClass.FindField(mQry.FieldNames(ElriMexDatabase.EnumFieldName.PrjID))
            mIdxLOC = i_FeatureClass.FindField(mQry.FieldNames(ElriMexDatabase.EnumFieldName.LocID))
            mIdxINV = i_FeatureClass.FindField(mQry.FieldNames(ElriMexDatabase.EnumFieldName.InvID))

            i_FeatureSelection = pTopElriMexLayerWithSelection
            i_SelSet = i_FeatureSelection.SelectionSet

            Dim i_ICursor As ESRI.ArcGIS.Geodatabase.ICursor
            ' A non-recycling cursor, so each feature is a separate object. Each FKey keeps its
            ' own shape instead of sharing a reused row.
            i_SelSet.Search(Nothing, False, i_ICursor)

            o_FeatureCursor = i_ICursor
            i_Feature = o_FeatureCursor.NextFeature
            While Not i_Feature Is Nothing

                mFKey = New FKey(i_Feature.Value(mIdxOID), i_Feature.Shape())
                mFKey.DName = i_DisplayString.FindDisplayString(i_Feature)

                If Not mIdxPRJ < 0 Then
                    mFKey.PrjID = i_Feature.Value(mIdxPRJ)
                End If
                If Not mIdxLOC < 0 Then
                    mFKey.LocID = i_Feature.Value(mIdxLOC)
                End If
                If Not mIdxINV < 0 Then
                    mFKey.InvID = i_Feature.Value(mIdxINV)
                End If

                mLstFKey.Add(mFKey)

                i_Feature = o_FeatureCursor.NextFeature
            End While
            ' The cursor is released once every feature has been read.
            AGS.agsCommon.Release(o_FeatureCursor)

            Return mLstFKey
        End Function

        ''' <summary>
        ''' Names must be a String array; any other type fails the cast and is ignored. The layout
        ''' is reread only when this tool's own settings key is among the names.
        ''' </summary>
        Public Overridable Sub OnSettingsChanged(ByVal Sender As Object, _
                                                 ByVal Names As Object)
            Dim mArrPropNames() As String

            Try
                mArrPropNames = CType(Names, String())
                If mArrPropNames.Contains(PropName) Then
                    _Layout = ElriMexXtn.ocSettings.GetProperty(PropName)
                End If
            Catch ex As Exception
            End Try
        End Sub

#End Region

    End Class
End Class
