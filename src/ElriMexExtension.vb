Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.IO
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' The ArcMap extension: loads settings and ElriMex configuration at startup, holds the databases,
''' the ElriMex link, the scratch workspace of the query feature classes and the dock window, and
''' stores the used databases with their queries in the map document. The class ID is the
''' extension's UID (ElriMexBase.Item.ExtensionUID).
''' </summary>
<ComClass(ElriMexExtension.ClassId, ElriMexExtension.InterfaceId, ElriMexExtension.EventsId), _
 ProgId("ArcMapClassElriMex.ElriMexExtension")> _
Public NotInheritable Class ElriMexExtension
    Implements IExtension, IExtensionConfig, IPersistStream

#Region "COM GUIDs"
    Public Const ClassId As String = "ac660986-ea87-491d-a777-5a5aa3000ad4"
    Public Const InterfaceId As String = "3b6e6882-c611-4d79-847f-f237b780ad1a"
    Public Const EventsId As String = "efd8e374-72c3-4cf1-b466-833bd52486a2"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxExtension.Register(regKey)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxExtension.Unregister(regKey)
    End Sub
#End Region

#Region "Class Members"
    Private Const mcName As String = "ElriMexXtn"
    ''' <summary>UID of the dock window holding the database tree (DockWin).</summary>
    Private Const mcDockWinUID As String = "ArcMapClassElriMex.DockWinDef"

    Private m_application As IApplication
    Private m_docEvents As IDocumentEvents_Event
    Private m_enableState As esriExtensionState = esriExtensionState.esriESDisabled
    Private m_DocState As goxtnDocState = goxtnDocState.goxtnDSNull

    Private m_Log As New Logging
    Private m_Databases As ElriMexDatabase.Collection
    Private m_App As ElriMexObject
    Private m_Workspace As IWorkspace
    Private m_FrmProp As ElriMexFrmProperty
#End Region

#Region "Shared"
    Public Shared Function GetElriMexExtension() As ElriMexExtension
        Return gElriMex
    End Function

    Public Shared Function GetApplication() As IApplication
        If gElriMex Is Nothing Then Return Nothing
        Return gElriMex.Application
    End Function

    Public Shared ReadOnly Property IsEnabled() As Boolean
        Get
            Return gElriMex IsNot Nothing AndAlso gElriMex.State = esriExtensionState.esriESEnabled
        End Get
    End Property

    ''' <summary>
    ''' True while a document is loaded (IPersistStream.Load) and opened, until OpenDocument has
    ''' re-linked its queries.
    ''' </summary>
    Public Shared ReadOnly Property OpenDoc() As Boolean
        Get
            If gElriMex Is Nothing Then Return False
            Select Case gElriMex.m_DocState
                Case goxtnDocState.goxtnDSOnLoad, goxtnDocState.goxtnDSLoaded, goxtnDocState.goxtnDSOnOpen
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
#End Region

#Region "IExtension/IExtensionConfig"
    Public ReadOnly Property Name() As String Implements IExtension.Name
        Get
            Return mcName
        End Get
    End Property

    ''' <summary>
    ''' initializationData is the IApplication. Settings (user.config) come first, then the
    ''' ElriMex configuration of the settings' root folder, the databases and the ElriMex link.
    ''' </summary>
    Public Sub Startup(ByRef initializationData As Object) Implements IExtension.Startup
        m_application = CType(initializationData, IApplication)
        gElriMex = Me

        Dim mSet As ElriMexXtn.ocSettings = ElriMexXtn.ocSettings.GetSelf()
        Dim mCfg As New ElriMexConfiguration(mSet.XtnElriMexAF)
        m_Databases = New ElriMexDatabase.Collection
        m_App = New ElriMexObject
        m_enableState = esriExtensionState.esriESEnabled

        m_docEvents = CType(m_application.Document, IDocumentEvents_Event)
        AddHandler m_docEvents.NewDocument, AddressOf OnNewDocument
        AddHandler m_docEvents.OpenDocument, AddressOf OnOpenDocument
    End Sub

    Public Sub Shutdown() Implements IExtension.Shutdown
        If m_docEvents IsNot Nothing Then
            RemoveHandler m_docEvents.NewDocument, AddressOf OnNewDocument
            RemoveHandler m_docEvents.OpenDocument, AddressOf OnOpenDocument
        End If
        ElriMexObject.ReleaseElriMexObject()
        ElriMexXtn.ocSettings.SaveUserFile()
        If m_FrmProp IsNot Nothing Then m_FrmProp.Dispose()
        gElriMex = Nothing
    End Sub

    Public ReadOnly Property ProductName() As String Implements IExtensionConfig.ProductName
        Get
            Return ElriMexXtn.ocSettings.AppName
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IExtensionConfig.Description
        Get
            Return String.Format("{0} (Build {1})", ElriMexXtn.ocSettings.AppName, ElriMexXtn.ocSettings.AppVersion)
        End Get
    End Property

    Public Property State() As esriExtensionState Implements IExtensionConfig.State
        Get
            Return m_enableState
        End Get
        Set(ByVal value As esriExtensionState)
            m_enableState = value
        End Set
    End Property
#End Region

#Region "IPersistStream"
    ''' <summary>
    ''' Writes a property set with the count of used databases (DCnt), then each used database
    ''' with its saved queries (ElriMexDatabase.Save).
    ''' </summary>
    Public Sub Save(ByVal pstm As IStream, ByVal fClearDirty As Integer) Implements IPersistStream.Save
        Dim MyList As List(Of ElriMexDatabase) = m_Databases.FindAll(Function(db As ElriMexDatabase) (db.State And ElriMexDatabase.EnumState.DbsUsed) <> 0)
        Dim MyPropSet As IPropertySet2 = New PropertySetClass
        MyPropSet.SetProperty("XtnID", ElriMexBase.Item.ExtensionUID.Value)
        MyPropSet.SetProperty("DCnt", MyList.Count)
        CType(MyPropSet, IPersistStream).Save(pstm, fClearDirty)
        For Each MyDatabase As ElriMexDatabase In MyList
            MyDatabase.Save(pstm, fClearDirty)
        Next
    End Sub

    ''' <summary>
    ''' Drops the databases of the previous document, reads those of this one and lets them replace
    ''' configured entries with the same connection (Compress). OpenDocument re-links them.
    ''' </summary>
    Public Sub Load(ByVal pstm As IStream) Implements IPersistStream.Load
        m_DocState = goxtnDocState.goxtnDSOnLoad
        m_Databases.DropAll()
        Dim MyPropSet As IPropertySet2 = New PropertySetClass
        CType(MyPropSet, IPersistStream).Load(pstm)
        For cnt As Integer = 1 To CInt(MyPropSet.GetProperty("DCnt"))
            m_Databases.Add(ElriMexDatabase.Load(pstm))
        Next
        m_Databases.Compress()
        m_DocState = goxtnDocState.goxtnDSLoaded
    End Sub
#End Region

#Region "Document events"
    ''' <summary>
    ''' A new document uses no database except those configured to open automatically.
    ''' </summary>
    Private Sub OnNewDocument()
        m_DocState = goxtnDocState.goxtnDSNull
        m_Databases.DropAll()
        m_Databases.AutoOpen()
        If DockWin IsNot Nothing Then DockWin.TVwDatabases_Refresh(0)
    End Sub

    ''' <summary>
    ''' Reconnects the databases loaded with the document and rebuilds their feature classes, which
    ''' re-links the query layers. A document saved without the extension drops all databases.
    ''' </summary>
    Private Sub OnOpenDocument()
        If m_DocState <> goxtnDocState.goxtnDSLoaded Then m_Databases.DropAll()
        m_DocState = goxtnDocState.goxtnDSOnOpen
        Try
            m_Databases.Validate()
        Catch ex As GoQueryUpdateException
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, GetResTitle("dlgTitel_Qry_GeomError", ""))
        Finally
            m_DocState = goxtnDocState.goxtnDSOpened
        End Try
        If DockWin IsNot Nothing Then DockWin.TVwDatabases_Refresh(0)
    End Sub
#End Region

#Region "Properties"
    Friend ReadOnly Property Application() As IApplication
        Get
            Return m_application
        End Get
    End Property

    ''' <summary>The link to the ElriMex program.</summary>
    Friend ReadOnly Property App() As ElriMexObject
        Get
            Return m_App
        End Get
    End Property

    Friend ReadOnly Property Log() As Logging
        Get
            Return m_Log
        End Get
    End Property

    Friend ReadOnly Property Databases() As ElriMexDatabase.Collection
        Get
            Return m_Databases
        End Get
    End Property

    ''' <summary>The scratch workspace of the query feature classes, created on first use.</summary>
    Friend ReadOnly Property Workspace() As IWorkspace
        Get
            Return GetWorkspace()
        End Get
    End Property

    Friend Function GetWorkspace() As IWorkspace
        If m_Workspace Is Nothing Then
            Dim pScratchWsFact As IScratchWorkspaceFactory = New ScratchWorkspaceFactoryClass
            m_Workspace = pScratchWsFact.CreateNewScratchWorkspace()
        End If
        Return m_Workspace
    End Function

    ''' <summary>Folder for temporary files of the COM tools (images).</summary>
    Friend ReadOnly Property TempPath() As String
        Get
            Return Path.Combine(Path.GetTempPath, mcName)
        End Get
    End Property

    ''' <summary>
    ''' The database tree; Nothing until the host has created the dock window.
    ''' </summary>
    Friend ReadOnly Property DockWin() As DockWin
        Get
            Dim pUID As UID = New UIDClass
            pUID.Value = mcDockWinUID
            Dim pDockWin As IDockableWindow = CType(m_application, IDockableWindowManager).GetDockableWindow(pUID)
            If pDockWin Is Nothing Then Return Nothing
            Return TryCast(pDockWin.UserData, DockWin)
        End Get
    End Property

    ''' <summary>The property form, created again after it was disposed.</summary>
    Friend ReadOnly Property FrmProp() As ElriMexFrmProperty
        Get
            If m_FrmProp Is Nothing OrElse m_FrmProp.IsDisposed Then m_FrmProp = New ElriMexFrmProperty
            Return m_FrmProp
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Text of a resource term in the settings' language; the key itself when there is none.
    ''' </summary>
    Friend Function GetResTerm(ByVal aKey As String) As String
        Dim strRes As String = My.Resources.Terms.ResourceManager.GetString(aKey, GetResCulture)
        Return If(strRes, aKey)
    End Function

    ''' <summary>
    ''' Dialog title "&lt;appPrefix&gt; - &lt;title&gt;": the resource term aKey, or aDefault when aKey is
    ''' empty or unknown. Example: GetResTitle(, "COM-Server") gives "ElriMexXtn - COM-Server".
    ''' </summary>
    Friend Function GetResTitle(Optional ByVal aKey As String = "", Optional ByVal aDefault As String = "") As String
        Dim strTitle As String = Nothing
        If Not String.IsNullOrEmpty(aKey) Then strTitle = My.Resources.Terms.ResourceManager.GetString(aKey, GetResCulture)
        If String.IsNullOrEmpty(strTitle) Then strTitle = aDefault
        If String.IsNullOrEmpty(strTitle) Then Return ElriMexXtn.ocSettings.AppPrefix
        Return String.Format("{0} - {1}", ElriMexXtn.ocSettings.AppPrefix, strTitle)
    End Function

    ''' <summary>
    ''' Help file next to the assembly in the settings' language, e.g. ArcMapClassElriMex.de.chm.
    ''' </summary>
    Friend Function GetResHelp() As String
        Dim pAssembly As Reflection.Assembly = GetType(ElriMexExtension).Assembly
        Return Path.Combine(Path.GetDirectoryName(pAssembly.Location), String.Format("{0}.{1}.chm", pAssembly.GetName.Name, ElriMexXtn.ocSettings.GetSelf.XtnLanguage))
    End Function

    ''' <summary>The settings' language; the default language for a value that is no culture.</summary>
    Private Function GetResCulture() As Globalization.CultureInfo
        Try
            Return Globalization.CultureInfo.GetCultureInfo(ElriMexXtn.ocSettings.GetSelf.XtnLanguage)
        Catch ex As Globalization.CultureNotFoundException
            Return Globalization.CultureInfo.InvariantCulture
        End Try
    End Function

    ''' <summary>
    ''' The map whose visible extent limits the queries: the activated data view, or with
    ''' aFocusMap the focus map also in the layout view. Nothing without a map.
    ''' </summary>
    Friend Function GetQueryExtentMap(ByVal aFocusMap As Boolean) As IMap
        Dim pMxDoc As IMxDocument = TryCast(m_application.Document, IMxDocument)
        If pMxDoc Is Nothing Then Return Nothing
        If TypeOf pMxDoc.ActivatedView Is IMap Then Return CType(pMxDoc.ActivatedView, IMap)
        If aFocusMap Then Return pMxDoc.FocusMap
        Return Nothing
    End Function

    ''' <summary>Screen rectangle of the application's window, to place dialogs over the map.</summary>
    Friend Function GetActiveViewRectangle() As System.Drawing.Rectangle
        Dim pControl As Control = Control.FromHandle(New IntPtr(m_application.hWnd))
        If pControl Is Nothing Then Return Screen.PrimaryScreen.WorkingArea
        Return pControl.RectangleToScreen(pControl.ClientRectangle)
    End Function

    ''' <summary>Marks the map document as changed, so the host asks to save it.</summary>
    Friend Sub SetDirty()
        Dim pDocDirty As IDocumentDirty = TryCast(m_application.Document, IDocumentDirty)
        If pDocDirty IsNot Nothing Then pDocDirty.SetDirty()
    End Sub

    ''' <summary>
    ''' Sets the ElriMex root folder. When elrimex.ini changed, the configured databases are read
    ''' again: used ones stay and take their new configuration (or are marked lost), unused ones are
    ''' replaced.
    ''' </summary>
    Private Sub SetElriMexAFolder(ByVal aFolder As String)
        Dim mCfg As ElriMexConfiguration = ElriMexConfiguration.getElriMexConfiguration
        mCfg.ElriMexAFolder = aFolder
        If Not mCfg.ElriMexIniAltered Then Exit Sub
        Dim lNew As New ElriMexDatabase.Collection
        For Each db As ElriMexDatabase In m_Databases
            If (db.State And ElriMexDatabase.EnumState.DbsUsed) <> 0 Then
                Dim idx As Integer = lNew.FindIndex(Function(xdb As ElriMexDatabase) xdb.Name = db.Name)
                db.Overload(If(idx = -1, Nothing, lNew(idx)))
                If idx <> -1 Then lNew.RemoveAt(idx)
                lNew.Add(db)
            Else
                db.Clear()
            End If
        Next
        m_Databases = lNew
        If DockWin IsNot Nothing Then DockWin.TVwDatabases_Refresh(0)
    End Sub
#End Region

#Region "Settings"
    ''' <summary>
    ''' Property grid view of the extension's settings. Values are edited on copies and reach
    ''' ocSettings (and user.config) only in Apply.
    ''' </summary>
    Public Class Settings
        Implements AGS.CPropertyUI.ICPropertySet

        Private _ObjTag As ElriMexExtension
        Private _IsChanged As Boolean

        Private _ElriMexAF As String
        Private _Language As String
        Private _ComTimeOut As Integer
        Private _QryMinScale As Double
        Private _QryExtent As oxModul.elrimexQueryExtentType4Xtn
        Private _SpatialReference As ISpatialReference
        Private _HasSpatialReference As Boolean

        Public Sub New(ByRef aFromObject As ElriMexExtension)
            Me._ObjTag = aFromObject
            Me.Refresh()
        End Sub

        <DisplayName("ElriMex Root")>
        <Description("Folder of elrimex.ini")>
        <Category("ElriMex")>
        <Editor(GetType(OcElriMexRootEditor), GetType(UITypeEditor))>
        Public Property ElriMexRoot() As String
            Get
                Return _ElriMexAF
            End Get
            Set(ByVal value As String)
                ' IsElriMexRoot refuses a folder without elrimex.ini with a message. The value is
                ' kept as typed, since Mono's grid takes back a value the setter changed; Apply
                ' turns it into the folder.
                Dim aRoot As String = value
                If ElriMexConfiguration.IsElriMexRoot(aRoot) Then _ElriMexAF = value
            End Set
        End Property

        <DisplayName("Language")>
        <Description("Language of the extension, e.g. en or de")>
        <Category("Extension")>
        Public Property Language() As String
            Get
                Return _Language
            End Get
            Set(ByVal value As String)
                _Language = value
            End Set
        End Property

        <DisplayName("COM TimeOut")>
        <Description("Seconds to wait for the ElriMex program")>
        <Category("ElriMex")>
        Public Property ComTimeOut() As Integer
            Get
                Return _ComTimeOut
            End Get
            Set(ByVal value As Integer)
                _ComTimeOut = value
            End Set
        End Property

        <DisplayName("Query Min Scale")>
        <Description("Min Scale for updating the queries")>
        <Category("Extension")>
        Public Property QryMinScale() As Double
            Get
                Return _QryMinScale
            End Get
            Set(ByVal value As Double)
                _QryMinScale = value
            End Set
        End Property

        <DisplayName("Query Extent Type")>
        <Description("Default Extent Type for Queries")>
        <Category("Extension")>
        Public Property QryExtent() As oxModul.elrimexQueryExtentType4Xtn
            Get
                Return _QryExtent
            End Get
            Set(ByVal value As oxModul.elrimexQueryExtentType4Xtn)
                _QryExtent = value
            End Set
        End Property

        <Description("Default ESRI Spatial Reference for Queries")>
        <DisplayName("Spatial Reference")>
        <Category("Extension")>
        <TypeConverter(GetType(FgSpatialReferenceConverter))>
        <Editor(GetType(FgSpatialReferenceEditor), GetType(UITypeEditor))>
        Public Property SpatialReference() As ISpatialReference Implements AGS.CPropertyUI.ICPropertySet.SpatialReference
            Get
                Return _SpatialReference
            End Get
            Set(ByVal value As ISpatialReference)
                _SpatialReference = value
            End Set
        End Property

        <Browsable(False)>
        Public Property HasSpatialReference() As Boolean Implements AGS.CPropertyUI.ICPropertySet.HasSpatialReference
            Get
                Return _HasSpatialReference
            End Get
            Set(ByVal value As Boolean)
                _HasSpatialReference = value
            End Set
        End Property

        <Browsable(False)>
        Public ReadOnly Property IsChanged() As Boolean Implements AGS.CPropertyUI.ICPropertySet.IsChanged
            Get
                Return _IsChanged
            End Get
        End Property

        <Browsable(False)>
        Public ReadOnly Property ObjTag() As Object Implements AGS.CPropertyUI.ICPropertySet.ObjTag
            Get
                Return Me._ObjTag
            End Get
        End Property

        <Browsable(False)>
        Public ReadOnly Property ObjTitle() As String Implements AGS.CPropertyUI.ICPropertySet.ObjTitle
            Get
                Return gElriMex.GetResTitle("xtnPropTitle", "")
            End Get
        End Property

        <Browsable(False)>
        Public ReadOnly Property HlpKeyword() As String Implements AGS.CPropertyUI.ICPropertySet.HlpKeyword
            Get
                Return ""
            End Get
        End Property

        Public Sub Refresh() Implements AGS.CPropertyUI.ICPropertySet.Refresh
            Dim mSet As ElriMexXtn.ocSettings = ElriMexXtn.ocSettings.GetSelf
            Me._ElriMexAF = ElriMexConfiguration.getElriMexConfiguration.ElriMexAFolder
            Me._Language = mSet.XtnLanguage
            Me._ComTimeOut = mSet.ComTimeOut
            Me._QryMinScale = mSet.QryMinScale
            Me._QryExtent = mSet.QryExtentType
            ' ocSettings hands out a clone, so grid edits stay here until Apply.
            Me.SpatialReference = mSet.SpatialReference
            Me.HasSpatialReference = True
            _IsChanged = False
        End Sub

        ''' <summary>
        ''' Stores the values in ocSettings, writes user.config and applies the root folder, which
        ''' reloads the configured databases when elrimex.ini changed.
        ''' </summary>
        Public Sub Apply() Implements AGS.CPropertyUI.ICPropertySet.Apply
            Dim mSet As ElriMexXtn.ocSettings = ElriMexXtn.ocSettings.GetSelf
            mSet.XtnLanguage = Me._Language
            mSet.ComTimeOut = Me._ComTimeOut
            mSet.QryMinScale = Me._QryMinScale
            mSet.QryExtentType = Me._QryExtent
            mSet.SpatialReference = Me._SpatialReference
            ElriMexConfiguration.IsElriMexRoot(Me._ElriMexAF)
            If Me._ElriMexAF <> ElriMexConfiguration.getElriMexConfiguration.ElriMexAFolder Then _ObjTag.SetElriMexAFolder(Me._ElriMexAF)
            ElriMexXtn.ocSettings.SaveUserFile()
            _IsChanged = False
        End Sub

        Public Sub OnPropertyValueChanged(s As Object, e As System.Windows.Forms.PropertyValueChangedEventArgs) Implements AGS.CPropertyUI.ICPropertySet.OnPropertyValueChanged
            Try
                ' Dispatches on the display label, like ElriMexDatabase.Settings.
                Select Case e.ChangedItem.Label
                    Case "Spatial Reference"
                        _IsChanged = _IsChanged Or (Not AGS.agsCommon.CompareSpatialReferences(CType(e.OldValue, ISpatialReference), CType(e.ChangedItem.Value, ISpatialReference)))
                    Case Else
                        _IsChanged = _IsChanged Or (e.OldValue <> e.ChangedItem.Value)
                End Select
            Catch ex As Exception
            End Try
        End Sub

    End Class
#End Region

End Class
