Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports EnumDesc = ArcMapClassElriMex.ElriMexQuery.EnumDesc

''' <summary>
''' The ElriMex dock window: the tree of the used databases with their projects and queries.
''' Each node's Tag is the IElriMexTreeNode it shows (class subnodes hold their EnumDesc); expand,
''' click, double click and the context menus hand on to it. The background menu lists the
''' configured databases not yet used, and adding one from a file.
''' </summary>
Partial Public Class DockWin

    ''' <summary>
    ''' Designer controls exist only after InitializeComponent; TreeImage reads the image list of
    ''' the tree it sets up.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Tree"
    Private Sub DockWin_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' The first load builds the tree and selects the first database node; with no used
        ' database there is no node 0, so nothing is selected.
        TVwDatabases_Refresh(0)
    End Sub

    ''' <summary>
    ''' Rebuilds the tree from the used databases and the add menu from the others; the root node
    ''' at aSelected is selected afterwards.
    ''' </summary>
    Friend Sub TVwDatabases_Refresh(ByVal aSelected As Integer)
        ' Painting is suspended until EndUpdate at the end, while all nodes and add-menu items are
        ' rebuilt.
        TVwDatabases.BeginUpdate()
        TVwDatabases.Nodes.Clear()
        ConMenDatabaseAdd.Items.Clear()
        ' Each database lands either as a tree node (used) or as an add-menu item (not used),
        ' never both.
        For Each aDatabase As ElriMexDatabase In gElriMex.Databases
            If (aDatabase.State And ElriMexDatabase.EnumState.DbsUsed) <> 0 Then
                TVwDatabases_UpdateNode(aDatabase)
            Else
                Dim aItem As ToolStripItem = ConMenDatabaseAdd.Items.Add(aDatabase.Name, TreeImage(ImgElriMex_16.Database), AddressOf MnuDbsAdd_Click)
                ' The GUID as Name lets ConMenDatabaseAdd_RemoveItem find the item by key; the Tag
                ' hands the database to MnuDbsAdd_Click.
                aItem.Name = aDatabase.GUID
                aItem.Tag = aDatabase
            End If
        Next
        ' The separator appears only when at least one database item precedes the add-from-file
        ' entry.
        If ConMenDatabaseAdd.Items.Count > 0 Then ConMenDatabaseAdd.Items.Add(New ToolStripSeparator)
        ConMenDatabaseAdd.Items.Add(gElriMex.GetResTerm("dbsTNodeAdd"), TreeImage(ImgElriMex_16.DatabaseAdd), AddressOf MnuDbsAddFile_Click)
        ' Callers pass the node count from before the refresh, which names the last node once one
        ' was added: 3 nodes before, 4 after, index 3 selects the fourth.
        If aSelected >= 0 AndAlso aSelected < TVwDatabases.Nodes.Count Then TVwDatabases.SelectedNode = TVwDatabases.Nodes(aSelected)
        TVwDatabases.EndUpdate()
    End Sub

    ''' <summary>
    ''' Adds or renews the node of a database: its class subnodes, and once it is open its projects
    ''' and its own queries.
    ''' </summary>
    Friend Sub TVwDatabases_UpdateNode(ByVal aDatabase As ElriMexDatabase)
        ' A fresh node is built each time; for an existing node only text, icons and children are
        ' copied over, so the node object keeps its place in the tree.
        Dim aNew As TreeNode = aDatabase.GetNode()
        ' Database nodes are keyed by GUID, as GetNode sets Name to it.
        Dim aIdx As Integer = TVwDatabases.Nodes.IndexOfKey(aDatabase.GUID)
        Dim aNode As TreeNode
        If aIdx < 0 Then
            aNode = aNew
            TVwDatabases.Nodes.Add(aNode)
        Else
            aNode = TVwDatabases.Nodes(aIdx)
            aNode.Text = aNew.Text
            aNode.ImageIndex = aNew.ImageIndex
            aNode.SelectedImageIndex = aNew.SelectedImageIndex
            aNode.Nodes.Clear()
            ' The snapshot list is needed because Remove changes aNew.Nodes during the loop; each
            ' subnode must leave its old parent before it is added elsewhere.
            For Each aSub As TreeNode In aNew.Nodes.Cast(Of TreeNode).ToList
                aSub.Remove()
                aNode.Nodes.Add(aSub)
            Next
        End If
        ' Projects and queries appear only once the database is open; a used but closed database
        ' shows just its class subnodes.
        If (aDatabase.State And ElriMexDatabase.EnumState.DbsOpen) <> 0 Then
            For Each aProject As ElriMexProject In aDatabase.Projects
                aNode.Nodes.Add(aProject.GetNode())
            Next
            ' Project nodes are appended after the class subnodes; UpdateQryTree fills only the
            ' EnumDesc-tagged subnodes and skips them.
            TVwDatabases_UpdateQryTree(aNode, EnumDesc.None)
        End If
    End Sub

    ''' <summary>
    ''' Removes by GUID key; nothing happens when no such node exists.
    ''' </summary>
    Friend Sub TVwDatabases_RemoveNode(ByVal aDatabase As ElriMexDatabase)
        TVwDatabases.Nodes.RemoveByKey(aDatabase.GUID)
    End Sub

    ''' <summary>
    ''' Fills the class subnodes of a database or project node (all, or the class of aQryDesc) with
    ''' the nodes of its queries of that class.
    ''' </summary>
    Friend Sub TVwDatabases_UpdateQryTree(ByVal aNode As TreeNode, ByVal aQryDesc As EnumDesc)
        ' The Tag is a database or a project, read late-bound, so it must expose PrjID and
        ' Database; for a database these are "DBDEF" and itself.
        Dim aOwner As Object = aNode.Tag
        Dim aPrjID As String = aOwner.PrjID
        Dim aDatabase As ElriMexDatabase = aOwner.Database
        For Each aSub As TreeNode In aNode.Nodes
            ' Project nodes and other non-class subnodes are skipped.
            If Not TypeOf aSub.Tag Is EnumDesc Then Continue For
            Dim aCls As EnumDesc = CType(aSub.Tag, EnumDesc)
            ' With a descriptor, only the subnode of its masked class is refilled, e.g. an
            ' XtnQuery descriptor refills just the XtnClass subnode; EnumDesc.None refills all.
            If aQryDesc <> EnumDesc.None AndAlso (aQryDesc And EnumDesc.ClsMask) <> aCls Then Continue For
            aSub.Nodes.Clear()
            ' A query is listed when both its PrjID and its masked class match the owner and the
            ' subnode.
            For Each aQuery As ElriMexQuery In aDatabase.Queries.FindAll(Function(qry) qry.PrjID = aPrjID AndAlso (qry.QryDesc And EnumDesc.ClsMask) = aCls)
                aSub.Nodes.Add(aQuery.GetNode())
            Next
        Next
    End Sub

    ''' <summary>
    ''' Counterpart of the item Name set in TVwDatabases_Refresh.
    ''' </summary>
    Friend Sub ConMenDatabaseAdd_RemoveItem(ByVal aDatabase As ElriMexDatabase)
        ConMenDatabaseAdd.Items.RemoveByKey(aDatabase.GUID)
    End Sub

    Private Sub TVwDatabases_BeforeExpand(ByVal sender As Object, ByVal e As TreeViewCancelEventArgs) Handles TVwDatabases.BeforeExpand
        Dim aItem As IElriMexTreeNode = TryCast(e.Node.Tag, IElriMexTreeNode)
        If aItem Is Nothing Then Return
        ' OnBeforeExpand may open a database; Finally restores the cursor even when opening
        ' throws.
        Me.Cursor = Cursors.WaitCursor
        Try
            ' A non-zero result cancels expansion; a database returns 1 when it is still not open,
            ' so its node stays closed.
            e.Cancel = (aItem.OnBeforeExpand(e.Node) <> 0)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub TVwDatabases_NodeMouseClick(ByVal sender As Object, ByVal e As TreeNodeMouseClickEventArgs) Handles TVwDatabases.NodeMouseClick
        ' Selecting first lets OnClick and the context menu handlers read this node through
        ' SelectedNode.
        TVwDatabases.SelectedNode = e.Node
        Dim aItem As IElriMexTreeNode = TryCast(e.Node.Tag, IElriMexTreeNode)
        If aItem IsNot Nothing Then aItem.OnClick(e.Node)
    End Sub

    ''' <summary>A right-click selects the node under the mouse at once: under Mono its menu opens before NodeMouseClick.</summary>
    Private Sub TVwDatabases_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles TVwDatabases.MouseDown
        ' GetNodeAt gives Nothing over empty space, which leaves the selection unchanged.
        Dim aNode As TreeNode = TVwDatabases.GetNodeAt(e.Location)
        If e.Button = MouseButtons.Right AndAlso aNode IsNot Nothing Then TVwDatabases.SelectedNode = aNode
    End Sub

    Private Sub TVwDatabases_NodeMouseDoubleClick(ByVal sender As Object, ByVal e As TreeNodeMouseClickEventArgs) Handles TVwDatabases.NodeMouseDoubleClick
        Dim aItem As IElriMexTreeNode = TryCast(e.Node.Tag, IElriMexTreeNode)
        ' For a query this is the same call the Load menu entry makes.
        If aItem IsNot Nothing Then aItem.OnDoubleClick(e.Node)
    End Sub

    ''' <summary>An image of the tree's image list (made once in InitializeComponent).</summary>
    Private Function TreeImage(ByVal aImg As ImgElriMex_16) As Image
        ' The enum value is used as the index into the image list, so enum order and image order
        ' must agree.
        Return TVwDatabases.ImageList.Images(aImg)
    End Function
#End Region

#Region "Context menus"
    ''' <summary>The node that the selected node belongs to: database or project.</summary>
    Private Function OwnerNode() As TreeNode
        ' Walks up from the selection, e.g. query node, then class subnode, then its database or
        ' project node; Nothing when nothing is selected or no owner is found.
        Dim aNode As TreeNode = TVwDatabases.SelectedNode
        While aNode IsNot Nothing AndAlso Not (TypeOf aNode.Tag Is ElriMexDatabase OrElse TypeOf aNode.Tag Is ElriMexProject)
            aNode = aNode.Parent
        End While
        Return aNode
    End Function

    Private Function SelectedQuery() As ElriMexQuery
        If TVwDatabases.SelectedNode Is Nothing Then Return Nothing
        ' Nothing for class subnodes and owner nodes, whose tags are not queries.
        Return TryCast(TVwDatabases.SelectedNode.Tag, ElriMexQuery)
    End Function

    Private Sub ConMenQuery_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ConMenQuery.Opening
        Dim aQuery As ElriMexQuery = SelectedQuery()
        ' Descriptors are compared for exact equality, so only these four enable Load, Load with
        ' layer and Copy.
        Dim aLoad As Boolean = aQuery IsNot Nothing AndAlso Array.IndexOf({EnumDesc.LocGType, EnumDesc.GlqGType, EnumDesc.MesGType, EnumDesc.XtnQuery}, aQuery.QryDesc) >= 0
        MnuQryLoad.Enabled = aLoad
        MnuQryLoadLyr.Enabled = aLoad
        MnuQryCopy.Enabled = aLoad
        MnuQryEdit.Enabled = aQuery IsNot Nothing AndAlso aQuery.QryDesc = EnumDesc.XtnQuery
        ' Removal is offered for extension queries and for queries carrying the atMXD state flag.
        MnuQryRemove.Enabled = aQuery IsNot Nothing AndAlso (aQuery.QryDesc = EnumDesc.XtnQuery OrElse (aQuery.State And ElriMexQuery.EnumState.atMXD) <> 0)
        MnuQryProperties.Enabled = aQuery IsNot Nothing
        ' The layer files of the user's and the configuration's layer folders.
        MnuQryLoadLyr.DropDownItems.Clear()
        ' Rebuilt on every opening, user layer files first, then configuration files; each Tag
        ' holds the full path for MnuQryLoadLyr_Click.
        For Each aFile As IO.FileInfo In ElriMexXtn.ocSettings.GetUserLyrFiles.Concat(ElriMexXtn.ocSettings.GetConfLyrFiles)
            MnuQryLoadLyr.DropDownItems.Add(aFile.Name, Nothing, AddressOf MnuQryLoadLyr_Click).Tag = aFile.FullName
        Next
        ' Replaces the earlier setting: the layer submenu is also disabled when no layer file was
        ' found.
        MnuQryLoadLyr.Enabled = aLoad AndAlso MnuQryLoadLyr.DropDownItems.Count > 0
    End Sub

    Private Sub MnuDbsAdd_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim aDatabase As ElriMexDatabase = CType(CType(sender, ToolStripItem).Tag, ElriMexDatabase)
        ' Marking the database used moves it from the add menu into the tree on refresh.
        aDatabase.setState(ElriMexDatabase.EnumState.DbsUsed)
        TVwDatabases_Refresh(TVwDatabases.Nodes.Count)
    End Sub

    Private Sub MnuDbsAddFile_Click(ByVal sender As Object, ByVal e As EventArgs)
        Using aDlg As New OpenFileDialog
            aDlg.Title = gElriMex.GetResTitle("dbsTNodeAdd", "")
            aDlg.Filter = "ElriMex Database (*.mdb;*.accdb;*.sdf;*.udl)|*.mdb;*.accdb;*.sdf;*.udl|*.*|*.*"
            ' Cancelling returns before anything is added or refreshed; Using disposes the dialog
            ' either way.
            If aDlg.ShowDialog() <> DialogResult.OK Then Return
            ' AddFromFile appends the new database to the list as used, so it becomes the last
            ' tree node and the refresh below selects it.
            gElriMex.Databases.AddFromFile(aDlg.FileName)
        End Using
        TVwDatabases_Refresh(TVwDatabases.Nodes.Count)
    End Sub

    Private Sub MnuDbsRemove_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim aNode As TreeNode = OwnerNode()
        ' Only a database owner can be dropped; from within a project node nothing happens.
        If aNode Is Nothing OrElse Not TypeOf aNode.Tag Is ElriMexDatabase Then Return
        ' Clearing DbsUsed puts the database back into the add menu on refresh, and node 0 is
        ' selected.
        CType(aNode.Tag, ElriMexDatabase).resetState(ElriMexDatabase.EnumState.DbsUsed)
        TVwDatabases_Refresh(0)
    End Sub

    Private Sub MnuProperties_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim aItem As IElriMexTreeNode = TryCast(TVwDatabases.SelectedNode.Tag, IElriMexTreeNode)
        ' Class subnodes carry an EnumDesc rather than a tree node object, so the dialog falls
        ' back to their database or project.
        If aItem Is Nothing Then aItem = CType(OwnerNode().Tag, IElriMexTreeNode)
        aItem.ShowFrmProperty()
        ' The dialog may change the query's label, so the node text is renewed.
        If TypeOf aItem Is ElriMexQuery Then TVwDatabases.SelectedNode.Text = CType(aItem, ElriMexQuery).Label
    End Sub

    Private Sub MnuPrjSelectLocation_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' For a database OnAppSelectLocation does nothing.
        CType(OwnerNode().Tag, IElriMexTreeNode).OnAppSelectLocation()
    End Sub

    Private Sub MnuQryNew_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim aNode As TreeNode = OwnerNode()
        If aNode Is Nothing Then Return
        Dim aOwner As Object = aNode.Tag
        ' The owner is read late-bound; the new extension query gets the owner's database, project
        ' ID and label.
        Dim aQuery As New ElriMexQuery(aOwner.Database, aOwner.PrjID, aOwner.Label, EnumDesc.XtnQuery)
        ' Only the XtnClass subnode is refilled, the class of the query just created.
        TVwDatabases_UpdateQryTree(aNode, EnumDesc.XtnClass)
    End Sub

    Private Sub MnuQryLoad_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Same path as a double click on the query node.
        SelectedQuery.OnDoubleClick(TVwDatabases.SelectedNode)
    End Sub

    Private Sub MnuQryLoadLyr_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' The Tag holds the full path of the chosen layer file; only GoQueryUpdateException is
            ' shown as a message, other exceptions pass on.
            SelectedQuery.CreateFLayer(CStr(CType(sender, ToolStripItem).Tag))
        Catch ex As GoQueryUpdateException
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, gElriMex.GetResTitle("dlgTitel_Qry_GeomError", ""))
        End Try
    End Sub

    Private Sub MnuQryCopy_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The copy is shown under XtnClass, the only subnode refilled here.
        Dim aQuery As New ElriMexQuery(SelectedQuery)
        TVwDatabases_UpdateQryTree(OwnerNode, EnumDesc.XtnClass)
    End Sub

    Private Sub MnuQryEdit_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Edit opens the same properties dialog as Properties.
        MnuProperties_Click(sender, e)
    End Sub

    Private Sub MnuQryRemove_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim aQuery As ElriMexQuery = SelectedQuery()
        aQuery.Remove()
        ' The removed query's descriptor picks which class subnode is rebuilt.
        TVwDatabases_UpdateQryTree(OwnerNode, aQuery.QryDesc)
    End Sub
#End Region

End Class

''' <summary>
''' The dockable window definition the host creates the ElriMex dock window from
''' (UID "ArcMapClassElriMex.DockWinDef").
''' </summary>
<ComClass(DockWinDef.ClassId, DockWinDef.InterfaceId, DockWinDef.EventsId), _
 ProgId("ArcMapClassElriMex.DockWinDef")> _
Public NotInheritable Class DockWinDef
    Inherits DockableWindowDef

    ''' <summary>
    ''' COM identities of the window definition; the class ID is what RegisterFunction writes under
    ''' CLSID.
    ''' </summary>
    Public Const ClassId As String = "7e3b9a51-2c4d-4f6e-8a1b-3d5c7e9f0a31"
    Public Const InterfaceId As String = "7e3b9a51-2c4d-4f6e-8a1b-3d5c7e9f0a32"
    Public Const EventsId As String = "7e3b9a51-2c4d-4f6e-8a1b-3d5c7e9f0a33"

    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' The doubled braces yield literal ones, e.g.
        ' "HKEY_CLASSES_ROOT\CLSID\{7e3b9a51-2c4d-4f6e-8a1b-3d5c7e9f0a31}", registered in ArcMap's
        ' dockable window category.
        MxDockableWindows.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        MxDockableWindows.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    Public Sub New()
        ' The first argument is a resource key resolved by Caption; the second is the fixed window
        ' name.
        MyBase.New("ElriMexCommand_Caption", "ElriMex_DockWin")
    End Sub

    Protected Overrides Function CreateControl() As Control
        ' Called once per window, from OnCreate.
        Return New DockWin
    End Function
End Class

''' <summary>
''' Base of the plug-in's dockable window definitions: the host creates the control once (OnCreate)
''' and reaches it through UserData; the caption is a resource term.
''' </summary>
Public MustInherit Class DockableWindowDef
    Implements IDockableWindowDef

    ''' <summary>
    ''' Resolved through gElriMex on each read of Caption.
    ''' </summary>
    Private ReadOnly mCaptionKey As String
    Private ReadOnly mName As String
    ''' <summary>
    ''' Set in OnCreate; ChildHWND, UserData and OnDestroy expect OnCreate to have run.
    ''' </summary>
    Private mControl As Control

    Protected Sub New(ByVal aCaptionKey As String, ByVal aName As String)
        mCaptionKey = aCaptionKey
        mName = aName
    End Sub

    Protected MustOverride Function CreateControl() As Control

    Public ReadOnly Property Caption() As String Implements IDockableWindowDef.Caption
        Get
            Return gElriMex.GetResTerm(mCaptionKey)
        End Get
    End Property

    Public ReadOnly Property ChildHWND() As Integer Implements IDockableWindowDef.ChildHWND
        Get
            ' Reading Handle creates the window handle if it does not exist yet.
            Return mControl.Handle.ToInt32
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IDockableWindowDef.Name
        Get
            Return mName
        End Get
    End Property

    Public Sub OnCreate(ByVal hook As Object) Implements IDockableWindowDef.OnCreate
        mControl = CreateControl()
    End Sub

    Public Sub OnDestroy() Implements IDockableWindowDef.OnDestroy
        mControl.Dispose()
    End Sub

    Public ReadOnly Property UserData() As Object Implements IDockableWindowDef.UserData
        Get
            ' Hands out the control itself, so callers can reach the DockWin instance.
            Return mControl
        End Get
    End Property
End Class
