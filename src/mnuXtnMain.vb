' Defines the extension's top-level ArcMap menu, which ElriMexToolbar also places as its first
' item. Implementing IRootLevelMenu lets it be used as a root menu. It holds three minimum-scale
' query commands, then the settings submenu, then help and support, then info, with separators
' between the groups. The extension reference is taken at construction and fetched again in
' Caption if still missing, and supplies the translated caption.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses

<ComClass(mnuXtnMain.ClassId, mnuXtnMain.InterfaceId, mnuXtnMain.EventsId)> _
<ProgId("ArcMapClassElriMex.mnuXtnMain")> _
Partial Public NotInheritable Class mnuXtnMain
    Inherits BaseMenu
    Implements ESRI.ArcGIS.Framework.IRootLevelMenu

    ''' <summary>
    ''' Nothing if the extension was unavailable at construction; only Caption reads it.
    ''' </summary>
    Private m_extension As ElriMexExtension

    ''' <summary>
    ''' COM identity read by the ComClass attribute and by the registry key.
    ''' </summary>
    Public Const ClassId As String = "44dead92-45af-46bc-a663-b12bdeeaa19d"
    Public Const InterfaceId As String = "06e65e74-5506-4c20-ad55-d9c098962a7d"
    Public Const EventsId As String = "1c3826cf-dd83-4870-9d10-313be6aca0db"

    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComVisible(False)> _
    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces give literal braces around the GUID in the CLSID key.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Unregister(regKey)
    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            ' The extension may have been unavailable at construction, so it is fetched again.
            ' Without it the fixed caption "ElriMexXtn" is used.
            If m_extension Is Nothing Then m_extension = ElriMexExtension.GetElriMexExtension
            If Not m_extension Is Nothing Then Return m_extension.GetResTerm("mnuXtnMain_Caption")
            Return "ElriMexXtn"
        End Get
    End Property

    Public Sub New()
        ' Obtained before the items are added so Caption can usually translate without a further
        ' lookup.
        m_extension = ElriMexExtension.GetElriMexExtension
        AddItem("ArcMapClassElriMex.cmdQryMinScale")
        AddItem("ArcMapClassElriMex.cmdQryMinScaleClear")
        AddItem("ArcMapClassElriMex.cmdQryMinScaleZoom")
        BeginGroup()
        ' Nests the settings submenu by ProgID, so its entries come from mnuXtnConf's constructor.
        AddItem("ArcMapClassElriMex.mnuXtnConf")
        BeginGroup()
        AddItem("ArcMapClassElriMex.cmdXtnHelp")
        AddItem("ArcMapClassElriMex.cmdXtnSupport")
        ' Separates the info command from help and support, matching the grouping in
        ' ElriMexMnuHelp.
        BeginGroup()
        AddItem("ArcMapClassElriMex.cmdXtnInfo")
    End Sub

End Class
