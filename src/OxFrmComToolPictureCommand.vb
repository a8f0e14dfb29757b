' Provides an ArcMap command that shows or hides the dockable window whose GUID is
' OxComToolFrmPictureDef.ClassId. The COM registration functions add the class to the ArcMap
' command category in the registry. When the framework calls OnCreate with the application hook,
' the command asks the application's dockable window manager for that window and enables itself
' only if one is returned. OnClick then toggles the window's visibility, and Checked reports it.
' The cached window reference is the state these methods share, so OnCreate must run before a
' click can do anything.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.esriSystem
Imports System.Diagnostics

<ComClass(OxFrmComToolPictureCommand.ClassId, OxFrmComToolPictureCommand.InterfaceId, OxFrmComToolPictureCommand.EventsId), _
 ProgId("ArcMapClassElriMex.OxFrmComToolPictureCommand")> _
Public NotInheritable Class OxFrmComToolPictureCommand
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "050ab994-445f-42df-ba27-4f45822f3385"
    Public Const InterfaceId As String = "d301e381-bc17-453c-8e14-01f65ad8d156"
    Public Const EventsId As String = "54916ddc-8d38-4a9c-b4c5-4c79bf97848d"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Builds the CLSID registry path with the type's GUID wrapped in braces; the doubled
        ' braces in the format string produce literal braces.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

#Region "Class Building Code"

    Private m_application As IApplication
    Private m_dockableWindow As IDockableWindow
    ''' <summary>
    ''' Wraps the dockable window's ClassId in braces, the GUID form that SetupDockableWindow
    ''' assigns to the UID value.
    ''' </summary>
    Private Const DockableWindowGuid As String = "{" & OxComToolFrmPictureDef.ClassId & "}"

    ' Return Image: change bitmap name if you copy this source into different class
    ' should be 16x16
    Public Sub New()
        m_category = "DeveloperTemplate" ' localizable text
        m_caption = "Show/Hide Window" ' localizable text 
        m_message = "Command toggles dockable window visibility (VB.Net)" ' localizable text 
        m_toolTip = "Toggle Dockable Window (VB.Net)" ' localizable text 
        m_name = "DeveloperTemplate_OxFrmComToolPictureCommand" 'unique id, non-localizable (e.g. "MyCategory_MyCommand")

        ' If the embedded bitmap named after the class, here OxFrmComToolPictureCommand.bmp,
        ' cannot be loaded, the error is only traced, so construction still succeeds without an
        ' icon.
        Try
            Dim bmpName As String = Me.GetType.Name & ".bmp"
            Me.m_bitmap = New System.Drawing.Bitmap(Me.GetType, bmpName)
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook IsNot Nothing Then
            m_application = CType(hook, ESRI.ArcGIS.Framework.IApplication)
        End If

        'Disable if it is not ArcMap
        If m_application IsNot Nothing Then
            SetupDockableWindow()
            ' The command is enabled only when the manager returned a window for the GUID.
            m_enabled = (m_dockableWindow IsNot Nothing)
        Else
            m_enabled = False
        End If
    End Sub

    Public Overrides Sub OnClick()
        If m_dockableWindow Is Nothing Then Exit Sub
        If m_dockableWindow.IsVisible Then
            m_dockableWindow.Show(False)
        Else
            m_dockableWindow.Show(True)
        End If

        ' Reads visibility back after Show instead of assuming that the toggle took effect.
        m_checked = m_dockableWindow.IsVisible
    End Sub

    Public Overrides ReadOnly Property Checked() As Boolean
        Get
            ' Computed from the window on each read, so the checked state follows visibility
            ' changes made outside this command.
            If (m_dockableWindow Is Nothing OrElse Not m_dockableWindow.IsVisible) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Caches the window once it has been found; if none was found, a later call repeats the
    ''' lookup.
    ''' </summary>
    Private Sub SetupDockableWindow()
        ' Do nothing if already set up
        If Not m_dockableWindow Is Nothing Then Exit Sub

        'Get the dockable window manager and request the dockable window specified by the guid
        Dim dockWinMgr As IDockableWindowManager = CType(m_application, IDockableWindowManager)

        ' If no window comes back, m_dockableWindow stays Nothing and OnCreate leaves the command
        ' disabled.
        If Not dockWinMgr Is Nothing Then
            ' Get the UID of your dockable window
            Dim pUIDWin As UID = New UIDClass
            pUIDWin.Value = DockableWindowGuid
            m_dockableWindow = dockWinMgr.GetDockableWindow(pUIDWin)
        End If
    End Sub

#End Region

End Class
