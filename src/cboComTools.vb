Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI

''' <summary>
''' Toolbar combo box listing the COM tools of ElriMexObject.Tools. The selected tool is what
''' cmdComToolSelection, cmdComToolHotlink and cmdComToolLayout act on; its Desc is kept in the
''' setting comToolDescSelected. The tools are listed and usable once ElriMex is connected.
''' </summary>
<ComClass(cboComTools.ClassId, cboComTools.InterfaceId, cboComTools.EventsId), _
 ProgId("ArcMapClassElriMex.cboComTools")> _
Public NotInheritable Class cboComTools
    Inherits BaseCommand
    Implements IToolControl

#Region "COM GUIDs"
    Public Const ClassId As String = "a41e6f3c-5d2b-4b8e-9e07-6c1d2f3a4b51"
    Public Const InterfaceId As String = "a41e6f3c-5d2b-4b8e-9e07-6c1d2f3a4b52"
    Public Const EventsId As String = "a41e6f3c-5d2b-4b8e-9e07-6c1d2f3a4b53"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub
#End Region

    ''' <summary>The combo box the host has created last.</summary>
    Private Shared sCboComTools As cboComTools
    Private WithEvents mCbo As New ComboBox

    Public Sub New()
        Dim xtn As ElriMexExtension = ElriMexExtension.GetElriMexExtension
        m_category = "ElriMex"
        If xtn IsNot Nothing Then
            m_caption = xtn.GetResTerm("cboComTools_Caption")
            m_message = xtn.GetResTerm("cboComTools_Message")
            m_toolTip = xtn.GetResTerm("cboComTools_ToolTip")
        End If
        m_name = "ElriMex_cboComTools"
        mCbo.DropDownStyle = ComboBoxStyle.DropDownList
        mCbo.DisplayMember = "Text"
        mCbo.Width = 200
    End Sub

    Friend Shared Function GetCboComTools() As cboComTools
        Return sCboComTools
    End Function

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then Return
        m_enabled = TypeOf hook Is IMxApplication
        sCboComTools = Me
    End Sub

    ''' <summary>
    ''' Lists the available tools and selects the one of the setting comToolDescSelected. Whether a
    ''' tool is available depends on the ElriMex licence, so this runs once ElriMex is connected.
    ''' </summary>
    Private Sub FillTools()
        Dim aSelected As Integer = CInt(ElriMexXtn.ocSettings.GetProperty("comToolDescSelected"))
        For Each aTool As ElriMexObject.ComToolBase In gElriMex.App.Tools
            If Not aTool.IsAvailable Then Continue For
            mCbo.Items.Add(aTool)
            If aTool.Desc = aSelected Then mCbo.SelectedItem = aTool
        Next
        If mCbo.SelectedIndex < 0 AndAlso mCbo.Items.Count > 0 Then mCbo.SelectedIndex = 0
    End Sub

    ''' <summary>True while ElriMex is connected.</summary>
    Friend ReadOnly Property ToolsEnabled() As Boolean
        Get
            Return gElriMex.App.ComState = ElriMex.enumProgState.Connected
        End Get
    End Property

    Friend ReadOnly Property SelectedTool() As ElriMexObject.ComToolBase
        Get
            Return TryCast(mCbo.SelectedItem, ElriMexObject.ComToolBase)
        End Get
    End Property

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            mCbo.Enabled = m_enabled AndAlso ToolsEnabled
            If mCbo.Enabled AndAlso mCbo.Items.Count = 0 Then FillTools()
            Return mCbo.Enabled
        End Get
    End Property

    Public ReadOnly Property hWnd() As Integer Implements IToolControl.hWnd
        Get
            Return mCbo.Handle.ToInt32
        End Get
    End Property

    Private Sub mCbo_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles mCbo.SelectedIndexChanged
        If SelectedTool IsNot Nothing Then ElriMexXtn.ocSettings.SetProperty("comToolDescSelected", SelectedTool.Desc)
    End Sub
End Class
