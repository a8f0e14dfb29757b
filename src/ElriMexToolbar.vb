#Region "Namespaces"
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.Version
Imports ESRI.ArcGIS.DataSourcesGDB
#End Region

''' <summary>
''' Toolbar definition whose items come from mItemLst. ArcMap queries them through ItemCount and
''' GetItemInfo.
''' </summary>
<ComClass(ElriMexToolbar.ClassId, ElriMexToolbar.InterfaceId, ElriMexToolbar.EventsId)> _
<ProgId("ArcMapClassElriMex.ElriMexToolbar")> _
Public NotInheritable Class ElriMexToolbar
    Inherits BaseCommandBar
    Implements IToolBarDef

    ''' <summary>
    ''' Each entry pairs an item's ProgID with a flag. True starts a new group, so a separator
    ''' precedes that item.
    ''' </summary>
    Private mItemLst As New List(Of KeyValuePair(Of String, Boolean))
    Private mMnuMain As mnuXtnMain

#Region "COM GUIDs"
    ' These GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "1F7D282C-96E5-471E-948C-AF3B99C3412C"
    Public Const InterfaceId As String = "F55657C3-7549-4F32-AA6F-9EE165560ABD"
    Public Const EventsId As String = "B113C7CF-50AA-437A-B6AB-ADAD74D9D1A1"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration - 
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Registration in the ArcMap command bars category is what makes the toolbar available
        ' in ArcMap.
        MxCommandBars.Register(regKey)


    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration - 
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Unregister(regKey)

    End Sub

#End Region
#End Region

    Public Sub New()
        mItemLst.Clear()
        ' List order is toolbar order: position 0 is the main menu.
        mItemLst.Add(New KeyValuePair(Of String, Boolean)("ArcMapClassElriMex.mnuXtnMain", False))
        mItemLst.Add(New KeyValuePair(Of String, Boolean)("ArcMapClassElriMex.ElriMexCommand", False))
        mItemLst.Add(New KeyValuePair(Of String, Boolean)("ArcMapClassElriMex.cmdQryExtentUpdate", False))
        ' The only True flag, so a single separator falls between cmdQryExtentUpdate and
        ' ElriMexCommandApp.
        mItemLst.Add(New KeyValuePair(Of String, Boolean)("ArcMapClassElriMex.ElriMexCommandApp", True))
        mItemLst.Add(New KeyValuePair(Of String, Boolean)("ArcMapClassElriMex.cboComTools", False))
        mItemLst.Add(New KeyValuePair(Of String, Boolean)("ArcMapClassElriMex.cmdComToolLayout", False))
        mItemLst.Add(New KeyValuePair(Of String, Boolean)("ArcMapClassElriMex.cmdComToolSelection", False))
        mItemLst.Add(New KeyValuePair(Of String, Boolean)("ArcMapClassElriMex.cmdComToolHotlink", False))
    End Sub

    Public ReadOnly Property Caption() As String Implements IToolBarDef.Caption
        Get
            ' A fixed caption, not a localised resource term as the menus use.
            Return "ElriMex Toolbar"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IToolBarDef.Name
        Get
            Return "ElriMexToolbar"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IToolBarDef.GetItemInfo
        ' ArcMap passes pos from 0 to ItemCount - 1. A value outside that range makes the list
        ' indexer throw ArgumentOutOfRangeException.
        itemDef.ID = mItemLst(pos).Key
        itemDef.Group = mItemLst(pos).Value
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements IToolBarDef.ItemCount
        Get
            ' Derived from the list, so adding or removing an entry in the constructor needs
            ' no other change.
            Return mItemLst.Count
        End Get
    End Property

End Class
