Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

''' <summary>
''' ArcMap command that picks the layout file (*.glo) of the tool selected in cboComTools; it is
''' kept in the tool's settings (ComToolBase.Layout). Enabled for tools that need a layout.
''' </summary>
<ComClass(cmdComToolLayout.ClassId, cmdComToolLayout.InterfaceId, cmdComToolLayout.EventsId), _
 ProgId("ArcMapClassElriMex.cmdComToolLayout")> _
Public NotInheritable Class cmdComToolLayout
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' The ComClass attribute uses these three GUIDs as the COM class, interface and event
    ''' identities. Registration writes its key under ClassId's CLSID, so changing ClassId registers
    ''' a different class.
    ''' </summary>
    Public Const ClassId As String = "b52f7a4d-6e3c-4c9f-8f18-7d2e3a4b5c61"
    Public Const InterfaceId As String = "b52f7a4d-6e3c-4c9f-8f18-7d2e3a4b5c62"
    Public Const EventsId As String = "b52f7a4d-6e3c-4c9f-8f18-7d2e3a4b5c63"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' The doubled braces are escaped literals, so the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{b52f7a4d-6e3c-4c9f-8f18-7d2e3a4b5c61}. MxCommands files the
        ' class under that key in ArcMap's command category.
        MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Builds the same key as RegisterFunction, so the category entry is removed again.
        MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub
#End Region

    Public Sub New()
        ' The extension can be absent at construction. In that case caption, message and tooltip
        ' keep BaseCommand's values, and only category and name are set.
        Dim xtn As ElriMexExtension = ElriMexExtension.GetElriMexExtension
        m_category = "ElriMex"
        If xtn IsNot Nothing Then
            m_caption = xtn.GetResTerm("cmdComToolLayout_Caption")
            m_message = xtn.GetResTerm("cmdComToolLayout_Message")
            m_toolTip = xtn.GetResTerm("cmdComToolLayout_ToolTip")
        End If
        m_name = "ElriMex_cmdComToolLayout"
        ' A missing or unreadable bitmap only writes a trace line. The command is still built,
        ' without a face.
        Try
            m_bitmap = My.Resources.cmdComToolLayout_16
        Catch ex As System.Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' Only an ArcMap hook enables the command. A Nothing hook leaves m_enabled as it was.
        If hook IsNot Nothing Then m_enabled = TypeOf hook Is IMxApplication
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Dim aCbo As cboComTools = cboComTools.GetCboComTools
            ' OrElse stops at the first test that fails, so SelectedTool is read only once the
            ' combo exists and its tools are enabled.
            If Not m_enabled OrElse aCbo Is Nothing OrElse Not aCbo.ToolsEnabled OrElse aCbo.SelectedTool Is Nothing Then Return False
            ' GloExclamation is -1 for tools without a layout.
            Return aCbo.SelectedTool.GloExclamation >= 0
        End Get
    End Property

    Public Overrides Sub OnClick()
        ' Reads the combo and its tool without checks. It relies on Enabled having returned True
        ' before the click.
        Dim aTool As ElriMexObject.ComToolBase = cboComTools.GetCboComTools.SelectedTool
        Dim pGxDialog As IGxDialog = New GxDialogClass
        Dim pEnumGxObject As IEnumGxObject = Nothing
        pGxDialog.ObjectFilter = New GxFilterFileElriMexLayouts
        pGxDialog.AllowMultiSelect = False
        pGxDialog.RememberLocation = True
        pGxDialog.Title = gElriMex.GetResTitle("", aTool.Text)
        ' With no layout yet, the dialog opens where RememberLocation left it; otherwise it opens
        ' in the folder of the current layout file.
        If aTool.Layout <> "" Then pGxDialog.StartingLocation = IO.Path.GetDirectoryName(aTool.Layout)
        ' DoModalOpen returns False on cancel and leaves Layout unchanged. With multi-select off,
        ' Next gives the one chosen file, and its full path becomes the tool's layout.
        If pGxDialog.DoModalOpen(0, pEnumGxObject) Then aTool.Layout = pEnumGxObject.Next.FullName
    End Sub
End Class
