' Provides an ArcMap command that hands the top-most ElriMex feature layer with a selection to the
' tool chosen in the shared tools combo box. The command is enabled only when that tool has the
' selection flag set and its GloExclamation is not above zero. OnCreate caches the hosting
' application, the combo box and the ElriMexObject. Enabled fetches the combo box again while it
' is still missing. OnClick reads the focus map through the cached application and asks the
' ElriMexObject for the layer.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports System.Runtime.InteropServices

''' <summary>
''' ArcMap command that runs the tool selected in cboComTools on the top-most ElriMex layer that has
''' a selection.
''' </summary>
<ComClass(cmdComToolSelection.ClassId, cmdComToolSelection.InterfaceId, cmdComToolSelection.EventsId), _
 ProgId("ArcMapClassElriMex.cmdComToolSelection")> _
Public NotInheritable Class cmdComToolSelection

    Inherits BaseCommand

    ''' <summary>
    ''' ComClass takes the class, interface and events GUIDs from these constants, so changing
    ''' ClassId gives the command a new CLSID under which it must be registered again.
    ''' </summary>
    Public Const ClassId As String = "f7420a09-60b8-456f-9e18-89d7f14fd282"
    Public Const InterfaceId As String = "0584e2f6-52cd-4582-b445-8daa5eaead86"
    Public Const EventsId As String = "72abab37-30c1-463b-a90c-6e8e714e1b76"

    Private mApplication As IApplication
    Private mCboTools As cboComTools
    Private mGdObject As ElriMexObject

#Region "COM_Register/Unregister"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComVisible(False), ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces escape to literal braces, so a GUID g yields the key
        ' HKEY_CLASSES_ROOT\CLSID\{g}, which MxCommands uses to add the class to its category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    Public Sub New()
        MyBase.New()
        m_category = "ElriMex"
        m_caption = "Selection Tool"
        m_message = "Exceute ElriMex Selection Tool"
        m_toolTip = "Exceute ElriMex Selection Tool"
        m_name = "ElriMex_cmdComToolSelection"

        Try
            ' A missing or unreadable bitmap resource only writes a trace line; the command is
            ' still built, just without an icon.
            m_bitmap = New Bitmap(My.Resources.cmdComToolSelection_16)
        Catch ex As System.Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    ''' <summary>Is the command enabled?</summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' The combo box may not have existed when OnCreate ran, so every Enabled query retries
            ' until it is found.
            If mCboTools Is Nothing Then mCboTools = cboComTools.GetCboComTools

            If mCboTools Is Nothing Then Return False

            If mCboTools.ToolsEnabled = False Then
                Return False
            End If


            Dim aTool As ElriMexObject.ComToolBase = mCboTools.SelectedTool
            ' Type is a bit set: the And keeps only the ToolSelection bit, so a tool that combines
            ' ToolSelection with other flags still passes.
            If aTool Is Nothing OrElse (aTool.Type And enumComToolType.ToolSelection) = 0 OrElse aTool.GloExclamation > 0 Then
                Return False
            End If

            Return True

        End Get
    End Property

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            mApplication = CType(hook, IApplication)
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If

        ' Fetched whether or not hook is Nothing; a Nothing result here is replaced later by
        ' Enabled.
        mCboTools = cboComTools.GetCboComTools
        mGdObject = ElriMexObject.GetElriMexObject()
    End Sub

    ''' <summary>Operate on the command.</summary>
    Public Overrides Sub OnClick()
        Dim doc As IMxDocument = CType(mApplication.Document, IMxDocument)
        Dim Layer As IFeatureLayer
        Dim focusMap As IMap = doc.FocusMap
        Layer = mGdObject.GetTopMostElriMexLayerWithSelection(focusMap)

        ' When no layer is found, the user gets a resource message and no tool runs.
        If Layer Is Nothing Then
            MsgBox(gElriMex.GetResTerm("comToolMsg_0020001"), vbExclamation, gElriMex.GetResTitle("", Caption))
            Return
        End If

        ' The layer becomes the contents view's selected item before the tool runs on it.
        doc.CurrentContentsView.SelectedItem = Layer
        ' SelectedTool is not checked again here; the click relies on Enabled having required a
        ' non-Nothing selection tool.
        mCboTools.SelectedTool.Execute(Layer)
    End Sub


End Class
