Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework

''' <summary>
''' Dock window of the show-image tool: the selected objects of a layer and the image of the one
''' chosen, fetched from ElriMex through the tool.
''' </summary>
Public Class OxComToolFrmPicture
    Inherits UserControl

    Friend WithEvents CboObjects As New ComboBox
    Friend ReadOnly PicImage As New PictureBox
    Private mTool As ElriMexObject.ComToolShowImage

    Public Sub New()
        CboObjects.Dock = DockStyle.Top
        CboObjects.DropDownStyle = ComboBoxStyle.DropDownList
        CboObjects.DisplayMember = "Val"
        PicImage.Dock = DockStyle.Fill
        PicImage.SizeMode = PictureBoxSizeMode.Zoom
        Me.Controls.Add(PicImage)
        Me.Controls.Add(CboObjects)
        Me.Size = New Size(300, 300)
    End Sub

    ''' <summary>
    ''' Lists the selected objects of the layer in the picture window, shows the window and the
    ''' image of the first object.
    ''' </summary>
    Friend Shared Sub ShowPicture(ByVal aFLayer As ESRI.ArcGIS.Carto.IFeatureLayer, ByVal aTool As ElriMexObject.ComToolShowImage)
        Dim pUID As UID = New UIDClass
        pUID.Value = "{" & OxComToolFrmPictureDef.ClassId & "}"
        Dim pDockWin As IDockableWindow = CType(gElriMex.Application, IDockableWindowManager).GetDockableWindow(pUID)
        Dim aFrm As OxComToolFrmPicture = CType(pDockWin.UserData, OxComToolFrmPicture)
        Dim aQry As ElriMexQuery = ElriMexQuery.GetQryFromFLayer(aFLayer)
        aFrm.mTool = aTool
        aFrm.CboObjects.Items.Clear()
        For Each aRec As ObjRecord In GetObjList(aFLayer, aQry.FieldNames(ElriMexDatabase.EnumFieldName.InvID))
            aFrm.CboObjects.Items.Add(aRec)
        Next
        pDockWin.Show(True)
        If aFrm.CboObjects.Items.Count > 0 Then aFrm.CboObjects.SelectedIndex = 0
    End Sub

    Private Sub CboObjects_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CboObjects.SelectedIndexChanged
        If CboObjects.SelectedItem Is Nothing Then Return
        PicImage.Image = mTool.GetDrawingImage(CStr(CType(CboObjects.SelectedItem, ObjRecord).Key))
    End Sub
End Class

''' <summary>
''' The dockable window definition of the picture window, shown and hidden by
''' OxFrmComToolPictureCommand.
''' </summary>
<ComClass(OxComToolFrmPictureDef.ClassId, OxComToolFrmPictureDef.InterfaceId, OxComToolFrmPictureDef.EventsId), _
 ProgId("ArcMapClassElriMex.OxComToolFrmPictureDef")> _
Public NotInheritable Class OxComToolFrmPictureDef
    Inherits DockableWindowDef

    Public Const ClassId As String = "f7309da8-9acf-4cbd-afeb-55fb95aa643f"
    Public Const InterfaceId As String = "f7309da8-9acf-4cbd-afeb-55fb95aa6440"
    Public Const EventsId As String = "f7309da8-9acf-4cbd-afeb-55fb95aa6441"

    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        MxDockableWindows.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        MxDockableWindows.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    Public Sub New()
        MyBase.New("comToolText_0016", "ElriMex_OxComToolFrmPicture")
    End Sub

    Protected Overrides Function CreateControl() As Control
        Return New OxComToolFrmPicture
    End Function
End Class
