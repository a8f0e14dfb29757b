<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DockWin
    Inherits System.Windows.Forms.UserControl

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Tree and its four context menus. The item captions are fixed English texts; the menus are
    ''' given to the tree nodes by the GetNode functions of database, project and query.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.TVwDatabases = New System.Windows.Forms.TreeView()
        Me.ConMenDatabaseAdd = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ConMenDatabase = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ConMenProject = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ConMenQuery = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.MnuDbsQryNew = New System.Windows.Forms.ToolStripMenuItem("New Query", Nothing, AddressOf MnuQryNew_Click)
        Me.MnuDbsRemove = New System.Windows.Forms.ToolStripMenuItem("Remove Database", Nothing, AddressOf MnuDbsRemove_Click)
        Me.MnuDbsProperties = New System.Windows.Forms.ToolStripMenuItem("Properties...", Nothing, AddressOf MnuProperties_Click)
        Me.MnuPrjSelectLocation = New System.Windows.Forms.ToolStripMenuItem("Select Location in ElriMex", Nothing, AddressOf MnuPrjSelectLocation_Click)
        Me.MnuPrjQryNew = New System.Windows.Forms.ToolStripMenuItem("New Query", Nothing, AddressOf MnuQryNew_Click)
        Me.MnuPrjProperties = New System.Windows.Forms.ToolStripMenuItem("Properties...", Nothing, AddressOf MnuProperties_Click)
        Me.MnuQryLoad = New System.Windows.Forms.ToolStripMenuItem("Add to Map", Nothing, AddressOf MnuQryLoad_Click)
        Me.MnuQryLoadLyr = New System.Windows.Forms.ToolStripMenuItem("Add to Map with Layer File")
        Me.MnuQryNew = New System.Windows.Forms.ToolStripMenuItem("New Query", Nothing, AddressOf MnuQryNew_Click)
        Me.MnuQryCopy = New System.Windows.Forms.ToolStripMenuItem("Copy Query", Nothing, AddressOf MnuQryCopy_Click)
        Me.MnuQryEdit = New System.Windows.Forms.ToolStripMenuItem("Edit Query...", Nothing, AddressOf MnuQryEdit_Click)
        Me.MnuQryRemove = New System.Windows.Forms.ToolStripMenuItem("Remove Query", Nothing, AddressOf MnuQryRemove_Click)
        Me.MnuQryProperties = New System.Windows.Forms.ToolStripMenuItem("Properties...", Nothing, AddressOf MnuProperties_Click)
        Me.SuspendLayout()
        '
        'TVwDatabases
        '
        Me.TVwDatabases.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TVwDatabases.HideSelection = False
        Me.TVwDatabases.ImageList = My.Resources.ImgElriMex_16List()
        Me.TVwDatabases.Name = "TVwDatabases"
        Me.TVwDatabases.ContextMenuStrip = Me.ConMenDatabaseAdd
        '
        'ConMenDatabase, ConMenProject, ConMenQuery
        '
        Me.ConMenDatabase.Name = "ConMenDatabase"
        Me.ConMenDatabase.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnuDbsQryNew, _
            New System.Windows.Forms.ToolStripSeparator(), Me.MnuDbsRemove, New System.Windows.Forms.ToolStripSeparator(), Me.MnuDbsProperties})
        Me.ConMenProject.Name = "ConMenProject"
        Me.ConMenProject.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnuPrjSelectLocation, _
            New System.Windows.Forms.ToolStripSeparator(), Me.MnuPrjQryNew, New System.Windows.Forms.ToolStripSeparator(), Me.MnuPrjProperties})
        Me.ConMenQuery.Name = "ConMenQuery"
        Me.ConMenQuery.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnuQryLoad, Me.MnuQryLoadLyr, _
            New System.Windows.Forms.ToolStripSeparator(), Me.MnuQryNew, Me.MnuQryCopy, Me.MnuQryEdit, Me.MnuQryRemove, _
            New System.Windows.Forms.ToolStripSeparator(), Me.MnuQryProperties})
        Me.ConMenDatabaseAdd.Name = "ConMenDatabaseAdd"
        '
        'DockWin
        '
        Me.Controls.Add(Me.TVwDatabases)
        Me.Name = "DockWin"
        Me.Size = New System.Drawing.Size(250, 400)
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents TVwDatabases As System.Windows.Forms.TreeView
    Friend WithEvents ConMenDatabaseAdd As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ConMenDatabase As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ConMenProject As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ConMenQuery As System.Windows.Forms.ContextMenuStrip
    Friend MnuDbsQryNew, MnuDbsRemove, MnuDbsProperties As System.Windows.Forms.ToolStripMenuItem
    Friend MnuPrjSelectLocation, MnuPrjQryNew, MnuPrjProperties As System.Windows.Forms.ToolStripMenuItem
    Friend MnuQryLoad, MnuQryLoadLyr, MnuQryNew, MnuQryCopy, MnuQryEdit, MnuQryRemove, MnuQryProperties As System.Windows.Forms.ToolStripMenuItem

End Class
