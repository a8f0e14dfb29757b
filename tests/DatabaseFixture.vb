Imports System.Data.Odbc
Imports ArcMapClassElriMex
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' Base of the database tests: makes the schema's tables in elrimex_test with a small data set, points the
''' extension at an elrimex.ini naming the test database, and drops the tables and the used databases after.
''' </summary>
Public MustInherit Class DatabaseFixture
    Implements IDisposable

    Protected Const DbName As String = "ElriMexTestDB"
    Private Const Odbc As String = "DSN=ElriMexTest;UID=elrimex;PWD=elrimex"
    Protected ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "emx_db_" & Guid.NewGuid.ToString("N"))
    Private ReadOnly mOldRoot As String

    Protected Sub New()
        Dim aApp As ArcMap.MxApplication = Host.App
        mOldRoot = ElriMexConfiguration.getElriMexConfiguration.ElriMexAFolder
        NewDocument()
        DropTables()
        For Each aStm As String In SchemaStatements()
            Exec(aStm)
        Next
        Exec("INSERT INTO LOCPRMGR VALUES (?, ?, ?, ?, ?)", "P1", "Project One", "PA", "geo", New DateTime(2024, 5, 1))
        Exec("INSERT INTO ELRIMEX_SYS_LOCTYPES VALUES (?, ?, 0), (?, ?, 0)", "BH", "Borehole", "WL", "Well")
        Exec("INSERT INTO ELRIMEX_SYS_INVTYPES VALUES (?, ?, 0)", "AB", "Sample")
        ' The base tables of the location types (ELRIMEX_LOC_<TAB_DESC>).
        Exec("INSERT INTO ELRIMEX_SYS_LOCTABS VALUES ('BH', 'BOREHOLE'), ('WL', 'WELL')")
        Exec("INSERT INTO ELRIMEX_SYS_LOCTABTY VALUES ('BOREHOLE', 1, 1), ('WELL', 1, 0)")
        Exec("CREATE TABLE ELRIMEX_LOC_BOREHOLE (PRJ_ID VARCHAR(50), LOCID INT, DEPTH DOUBLE)")
        Exec("CREATE TABLE ELRIMEX_LOC_WELL (PRJ_ID VARCHAR(50), LOCID INT, INVID VARCHAR(50), PUMP VARCHAR(20))")
        Exec("INSERT INTO ELRIMEX_LOC_BOREHOLE VALUES ('P1', 1, 20), ('P1', 2, 20), ('P1', 3, 15)")
        Exec("INSERT INTO ELRIMEX_LOC_WELL VALUES ('P1', 4, 'P1-0000004AB001', ?)", "Pump 1")
        ' Locations of project P1: three boreholes (the third without coordinates) and a well.
        AddLocation(1, "BH", 3500100, 5500100, 100)
        AddLocation(2, "BH", 3500200, 5500300, 110)
        AddLocation(3, "BH", Nothing, Nothing, Nothing)
        AddLocation(4, "WL", 3500400, 5500400, 120)
        ' The stored query 7 "Sand", listed for the database and for P1, with layers at locations 1 and 2.
        Exec("INSERT INTO ELRIMEX_SYS_PRJDEFS VALUES (?, 1, 'GLQEXEC', '7', 0, 'geo'), (?, 1, 'GLQEXEC', '7', 0, 'geo')", "DBDEF", "P1")
        Exec("INSERT INTO ELRIMEX_GLQ_EXECUTE VALUES (7, ?)", "Sand")
        Exec("INSERT INTO ELRIMEX_GLQ_LAYER VALUES (7, 'P1', 1, 1, 2.0, 5.0), (7, 'P1', 2, 1, 1.0, 3.0)")
        Exec("INSERT INTO ELRIMEX_GLQ_RESDESC VALUES (7, 1, ?, ?)", "Sand", "S")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        NewDocument()
        DropTables()
        ' The root is kept in user.config: a folder left there without elrimex.ini stops the next start with a box.
        If Directory.Exists(Root) Then
            SetRoot(If(File.Exists(Path.Combine(mOldRoot, "elrimex.ini")), mOldRoot, ""))
            Directory.Delete(Root, True)
        End If
    End Sub

    ''' <summary>
    ''' Writes elrimex.ini naming the test database (and the database's own ini with aDbConfig) into a new folder
    ''' under Root and sets it as the ElriMex root, which reloads the configured databases.
    ''' </summary>
    Protected Function UseIni(Optional ByVal aDbConfig As String = Nothing) As ElriMexDatabase
        Dim aDir As String = Path.Combine(Root, Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(aDir)
        File.WriteAllText(Path.Combine(aDir, "elrimex.ini"), String.Join(vbCrLf, {
            "[System]", "ProgramData=" & aDir, "[Database]", "UserADODataBases=false",
            "[Systemdatabases]", "Test=" & DbName,
            "[" & DbName & "]", "ADOConnection=Provider=MSDASQL;Data Source=ElriMexTest;User ID=elrimex;Password=elrimex"}))
        If aDbConfig IsNot Nothing Then File.WriteAllText(Path.Combine(aDir, DbName & ".ini"), "[Database]" & vbCrLf & aDbConfig)
        SetRoot(aDir)
        Return gElriMex.Databases.Single(Function(db) db.Name = DbName)
    End Function

    ''' <summary>Sets the ElriMex root as the settings form does; a new root reloads the configured databases.</summary>
    Private Shared Sub SetRoot(ByVal aRoot As String)
        Dim aSet As New ElriMexExtension.Settings(gElriMex)
        aSet.ElriMexRoot = aRoot
        aSet.Apply()
    End Sub

    ''' <summary>
    ''' The test database marked used as the tree's add menu does, with a projected reference (DHDN zone 3) and the
    ''' full extent, and its node expanded, which opens it.
    ''' </summary>
    Protected Function OpenDb(Optional ByVal aDbConfig As String = Nothing) As ElriMexDatabase
        Dim aDb As ElriMexDatabase = UseIni(aDbConfig)
        aDb.setState(ElriMexDatabase.EnumState.DbsUsed)
        aDb.SpatialReference = GK3()
        aDb.QryExtent = oxModul.elrimexQueryExtentType4DB.FullExtent
        gElriMex.DockWin.TVwDatabases_Refresh(0)
        Node(aDb.GUID).Expand()
        Return aDb
    End Function

    ''' <summary>The tree node with the key (database GUID, project ID or query GUID).</summary>
    Protected Shared Function Node(ByVal aKey As String) As System.Windows.Forms.TreeNode
        Return gElriMex.DockWin.TVwDatabases.Nodes.Find(aKey, True).FirstOrDefault
    End Function

    Protected Shared Function GK3() As ISpatialReference
        Return New SpatialReferenceEnvironmentClass().CreateSpatialReference(31467)
    End Function

    Protected Shared ReadOnly Property Doc As ArcMap.MxDocument
        Get
            Return CType(CType(Host.App, IApplication).Document, ArcMap.MxDocument)
        End Get
    End Property

    Protected Shared ReadOnly Property Map As IMap
        Get
            Return Doc.FocusMap
        End Get
    End Property

    ''' <summary>File New of the host: an empty map, the extension drops the used databases.</summary>
    Protected Shared Sub NewDocument()
        Doc.SetMap(New MapClass, "Untitled")
        Doc.RaiseNew()
    End Sub

    Protected Shared Sub AddLocation(ByVal aLocID As Integer, ByVal aType As String, ByVal aX As Object, ByVal aY As Object, ByVal aZ As Object)
        Exec("INSERT INTO ELRIMEX_LOC_LOCREG VALUES ('P1', ?, ?, ?, ?, ?, ?, ?, ?, ?)", aLocID, String.Format("P1-000000{0}AB001", aLocID),
             aType, "B" & aLocID, "Location " & aLocID, aX, aY, aZ, If(aZ Is Nothing, Nothing, CDbl(aZ) - 20))
    End Sub

    ''' <summary>Runs one statement on the test database, the values as parameters (Nothing gives NULL).</summary>
    Protected Shared Sub Exec(ByVal aSql As String, ByVal ParamArray aValues() As Object)
        Using aCnn As New OdbcConnection(Odbc), aCmd As New OdbcCommand(aSql, aCnn)
            For Each aValue As Object In aValues
                aCmd.Parameters.AddWithValue("p" & aCmd.Parameters.Count, If(aValue, DBNull.Value))
            Next
            aCnn.Open()
            aCmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function SchemaStatements() As IEnumerable(Of String)
        Dim aFile As String = Path.Combine(Path.GetDirectoryName(GetType(DatabaseFixture).Assembly.Location), "..", "..", "..", "..", "src", "Schema", "elrimex_mariadb.sql")
        Dim aText As String = String.Join(vbLf, File.ReadAllLines(aFile).Where(Function(l) Not l.TrimStart.StartsWith("--")))
        Return aText.Split(";"c).Where(Function(s) s.Trim <> "")
    End Function

    Private Shared Sub DropTables()
        Exec("DROP TABLE IF EXISTS ELRIMEX_LOC_BOREHOLE, ELRIMEX_LOC_WELL")
        For Each aStm As String In SchemaStatements()
            Exec("DROP TABLE IF EXISTS " & aStm.Trim.Split({" "c, "("c}, StringSplitOptions.RemoveEmptyEntries)(5))
        Next
    End Sub

End Class
