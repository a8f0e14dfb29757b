Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework

''' <summary>
''' ArcMap command that shows or hides the ElriMex dock window with the database tree (DockWinDef).
''' </summary>
<ComClass(ElriMexCommand.ClassId, ElriMexCommand.InterfaceId, ElriMexCommand.EventsId), _
 ProgId("ArcMapClassElriMex.ElriMexCommand")> _
Public NotInheritable Class ElriMexCommand
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' COM identities of the command; the class ID is written under CLSID on registration.
    ''' </summary>
    Public Const ClassId As String = "5c1f0d8e-3a2b-4c7e-9f61-2d4b8a9e0c11"
    Public Const InterfaceId As String = "5c1f0d8e-3a2b-4c7e-9f61-2d4b8a9e0c12"
    Public Const EventsId As String = "5c1f0d8e-3a2b-4c7e-9f61-2d4b8a9e0c13"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Same key format as DockWinDef, but registered in ArcMap's command category.
        MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub
#End Region

    Private m_application As IApplication
    Private m_dockableWindow As IDockableWindow

    Public Sub New()
        Dim xtn As ElriMexExtension = ElriMexExtension.GetElriMexExtension
        m_category = "ElriMex"
        ' Without the extension at construction, caption, message and tooltip stay unset.
        If xtn IsNot Nothing Then
            m_caption = xtn.GetResTerm("ElriMexCommand_Caption")
            m_message = xtn.GetResTerm("ElriMexCommand_Message")
            m_toolTip = xtn.GetResTerm("ElriMexCommand_ToolTip")
        End If
        m_name = "ElriMex_ElriMexCommand"
        ' A missing bitmap resource is only traced; the command is still created.
        Try
            m_bitmap = My.Resources.ElriMexCommand_16
        Catch ex As System.Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' With no hook, the window stays Nothing, so Checked is False and OnClick does nothing.
        If hook Is Nothing Then Return
        m_application = CType(hook, IApplication)
        ' Enabled only when hosted by ArcMap.
        m_enabled = TypeOf hook Is IMxApplication
        Dim pUID As UID = New UIDClass
        ' The ProgId of DockWinDef, so the host returns that window.
        pUID.Value = "ArcMapClassElriMex.DockWinDef"
        m_dockableWindow = CType(m_application, IDockableWindowManager).GetDockableWindow(pUID)
    End Sub

    Public Overrides ReadOnly Property Checked() As Boolean
        Get
            ' The check mark mirrors the window's visibility.
            Return m_dockableWindow IsNot Nothing AndAlso m_dockableWindow.IsVisible
        End Get
    End Property

    Public Overrides Sub OnClick()
        If m_dockableWindow Is Nothing Then Return
        ' Toggles visibility: a hidden window is shown, a visible one hidden.
        m_dockableWindow.Show(Not m_dockableWindow.IsVisible)
    End Sub
End Class
