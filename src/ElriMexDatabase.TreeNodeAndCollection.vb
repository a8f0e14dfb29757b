' Lets a database entry act as a node in the dock window's tree and as an object in the property
' grid, and keeps the list of all entries together with the operations that run over them. GetNode
' builds the tree node with three fixed child nodes, and OnBeforeExpand opens the connection the
' first time a node is expanded. Settings holds working copies of the editable values: Refresh
' fills them, Apply writes them back, and the grid's change event tracks edits in between.
' Collection loads its entries from the configuration. Most of its bulk operations act only on
' entries whose DbsUsed bit is set, gathering per-database errors into one GoQueryUpdateException
' that is thrown after every entry was tried.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Imports System.ComponentModel

Imports ESRI.ArcGIS.Framework


Partial Public Class ElriMexDatabase
    Implements IElriMexTreeNode


    ''' <summary>
    ''' Fixed project ID of the database itself, not of a real project. Child node keys start with
    ''' it, readers compare a requested project against it to leave out the project filter, and Load
    ''' adds no project entry for queries carrying it.
    ''' </summary>
    Public ReadOnly Property PrjID() As String
        Get
            Return "DBDEF"
        End Get
    End Property

    Public ReadOnly Property Label() As String
        Get
            Return Me.Name
        End Get
    End Property

    Public ReadOnly Property Database() As ElriMexDatabase
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Names the query subtrees this entry offers. With UniqueLocationID 1, whether from the cached
    ''' flag or from the configuration, MesClass is included, giving three entries; otherwise only
    ''' LocClass and XtnClass. The list is read-only, so callers cannot change it.
    ''' </summary>
    Public ReadOnly Property QrySubTrees() As IList(Of ElriMexQuery.EnumDesc)
        Get
            If Me.UniqueLocationID = 1 Then
                Return Array.AsReadOnly(New ElriMexQuery.EnumDesc() {ElriMexQuery.EnumDesc.LocClass, _
                                                                     ElriMexQuery.EnumDesc.MesClass, _
                                                                     ElriMexQuery.EnumDesc.XtnClass})
            Else
                Return Array.AsReadOnly(New ElriMexQuery.EnumDesc() {ElriMexQuery.EnumDesc.LocClass, _
                                                                     ElriMexQuery.EnumDesc.XtnClass})
            End If
        End Get
    End Property

    ''' <summary>
    ''' Each call wraps the entry in a fresh Settings object, whose constructor calls Refresh, so
    ''' the grid always starts from the current values with IsChanged false.
    ''' </summary>
    Public Sub ShowFrmProperty() Implements IElriMexTreeNode.ShowFrmProperty
        gElriMex.FrmProp.ShowPropSet(New Settings(Me))
    End Sub

    Public Sub OnAppSelectLocation() Implements IElriMexTreeNode.OnAppSelectLocation
    End Sub

    ''' <summary>
    ''' Builds a new tree node on every call; nothing is cached. The node's Name is the GUID and its
    ''' Tag the entry itself, which lets handlers map a node back to its database. Three child nodes
    ''' are always added, for LocClass, MesClass and XtnClass, even where QrySubTrees offers only
    ''' two.
    ''' </summary>
    Public Function GetNode() As System.Windows.Forms.TreeNode Implements IElriMexTreeNode.GetNode
        Dim ImgIdx As Integer = ImgElriMex_16.Database
        ' The image switches to the warning variant whenever the DbsFailure bit is set. For
        ' example, State 9 (DbsUsed Or DbsFailure) shows DatabaseExclamation, while State 8 shows
        ' the plain database image.
        ImgIdx = IIf((Me.State And EnumState.DbsFailure) <> 0, ImgElriMex_16.DatabaseExclamation, ImgIdx)
        Dim NodeKey As String
        Dim aNode As New System.Windows.Forms.TreeNode(Me.Label, ImgIdx, ImgIdx)
        aNode.Name = Me.GUID
        aNode.Tag = Me
        aNode.ContextMenuStrip = gElriMex.DockWin.ConMenDatabase
        Dim NodeText As String
        For Each SubTree As ElriMexQuery.EnumDesc In {ElriMexQuery.EnumDesc.LocClass, _
                                                     ElriMexQuery.EnumDesc.MesClass, _
                                                     ElriMexQuery.EnumDesc.XtnClass}
            NodeText = gElriMex.GetResTerm("dbsTNode" & SubTree.ToString)
            ' Child keys join the fixed PrjID and the numeric subtree value, as DBDEF:: followed
            ' by the subtree's integer, so they are unique within one database node; the Tag keeps
            ' the enum value itself.
            NodeKey = Me.PrjID & "::" & CInt(SubTree)
            Select Case SubTree
                Case ElriMexQuery.EnumDesc.LocClass
                    ImgIdx = ImgElriMex_16.ObjectClass
                Case ElriMexQuery.EnumDesc.MesClass
                    ImgIdx = ImgElriMex_16.MPointClass
                Case ElriMexQuery.EnumDesc.XtnClass
                    ImgIdx = ImgElriMex_16.MXDFile
            End Select
            aNode.Nodes.Add(NodeKey, NodeText, ImgIdx, ImgIdx)
            aNode.Nodes(NodeKey).Tag = SubTree
            aNode.Nodes(NodeKey).ContextMenuStrip = gElriMex.DockWin.ConMenQuery
        Next
        Return aNode
    End Function

    ''' <summary>
    ''' Opens the connection lazily on the first expand. setState(DbsOpen) runs
    ''' ConnectionInitialize, which may show a login dialog and sets DbsOpen only on success.
    ''' Validate then checks the saved queries, and its collected errors are discarded here. The
    ''' node is refreshed in every case so that a new failure image shows.
    ''' </summary>
    Public Function OnBeforeExpand(ByRef Node As System.Windows.Forms.TreeNode) As Integer Implements IElriMexTreeNode.OnBeforeExpand
        If 0 = (Me.State And EnumState.DbsOpen) Then
            Me.setState(EnumState.DbsOpen)
            Try
                Me.Validate()
            Catch UpdExcp As GoQueryUpdateException
            End Try
            gElriMex.DockWin.TVwDatabases_UpdateNode(Me)
        End If
        ' Returns 0 when the connection is open after the attempt and 1 when it is not. After a
        ' failed open the DbsOpen bit stays clear, so the next expand tries to open again.
        If 0 < (Me.State And EnumState.DbsOpen) Then
            Return 0
        Else
            Return 1
        End If
    End Function

    Public Sub OnClick(ByRef Node As System.Windows.Forms.TreeNode) Implements IElriMexTreeNode.OnClick
    End Sub

    Public Sub OnDoubleClick(ByRef Node As System.Windows.Forms.TreeNode) Implements IElriMexTreeNode.OnDoubleClick
    End Sub

    ''' <summary>
    ''' Property-grid view of one database. Read-only properties read straight from the entry;
    ''' SpatialReference and QryExtent are working copies that the grid edits and that reach the
    ''' database only through Apply. The Description, DisplayName and Category attributes drive the
    ''' grid's layout, and Browsable(False) keeps a member out of it.
    ''' </summary>
    Public Class Settings
        Implements AGS.CPropertyUI.ICPropertySet

        Private _ObjTag As ElriMexDatabase
        Private _IsChanged As Boolean

        ''' <summary>
        ''' Working values held apart from the database until Apply; Refresh fills them and clears
        ''' _IsChanged.
        ''' </summary>
        Private _SpatialReference As ISpatialReference
        Private _HasSpatialReference As Boolean
        Private _QryExtent As oxModul.elrimexQueryExtentType4DB

        <Description("Database Connection Name")>
        <DisplayName("Name")>
        <Category("ElriMex Database")>
        Public ReadOnly Property Name() As String
            Get
                Return _ObjTag.Name
            End Get
        End Property

        <DisplayName("DB Connection")>
        <Description("Database Connection String")>
        <Category("ElriMex Database")>
        Public ReadOnly Property ADOConnection() As String
            Get
                ' Once the Lost bit is set, because the configuration no longer has this entry,
                ' the grid shows an empty connection string instead of the stored one.
                If Not CBool(_ObjTag._Source And oxModul.elrimexDBSource.Lost) Then
                    Return Me._ObjTag.ADOConnection
                Else
                    Return ""
                End If
            End Get
        End Property

        <DisplayName("DB User")>
        <Description("Database User")>
        <Category("ElriMex Database")>
        Public ReadOnly Property DbUsr() As String
            Get
                Return _ObjTag._DbUsr
            End Get
        End Property

        <DisplayName("DB Source")>
        <Description("Database Configuration Source")>
        <Category("ElriMex Database")>
        Public ReadOnly Property DbSrc() As String
            Get
                ' Matches the whole source value, so a value with extra bits that equals none of
                ' the listed members shows the fallback text.
                Select Case _ObjTag._Source
                    Case oxModul.elrimexDBSource.REG
                        Return "ElriMex-Configuration (Registry)"
                    Case oxModul.elrimexDBSource.SYS
                        Return "ElriMex-Configuration (ElriMex.INI)"
                    Case oxModul.elrimexDBSource.USR
                        Return "user"
                    Case oxModul.elrimexDBSource.LostReg
                        Return "lost ElriMex-Configuration (Registry)"
                    Case oxModul.elrimexDBSource.LostSYS
                        Return "lost ElriMex-Configuration (ElriMex.INI)"
                    Case Else
                        Return "unkown"
                End Select
            End Get
        End Property

        <Description("Default ESRI Spatial Reference for Queries")>
        <DisplayName("Spatial Reference")>
        <Category("ElriMex Database")>
        <TypeConverter(GetType(FgSpatialReferenceConverter))>
        <Editor(GetType(FgSpatialReferenceEditor), GetType(System.Drawing.Design.UITypeEditor))>
        Public Property SpatialReference() As ISpatialReference Implements AGS.CPropertyUI.ICPropertySet.SpatialReference
            Get
                Return _SpatialReference
            End Get
            Set(ByVal value As ISpatialReference)
                _SpatialReference = value
            End Set
        End Property

        <Browsable(False)>
        Public Property HasSpatialReference() As Boolean Implements AGS.CPropertyUI.ICPropertySet.HasSpatialReference
            Get
                Return _HasSpatialReference
            End Get
            Set(ByVal value As Boolean)
                _HasSpatialReference = value
            End Set
        End Property

        <DisplayName("Project ID")>
        <Description("Project ID")>
        <Category("ElriMex Project")>
        Public ReadOnly Property PrjID() As String
            Get
                Return _ObjTag.PrjID
            End Get
        End Property

        <DisplayName("Project Name")>
        <Description("Project Name")>
        <Category("ElriMex Project")>
        Public ReadOnly Property PrjName() As String
            Get
                Return ""
            End Get
        End Property

        <DisplayName("Xtn ID")>
        <Description("internal Database ID")>
        <Category("ElriMex Database")>
        Public ReadOnly Property DbID() As String
            Get
                ' Shows the extension ID as at least three hex digits; e.g. XtnID 10 gives 00A. An
                ' unused entry with ID -1 gives FFFFFFFF, since a negative integer formats in
                ' two's complement.
                Return Me._ObjTag.XtnID.ToString("X3")
            End Get
        End Property

        <Browsable(False)>
        <DisplayName("Query Extent Type")>
        <Description("Default Extent Type for Queries")>
        <Category("Extension")>
        Public Property QryExtent() As oxModul.elrimexQueryExtentType4DB
            Get
                Return Me._QryExtent
            End Get
            Set(ByVal value As oxModul.elrimexQueryExtentType4DB)
                Me._QryExtent = value
            End Set
        End Property


        ''' <summary>
        ''' Keeps a reference to the database and loads the working values at once, so a new
        ''' Settings object starts from the database's current values.
        ''' </summary>
        Public Sub New(ByRef aFromObject As ElriMexDatabase)
            Me._ObjTag = aFromObject
            Me.Refresh()
        End Sub

        <Browsable(True)> _
        Public ReadOnly Property IsChanged() As Boolean Implements AGS.CPropertyUI.ICPropertySet.IsChanged
            Get
                Return _IsChanged
            End Get
        End Property

        <Browsable(False)> _
        Public ReadOnly Property ObjTag() As Object Implements AGS.CPropertyUI.ICPropertySet.ObjTag
            Get
                Return Me._ObjTag
            End Get
        End Property

        <Browsable(False)> _
        Public ReadOnly Property ObjTitle() As String Implements AGS.CPropertyUI.ICPropertySet.ObjTitle
            Get
                Return gElriMex.GetResTitle("dbsPropTitle", "")
            End Get
        End Property

        <Browsable(False)> _
        Public ReadOnly Property HlpKeyword() As String Implements AGS.CPropertyUI.ICPropertySet.HlpKeyword
            Get
                Return "4000"
            End Get
        End Property

        ''' <summary>
        ''' Takes the spatial reference through agsCommon.CloneMe and the raw _QryExtent, so
        ''' ParentExtent stays ParentExtent here rather than becoming the resolved global type that
        ''' the database's QryExtent getter returns. HasSpatialReference is always set to True.
        ''' </summary>
        Public Sub Refresh() Implements AGS.CPropertyUI.ICPropertySet.Refresh
            Me.SpatialReference = CType(ArcMapClassElriMex.AGS.agsCommon.CloneMe(Me._ObjTag.SpatialReference), ESRI.ArcGIS.Geometry.ISpatialReference)
            Me.HasSpatialReference = True
            Me.QryExtent = _ObjTag._QryExtent
            _IsChanged = False
        End Sub

        ''' <summary>
        ''' Writes SpatialReference first. The database setter may throw when a dependent query
        ''' cannot take the new reference; then QryExtent is not written and IsChanged stays set. A
        ''' reference equal to the current one makes the setter return at once.
        ''' </summary>
        Public Sub Apply() Implements AGS.CPropertyUI.ICPropertySet.Apply
            Me._ObjTag.SpatialReference = Me.SpatialReference
            Me._ObjTag.QryExtent = Me.QryExtent
            _IsChanged = False
        End Sub

        ''' <summary>
        ''' Sets IsChanged when an edit really changes a value and never clears it; only Refresh and
        ''' Apply do that. The spatial reference is matched by its display label, which must stay
        ''' equal to the DisplayName above. It is compared with agsCommon.CompareSpatialReferences,
        ''' since two distinct objects can describe the same reference. Any exception during the
        ''' comparison is swallowed, leaving IsChanged as it was.
        ''' </summary>
        Public Sub OnPropertyValueChanged(s As Object, e As System.Windows.Forms.PropertyValueChangedEventArgs) Implements AGS.CPropertyUI.ICPropertySet.OnPropertyValueChanged
            Try
                Select Case e.ChangedItem.Label
                    Case "Spatial Reference"
                        _IsChanged = _IsChanged Or (Not AGS.agsCommon.CompareSpatialReferences(CType(e.OldValue, ESRI.ArcGIS.Geometry.ISpatialReference), CType(e.ChangedItem.Value, ESRI.ArcGIS.Geometry.ISpatialReference)))
                    Case Else
                        _IsChanged = _IsChanged Or (e.OldValue <> e.ChangedItem.Value)
                End Select
            Catch ex As Exception
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' All database entries of the extension: those from the configuration, in its order, plus any
    ''' added later.
    ''' </summary>
    Public Class Collection
        Inherits System.Collections.Generic.List(Of ElriMexDatabase)

        ''' <summary>
        ''' Fills the list from the configuration's short definitions, one entry per definition with
        ''' its name, connection string and source. Each constructor call runs Initialize, which
        ''' reads the configuration again by name.
        ''' </summary>
        Public Sub New()
            Dim xtn As ElriMexConfiguration
            xtn = ElriMexConfiguration.getElriMexConfiguration()
            Dim dbDefs As System.Collections.Generic.List(Of oxModul.elrimexDBShortDef)
            dbDefs = xtn.Databases
            For Each dbDef As oxModul.elrimexDBShortDef In dbDefs
                Dim aDatabase As New ElriMexDatabase(dbDef.Name, dbDef.ADOConnection, dbDef.Source)
                Add(aDatabase)
            Next dbDef
        End Sub

        ''' <summary>
        ''' Counts entries with the DbsUsed bit set, whatever their other bits; e.g. states 8, 9 and
        ''' 12 all count, while 4 does not.
        ''' </summary>
        Public ReadOnly Property CountUsed() As Integer
            Get
                Dim cnt As Integer
                For Each db As ElriMexDatabase In Me
                    If (db.State And EnumState.DbsUsed) <> 0 Then
                        cnt += 1
                    End If
                Next
                Return cnt
            End Get
        End Property

        Public ReadOnly Property CountFClasses() As Integer
            Get
                Dim cnt As Integer = 0
                ' Sums the feature-class queries over used entries only; an unused entry adds
                ' nothing even if its Queries list is not empty.
                For Each db As ElriMexDatabase In Me.FindAll(Function(xdb As ElriMexDatabase) (xdb.State And EnumState.DbsUsed) <> 0)
                    cnt += db.Queries.findQryWithFClasses().Count
                Next db
                Return cnt
            End Get
        End Property

        Public ReadOnly Property ExistsQryWithCurrentExtent() As Boolean
            Get
                Dim result As Boolean = False
                ' Stops at the first used entry that has a query following the current extent. The
                ' result holds the value of the last entry checked, so it is False only when no
                ' used entry has such a query.
                For Each db As ElriMexDatabase In Me.FindAll(Function(xdb As ElriMexDatabase) (xdb.State And EnumState.DbsUsed) <> 0)
                    result = db.Queries.findQryWithCurrentExtent.Count > 0
                    If result Then Exit For
                Next db
                Return result
            End Get
        End Property


        ''' <summary>
        ''' Adds one entry with source REG for each subkey of the per-user key that has a value
        ''' named ADOConnection, matched without regard to case; subkeys without that value are
        ''' skipped. A missing base key only logs a warning. At the end every entry in the list is
        ''' logged, not only the new ones.
        ''' </summary>
        Private Sub InsertRegSubKeys()
            Dim aDatabase As ElriMexDatabase
            Dim rKey As Microsoft.Win32.RegistryKey
            Dim aKeyName As String
            Dim aKeyValue As String
            Dim rKeyPath As String = "Software\ElriMex-System\Database"
            rKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(rKeyPath)
            If rKey Is Nothing Then
                gElriMex.Log.Warning("insertRegSubKeys:: RegistryKey " & rKeyPath & " nicht gefunden!")
            Else
                gElriMex.Log.Information("insertRegSubKeys:: RegistryKey " & rKeyPath & " wird geladen...")
                For Each aKeyName In rKey.GetSubKeyNames
                    Dim rSubKey As Microsoft.Win32.RegistryKey
                    rSubKey = rKey.OpenSubKey(aKeyName)
                    For Each aKeyValue In rSubKey.GetValueNames
                        Dim sKey As Object
                        If aKeyValue.ToUpper = "ADOConnection".ToUpper Then
                            sKey = rSubKey.GetValue(aKeyValue)
                            aDatabase = New ElriMexDatabase(aKeyName, sKey, oxModul.elrimexDBSource.REG)
                            Me.Add(aDatabase)
                            Exit For
                        End If
                    Next
                    rSubKey.Close()
                Next
                rKey.Close()
            End If

            For Each aDatabase In Me
                gElriMex.Log.Information("updateTView:: " & aDatabase.GUID & " - " & aDatabase.Name)
            Next aDatabase
        End Sub

        ''' <summary>
        ''' Marks every entry unused. resetState(DbsUsed) also clears DbsOpen, closes the
        ''' connection, drops the feature classes and releases the extension ID, so afterwards
        ''' CountUsed returns 0. The tree is rebuilt only when the dock window exists.
        ''' </summary>
        Friend Sub DropAll()

            For Each db As ElriMexDatabase In Me
                db.resetState(EnumState.DbsUsed)
            Next
            If gElriMex.DockWin IsNot Nothing Then
                gElriMex.DockWin.TVwDatabases_Refresh(0)
            End If

        End Sub

        ''' <summary>
        ''' Removes entries that point to the same database, that is, entries whose connection
        ''' strings match without regard to case. When exactly one of a pair is used, that one
        ''' stays. When both are used, the later one goes; when neither is used, the earlier one
        ''' goes. Clear takes the removed entry's node and menu item out of the dock window first.
        ''' </summary>
        Friend Sub Compress()
            ' List.Remove takes out only the first Nothing entry.
            Me.Remove(Nothing)
            Dim icntA As Integer
            Dim icntB As Integer

            For icntA = Me.Count - 2 To 0 Step -1
                For icntB = Me.Count - 1 To icntA + 1 Step -1
                    ' Pairs are visited from the end, so RemoveAt(icntB) only shifts entries the
                    ' inner loop has already passed. Example: entry A (used) and a later entry B
                    ' (unused) with the same connection string give ObjB_DuplicateFavorit, and B
                    ' is cleared and removed.
                    Select Case ElriMexDatabase.Compare(Me(icntA), Me(icntB))
                        Case ElriMexDatabaseComparison.Different
                        Case ElriMexDatabaseComparison.SameObjects
                            Me.RemoveAt(icntB)
                        Case ElriMexDatabaseComparison.ObjA_DuplicateFavorit
                            Me(icntA).Clear()
                            Me.RemoveAt(icntA)
                        Case ElriMexDatabaseComparison.ObjB_DuplicateFavorit, ElriMexDatabaseComparison.Duplicates
                            Me(icntB).Clear()
                            Me.RemoveAt(icntB)
                        Case Else
                    End Select

                Next icntB
            Next icntA

        End Sub

        ''' <summary>
        ''' Adds a user entry for a database file, choosing the OLE DB provider from the lower-cased
        ''' file extension. Example: Wells.MDB gets Provider Microsoft.Jet.OLEDB.4.0, Data Source
        ''' set to the path, and the name Wells, or Wells (2) when that name is taken. The entry is
        ''' then marked with aDbState, by default DbsUsed, which sets the document dirty and assigns
        ''' an extension ID. It is validated at once, with errors ignored.
        ''' </summary>
        Friend Sub AddFromFile(ByVal aFileName As String, Optional ByVal aDbState As EnumState = EnumState.DbsUsed)
            Dim dbCnn As System.Data.Common.DbConnectionStringBuilder
            Dim dbName As String
            Dim localMessage As String
            Dim newDb As ElriMexDatabase = Nothing
            Dim qryErrs As GoQueryUpdateException
            Dim extCur As String = IO.Path.GetExtension(aFileName).ToLower

            Select Case extCur
                Case ".mdb"
                    dbCnn = New System.Data.Common.DbConnectionStringBuilder
                    dbCnn("Provider") = "Microsoft.Jet.OLEDB.4.0"
                    dbCnn("Data Source") = aFileName
                    dbName = IO.Path.GetFileNameWithoutExtension(aFileName)
                    newDb = New ElriMexDatabase(dbName, dbCnn.ConnectionString, oxModul.elrimexDBSource.USR)
                Case ".accdb"
                    dbCnn = New System.Data.Common.DbConnectionStringBuilder
                    dbCnn("Provider") = "Microsoft.ACE.OLEDB.12.0"
                    dbCnn("Data Source") = aFileName
                    dbName = IO.Path.GetFileNameWithoutExtension(aFileName)
                    newDb = New ElriMexDatabase(dbName, dbCnn.ConnectionString, oxModul.elrimexDBSource.USR)
                Case ".sdf"
                    dbCnn = New System.Data.Common.DbConnectionStringBuilder
                    dbCnn("Provider") = "Microsoft.SQLSERVER.CE.OLEDB.3.5"
                    dbCnn("Data Source") = aFileName
                    dbName = IO.Path.GetFileNameWithoutExtension(aFileName)
                    newDb = New ElriMexDatabase(dbName, dbCnn.ConnectionString, oxModul.elrimexDBSource.USR)
                Case ".udl"
                    ' A .udl file is passed on as File Name=<path>, which leaves provider and
                    ' credentials to the data link file; the name gets a (udl) suffix, e.g. Wells
                    ' (udl).
                    dbName = String.Format("{0} (udl)", IO.Path.GetFileNameWithoutExtension(aFileName))
                    newDb = New ElriMexDatabase(dbName, String.Format("File Name={0}", aFileName), oxModul.elrimexDBSource.USR)
                ' Any other extension is refused with a log entry and a message box; newDb stays
                ' Nothing, so nothing is added.
                Case Else
                    localMessage = String.Format(gElriMex.GetResTerm("errMsg_DdbCnn_FileType"), vbCrLf, IO.Path.GetExtension(aFileName))
                    gElriMex.Log.Warning(localMessage, aFileName)
                    Microsoft.VisualBasic.MsgBox(localMessage, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, _
                                                 gElriMex.GetResTitle("dbsTNodeAdd", ""))
            End Select
            ' Adding to the list before setState and Validate means the entry stays listed even
            ' when opening or validating it fails.
            If newDb IsNot Nothing Then
                Me.Add(newDb)
                newDb.setState(aDbState)
                Try
                    newDb.Validate()
                Catch qryErrs
                    ' do nothing
                End Try
            End If

        End Sub

        ''' <summary>
        ''' Opens every entry whose AutoOpen is 1 and marks it used; only entries with source SYS
        ''' and AutoOpen=1 in their config return 1. Passing DbsUsed and DbsOpen in one call lets
        ''' setState assign the extension ID before ConnectionInitialize sets the DbsUsed bit
        ''' itself.
        ''' </summary>
        Friend Sub AutoOpen()
            Dim db As ElriMexDatabase
            For Each db In Me.FindAll(Function(xdb As ElriMexDatabase) (xdb.AutoOpen = 1))
                db.setState(EnumState.DbsOpen Or EnumState.DbsUsed)
            Next
        End Sub

        ''' <summary>
        ''' Re-checks every used entry. ConnectionInitialize returns at once when a connection
        ''' already exists; otherwise it tries to open one. Each entry's errors are collected, so
        ''' one failing database does not stop the others, and the map contents are updated once
        ''' after all of them. The application document must be an IMxDocument, or the CType at the
        ''' start throws before anything runs.
        ''' </summary>
        Friend Sub Validate()
            Dim MxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
            MxDoc = CType(gElriMex.Application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            Dim MyMsg As String = ""
            For Each db As ElriMexDatabase In Me.FindAll(Function(xdb As ElriMexDatabase) (xdb.State And EnumState.DbsUsed) <> 0)
                db.ConnectionInitialize()
                Try
                    db.Validate()
                Catch UpdExcept As GoQueryUpdateException
                    MyMsg = String.Format("{0}{1}{1}{2}{1}{3}", MyMsg, vbCrLf, db.Name, UpdExcept.Message)
                End Try
            Next db
            MxDoc.UpdateContents()
            ' The combined message holds, for each failing database, two line breaks, its name,
            ' one line break and its error text; e.g. one failure on Wells gives CRLF CRLF Wells
            ' CRLF followed by the message.
            If Not String.IsNullOrEmpty(MyMsg) Then Throw New GoQueryUpdateException(MyMsg)
        End Sub


        Friend Sub FClassesDrop()
            For Each db As ElriMexDatabase In Me
                db.Queries.FClassesDrop()
            Next db
        End Sub


        ''' <summary>
        ''' Replaces the feature classes of used entries only, while FClassesDrop above acts on
        ''' every entry. Errors are gathered per database and thrown together at the end.
        ''' </summary>
        Friend Sub ReplaceFClasses()
            Dim MyMsg As String = ""
            For Each db As ElriMexDatabase In Me.FindAll(Function(xdb As ElriMexDatabase) (xdb.State And EnumState.DbsUsed) <> 0)
                Try
                    db.Queries.ReplaceFClasses()
                Catch UpdExcp As GoQueryUpdateException
                    MyMsg = String.Format("{0}{1}{1}{2}{1}{3}", MyMsg, vbCrLf, db.Name, UpdExcp.Message)
                End Try
            Next db
            If Not String.IsNullOrEmpty(MyMsg) Then Throw New GoQueryUpdateException(MyMsg)
        End Sub

        ''' <summary>
        ''' Updates every feature-class query of each used entry with FClassUpdate(False). Errors
        ''' are gathered at two levels: the messages of one database are joined first, and a
        ''' database appears in the result only when at least one of its queries failed.
        ''' </summary>
        Friend Sub RefreshFClasses()
            Dim MyMsg = ""
            Dim qErrs As String
            For Each db As ElriMexDatabase In Me.FindAll(Function(xdb As ElriMexDatabase) (xdb.State And EnumState.DbsUsed) <> 0)
                qErrs = ""
                For Each qry As ElriMexQuery In db.Queries.findQryWithFClasses
                    Try
                        qry.FClassUpdate(False)
                    Catch updErr As GoQueryUpdateException
                        qErrs = String.Format("{0}{1}{2}", qErrs, vbCrLf, updErr.Message)
                    End Try
                Next qry
                If Not String.IsNullOrEmpty(qErrs) Then
                    MyMsg = String.Format("{0}{1}{1}{2}{1}{3}", MyMsg, vbCrLf, db.Name, qErrs)
                End If
            Next db
            ' Trim(vbCr) removes carriage-return characters from both ends of the combined text
            ' only; line feeds stay in place.
            If Not String.IsNullOrEmpty(MyMsg) Then Throw New GoQueryUpdateException(MyMsg.Trim(CChar(vbCr)))
        End Sub

        ''' <summary>
        ''' Follows the same gathering pattern as RefreshFClasses for queries that follow the
        ''' current extent; each has its extent recomputed from aMap with extent type NotSpecified.
        ''' </summary>
        Friend Sub QueryExtentUpdate(ByRef aMap As ESRI.ArcGIS.Carto.IMap)
            Dim MyMsg = ""
            Dim qErrs As String
            For Each db As ElriMexDatabase In Me.FindAll(Function(xdb As ElriMexDatabase) (xdb.State And EnumState.DbsUsed) <> 0)
                qErrs = ""
                For Each qry As ElriMexQuery In db.Queries.findQryWithCurrentExtent
                    Try
                        qry.SetQueryExtent(aMap, oxModul.elrimexQueryExtentType.NotSpecified)
                    Catch updErr As GoQueryUpdateException
                        qErrs = String.Format("{0}{1}{2}", qErrs, vbCrLf, updErr.Message)
                    End Try
                Next qry
                If Not String.IsNullOrEmpty(qErrs) Then
                    MyMsg = String.Format("{0}{1}{1}{2}{1}{3}", MyMsg, vbCrLf, db.Name, qErrs)
                End If
            Next db
            If Not String.IsNullOrEmpty(MyMsg) Then Throw New GoQueryUpdateException(MyMsg.Trim(CChar(vbCr)))
        End Sub

        ''' <summary>
        ''' Searches every entry, used or not, and returns the first query with the GUID, or Nothing
        ''' when no entry has it.
        ''' </summary>
        Friend Function FindQuery(aGUID As String) As ElriMexQuery
            Dim MyQryFind As ElriMexQuery = Nothing
            For Each MyDB As ElriMexDatabase In Me
                MyQryFind = MyDB.Queries.Find(Function(qry As ElriMexQuery) qry.GUID = aGUID)
                If MyQryFind IsNot Nothing Then Exit For
            Next
            Return MyQryFind
        End Function

        ''' <summary>
        ''' Returns Nothing for a null or empty ID without searching; otherwise it returns the first
        ''' entry whose GUID matches, or Nothing when none does.
        ''' </summary>
        Friend Function FindDatabase(aDB_ID As String) As ElriMexDatabase
            Return If(String.IsNullOrEmpty(aDB_ID), Nothing, Find(Function(db As ElriMexDatabase) db.GUID = aDB_ID))
        End Function

    End Class

End Class
