Imports System.Globalization
Imports System.Windows.Forms
Imports ArcMapClassElriMex
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports EnumDesc = ArcMapClassElriMex.ElriMexQuery.EnumDesc
Imports EnumState = ArcMapClassElriMex.ElriMexDatabase.EnumState

''' <summary>
''' The tree, the commands and the document at work on the test database, then the
''' rules they rest on: the extent filter and geometry errors of FClassUpdate, the SQL templates, XtnID and QryID.
''' </summary>
Public Class DatabaseTests
    Inherits DatabaseFixture

#Region "Tree, commands and document"
    <Fact>
    Public Sub DatabaseTree_AddedDatabaseOpensOnExpandWithProjectsAndStoredQueries()
        Dim aDb As ElriMexDatabase = UseIni()
        gElriMex.DockWin.TVwDatabases_Refresh(0)
        ' UseIni only configures the database, so the add menu of the refreshed tree lists it
        ' under its GUID; clicking that item marks it used the way a user would.
        gElriMex.DockWin.ConMenDatabaseAdd.Items(aDb.GUID).PerformClick()
        Node(aDb.GUID).Expand()
        ' Expanding the node is what opens the database, so the Open flag joins Used only after
        ' the expand.
        Assert.Equal(EnumState.DbsUsed Or EnumState.DbsOpen, aDb.State)
        Assert.Equal("Project One", Node("P1").Text)
        ' The stored query 7 that the fixture lists for the database itself appears under the
        ' database's own project key, its ID in brackets after the name.
        Assert.Equal({"Sand [7]"}, SubNodeTexts(aDb.PrjID, EnumDesc.LocClass))
    End Sub

    <Fact>
    Public Sub ProjectNode_ExpandListsLocationTypesMeasurementTypesAndStoredQueries()
        OpenDb()
        Node("P1").Expand()
        ' Location classes come first as an entry for all types, then one node per row of the
        ' location-type table, then the stored query listed for P1.
        Assert.Equal({"All location types", "Borehole", "Well", "Sand [7]"}, SubNodeTexts("P1", EnumDesc.LocClass))
        Assert.Equal({"Sample"}, SubNodeTexts("P1", EnumDesc.MesClass))
        ' No extension query exists yet, so the extension class node has no children.
        Assert.Empty(SubNodeTexts("P1", EnumDesc.XtnClass))
    End Sub

    <Fact>
    Public Sub QueryDoubleClick_AddsAPointZLayerWithOneFeaturePerRow()
        Dim aDb As ElriMexDatabase = OpenDb()
        Dim aSand As ElriMexQuery = Query(aDb, "7@GLQEXEC", aDb.PrjID)
        ' The double click loads the query as a new layer, which the map puts at index 0.
        aSand.OnDoubleClick(Node(aSand.GUID))
        Dim aLyr As IFeatureLayer = CType(Map.Layer(0), IFeatureLayer)
        Assert.Equal("Sand [7] (" & DbName & ")", aLyr.Name)
        ' The Z values trace through the fixture: location 1 at height 100 less its layer value
        ' 2.0 gives 98, and location 2 at 110 less 1.0 gives 109; the other locations have no
        ' layer row for query 7, so there are two features.
        Dim aShape As IField = aLyr.FeatureClass.Fields.Field(aLyr.FeatureClass.FindField(aLyr.FeatureClass.ShapeFieldName))
        Assert.True(aShape.GeometryDef.HasZ)
        Assert.Equal(esriGeometryType.esriGeometryPoint, aShape.GeometryDef.GeometryType)
        ' Z is the location's height less the layer's depth.
        Assert.Equal({"3500100 5500100 98", "3500200 5500300 109"}, Points(aLyr))
        ' The context menu with a layer file: its renderer, this query's features and layer extension.
        Dim aLyrFile As String = Path.Combine(Root, "Sand.lyr")
        ' The renderer label marks the layer file's symbology, so the next layer can be checked
        ' for having taken it.
        CType(aLyr, IGeoFeatureLayer).Renderer = New SimpleRendererClass With {.Label = "Sand hatch"}
        Dim aFile As ILayerFile = New LayerFileClass
        aFile.New(aLyrFile) : aFile.ReplaceContents(aLyr) : aFile.Save(aLyrFile)
        ' Query finds the project's location-type queries with Single, which throws when none
        ' matches, so the project node is expanded before the well query is looked up.
        Node("P1").Expand()
        Query(aDb, "WL").CreateFLayer(aLyrFile)
        Dim bLyr As IFeatureLayer = CType(Map.Layer(0), IFeatureLayer)
        ' The layer takes its data from the well query, not from the layer file, so the name is
        ' the type name followed by the project name.
        Assert.Equal("Well (Project One)", bLyr.Name)
        Assert.Equal("Sand hatch", CType(bLyr, IGeoFeatureLayer).Renderer.Label)
        ' This is a location-type query, so Z is the plain height 120 with no depth subtracted.
        Assert.Equal({"3500400 5500400 120"}, Points(bLyr))
        Assert.Equal(1, CType(bLyr, ILayerExtensions).ExtensionCount)
    End Sub

    <Fact>
    Public Sub ExtensionQueries_NewEditCopyAndRemoveFromTheTreeMenus()
        Dim aDb As ElriMexDatabase = OpenDb()
        Node("P1").Expand()
        Dim aWin As DockWin = gElriMex.DockWin
        aWin.TVwDatabases.SelectedNode = Node("P1")
        ' The new query is created for the project selected in the tree, so the selection must be
        ' set before the click.
        aWin.MnuPrjQryNew.PerformClick()
        Dim aQry As ElriMexQuery = aDb.Queries.Single(Function(q) q.QryDesc = EnumDesc.XtnQuery)
        Assert.Equal({"Query 1"}, SubNodeTexts("P1", EnumDesc.XtnClass))
        ' Edit in the property form: the located locations only.
        Dim aSet As New ElriMexQuery.Settings(aQry)
        aSet.QueryName = "Located"
        ' The generated SQL carries the always-true condition "(0=0)"; replacing it filters the
        ' rows. Three of the four locations have coordinates, which gives the count of 3 below.
        aSet.SQL = aQry.SQL.Replace("(0=0)", "(XCOORD IS NOT NULL)")
        aSet.Apply()
        aWin.TVwDatabases.SelectedNode = Node(aQry.GUID)
        aWin.MnuQryLoad.PerformClick()
        Dim aLyr As IFeatureLayer = CType(Map.Layer(0), IFeatureLayer)
        Assert.Equal("Located (Project One)", aLyr.Name)
        Assert.Equal(3, aLyr.FeatureClass.FeatureCount(Nothing))
        ' A new SQL and a new spatial reference rebuild the layer's feature class.
        aSet.SQL = aQry.SQL.Replace("IS NOT NULL", "> 3500300").Replace("LONGNAME,", "LONGNAME AS `ORDER`,")
        aSet.SpatialReference = New SpatialReferenceEnvironmentClass().CreateSpatialReference(31468)
        aSet.Apply()
        ' The same layer object is read again, so the rebuilt feature class is attached to the
        ' existing layer.
        Assert.Equal({"3500400 5500400 120"}, Points(aLyr))
        ' A column the field checker renames (a reserved word) is filled under its new name.
        Assert.Equal("Location 4", aLyr.FeatureClass.Search(Nothing, False).NextFeature.Value(aLyr.FeatureClass.FindField("ORDER_")))
        ' The factory code of the rebuilt feature class follows the spatial reference given in the
        ' settings.
        Assert.Equal(31468, CType(aLyr.FeatureClass, IGeoDataset).SpatialReference.FactoryCode)
        ' Copy, then remove the original: its layer and feature class go, the copy stays.
        aWin.MnuQryCopy.PerformClick()
        ' The copy is appended to the database's query list, so it is the last entry.
        Assert.Equal(aQry.SQL, aDb.Queries.Last.SQL)
        ' The feature class name is taken before the removal so that the workspace can be checked
        ' for it afterwards.
        Dim aFcName As String = aQry.QryName
        aWin.TVwDatabases.SelectedNode = Node(aQry.GUID)
        aWin.MnuQryRemove.PerformClick()
        Assert.Equal(0, Map.LayerCount)
        Assert.False(CType(gElriMex.Workspace, IWorkspace2).NameExists(esriDatasetType.esriDTFeatureClass, aFcName))
        ' Only the copy, named "Query 2", is left in the extension class.
        Assert.Equal({"Query 2"}, SubNodeTexts("P1", EnumDesc.XtnClass))
    End Sub

    <Fact>
    Public Sub QueryExtentUpdate_ReloadsTheCurrentExtentQueriesForTheVisibleExtent()
        Dim aDb As ElriMexDatabase = OpenDb()
        Node("P1").Expand()
        ' Queries loaded from now on take the database's fixed extent unless they set their own,
        ' as the all-types query does next.
        aDb.QryExtent = oxModul.elrimexQueryExtentType4DB.FixedExtent
        Dim aAll As ElriMexQuery = Query(aDb, "%"), aWell As ElriMexQuery = Query(aDb, "WL")
        aAll.QryExtent = oxModul.elrimexQueryExtentType.CurrentExtent
        Dim aCmd As New cmdQryExtentUpdate
        aCmd.OnCreate(Host.App)
        ' The command stays disabled while no current-extent query has a layer.
        Assert.False(aCmd.Enabled)
        ' This extent holds only location 1 at 3500100/5500100, so the all-types layer gets one
        ' point, at the plain height 100.
        SetExtent(3500000, 5500000, 3500150, 5500150)
        aAll.CreateFLayer()
        aWell.CreateFLayer()
        Assert.True(aCmd.Enabled)
        Assert.Equal({"3500100 5500100 100"}, Points(Layer(aAll)))
        SetExtent(3500000, 5500000, 3500500, 5500500)
        ' After the extent is widened to 3500500, the update reloads the current-extent query: the
        ' three located boreholes fall inside, while location 3 has no coordinates.
        aCmd.OnClick()
        Assert.Equal(3, Layer(aAll).FeatureClass.FeatureCount(Nothing))
        ' The well lies outside the extent the database's fixed-extent query was loaded with.
        Assert.Equal(oxModul.elrimexQueryExtentType.FixedExtent, aWell.QryExtent)
        ' The well at 3500400 lay outside the narrow extent when it was loaded, and the update
        ' leaves its fixed-extent layer alone, so it stays empty.
        Assert.Equal(0, Layer(aWell).FeatureClass.FeatureCount(Nothing))
    End Sub

    <Fact>
    Public Sub MinScaleCommands_StoreZoomToAndClearTheQueryMinScale()
        ' With the stored minimum scale reset to 0, the zoom and clear commands start disabled in
        ' every run.
        ElriMexXtn.ocSettings.GetSelf.QryMinScale = 0
        Dim aSet As New cmdQryMinScale, aZoom As New cmdQryMinScaleZoom, aClear As New cmdQryMinScaleClear
        aSet.OnCreate(Host.App) : aZoom.OnCreate(Host.App) : aClear.OnCreate(Host.App)
        SetExtent(3500000, 5500000, 3500800, 5500600)
        ' The scale of this extent is the one the set command stores and the zoom command must
        ' bring back.
        Dim aScale As Double = Map.MapScale
        Assert.Equal({True, False, False}, {aSet.Enabled, aZoom.Enabled, aClear.Enabled})
        aSet.OnClick()
        ' A different scale gives the zoom command something to restore.
        Map.MapScale = 100000
        Assert.Equal({True, True, True}, {aSet.Enabled, aZoom.Enabled, aClear.Enabled})
        aZoom.OnClick()
        ' The scales are compared to 6 decimal places, since a zoom may not restore the exact
        ' double.
        Assert.Equal(aScale, Map.MapScale, 6)
        aClear.OnClick()
        Assert.Equal(0.0, ElriMexXtn.ocSettings.GetSelf.QryMinScale)
        Assert.Equal({True, False, False}, {aSet.Enabled, aZoom.Enabled, aClear.Enabled})
    End Sub

    <Fact>
    Public Sub Document_SaveAndOpenBringsTheDatabaseAndItsQueriesBackWithTheirLayers()
        Dim aDb As ElriMexDatabase = OpenDb()
        Dim aSand As ElriMexQuery = Query(aDb, "7@GLQEXEC", aDb.PrjID)
        aSand.OnDoubleClick(Node(aSand.GUID))
        ' This extension query gets no layer, so it can only come back through the extension's own
        ' stream.
        Dim aXtn As New ElriMexQuery(aDb, aDb.PrjID, aDb.Name, EnumDesc.XtnQuery)
        aXtn.Name = "Kept"
        ' File Save writes the layers, then the extension; File Open reads them into a new map and raises OpenDocument.
        Dim aStrm As New MemoryBlobStreamClass
        CType(Map.Layer(0), IPersistStream).Save(aStrm, 1)
        CType(gElriMex, IPersistStream).Save(aStrm, 1)
        ' The stream is read from its start in the same order it was written: first the layer,
        ' then the extension.
        aStrm.RemoteSeek(0, 0, 0)
        Doc.SetMap(New MapClass, "Saved")
        Dim aLyr As New FeatureLayerClass
        aLyr.Load(aStrm)
        Map.AddLayer(aLyr)
        CType(gElriMex, IPersistStream).Load(aStrm)
        ' RaiseOpen lets the extension reconnect its loaded databases and queries to the layers of
        ' the new map.
        Doc.RaiseOpen()
        Dim bDb As ElriMexDatabase = gElriMex.Databases.Single(Function(db) (db.State And EnumState.DbsUsed) <> 0)
        ' Loading makes a new database object that matches the saved one by GUID and name.
        Assert.NotSame(aDb, bDb)
        Assert.Equal({aDb.GUID, aDb.Name}, {bDb.GUID, bDb.Name})
        Assert.Equal(EnumState.DbsUsed Or EnumState.DbsOpen, bDb.State)
        Dim bSand As ElriMexQuery = bDb.Queries.Single(Function(q) q.GUID = aSand.GUID)
        ' The loaded layer is bound to the feature class the workspace opens under the query's
        ' QryName, not to a copy of it.
        Assert.Same(CType(gElriMex.Workspace, IFeatureWorkspace).OpenFeatureClass(bSand.QryName), aLyr.FeatureClass)
        Assert.Equal({"3500100 5500100 98", "3500200 5500300 109"}, Points(aLyr))
        Dim bXtn As ElriMexQuery = bDb.Queries.Single(Function(q) q.GUID = aXtn.GUID)
        ' QryID is compared as a string so that the whole array has one element type.
        Assert.Equal({"Kept", aXtn.SQL, CStr(aXtn.QryID)}, {bXtn.Name, bXtn.SQL, CStr(bXtn.QryID)})
    End Sub

    <Fact>
    Public Sub DatumCheck_ReportsALayerOnAnotherGeographicSystemThanTheMap()
        Dim aDb As ElriMexDatabase = OpenDb()
        Dim aSref As New SpatialReferenceEnvironmentClass
        ' The map gets a spatial reference on another geographic system than the layer's.
        Map.SpatialReference = aSref.CreateSpatialReference(25832)
        Dim aSand As ElriMexQuery = Query(aDb, "7@GLQEXEC", aDb.PrjID)
        aSand.CreateFLayer()
        ' Loading the layer opens a form named DatumChecker whose first control holds the report
        ' naming both geographic systems.
        Dim aReport As Form = Application.OpenForms.Cast(Of Form).Single(Function(f) f.Name = "DatumChecker")
        Assert.Contains("geographic coordinate system DHDN", aReport.Controls(0).Text)
        Assert.Contains("geographic coordinate system ETRS89", aReport.Controls(0).Text)
        ' The report is closed here so that the check at the end sees only a form opened by the
        ' second load.
        aReport.Close()
        ' With a transformation from the layer's to the map's system in the map there is no report.
        Dim aTrans As IGeoTransformation = New GeocentricTranslationClass
        aTrans.PutSpatialReferences(aSref.CreateGeographicCoordinateSystem(4314), aSref.CreateGeographicCoordinateSystem(4258))
        ' A transformation registered in the map between the two geographic systems suppresses the
        ' report.
        CType(Map, IMapGeographicTransformations).GeographicTransformations.Set(esriTransformDirection.esriTransformForward, aTrans)
        aSand.CreateFLayer()
        ' Each CreateFLayer adds a layer, so the second load makes two.
        Assert.Equal(2, Map.LayerCount)
        Assert.DoesNotContain(Application.OpenForms.Cast(Of Form), Function(f) f.Name = "DatumChecker")
    End Sub
#End Region

#Region "Rules"
    <Fact>
    Public Sub FClassUpdate_LoadsTheRowsInsideTheQueryExtent()
        Dim aDb As ElriMexDatabase = OpenDb()
        Node("P1").Expand()
        ' "%" is the key of the query for all location types of P1.
        Dim aAll As ElriMexQuery = Query(aDb, "%")
        aAll.QryExtent = oxModul.elrimexQueryExtentType.CurrentExtent
        ' Only location 1 lies inside this extent.
        SetExtent(3500000, 5500000, 3500150, 5500150)
        aAll.FClassUpdate()
        ' Location 3 without coordinates is outside any extent, so it is no geometry error here.
        Assert.Equal(1, FClass(aAll).FeatureCount(Nothing))
        Assert.Equal(0, aAll.GeometryErrors)
        ' The full extent loads every row and takes the extent of the features.
        aAll.SetQueryExtent(Nothing, oxModul.elrimexQueryExtentType.FullExtent)
        Assert.Equal(4, FClass(aAll).FeatureCount(Nothing))
        Assert.Equal(1, aAll.GeometryErrors)
        Dim aExt As ocQueryExtent = New ElriMexQuery.Settings(aAll).QryExtent
        ' The extent comes from the points: x runs from location 1 at 3500100 to the well at
        ' 3500400, y from 5500100 to 5500400; location 3 adds nothing.
        Assert.Equal({3500100.0, 5500100, 3500400, 5500400}, {aExt.Xmin, aExt.Ymin, aExt.Xmax, aExt.Ymax})
    End Sub

    <Fact>
    Public Sub FClassUpdate_CountsRowsWithoutOrOutsideCoordinatesAsGeometryErrors()
        Dim aDb As ElriMexDatabase = OpenDb()
        Node("P1").Expand()
        Dim aBH As ElriMexQuery = Query(aDb, "BH")
        Dim aSref As ISpatialReference = GK3()
        ' SetDomain takes xmin, xmax, ymin, ymax, so x runs up to 3500150: location 1 at 3500100
        ' fits, location 2 at 3500200 does not.
        aSref.SetDomain(3499000, 3500150, 5499000, 5501000)
        aBH.SpatialReference = aSref
        ' FClassUpdate stores the rows first and then throws, so both the error count and the
        ' stored features can be checked after the exception.
        Dim aEx As GoQueryUpdateException = Assert.Throws(Of GoQueryUpdateException)(Sub() aBH.FClassUpdate())
        Assert.Equal("2 rows have no valid coordinates." & vbCrLf & "Project: Project One" & vbCrLf & "Query: Borehole", aEx.Message)
        Assert.Equal(2, aBH.GeometryErrors)
        ' Location 2 lies east of the domain, location 3 has no coordinates: both are stored with an empty point.
        Assert.Equal({"3500100 5500100 100", "empty", "empty"}, Points(FClass(aBH)))
    End Sub

    <Fact>
    Public Sub SqlTemplates_TakeOwnerAndPrefixFromTheDatabaseConfig()
        ' The text is written into the test database's own ini under [Database]; OWNER then
        ' prefixes every table name in the SQL templates.
        Dim aDb As ElriMexDatabase = OpenDb("OWNER=elrimex_test")
        Assert.Equal("SELECT * FROM elrimex_test.LOCPRMGR WHERE PRJ_ID LIKE '%'", aDb.getDbSql(ElriMexDatabase.EnumDbSql.SYS_PROJECTS, "LOCPRMGR", "%"))
        ' The clause ends in "AND " so that further conditions can follow it.
        Assert.Equal("(elrimex_test.ELRIMEX_LOC_LOCREG.PRJ_ID = 'P1') AND ", aDb.getSqlClause(False, ElriMexDatabase.EnumDbSql.LOC_LOCREG_WHERE_PrjID_AND, "P1"))
        Assert.Equal(EnumState.DbsUsed Or EnumState.DbsOpen, aDb.State)
        ' Projects are read through the owner-qualified table, so P1 is still found.
        Assert.Equal({"P1"}, aDb.Projects.Select(Function(p) p.ID))
        ' The owner comes back alike from the document.
        Dim aStrm As New MemoryBlobStreamClass
        ' The database alone is saved to the stream, and the shared Load builds a new database
        ' from it.
        aDb.Save(aStrm, 1)
        aStrm.RemoteSeek(0, 0, 0)
        Assert.Equal("SELECT * FROM elrimex_test.LOCPRMGR WHERE PRJ_ID LIKE '%'", ElriMexDatabase.Load(aStrm).getDbSql(ElriMexDatabase.EnumDbSql.SYS_PROJECTS, "LOCPRMGR", "%"))
        ' Another table set: its system tables are missing, so it is no ElriMex database.
        NewDocument()
        Dim bDb As ElriMexDatabase = OpenDb("OneTableSetPrefix=NOPE")
        ' The prefix replaces the table set's name part; with the condition 0=9 no row can match,
        ' so the statement tests only whether the table exists.
        Assert.Equal("SELECT * FROM NOPE_SYS_LOCTYPES WHERE 0=9", bDb.getDbSql(ElriMexDatabase.EnumDbSql.APP_TableExists, "SYS_LOCTYPES"))
        ' The missing system tables give the Failure flag in place of Open.
        Assert.Equal(EnumState.DbsUsed Or EnumState.DbsFailure, bDb.State)
        Assert.Equal(CInt(ImgElriMex_16.DatabaseExclamation), Node(bDb.GUID).ImageIndex)
        ' Keys read from a database that fails: none.
        Assert.Empty(bDb.ReadDbLocINVID("P1-0000001AB001"))
        Assert.Empty(bDb.ReadDbLocLOCID("P1-0000001AB001"))
    End Sub

    <Fact>
    Public Sub XtnIDAndQryID_AreTheNextNumbersAboveTheHighestInUse()
        Dim aDb As ElriMexDatabase = OpenDb()
        Dim aFile As String = Path.Combine(Root, "Site.mdb")
        gElriMex.Databases.AddFromFile(aFile)
        ' The same file added twice gives two entries; the second name gets " (2)".
        gElriMex.Databases.AddFromFile(aFile)
        Dim aSites As List(Of ElriMexDatabase) = gElriMex.Databases.Skip(1).ToList
        Assert.Equal({"Site", "Site (2)"}, aSites.Select(Function(db) db.Name))
        Assert.Equal("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & aFile, aSites(0).ADOConnection)
        Assert.Equal({"2", "2"}, aSites.Select(Function(db) db.Source))
        ' Each added database gets the next extension ID above the highest in use, here one and
        ' two above the opened test database.
        Assert.Equal({aDb.XtnID + 1, aDb.XtnID + 2}, aSites.Select(Function(db) db.XtnID))
        aSites(0).resetState(EnumState.DbsUsed)
        ' A database that is no longer used gives up its extension ID, which reads as -1.
        Assert.Equal(-1, aSites(0).XtnID)
        ' Of two entries with the same connection the one not used is the duplicate to drop.
        Assert.Equal(ElriMexDatabaseComparison.ObjB_DuplicateFavorit, ElriMexDatabase.Compare(aSites(1), aSites(0)))
        ' Queries of the document: the highest QryID + 1; the feature class is named by XtnID and GUID.
        Dim aQrys As List(Of ElriMexQuery) = Enumerable.Range(1, 3).Select(Function(i) New ElriMexQuery(aDb, aDb.PrjID, aDb.Name, EnumDesc.XtnQuery)).ToList
        ' Query IDs start at 0 in the order of creation.
        Assert.Equal({0, 1, 2}, aQrys.Select(Function(q) q.QryID))
        aQrys(1).Remove()
        ' The next ID is the highest in use plus one: after removing the query with ID 1, the
        ' remaining 0 and 2 give 3, and the gap is not reused.
        Assert.Equal(3, New ElriMexQuery(aDb, aDb.PrjID, aDb.Name, EnumDesc.XtnQuery).QryID)
        ' For an XtnID of 10 the name would start with "an00A", followed by the GUID with its
        ' hyphens removed.
        Assert.Equal("an" & aDb.XtnID.ToString("X3") & aQrys(0).GUID.Replace("-", ""), aQrys(0).QryName)
    End Sub
#End Region

#Region "Helpers"
    ''' <summary>The query of the project (P1 unless given) with the key Desc, e.g. "BH" or "7@GLQEXEC".</summary>
    Private Shared Function Query(ByVal aDb As ElriMexDatabase, ByVal aDesc As String, Optional ByVal aPrjID As String = "P1") As ElriMexQuery
        ' Single throws when no query or more than one matches, so a wrong key fails the test at
        ' this point.
        Return aDb.Queries.Single(Function(q) q.PrjID = aPrjID AndAlso q.Desc = aDesc)
    End Function

    Private Shared Function SubNodeTexts(ByVal aPrjID As String, ByVal aCls As EnumDesc) As String()
        ' Class nodes are keyed as the project ID, "::" and the enum's number, e.g. "P1::"
        ' followed by the location-class value.
        Return Node(aPrjID & "::" & CInt(aCls)).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray
    End Function

    Private Shared Function Layer(ByVal aQry As ElriMexQuery) As IFeatureLayer
        ' The query must have exactly one layer in the map; Single throws otherwise.
        Return aQry.MapLyrRefCollection.Single.FeatureLayer
    End Function

    Private Shared Function FClass(ByVal aQry As ElriMexQuery) As IFeatureClass
        ' The feature class is opened by the query's QryName in the extension's workspace,
        ' independent of any layer.
        Return CType(gElriMex.Workspace, IFeatureWorkspace).OpenFeatureClass(aQry.QryName)
    End Function

    Private Shared Sub SetExtent(ByVal aXMin As Double, ByVal aYMin As Double, ByVal aXMax As Double, ByVal aYMax As Double)
        Dim aEnv As IEnvelope = New EnvelopeClass
        aEnv.PutCoords(aXMin, aYMin, aXMax, aYMax)
        ' Setting the active view's extent also changes the map scale that the min-scale test
        ' reads.
        CType(Map, IActiveView).Extent = aEnv
    End Sub

    ''' <summary>The features' points as "X Y Z", in object ID order.</summary>
    Private Shared Function Points(ByVal aSource As Object) As String()
        ' A feature class is used as it is; anything else is taken as a feature layer.
        Dim aFClass As IFeatureClass = If(TryCast(aSource, IFeatureClass), CType(aSource, IFeatureLayer).FeatureClass)
        Dim aList As New List(Of String)
        Dim aCursor As IFeatureCursor = aFClass.Search(Nothing, False)
        Dim aFeature As IFeature = aCursor.NextFeature
        Do While aFeature IsNot Nothing
            Dim aPt As IPoint = CType(aFeature.Shape, IPoint)
            ' The invariant culture keeps the decimal point in every locale; a point without
            ' coordinates is written as "empty".
            aList.Add(If(aPt.IsEmpty, "empty", String.Format(CultureInfo.InvariantCulture, "{0} {1} {2}", aPt.X, aPt.Y, aPt.Z)))
            aFeature = aCursor.NextFeature
        Loop
        Return aList.ToArray
    End Function
#End Region

End Class
