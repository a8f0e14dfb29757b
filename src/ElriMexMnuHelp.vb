' Defines a help submenu for ArcMap with the minimum-scale query command, then a group with help
' and support, then a group with info. The shared registration helpers add the class to the
' MxCommandBars category so ArcMap can list it. The caption is translated through the extension's
' resource terms, using an extension reference taken at construction and fetched again on demand.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses

<ComClass(ElriMexMnuHelp.ClassId, ElriMexMnuHelp.InterfaceId, ElriMexMnuHelp.EventsId)> _
<ProgId("ArcMapClassElriMex.mnuXtnHelp")> _
Partial Public NotInheritable Class ElriMexMnuHelp
    Inherits BaseMenu

    ''' <summary>
    ''' Nothing if the extension could not be obtained when the menu was built; Caption retries.
    ''' </summary>
    Private mGdExtension As ElriMexExtension

    ''' <summary>
    ''' COM identity used by the ComClass attribute and by the registry key built at registration.
    ''' </summary>
    Public Const ClassId As String = "e0a30dfe-eb45-4e95-8827-e03d73addea5"
    Public Const InterfaceId As String = "201c22da-a27c-4f9a-9de8-18a323998502"
    Public Const EventsId As String = "1b7ac279-e82a-4cea-bbb7-d167f3267b16"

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
        ' The doubled braces emit literal braces, giving a key of the form
        ' HKEY_CLASSES_ROOT\CLSID\{guid}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Unregister(regKey)

    End Sub

    Public Sub New()
        mGdExtension = ElriMexExtension.GetElriMexExtension
        ' Items are named by ProgID; each BeginGroup puts a separator before the next added item.
        AddItem("ArcMapClassElriMex.cmdQryMinScale")
        BeginGroup()
        AddItem("ArcMapClassElriMex.cmdXtnHelp")
        AddItem("ArcMapClassElriMex.cmdXtnSupport")
        BeginGroup()
        AddItem("ArcMapClassElriMex.cmdXtnInfo")
    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            ' Retried because the extension may have loaded after this menu was constructed.
            If mGdExtension Is Nothing Then mGdExtension = ElriMexExtension.GetElriMexExtension
            If Not mGdExtension Is Nothing Then Return mGdExtension.GetResTerm("mnuXtnHelp_Caption")
            ' Fixed caption used only when no extension can be obtained.
            Return "Help"
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "ElriMex_mnuXtnHelp"
        End Get
    End Property
End Class
