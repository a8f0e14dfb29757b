' Builds a settings submenu for ArcMap with a first command, then a group of open, save and
' save-as commands, then a separate reset command. The shared registration helpers place the class
' in the MxCommandBars category so ArcMap can list it. The caption is looked up from the
' extension's resource terms each time it is read, with no cached reference, so it follows
' whatever extension instance is current.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses

<ComClass(mnuXtnConf.ClassId, mnuXtnConf.InterfaceId, mnuXtnConf.EventsId)> _
<ProgId("ArcMapClassElriMex.mnuXtnConf")> _
Public NotInheritable Class mnuXtnConf
    Inherits BaseMenu

    ''' <summary>
    ''' COM identity read by the ComClass attribute and by the registry key built at registration.
    ''' </summary>
    Public Const ClassId As String = "b7797e53-809f-4944-accb-60a269ee05e9"
    Public Const InterfaceId As String = "1468b2f8-2bff-4738-ae1b-d8486ac40fb9"
    Public Const EventsId As String = "cdcb6819-2bcd-47a5-a4b6-4f2f97ee4581"

    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces yield literal braces around the GUID in the CLSID key path.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Unregister(regKey)

    End Sub

    Public Sub New()
        ' Items are command ProgIDs. Each BeginGroup inserts a separator before the next added
        ' item, giving three groups.
        AddItem("ArcMapClassElriMex.cmdXtnConf")
        BeginGroup()
        AddItem("ArcMapClassElriMex.cmdXtnConfOpen")
        AddItem("ArcMapClassElriMex.cmdXtnConfSave")
        AddItem("ArcMapClassElriMex.cmdXtnConfSaveAs")
        BeginGroup()
        AddItem("ArcMapClassElriMex.cmdXtnConfReset")
    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            ' The caption comes from the extension's resource terms; without the extension the
            ' fixed caption "Settings" is used.
            Dim lElriMexX As ElriMexExtension = ElriMexExtension.GetElriMexExtension
            If lElriMexX Is Nothing Then Return "Settings"
            ' Looks up the resource key ending in _Name, not _Caption as the other menus do.
            Return lElriMexX.GetResTerm("mnuXtnConf_Name")
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            ' Internal identifier, fixed regardless of the translated caption.
            Return "ElriMex_mnuXtnConf"
        End Get
    End Property
End Class
