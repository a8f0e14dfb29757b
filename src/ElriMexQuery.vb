' Models one database query of an ArcMap extension and carries it from SQL text to a point feature
' class and map layers. A query is built from a database row, as a new extension query, as a copy,
' or from a saved document stream; its SQL is either a template filled by the database object or
' user text. FClassAlter and FClassUpdate run that SQL, turn the result columns into fields and
' the X, Y and Z columns into Z-aware points, optionally limited to a stored extent. CreateFLayer
' then adds a layer tagged with the extension UID, the query GUID and the database GUID, so later
' lookups can find it. The EnumState flags and the QryID slot tie a query to the open document,
' and the nested Collection, Settings and MapLyrReference classes handle the query list, the
' property grid and the layers.
Imports ESRI.ArcGIS.Geodatabase
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports esriGeometry = ESRI.ArcGIS.Geometry
Imports System.Data.Common
Imports System.Windows.Forms

Public Class ElriMexQuery
    Implements IEquatable(Of ElriMexQuery), IElriMexTreeNode


#Region "IEquatable (ElriMexQuery)"
    ''' <summary>
    ''' Identity is project ID, query kind and numeric ID; GUID, name and SQL are ignored. Two
    ''' instances read from the same database row therefore compare equal, and Collection.update
    ''' relies on this through IndexOf to merge a reloaded row into the existing query.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As ElriMexQuery) As Boolean Implements IEquatable(Of ElriMexQuery).Equals
        If (Me._PrjID = other._PrjID) And (Me._QryDesc = other._QryDesc) And (Me._ID = other._ID) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Nothing goes to Object.Equals, which gives False for a live instance. Any object that is not
    ''' an ElriMexQuery raises InvalidCastException instead of returning False, so lists of mixed
    ''' types must not call this.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then
            Return MyBase.Equals(obj)
        End If

        If (Not TypeOf (obj) Is ElriMexQuery) Then
            Throw New InvalidCastException("The 'obj' argument is not a ElriMexQuery object.")
        Else
            Return Equals(CType(obj, ElriMexQuery))
        End If
    End Function

    ''' <summary>
    ''' Hashes the same three parts that Equals compares, joined with '::', so equal queries always
    ''' hash alike. For example, project P1, the same kind and ID 5 give the same key whatever the
    ''' names.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Dim hashKey As String = Me._PrjID & "::" & Me._QryDesc & "::" & Me._ID.ToString

        Return hashKey.GetHashCode()
    End Function

    ''' <summary>
    ''' Both operators compare by value through Equals, not by reference; use Is to test for the
    ''' same instance.
    ''' </summary>
    Public Shared Operator =(ByVal aQry1 As ElriMexQuery, ByVal aQry2 As ElriMexQuery) As Boolean
        Return aQry1.Equals(aQry2)
    End Operator

    Public Shared Operator <>(ByVal aQry1 As ElriMexQuery, ByVal aQry2 As ElriMexQuery) As Boolean
        Return (Not (aQry1.Equals(aQry2)))
    End Operator
#End Region

    ''' <summary>
    ''' A fresh value for every constructed instance, restored from the stream on load. It names the
    ''' feature class (QryName), the tree node and the layer tag, so it must stay stable for a query
    ''' that already has layers.
    ''' </summary>
    Private _GUID As String

    ''' <summary>
    ''' Builds a query from a database listing row. The kind comes from the text via
    ''' convertStringToDesc, and unknown text gives EnumDesc.Unknown; the Long ID is narrowed with
    ''' CInt. State stays Initialize, so SetQryID leaves QryID at -1, and the instance is not added
    ''' to the database's Queries. Collection.update decides whether to add it or to merge it into
    ''' an equal query.
    ''' </summary>
    Public Sub New(ByRef aDatabase As ElriMexDatabase, ByVal aPrjID As String, ByVal aPrjName As String, ByVal aDesc As String, ByVal aID As Long, ByVal aName As String, Optional ByVal aOwner As String = "")
        _GUID = System.Guid.NewGuid.ToString

        _PrjID = aPrjID
        _PrjName = aPrjName
        _QryDesc = convertStringToDesc(aDesc)
        _ID = CInt(aID)
        _Name = aName
        _Desc = ""
        _Owner = aOwner
        _UpdPntErrors = -1

        _State = EnumState.Initialize
        _Database = aDatabase
        InitializeFieldNames(_Database.FieldNames)
        SetQryID(_State)
    End Sub

    ''' <summary>
    ''' Creates a new extension query and registers it. The ID is taken before Add, so
    ''' newXtnQueryID does not see this instance.
    ''' </summary>
    Public Sub New(ByRef aDatabase As ElriMexDatabase, ByVal aPrjID As String, ByVal aPrjName As String, ByVal aQryDesc As EnumDesc)
        _GUID = System.Guid.NewGuid.ToString

        _PrjID = aPrjID
        _PrjName = aPrjName
        _QryDesc = aQryDesc
        _ID = aDatabase.Queries.newXtnQueryID()
        _Name = ElriMexModule.gElriMex.GetResTerm("qryPropertyDefaultName") & " " & _ID
        _Owner = ""
        _UpdPntErrors = -1

        _State = EnumState.Initialize
        _Database = aDatabase
        InitializeFieldNames(_Database.FieldNames)

        ' qprjID is the project clause for the SQL template. getSqlClause is told whether the
        ' query belongs to the database's own project, and gets the project ID for the other case.
        Dim qprjID As String = _Database.getSqlClause((_PrjID = _Database.PrjID), ElriMexDatabase.EnumDbSql.qryEigeneProjekte, _PrjID)

        ' The kind is always XtnQuery here, so the query joins the document at once. SetState sets
        ' atMXD and so allocates a QryID, and the SQL starts from the qryXtnSQL template filled
        ' with the project clause.
        If (Me._QryDesc = EnumDesc.XtnQuery) Then
            SetState(EnumState.atMXD)
            _SQL = _Database.getDbSql(ElriMexDatabase.EnumDbSql.qryXtnSQL, qprjID)
        End If

        _Database.Queries.Add(Me)

        SetDirty() 'Dirty-Flag setzten
    End Sub

    ''' <summary>
    ''' Copies an existing query into a new extension query of the same project. It gets its own
    ''' GUID, the next extension ID, a default name built from that ID and the source SQL, and it is
    ''' always an XtnQuery. Like the constructor above, it enters the document (atMXD) and is added
    ''' to the source database's Queries. The copy therefore gets its own feature class and layers
    ''' rather than sharing the source's.
    ''' </summary>
    Public Sub New(ByVal aFromQry As ElriMexQuery)
        _GUID = System.Guid.NewGuid.ToString

        _PrjID = aFromQry.PrjID
        _PrjName = aFromQry.PrjName
        _QryDesc = EnumDesc.XtnQuery
        ' IDs are taken before Add, so copies made one after another get consecutive IDs. With
        ' extension IDs 1 and 4 present the copy gets 5, and the next copy gets 6.
        _ID = aFromQry.Database.Queries.newXtnQueryID()
        _Name = ElriMexModule.gElriMex.GetResTerm("qryPropertyDefaultName") & " " & _ID
        _Owner = ""
        _UpdPntErrors = -1

        _State = EnumState.Initialize
        _Database = aFromQry.Database
        InitializeFieldNames(_Database.FieldNames)

        Dim qprjID As String = _Database.getSqlClause((_PrjID = _Database.PrjID), ElriMexDatabase.EnumDbSql.qryEigeneProjekte, _PrjID)

        If (Me._QryDesc = EnumDesc.XtnQuery) Then
            SetState(EnumState.atMXD)
            _SQL = aFromQry.SQL
        End If

        _Database.Queries.Add(Me)

        SetDirty() 'Dirty-Flag setzten
    End Sub

    ''' <summary>
    ''' Builds a typed query (location type, measurement type or GLQ type) whose SQL comes from
    ''' named templates in the database. The project name is the database name for its own project
    ''' and is otherwise looked up in Projects. It gets an ID from newXtnQueryID but is neither
    ''' added to Queries nor placed at the MXD, so QryID stays -1 until SetState(atMXD) is called.
    ''' aDesc is also kept in _Desc, which validate later splits at '@'.
    ''' </summary>
    Public Sub New(ByRef aDatabase As ElriMexDatabase, ByVal aPrjID As String, ByVal aQryDesc As EnumDesc, ByVal aDesc As String, ByVal aName As String)
        _GUID = System.Guid.NewGuid.ToString

        _PrjID = aPrjID
        If aPrjID = aDatabase.PrjID Then
            _PrjName = aDatabase.Name
        Else
            _PrjName = aDatabase.Projects.Find(Function(prj) prj.ID = aPrjID).Name
        End If

        _QryDesc = aQryDesc
        _ID = aDatabase.Queries.newXtnQueryID()
        _Desc = aDesc
        _Name = aName

        _Owner = ""

        _UpdPntErrors = -1

        _State = EnumState.Initialize

        _Database = aDatabase
        InitializeFieldNames(_Database.FieldNames)

        Dim qprjID As String = _Database.getSqlClause((_PrjID = _Database.PrjID), ElriMexDatabase.EnumDbSql.qryEigeneProjekte, _PrjID)
        Dim qryTyp As String = ""

        'Definition der Query
        Select Case _QryDesc
            ' An empty or '%' description selects every location type. The template is
            ' Qry_LocGType_LOCREG, and an empty description is passed as the '%' pattern, so ''
            ' and '%' build the same SQL.
            Case EnumDesc.LocGType
                'Ohne Angabe einer Beschreibung: Alle LocTyp
                If aDesc = "" Or aDesc = "%" Then
                    qryTyp = Me.Database.getDbSql(String.Format("Qry_{0}_{1}", _QryDesc.ToString, "LOCREG"), qprjID, CStr(IIf(aDesc = "", "%", aDesc)))
                Else
                    ' A specific type reads its base table name first. The INVID fragment stays
                    ' empty when that base table has an INVID column, and otherwise names the
                    ' INVID column of the LOCREG table.
                    Dim aBASTAB_INVID As String = Me.Database.ReadDbLocBasTab(aDesc)

                    Dim qINVID As String
                    If Me.Database.DbFldExists(aBASTAB_INVID, "INVID") Then
                        qINVID = ""
                    Else
                        qINVID = "{2}{1}_LOC_LOCREG.INVID, "
                    End If

                    qryTyp = Me.Database.getDbSql("Qry_LocGType_BASTAB", qprjID, aDesc, aBASTAB_INVID, qINVID)
                End If
            ' The description has the form 'value@suffix': the suffix picks the template and the
            ' value fills it, so 'A12@X' uses Qry_MesGType_X with A12. A description without '@'
            ' has no second part and throws IndexOutOfRangeException here.
            Case EnumDesc.MesGType
                qryTyp = Me.Database.getDbSql(String.Format("Qry_{0}_{1}", _QryDesc.ToString, aDesc.Split("@"c)(1)), qprjID, aDesc.Split("@"c)(0))
            Case EnumDesc.GlqGType
                ' GLQ types swap in the own-measurements project clause and use the single
                ' Qry_GlqGType template with the part before '@'. A description without '@' is
                ' passed whole.
                qprjID = _Database.getSqlClause((_PrjID = _Database.PrjID), ElriMexDatabase.EnumDbSql.qryEigeneMessungen, _PrjID)
                qryTyp = Me.Database.getDbSql(String.Format("Qry_{0}", _QryDesc.ToString), qprjID, aDesc.Split("@"c)(0))
        End Select
        _SQL = qryTyp
    End Sub

#Region "IPersistStream"
    'persistence of the object
    Public Sub New(ByRef aDatabase As ElriMexDatabase, ByVal pstm As IStream)
        ' Restores a query written by Save: a PropertySet is loaded from the COM stream and each
        ' stored name is matched to its field. ExtentType starts as NotSpecified, so a stream
        ' without that property can be recognised below.
        Me._QryExtentType = oxModul.elrimexQueryExtentType.NotSpecified

        Dim propertiesArr() As String
        Dim ppPropertySet As IPersistStream
        Dim pPropertySet As IPropertySet2 = New PropertySet
        Dim val() As Object

        ppPropertySet = CType(pPropertySet, IPersistStream)
        ppPropertySet.Load(pstm)

        pPropertySet.GetAllProperties(propertiesArr, val)

        ' Each value is converted in its own Try, so a missing or unconvertible property only
        ' leaves that field at its default instead of failing the load; names not listed are
        ' ignored. Desc goes back through convertStringToDesc because Save writes the enum name.
        ' SRef is fetched by name with TryCast, so a value that is not a spatial reference leaves
        ' the field Nothing.
        For index As Integer = 0 To propertiesArr.Length - 1
            Try
                Select Case propertiesArr(index)
                    Case "GUID" : Me._GUID = CStr(val(index))
                    Case "QryID" : Me._QryID = CInt(val(index))
                    Case "PrjID" : Me._PrjID = CStr(val(index))
                    Case "PrjName" : Me._PrjName = CStr(val(index))
                    Case "Type" : Me._Desc = CStr(val(index))
                    Case "Desc" : Me._QryDesc = convertStringToDesc(CStr(val(index)))
                    Case "ID" : Me._ID = CInt(CStr(val(index)))
                    Case "Name" : Me._Name = CStr(val(index))
                    Case "Owner" : Me._Owner = CStr(val(index))
                    Case "SQL" : Me._SQL = CStr(val(index))
                    Case "State" : Me._State = CType(CUInt(val(index)), EnumState)
                    Case "ExtentType" : Me._QryExtentType = CType(CInt(val(index)), oxModul.elrimexQueryExtentType)
                    Case "ExtentXmax" : Me._QryExtentXmax = CDbl(val(index))
                    Case "ExtentXmin" : Me._QryExtentXmin = CDbl(val(index))
                    Case "ExtentYmax" : Me._QryExtentYmax = CDbl(val(index))
                    Case "ExtentYmin" : Me._QryExtentYmin = CDbl(val(index))
                    Case "SRef" : Me._SpatialReference = TryCast(pPropertySet.GetProperty("SRef"), esriGeometry.ISpatialReference)
                End Select
            Catch ex As Exception
            End Try
        Next

        ' Streams without a stored extent type get one from the state. A query that had a feature
        ' class gets FullExtent, and the others follow the parent extent from the settings.
        If Me._QryExtentType = oxModul.elrimexQueryExtentType.NotSpecified Then
            If (_State And EnumState.FClassExists) <> 0 Then
                Me._QryExtentType = oxModul.elrimexQueryExtentType.FullExtent
            Else
                Me._QryExtentType = oxModul.elrimexQueryExtentType.ParentExtent
            End If
        End If

        ' The database is attached only after reading, and FieldNames, which is not persisted, is
        ' copied from it. GeometryErrors restarts at -1 because no update has run since loading.
        _Database = aDatabase
        InitializeFieldNames(_Database.FieldNames)
        Me._UpdPntErrors = -1
    End Sub

    ''' <summary>
    ''' Writes the same property names that the stream constructor reads, so a name added here also
    ''' needs a Case there. QryDesc is stored as its enum name. FieldNames, the validated field map
    ''' and the feature class reference are not stored and are rebuilt after loading.
    ''' </summary>
    Public Sub Save(ByVal pstm As IStream, ByVal fClearDirty As Integer)
        Dim pPropertySet As IPropertySet2 = New PropertySet
        Dim ppPropertySet As IPersistStream

        pPropertySet.SetProperty("GUID", Me._GUID)
        pPropertySet.SetProperty("QryID", Me._QryID)
        pPropertySet.SetProperty("PrjID", Me._PrjID)
        pPropertySet.SetProperty("PrjName", Me._PrjName)
        pPropertySet.SetProperty("Type", Me._Desc)
        pPropertySet.SetProperty("Desc", Me._QryDesc.ToString)
        pPropertySet.SetProperty("ID", Me._ID)
        pPropertySet.SetProperty("Name", Me._Name)
        pPropertySet.SetProperty("Owner", Me._Owner)
        pPropertySet.SetProperty("SQL", Me._SQL)
        pPropertySet.SetProperty("State", Me._State)
        pPropertySet.SetProperty("ExtentType", Me._QryExtentType)
        pPropertySet.SetProperty("ExtentXmax", Me._QryExtentXmax)
        pPropertySet.SetProperty("ExtentXmin", Me._QryExtentXmin)
        pPropertySet.SetProperty("ExtentYmax", Me._QryExtentYmax)
        pPropertySet.SetProperty("ExtentYmin", Me._QryExtentYmin)
        pPropertySet.SetProperty("SRef", Me._SpatialReference)

        ppPropertySet = CType(pPropertySet, IPersistStream)
        ppPropertySet.Save(pstm, fClearDirty)
    End Sub
#End Region


    ''' <summary>
    ''' Copies every entry into this query's own dictionary, so later changes to the database's
    ''' mapping do not reach an existing query. Add throws on a key that is already present, and
    ''' each constructor calls this once, on a fresh dictionary.
    ''' </summary>
    Private Sub InitializeFieldNames(ByRef aFieldNames As Dictionary(Of ElriMexDatabase.EnumFieldName, String))
        For Each fld As KeyValuePair(Of ElriMexDatabase.EnumFieldName, String) In aFieldNames
            FieldNames.Add(fld.Key, fld.Value)
        Next
    End Sub

    ''' <summary>
    ''' -1 means no slot; SetQryID hands out values from 0 to 4095 while the query is at the MXD.
    ''' </summary>
    Private _QryID As Integer = -1 'Nicht Bestimmt

    ''' <summary>
    ''' Maps each field role (CoordX1, CoordY1, CoordZ1, PrjID and the others the database defines)
    ''' to its column name in query results. FClassUpdate builds its extent and project filters and
    ''' reads the coordinates by these names, and SqlRequiredFieldChecker checks them.
    ''' </summary>
    Friend FieldNames As New Dictionary(Of ElriMexDatabase.EnumFieldName, String)
    ''' <summary>
    ''' Maps a result column name to the feature class field that holds it. It is filled by
    ''' FClassAlter or AlterFClass_FST, emptied whenever the class is recreated or deleted, and
    ''' walked by FClassUpdate for every row.
    ''' </summary>
    Private _ValidatedFldNames As New Dictionary(Of String, String)

    ''' <summary>
    ''' The query's point feature class in the extension workspace, named by QryName. It is Nothing
    ''' until it is created and after it is dropped, hidden or deleted, and several methods take
    ''' Nothing as the signal to rebuild.
    ''' </summary>
    Private _aoFClass As IFeatureClass

    Public ReadOnly Property CanEdit() As Boolean
        Get
            ' ClsMask keeps only the class bits, so XtnQuery (&H404) and XtnGroup (&H408) give
            ' &H400 and are editable. A MesQuery (&H204) gives &H200 and is not editable.
            Return ((Me.QryDesc And EnumDesc.ClsMask) = EnumDesc.XtnClass)
        End Get
    End Property

    Public ReadOnly Property GUID() As String
        Get
            Return _GUID
        End Get
    End Property

    Public ReadOnly Property QryID() As Integer
        Get
            Return _QryID
        End Get
    End Property

    Public ReadOnly Property QryName() As String
        Get
            ' The name is 'an', then the database's XtnID as at least three hex digits, then the
            ' GUID without hyphens; for XtnID 26 it starts 'an01A'. Because it derives from the
            ' GUID, it differs for each query instance and stays the same across save and load.
            Return "an" & Me.Database.XtnID.ToString("X3") & Me.GUID.Replace("-", "")
        End Get
    End Property

    Private _PrjID As String

    Public ReadOnly Property PrjID() As String
        Get
            Return _PrjID
        End Get
    End Property

    Private _PrjName As String

    Public ReadOnly Property PrjName() As String
        Get
            Return _PrjName
        End Get
    End Property

    Private _QryDesc As EnumDesc

    ''' <summary>
    ''' The class sits in the bits covered by &amp;HF00 (&amp;H100 location, &amp;H200 measurement,
    ''' &amp;H400 extension), and the kind sits in the low bits (&amp;H2 type, &amp;H4 query,
    ''' &amp;H8 group, &amp;H10 GLQ). Masking with ClsMask therefore yields the class. GlqGType is
    ''' &amp;H110 and belongs to the location class, while Unknown (1) has no class bits.
    ''' </summary>
    Public Enum EnumDesc As Integer
        None = 0
        LocClass = &H100
        LocGType = LocClass + &H2
        LocQuery = LocClass + &H4
        LocGroup = LocClass + &H8
        GlqGType = LocClass + &H10
        MesClass = &H200
        MesGType = MesClass + &H2
        MesQuery = MesClass + &H4
        MesGroup = MesClass + &H8
        XtnClass = &H400
        XtnQuery = XtnClass + &H4
        XtnGroup = XtnClass + &H8

        ClsMask = &HF00

        Unknown = 1
    End Enum

    Public ReadOnly Property QryDesc() As EnumDesc
        Get
            Return Me._QryDesc
        End Get
    End Property

    Private _ID As Integer

    ''' <summary>
    ''' Returned as text although it is stored as an Integer; Equals, GetHashCode and newXtnQueryID
    ''' use the stored number.
    ''' </summary>
    Public ReadOnly Property ID() As String
        Get
            Return CStr(Me._ID)
        End Get
    End Property

    ''' <summary>
    ''' Bit flags combined with Or. atMXD marks a query that belongs to the open document and owns a
    ''' QryID, update sets FClassUpdate, and FClassCreate and AlterFClass_FST set FClassExists.
    ''' toSet covers all four flags, and SetState and ResetState mask their argument with it.
    ''' </summary>
    Public Enum EnumState As UInteger
        toSet = &HF

        Initialize = 0
        atXtn = &H1
        atMXD = &H2
        FClassUpdate = &H4
        FClassExists = &H8
    End Enum

    Private _State As EnumState

    Public ReadOnly Property State() As EnumState
        Get
            Return _State
        End Get
    End Property

    Private _Name As String

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            ' Only extension queries can be renamed, and for the other kinds the value is dropped
            ' without notice. An empty name or the current name changes nothing, and a real change
            ' calls SetDirty.
            Select Case Me._QryDesc
                Case EnumDesc.XtnQuery
                    If value.Length > 0 And Me._Name <> value Then
                        Me._Name = value
                        SetDirty()
                    End If
                Case EnumDesc.LocQuery

                Case EnumDesc.MesQuery

            End Select

        End Set
    End Property

    Public ReadOnly Property Label() As String
        Get
            Return Me.Name
        End Get
    End Property

    Private _Desc As String

    Public ReadOnly Property Desc() As String
        Get
            Return Me._Desc
        End Get
    End Property

    Private _Owner As String

    Private _SQL As String

    Public Property SQL() As String
        Get
            Return _SQL
        End Get
        Set(ByVal value As String)
            ' Follows the same rules as Name. When a feature class already exists, it is rebuilt
            ' at once with a new schema. A GoQueryUpdateException about missing geometries reaches
            ' the caller after the new SQL has already been stored.
            Select Case Me._QryDesc
                Case EnumDesc.XtnQuery
                    If value.Length > 0 And Me._SQL <> value Then
                        Me._SQL = value
                        SetDirty()

                        If (Me._State And EnumState.FClassExists) <> 0 Then FClassUpdate(True)
                    End If
                Case EnumDesc.LocQuery

                Case EnumDesc.MesQuery

            End Select

        End Set
    End Property

    Private _Database As ElriMexDatabase

    Public ReadOnly Property Database() As ElriMexDatabase
        Get
            Return _Database
        End Get
    End Property

    Public ReadOnly Property QrySubTrees() As IList(Of EnumDesc)
        Get
            Return Nothing
        End Get
    End Property

    Private _SpatialReference As esriGeometry.ISpatialReference

    Public Property SpatialReference() As esriGeometry.ISpatialReference
        Get
            ' Falls back to the database's spatial reference when the query has none of its own;
            ' HasSpatialReference tells the two cases apart.
            Return If(Me._SpatialReference Is Nothing, _Database.SpatialReference, Me._SpatialReference)
        End Get
        Set(ByVal value As esriGeometry.ISpatialReference)
            Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = CType(ElriMexModule.gElriMex.Application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)

            ' A Nothing value that replaces a set reference skips the comparison and goes on. Any
            ' other value that CompareSpatialReferences finds equal to the current one leaves
            ' without work.
            If value Is Nothing AndAlso Me._SpatialReference IsNot Nothing Then
            ElseIf AGS.agsCommon.CompareSpatialReferences(value, Me._SpatialReference) Then
                Exit Property
            End If

            ' The old reference is kept so that a failed rebuild in SpatialReferenceUpdate can
            ' restore it before the exception is rethrown. The new reference is stored as a clone,
            ' so later edits to the caller's object do not reach the query.
            Dim tmpSref As esriGeometry.ISpatialReference = Me._SpatialReference

            Me._SpatialReference = CType(AGS.agsCommon.CloneMe(CType(value, ESRI.ArcGIS.esriSystem.IClone)), esriGeometry.ISpatialReference)

            Try
                SpatialReferenceUpdate()
            Catch ex As Exception
                Me._SpatialReference = tmpSref
                Throw ex
            End Try

            ' The active view is redrawn only when a feature class is held, since only then were
            ' the layers rebound.
            If Me._aoFClass IsNot Nothing Then pMxDoc.ActiveView.Refresh()
        End Set
    End Property

    Private _QryExtentType As oxModul.elrimexQueryExtentType
    Private _QryExtentXmax As Double
    Private _QryExtentXmin As Double
    Private _QryExtentYmin As Double
    Private _QryExtentYmax As Double

    Private _ExCode As Integer
    Private _ExMess As String
    Private _UpdDate As Date

    ''' <summary>
    ''' Count of rows without usable geometry from the last FClassUpdate. It is -1 after
    ''' construction, after loading and after a failed update.
    ''' </summary>
    Private _UpdPntErrors As Integer


    Public ReadOnly Property GeometryErrors() As Long
        Get
            Return Me._UpdPntErrors
        End Get
    End Property

    Public Property QryExtent() As oxModul.elrimexQueryExtentType
        Get
            ' Not defined is default
            If _QryExtentType = oxModul.elrimexQueryExtentType.ParentExtent Then
                ' ParentExtent is resolved to the extension settings' default type. Callers such
                ' as FClassUpdate and findQryWithCurrentExtent therefore see the type from the
                ' settings rather than the stored ParentExtent.
                Dim aSettings As ElriMexXtn.ocSettings = ElriMexXtn.ocSettings.GetSelf
                Return CType(aSettings.QryExtentType, oxModul.elrimexQueryExtentType)
            Else
                Return _QryExtentType
            End If
        End Get
        Set(ByVal value As oxModul.elrimexQueryExtentType)
            ' Only defined enum values are accepted, and anything else throws ArgumentException.
            ' The setter stores the type only; the stored bounds and the feature class change only
            ' when SetQueryExtent or FClassUpdate run.
            If System.Enum.IsDefined(GetType(oxModul.elrimexQueryExtentType), value) Then
                If Not _QryExtentType = value Then
                    Try
                        _QryExtentType = value
                    Catch ex As Exception

                    End Try
                End If
            Else
                Throw New ArgumentException("elrimexQueryExtent " & CInt(value) & " is not defined!")
            End If
        End Set
    End Property

    Public ReadOnly Property HasSpatialReference() As Boolean
        Get
            Return (Not Me._SpatialReference Is Nothing)
        End Get
    End Property


    ''' <summary>
    ''' Searches every map of the ArcMap document for layers tagged with this query. The Layers
    ''' enumeration is filtered by the UID below and recurses into group layers (True). A layer
    ''' counts when one of its extensions is a property set whose XtnID is this extension's UID and
    ''' whose GUID is this query's GUID; extensions of other kinds fail the cast and are skipped.
    ''' The list is built anew on each call, so callers iterate a snapshot.
    ''' </summary>
    Public ReadOnly Property MapLyrRefCollection() As System.Collections.Generic.List(Of MapLyrReference)
        Get
            Dim MapLyrCol As New List(Of MapLyrReference)
            Dim aoEnumLayer As IEnumLayer
            Dim aoUID As UID = New UIDClass()
            Dim aoLayer As ILayer2
            Dim aoLayerX As ILayerExtensions
            Dim aoObj As IPropertySet2
            aoUID.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}"
            Dim aoMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = CType(ElriMexModule.gElriMex.Application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)

            For i As Integer = 0 To aoMxDoc.Maps.Count - 1
                If aoMxDoc.Maps(i).LayerCount > 0 Then
                    aoEnumLayer = aoMxDoc.Maps(i).Layers(aoUID, True)
                    aoLayer = CType(aoEnumLayer.Next, ILayer2)
                    Do While Not aoLayer Is Nothing
                        aoLayerX = CType(aoLayer, ILayerExtensions)
                        For j As Integer = 0 To aoLayerX.ExtensionCount - 1
                            Try
                                aoObj = CType(aoLayerX.Extension(j), IPropertySet2)
                                If aoObj.GetProperty("XtnID") = Me.XtnID And aoObj.GetProperty("GUID") = Me.GUID Then
                                    MapLyrCol.Add(New MapLyrReference(aoMxDoc.Maps(i), aoLayer))
                                End If
                            Catch ex As Exception

                            End Try
                        Next

                        aoLayer = CType(aoEnumLayer.Next, ILayer2)
                    Loop
                End If
            Next

            Return MapLyrCol
        End Get
    End Property

    Private ReadOnly Property XtnID() As String
        Get
            ' The extension's class UID as text; it is written into the XtnID tag of every layer
            ' and compared against it.
            Return ElriMexBase.Item.ExtensionUID.Value.ToString()
        End Get
    End Property

    Public ReadOnly Property ExCode() As Integer
        Get
            Return _ExCode
        End Get
    End Property

    Public ReadOnly Property ExMess() As String
        Get
            Return _ExMess
        End Get
    End Property

    Private Sub SetExMess()
        ' ExCode 0 means no error and clears the message; any other code gives 'Error n', so -1
        ' gives 'Error -1'.
        If _ExCode = 0 Then
            _ExMess = ""
        Else
            _ExMess = String.Format("Error {0}", _ExCode.ToString)
        End If
    End Sub

    Public Sub except()
        ' The call without arguments clears the error. validate calls except with its result, so
        ' GetNode can show the warning icon for GLQ queries.
        except(0)
    End Sub

    Public Sub except(ByVal Code As Integer)
        _ExCode = Code
        SetExMess()
    End Sub

    ''' <summary>
    ''' Merges a freshly read database row into this query. Identity, names and owner are copied,
    ''' but the GUID, SQL, QryID, extent and feature class are kept, and FClassUpdate is added to
    ''' the state flags. Collection.update calls this when IndexOf finds an equal query.
    ''' </summary>
    Friend Sub update(ByRef aUpdateQuery As ElriMexQuery)
        _PrjID = aUpdateQuery._PrjID
        _PrjName = aUpdateQuery._PrjName
        _QryDesc = aUpdateQuery._QryDesc
        _ID = aUpdateQuery._ID
        _Name = aUpdateQuery._Name
        _Owner = aUpdateQuery._Owner
        _State = _State Or EnumState.FClassUpdate
    End Sub

    ''' <summary>
    ''' Layers are removed first, then the feature class. Extension queries (XtnQuery, XtnGroup) are
    ''' removed from the database list, while the database-defined kinds stay listed and only leave
    ''' the document through ResetState(atMXD). The database is marked dirty in either case.
    ''' </summary>
    Public Sub Remove()
        RemoveFLayers()
        FClassDelete()
        If Me.QryDesc = EnumDesc.XtnGroup Or Me.QryDesc = EnumDesc.XtnQuery Then
            Me.Database.Queries.Remove(Me)
        Else
            ResetState(EnumState.atMXD)
        End If
        Me.Database.SetDirty()
    End Sub

    Public Sub SetState(ByVal aState As EnumState)
        ' Bits outside toSet are ignored. Only the change of atMXD from clear to set allocates a
        ' QryID, so calling SetState(atMXD) twice keeps the first slot; other bits are simply
        ' Or-ed in.
        Dim lState As EnumState = aState
        lState = lState And EnumState.toSet
        If (lState And EnumState.atMXD) <> 0 AndAlso (Me._State And EnumState.atMXD) = 0 Then
            SetQryID(EnumState.atMXD)
            SetDirty()
        End If
        Me._State = Me._State Or lState
    End Sub

    ''' <summary>
    ''' Resolves the extent type, stores the bounds and refills the feature class with them.
    ''' NotSpecified uses QryExtent (the settings for ParentExtent), an explicit ParentExtent takes
    ''' the database's type, and other values are used as given. The resolved type is what gets
    ''' stored.
    ''' </summary>
    Friend Sub SetQueryExtent(ByRef aMap As IMap, Optional ByVal aExtentType As oxModul.elrimexQueryExtentType = oxModul.elrimexQueryExtentType.NotSpecified)
        Dim pEnvelope As esriGeometry.IEnvelope
        Dim pMap As IMap
        Dim lExtentType As oxModul.elrimexQueryExtentType
        Dim pXtn As ElriMexExtension
        Dim exUpdate As GoQueryUpdateException = Nothing

        If Not System.Enum.IsDefined(GetType(oxModul.elrimexQueryExtentType), aExtentType) Then
            Throw New ArgumentException("aExtentType ist not defined")
        End If

        If aExtentType = oxModul.elrimexQueryExtentType.NotSpecified Then
            lExtentType = Me.QryExtent
        ElseIf aExtentType = oxModul.elrimexQueryExtentType.ParentExtent Then
            lExtentType = CType(Me.Database.QryExtent, oxModul.elrimexQueryExtentType)
        Else
            lExtentType = aExtentType
        End If

        If lExtentType = oxModul.elrimexQueryExtentType.FullExtent Then
            _QryExtentType = lExtentType
            ' FullExtent stores a zero box; FClassUpdate then writes the real extent of the
            ' inserted points back into these fields.
            _QryExtentXmax = 0 : _QryExtentXmin = 0
            _QryExtentYmax = 0 : _QryExtentYmin = 0

            If Me._aoFClass IsNot Nothing Then
                Try
                    ' Only the rows are refreshed (False), since the schema does not depend on the
                    ' extent.
                    FClassUpdate(False)
                Catch ex As GoQueryUpdateException
                    exUpdate = ex
                End Try
            End If
        Else
            ' Without a map argument, the extension supplies the map whose extent is used; if it
            ' has none, nothing changes.
            pXtn = ElriMexExtension.GetElriMexExtension()
            If aMap IsNot Nothing Then
                pMap = aMap
            Else
                pMap = pXtn.GetQueryExtentMap(True)
            End If

            If pMap IsNot Nothing Then
                ' The bounds are stored in the query's spatial reference, which is the reference
                ' FClassUpdate filters the coordinates in.
                pEnvelope = TransformEnvelope(pMap)

                _QryExtentType = lExtentType
                _QryExtentXmax = pEnvelope.XMax
                _QryExtentXmin = pEnvelope.XMin
                _QryExtentYmax = pEnvelope.YMax
                _QryExtentYmin = pEnvelope.YMin

                If Me._aoFClass IsNot Nothing Then
                    Try
                        FClassUpdate(False)
                    Catch ex As GoQueryUpdateException
                        exUpdate = ex
                    End Try
                End If
            End If
        End If

        ' A geometry warning from the refill is raised only after the new extent has been stored,
        ' so the extent change remains even when the caller sees the exception.
        If exUpdate IsNot Nothing Then
            Throw exUpdate
        End If
    End Sub

    ''' <summary>
    ''' Returns the map's visible extent in the query's spatial reference. The envelope is tagged
    ''' with the map's reference, then left as it is when both references match, projected directly
    ''' when no geographic transformation is found, or projected with the found transformation and
    ''' its direction. Any failure returns the active view's unprojected extent, so the caller
    ''' always gets an envelope, possibly in map coordinates.
    ''' </summary>
    Private Function TransformEnvelope(ByRef aMap As IMap) As esriGeometry.IEnvelope
        Dim pDirection As esriGeometry.esriTransformDirection
        Dim pActiveView As IActiveView = CType(aMap, IActiveView)
        Dim pGeometry As esriGeometry.IGeometry2
        Dim pGeoTrans As esriGeometry.IGeoTransformation
        Dim pSrefFrom, pSrefTo As esriGeometry.ISpatialReference3
        Dim pPcsFrom, pPcsTo As esriGeometry.IProjectedCoordinateSystem5

        Try
            pGeometry = CType(pActiveView.Extent.Envelope, esriGeometry.IGeometry2)
            pGeometry.SpatialReference = aMap.SpatialReference

            pGeoTrans = Nothing
            AGS.ArcGIS.modArcGIS.FindGeoTransformation(aMap, pGeometry.SpatialReference, Me.SpatialReference, pDirection, pGeoTrans)

            If AGS.agsCommon.CompareSpatialReferences(Me.SpatialReference, aMap.SpatialReference) Then
                ' same coordinate system: nothing to project
            ElseIf pGeoTrans Is Nothing Then
                pGeometry.Project(Me.SpatialReference)
            Else
                pSrefFrom = Nothing
                pSrefTo = Nothing
                pPcsFrom = CType(aMap.SpatialReference, esriGeometry.IProjectedCoordinateSystem5)
                pPcsTo = CType(Me.SpatialReference, esriGeometry.IProjectedCoordinateSystem5)

                pGeoTrans.GetSpatialReferences(pSrefFrom, pSrefTo)

                pGeometry.ProjectEx(Me.SpatialReference, pDirection, pGeoTrans, False, 0, 0)
            End If
        Catch ex As Exception
            pGeometry = CType(pActiveView.Extent, esriGeometry.IGeometry2)
        End Try

        Return pGeometry.Envelope
    End Function

    Public Sub ResetState(ByVal aState As EnumState)
        ' Clearing atMXD while it is set deletes the feature class and frees the QryID slot,
        ' because Not atMXD has the atMXD bit clear and SetQryID then sets -1. Other bits,
        ' including FClassExists on its own, are simply cleared without touching the dataset.
        Dim lState As EnumState = aState
        lState = lState And EnumState.toSet
        If (lState And EnumState.atMXD) <> 0 AndAlso (Me._State And EnumState.atMXD) <> 0 Then
            FClassDelete()
            SetQryID(Not EnumState.atMXD)
            SetDirty()
        End If
        Me._State = Me._State And Not lState
    End Sub

    Public Sub SetDirty()
        ' Only queries at the MXD forward the change to the database's dirty flag; for other
        ' queries this does nothing.
        If (Me._State And EnumState.atMXD) <> 0 Then
            _Database.SetDirty()
        End If
    End Sub

    ''' <summary>
    ''' Finds a free slot in 0 to 4095 (three hex digits, as Settings shows it) in three tries: one
    ''' above the highest slot in use, else one below the lowest, else the first gap from 1 to 4094.
    ''' Queries holding -1 count as -1 for the maximum and 4096 for the minimum, so they never block
    ''' a slot. Example: with slots 3 and 7 in use the result is 8. Without atMXD in aState the slot
    ''' is -1.
    ''' </summary>
    Private Sub SetQryID(ByVal aState As EnumState)
        Dim minID As Integer = 0
        Dim maxID As Integer = 4095
        Dim noID As Integer = minID - 1
        Dim newID As Integer = noID

        If (aState And EnumState.atMXD) <> 0 Then
            If newID = noID Then
                ' When every other query holds -1, the maximum is -1 and this query gets slot 0.
                newID = CInt(_Database.Queries.Max(Function(qry As ElriMexQuery) IIf(qry.QryID = noID, minID - 1, qry.QryID)) + 1)
                newID = CInt(IIf(newID > maxID, noID, newID))
            End If

            If newID = noID Then
                ' Reached only when the highest slot is 4095. With slots 5 and 4095 in use the
                ' result is 4; if the lowest slot is 0, the scan below looks for a gap.
                newID = CInt(_Database.Queries.Min(Function(qry As ElriMexQuery) IIf(qry.QryID = noID, maxID + 1, qry.QryID)) - 1)
                newID = CInt(IIf(newID < minID, noID, newID))
            End If

            If newID = noID Then
                For freeID As Integer = minID + 1 To maxID - 1
                    If -1 = _Database.Queries.FindIndex(Function(qry As ElriMexQuery) qry.QryID = freeID) Then
                        newID = freeID
                        Exit For
                    End If
                Next
            End If
        Else
            newID = noID
        End If

        _QryID = newID
    End Sub

    Public Function TryReload() As Boolean
        Return False
    End Function

    Public Function TryUpdate() As Boolean
        TryReload()
        Return False
    End Function

    ''' <summary>
    ''' Checks that the query still runs and brings its feature class and layers back in line. GLQ
    ''' types first ask DbGlqExists, then try_GetSchemaTable checks the SQL, and a nonzero code from
    ''' either counts as the error.
    ''' </summary>
    Public Sub validate()
        Dim errCode As Integer
        Dim exUpdate As GoQueryUpdateException = Nothing

        If _QryDesc = EnumDesc.GlqGType Then
            errCode = _Database.DbGlqExists(Me.PrjID, _Desc.Split("@"c)(0), Me.Name)
        Else
            errCode = 0
        End If

        If errCode = 0 Then
            errCode = _Database.try_GetSchemaTable(_SQL)
        End If

        Try
            ' With a working query an existing class is rebuilt with a fresh schema. With an error
            ' only the reference is dropped, while the dataset and the FClassExists flag stay, and
            ' the layers below are detached because they receive Nothing.
            If (Me.State And EnumState.FClassExists) <> 0 Then
                If errCode = 0 Then
                    Try
                        FClassUpdate(True)
                    Catch ex As GoQueryUpdateException
                        exUpdate = ex
                    End Try
                Else
                    _aoFClass = Nothing
                End If
            End If

            For Each MapLyrRef As ElriMexQuery.MapLyrReference In Me.MapLyrRefCollection
                MapLyrRef.SetDataSource(_aoFClass)
            Next
        Catch ex As Exception
            errCode = -1
        Finally
            ' ExCode is set on every path, to -1 when the rebuild or the rebinding threw anything
            ' other than the geometry warning.
            except(errCode)
        End Try

        If exUpdate IsNot Nothing Then
            Throw New GoQueryUpdateException(exUpdate.Message, exUpdate)
        End If
    End Sub

    ''' <summary>
    ''' Matches the enum names without regard to case; any other text becomes Unknown. Save writes
    ''' QryDesc.ToString, and these names read it back.
    ''' </summary>
    Private Function convertStringToDesc(ByVal aDescString As String) As EnumDesc
        Dim lDesc As EnumDesc

        Select Case aDescString.ToUpper
            Case "LOCGROUP" : lDesc = EnumDesc.LocGroup
            Case "LOCGTYPE" : lDesc = EnumDesc.LocGType
            Case "LOCQUERY" : lDesc = EnumDesc.LocQuery
            Case "MESGROUP" : lDesc = EnumDesc.MesGroup
            Case "MESGTYPE" : lDesc = EnumDesc.MesGType
            Case "MESQUERY" : lDesc = EnumDesc.MesQuery
            Case "XTNGROUP" : lDesc = EnumDesc.XtnGroup
            Case "XTNQUERY" : lDesc = EnumDesc.XtnQuery
            Case "GLQGTYPE" : lDesc = EnumDesc.GlqGType
            Case Else : lDesc = EnumDesc.Unknown
        End Select

        Return lDesc
    End Function


#Region "ElriMexQuery.Settings"
    ''' <summary>
    ''' Property grid view of a query. SpatialReference, name and SQL are editable and are written back
    ''' by Apply (name and SQL take effect for extension queries only); everything else is read live
    ''' from the query or extension settings.
    ''' </summary>
    Public Class Settings
        Implements AGS.CPropertyUI.ICPropertySet

        ''' <summary>
        ''' Extension settings, read each time one of the Extension properties is shown.
        ''' </summary>
        Private mCfg As ElriMexXtn.ocSettings
        ''' <summary>
        ''' The query being shown. SpatialReference, QueryName and SQL are local copies filled by
        ''' Refresh and written back only by Apply, while the read-only properties read the query
        ''' each time.
        ''' </summary>
        Private _ObjTag As ElriMexQuery

        Public Sub New(ByRef aFromObject As ElriMexQuery)
            mCfg = ElriMexXtn.ocSettings.GetSelf()
            _ObjTag = aFromObject
            Refresh()
        End Sub

        <System.ComponentModel.Category("Extension"), System.ComponentModel.DisplayName("Query Min Scale"), _
            System.ComponentModel.Description("Current Min Scale for updating the query")> _
        Public ReadOnly Property XtnQryMinScale() As Double
            Get
                Return mCfg.QryMinScale
            End Get
        End Property

        <System.ComponentModel.Category("Extension"), System.ComponentModel.DisplayName("Query Extent Type"), _
            System.ComponentModel.Description("Default Extent Type for Queries")> _
        Public ReadOnly Property XtnQryExtentType() As oxModul.elrimexQueryExtentType4Xtn
            Get
                Return mCfg.QryExtentType
            End Get
        End Property

        <System.ComponentModel.Category("ElriMex Database"), System.ComponentModel.DisplayName("Name"), _
            System.ComponentModel.Description("Database Connection Name")> _
        Public ReadOnly Property Name() As String
            Get
                Return _ObjTag.Database.Name
            End Get
        End Property

        <System.ComponentModel.Browsable(False), System.ComponentModel.Category("ElriMex Database"), System.ComponentModel.DisplayName("User"), _
            System.ComponentModel.Description("Database User")> _
        Public ReadOnly Property DbUsr() As String
            Get
                Return _ObjTag.Database.DbUsr
            End Get
        End Property

        <System.ComponentModel.Category("ElriMex Database"), System.ComponentModel.DisplayName("Spatial Reference"), _
            System.ComponentModel.Description("Default ESRI Spatial Reference for Queries")> _
        Public ReadOnly Property DbSpatialReference() As String
            Get
                Return _ObjTag._Database.SpatialReference.Name
            End Get
        End Property

        <System.ComponentModel.Category("ElriMex Project"), System.ComponentModel.DisplayName("Project ID"), _
            System.ComponentModel.Description("Project ID")> _
        Public ReadOnly Property PrjID() As String
            Get
                Return _ObjTag.PrjID
            End Get
        End Property

        <System.ComponentModel.Category("ElriMex Project"), System.ComponentModel.DisplayName("Project Name"), _
            System.ComponentModel.Description("Project Name")> _
        Public ReadOnly Property PrjName() As String
            Get
                Return _ObjTag.PrjName
            End Get
        End Property


        <System.ComponentModel.Category("Query"), System.ComponentModel.DisplayName("Query ID"), _
            System.ComponentModel.Description("internal Query ID"), System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property QryID() As String
            Get
                ' Shown as at least three hex digits, so slot 255 appears as '0FF' and the
                ' unassigned -1 as 'FFFFFFFF'.
                Return _ObjTag.QryID.ToString("X3")
            End Get
        End Property

        <System.ComponentModel.Category("Query"), System.ComponentModel.DisplayName("FClass Name"), _
            System.ComponentModel.Description("internal Query/FeatureClass Name")> _
        Public ReadOnly Property QryName() As String
            Get
                Return _ObjTag.QryName
            End Get
        End Property

        <System.ComponentModel.Category("Query"), System.ComponentModel.DisplayName("Query Name"), _
            System.ComponentModel.Description("Name of the query (extension queries only)")> _
        Public Property QueryName() As String

        <System.ComponentModel.Category("Query"), System.ComponentModel.DisplayName("SQL"), _
            System.ComponentModel.Description("SQL of the query (extension queries only); a new SQL rebuilds the feature class")> _
        Public Property SQL() As String

        <System.ComponentModel.Category("Query"), System.ComponentModel.DisplayName("Typ"), _
            System.ComponentModel.Description("internal Query Typ")> _
        Public ReadOnly Property DbTyp() As String
            Get
                Return _ObjTag.QryDesc.ToString
            End Get
        End Property

        <System.ComponentModel.Category("Query"), System.ComponentModel.DisplayName("Spatial Reference"), _
            System.ComponentModel.Description("ESRI Spatial Reference"), _
            System.ComponentModel.TypeConverter(GetType(FgSpatialReferenceConverter)), _
            System.ComponentModel.Editor(GetType(FgSpatialReferenceEditor), GetType(System.Drawing.Design.UITypeEditor))> _
        Public Property SpatialReference() As ESRI.ArcGIS.Geometry.ISpatialReference Implements AGS.CPropertyUI.ICPropertySet.SpatialReference
            Get
                Return _SpatialReference
            End Get
            Set(ByVal value As ESRI.ArcGIS.Geometry.ISpatialReference)
                _SpatialReference = value
            End Set
        End Property
        Private _SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference

        <System.ComponentModel.Category("Query"), System.ComponentModel.DisplayName("Geometry Errors"), _
            System.ComponentModel.Description("number of features without geometry (-1 if feature class of this query does not exists)")> _
        Public ReadOnly Property GeometryErrors() As Long
            Get
                Return _ObjTag.GeometryErrors
            End Get
        End Property

        <System.ComponentModel.Category("Query"), System.ComponentModel.DisplayName("Query Extent Type"), _
         System.ComponentModel.Description("...")> _
        Public ReadOnly Property QryExtentType() As oxModul.elrimexQueryExtentType
            Get
                Return _ObjTag.QryExtent()
            End Get
        End Property

        <System.ComponentModel.Category("Query"), System.ComponentModel.DisplayName("Query Extent"), _
         System.ComponentModel.Description("limits if QueryExtent (coordinates lower left and upper right)")> _
        Public ReadOnly Property QryExtent() As ocQueryExtent
            Get
                ' Snapshot of the stored bounds taken by Refresh; Apply does not write it back.
                Return Me._QryExtent
            End Get
        End Property
        Private _QryExtent As ocQueryExtent

        <System.ComponentModel.Browsable(False)> _
        Public Property HasSpatialReference() As Boolean Implements AGS.CPropertyUI.ICPropertySet.HasSpatialReference
            Get
                Return Me._HasSpatialReference
            End Get
            Set(ByVal value As Boolean)
                Me._HasSpatialReference = value
            End Set
        End Property
        Private _HasSpatialReference As Boolean

#Region "ICPropertySet"
        <System.ComponentModel.Browsable(True)> _
        Public ReadOnly Property IsChanged() As Boolean Implements AGS.CPropertyUI.ICPropertySet.IsChanged
            Get
                Return Me._IsChanged
            End Get
        End Property
        Private _IsChanged As Boolean

        <System.ComponentModel.Browsable(False)> _
        ReadOnly Property ObjTag() As Object Implements AGS.CPropertyUI.ICPropertySet.ObjTag
            Get
                Return _ObjTag
            End Get
        End Property

        <System.ComponentModel.Browsable(False)> _
        ReadOnly Property ObjTitle() As String Implements AGS.CPropertyUI.ICPropertySet.ObjTitle
            Get
                Return ElriMexModule.gElriMex.GetResTitle("qryPropTitle", "")
            End Get
        End Property

        <System.ComponentModel.Browsable(False)> _
        ReadOnly Property HlpKeyword() As String Implements AGS.CPropertyUI.ICPropertySet.HlpKeyword
            Get
                Return ""
            End Get
        End Property

        Public Sub Refresh() Implements AGS.CPropertyUI.ICPropertySet.Refresh
            ' The spatial reference is cloned, so edits in the grid do not reach the query before
            ' Apply. HasSpatialReference is copied separately because the query's getter falls
            ' back to the database reference.
            Me.SpatialReference = CType(AGS.agsCommon.CloneMe(CType(_ObjTag.SpatialReference, ESRI.ArcGIS.esriSystem.IClone)), esriGeometry.ISpatialReference)
            Me.HasSpatialReference = _ObjTag.HasSpatialReference
            ' ocQueryExtent receives the stored bounds in the order xmin, ymin, xmax, ymax.
            Me._QryExtent = New ocQueryExtent(_ObjTag._QryExtentXmin, _ObjTag._QryExtentYmin, _ObjTag._QryExtentXmax, _ObjTag._QryExtentYmax)
            Me.QueryName = _ObjTag.Name
            Me.SQL = _ObjTag.SQL
            Me._IsChanged = False
        End Sub

        Public Sub Apply() Implements AGS.CPropertyUI.ICPropertySet.Apply
            ' The order matters. The spatial reference setter may rebuild the feature class and
            ' throw, which stops Apply before the name and SQL are written. A SQL change may
            ' rebuild again, and its geometry warning is shown rather than thrown. IsChanged is
            ' reset even when the name and SQL were ignored for non-extension queries.
            _ObjTag.SpatialReference = Me.SpatialReference
            _ObjTag.Name = Me.QueryName
            Try
                _ObjTag.SQL = Me.SQL
            Catch ex As GoQueryUpdateException
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, ElriMexModule.gElriMex.GetResTitle("dlgTitel_Qry_GeomError", ""))
            End Try
            Me._IsChanged = False
        End Sub

        Public Sub OnPropertyValueChanged(ByVal s As Object, ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs) Implements AGS.CPropertyUI.ICPropertySet.OnPropertyValueChanged
            Try
                Dim changed As Boolean
                ' Keyed on the display label. Spatial references are compared by content, and
                ' other values with <> on Object, which compares strings and numbers by value.
                ' Once set, IsChanged stays true until Refresh or Apply, and any exception leaves
                ' it as it was.
                Select Case e.ChangedItem.Label
                    Case "Spatial Reference"
                        changed = Not AGS.agsCommon.CompareSpatialReferences(CType(e.OldValue, ESRI.ArcGIS.Geometry.ISpatialReference), CType(e.ChangedItem.Value, ESRI.ArcGIS.Geometry.ISpatialReference))
                    Case Else
                        changed = (e.OldValue <> e.ChangedItem.Value)
                End Select

                Me._IsChanged = Me._IsChanged Or changed
            Catch ex As Exception

            End Try
        End Sub
#End Region

        Private Function CloneProperty(ByVal aClone As ESRI.ArcGIS.esriSystem.IClone) As ESRI.ArcGIS.esriSystem.IClone
            Return aClone.Clone
        End Function

    End Class
#End Region

    ''' <summary>
    ''' Pairs a map with one of its layers. QryUID holds the query GUID from the layer tag when the
    ''' shared Collection builds the reference, and stays empty when the two-argument constructor is
    ''' used, as MapLyrRefCollection does.
    ''' </summary>
    Public Class MapLyrReference
        Public ReadOnly Property Map() As IMap
            Get
                Return Me._Map
            End Get
        End Property
        Private _Map As IMap

        Public ReadOnly Property Layer() As ILayer2
            Get
                Return Me._Lyr
            End Get
        End Property
        Private _Lyr As ILayer2

        Public ReadOnly Property QryUID() As String
            Get
                Return Me._QryUID
            End Get
        End Property
        Private _QryUID As String

        Public ReadOnly Property FeatureLayer() As IFeatureLayer2
            Get
                Return CType(Me._Lyr, IFeatureLayer2)
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                ' Gives 'Map::Layer' for log messages, with placeholders for a missing map or
                ' layer, for example after DeleteLayer.
                Return String.Format("{0}::{1}", If(Me._Map Is Nothing, "<¿Map?>", Me._Map.Name), If(Me._Lyr Is Nothing, "<¿Layer?>", Me._Lyr.Name))
            End Get
        End Property

        ''' <summary>
        ''' Returns the DBID tag of the first extension that belongs to this extension, and stops
        ''' there. An unreadable DBID gives an empty string, and so does a layer without such a tag.
        ''' </summary>
        Public Function DB_ID() As String
            Dim aoLayerX As ILayerExtensions
            Dim aoObj As IPropertySet2
            Dim strVal As String = ""
            Dim strXtnUID As String = ElriMexBase.Item.ExtensionUID.Value.ToString

            aoLayerX = CType(Me._Lyr, ILayerExtensions)
            For i As Integer = 0 To aoLayerX.ExtensionCount - 1
                Try
                    aoObj = CType(aoLayerX.Extension(i), IPropertySet2)
                    If aoObj.GetProperty("XtnID") = strXtnUID Then
                        Try
                            strVal = CType(aoObj.GetProperty("DBID"), String)
                        Catch ex As Exception
                            strVal = ""
                        End Try
                        aoObj.GetProperty("DBID")
                        Exit For
                    End If
                Catch ex As Exception

                End Try
            Next
            Return strVal
        End Function

        Public Sub New(ByRef aMap As IMap, ByRef aLayer As ILayer2)
            Me._Map = aMap
            Me._Lyr = aLayer
            Me._QryUID = ""
        End Sub

        Public Sub New(ByRef aMap As IMap, ByRef aLayer As ILayer2, ByVal QryUID As String)
            Me._Map = aMap
            Me._Lyr = aLayer
            Me._QryUID = QryUID
        End Sub

        Public Sub DeleteLayer()
            ' Removes the layer from its map and forgets both map and layer, so a second call
            ' finds no map and only logs that the deletion was not possible.
            Dim tmpName As String = Me.Name

            If Not Me.Map Is Nothing Then
                Me.Map.DeleteLayer(Me.Layer)

                Me._Map = Nothing
                Me._Lyr = Nothing

                ElriMexModule.gElriMex.Log.Information(String.Format("{0} wurde gelöscht", tmpName))
            Else
                ElriMexModule.gElriMex.Log.Information(String.Format("{0} konnte nicht gelöscht werden", tmpName))
            End If
        End Sub

        ''' <summary>
        ''' With a feature class, swaps it into the layer and calls FireChangeFeatureClass with the
        ''' old and new classes so the map's listeners notice. With Nothing, the layer is detached
        ''' only when it still has a class, and no event is fired. A reference whose map is gone is
        ''' ignored.
        ''' </summary>
        Public Sub SetDataSource(Optional ByRef newFeatureClass As IFeatureClass = Nothing)
            If Me.Map Is Nothing Then
                Exit Sub
            Else
                Dim pMapAdmin As IMapAdmin2 = CType(Me._Map, IMapAdmin2)
                Dim pFeatureLayer As IFeatureLayer = CType(Me._Lyr, IFeatureLayer)

                Dim oldFClass As IFeatureClass = pFeatureLayer.FeatureClass

                If Not newFeatureClass Is Nothing Then
                    pFeatureLayer.FeatureClass = newFeatureClass
                    pMapAdmin.FireChangeFeatureClass(oldFClass, newFeatureClass)
                Else
                    If Not pFeatureLayer.FeatureClass Is Nothing Then
                        pFeatureLayer.FeatureClass = newFeatureClass
                    End If
                End If
            End If
        End Sub

        Public Sub ClearSelection()
            ' The cast throws InvalidCastException for a layer without IFeatureSelection;
            ' FClassClearSelection calls this only for this query's tagged layers.
            Dim pFeatureSelection As IFeatureSelection = CType(Me._Lyr, IFeatureSelection)

            pFeatureSelection.Clear()
        End Sub

        ''' <summary>
        ''' Removes the first tag from this extension whose GUID equals QryUID, so it needs a
        ''' reference built with a query GUID. Only that one tag is removed, even if the layer
        ''' carries more.
        ''' </summary>
        Public Sub RemoveLayerExtension()
            Dim aoLayerX As ILayerExtensions
            Dim aoObj As IPropertySet2
            Dim strXtnUID As String = ElriMexBase.Item.ExtensionUID.Value.ToString

            aoLayerX = CType(Me._Lyr, ILayerExtensions)
            For i As Integer = 0 To aoLayerX.ExtensionCount - 1
                Try
                    aoObj = CType(aoLayerX.Extension(i), IPropertySet2)
                    If aoObj.GetProperty("XtnID") = strXtnUID And aoObj.GetProperty("GUID") = Me.QryUID Then
                        aoLayerX.RemoveExtension(i)
                        Exit For
                    End If
                Catch ex As Exception

                End Try
            Next
        End Sub


        ''' <summary>
        ''' Works like MapLyrRefCollection but collects every layer tagged by this extension in all
        ''' maps, whatever query it belongs to, and records each tag's GUID in QryUID. A layer with
        ''' two tags yields two entries.
        ''' </summary>
        Public Shared Function Collection() As System.Collections.Generic.List(Of MapLyrReference)
            Dim MapLyrCol As New List(Of MapLyrReference)
            Dim aoEnumLayer As IEnumLayer
            Dim aoUID As UID = New UIDClass()
            Dim aoLayer As ILayer2
            Dim aoLayerX As ILayerExtensions
            Dim aoObj As IPropertySet2
            Dim strUID As String
            aoUID.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}"
            Dim strXtnUID As String = ElriMexBase.Item.ExtensionUID.Value.ToString()
            Dim aoMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = CType(ElriMexModule.gElriMex.Application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)

            For i As Integer = 0 To aoMxDoc.Maps.Count - 1
                If aoMxDoc.Maps(i).LayerCount > 0 Then
                    aoEnumLayer = aoMxDoc.Maps(i).Layers(aoUID, True)
                    aoLayer = CType(aoEnumLayer.Next(), ILayer2)
                    Do While Not aoLayer Is Nothing
                        aoLayerX = CType(aoLayer, ILayerExtensions)
                        For j As Integer = 0 To aoLayerX.ExtensionCount - 1
                            Try
                                aoObj = CType(aoLayerX.Extension(j), IPropertySet2)
                                If aoObj.GetProperty("XtnID") = strXtnUID Then
                                    strUID = CType(aoObj.GetProperty("GUID"), String)
                                    MapLyrCol.Add(New MapLyrReference(aoMxDoc.Maps(i), aoLayer, strUID))
                                End If
                            Catch ex As Exception

                            End Try
                        Next

                        aoLayer = CType(aoEnumLayer.Next(), ILayer2)
                    Loop
                End If
            Next

            Return MapLyrCol
        End Function

        Public Shared Function Collection(ByVal QryUID As String) As System.Collections.Generic.List(Of MapLyrReference)
            ' Filters the full list by query GUID, so all maps are scanned again on each call.
            Return Collection().FindAll(Function(MLR As MapLyrReference) MLR.QryUID = QryUID)
        End Function
    End Class

    Private Sub DlgHelpRequested(ByVal sender As System.Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs)
        ' Opens the table of contents of the help file whose path the resources provide, passed as
        ' a file URL.
        System.Windows.Forms.Help.ShowHelp(Nothing, String.Format("file://{0}", ElriMexModule.gElriMex.GetResHelp()), Windows.Forms.HelpNavigator.TableOfContents)
    End Sub

    Public Sub ShowFrmProperty() Implements IElriMexTreeNode.ShowFrmProperty
        ' Each call wraps the query in a new Settings snapshot and shows it in the shared property
        ' form.
        Dim frmProp As ElriMexFrmProperty = ElriMexModule.gElriMex.FrmProp
        Dim propSet As AGS.CPropertyUI.ICPropertySet = New ElriMexQuery.Settings(Me)
        frmProp.ShowPropSet(propSet)
    End Sub

    Public Function GetNode() As System.Windows.Forms.TreeNode Implements IElriMexTreeNode.GetNode
        Dim imgIdx As Integer
        Dim aNode As System.Windows.Forms.TreeNode

        ' Picks the icon from the query kind. GLQ types show a warning icon when validate left a
        ' nonzero ExCode, and kinds without a case (groups, Unknown) keep image index 0.
        Select Case Me.QryDesc
            Case EnumDesc.LocGType
                imgIdx = ImgElriMex_16.Objects
            Case EnumDesc.LocQuery
                imgIdx = ImgElriMex_16.QueryLock
            Case EnumDesc.GlqGType
                If Me.ExCode = 0 Then
                    imgIdx = ImgElriMex_16.QueryGLQ
                Else
                    imgIdx = ImgElriMex_16.QueryGLQ_Exclamation
                End If
            Case EnumDesc.MesGType
                imgIdx = ImgElriMex_16.MPoints
            Case EnumDesc.MesQuery
                imgIdx = ImgElriMex_16.QueryLock
            Case EnumDesc.XtnQuery
                imgIdx = ImgElriMex_16.Query
        End Select

        aNode = New System.Windows.Forms.TreeNode(Me.Label, imgIdx, imgIdx)
        ' The node's Name is the GUID and its Tag is the query, so tree code can reach the query
        ' either way.
        aNode.Name = Me.GUID
        aNode.Tag = Me
        aNode.ContextMenuStrip = ElriMexModule.gElriMex.DockWin.ConMenQuery

        Return aNode
    End Function

    Public Sub OnAppSelectLocation() Implements IElriMexTreeNode.OnAppSelectLocation
    End Sub

    Public Function OnBeforeExpand(ByRef Node As System.Windows.Forms.TreeNode) As Integer Implements IElriMexTreeNode.OnBeforeExpand
        Return 0
    End Function

    Public Sub OnClick(ByRef Node As System.Windows.Forms.TreeNode) Implements IElriMexTreeNode.OnClick

    End Sub

    ''' <summary>
    ''' For the four kinds that produce points, ensures a feature class exists and adds a new layer,
    ''' so each double-click adds another layer. A geometry warning is shown after the layer has
    ''' been added, and any other failure is only logged as critical.
    ''' </summary>
    Public Sub OnDoubleClick(ByRef Node As System.Windows.Forms.TreeNode) Implements IElriMexTreeNode.OnDoubleClick
        Dim exUpdate As GoQueryUpdateException = Nothing

        Try
            Select Case Me._QryDesc
                Case EnumDesc.LocGType, EnumDesc.GlqGType, EnumDesc.MesGType, EnumDesc.XtnQuery
                    If (Me._State And EnumState.FClassExists) = 0 Then
                        Try
                            Me.FClassUpdate()
                        Catch ex As GoQueryUpdateException
                            exUpdate = ex
                        End Try
                    End If
                    Me.CreateFLayer()

                    If Not exUpdate Is Nothing Then
                        MsgBox(exUpdate.Message, CType(MsgBoxStyle.Exclamation + MsgBoxStyle.MsgBoxHelp, MsgBoxStyle), ElriMexModule.gElriMex.GetResTitle("dlgTitel_Qry_GeomError", ""))
                    End If
            End Select

        Catch ex As Exception
            ElriMexModule.gElriMex.Log.Critical("ElriMexQuery.OnDoubleClick ....", ex.Message, ex.StackTrace)

        End Try
    End Sub

#Region "SQL"
    ''' <summary>
    ''' Counts rows by wrapping the SQL as a subquery: 'select a from t' becomes 'Select Count(*) As
    ''' qCNT from (select a from t) XQR'. Empty or Nothing input counts this query's own SQL. Any
    ''' failure returns -1, including SQL that the database rejects inside a subquery.
    ''' </summary>
    Friend Function SqlRowCount(Optional ByRef aSql As String = "") As Integer
        Dim rowCount As Integer
        Dim lSql As String

        If String.IsNullOrEmpty(aSql) Then
            lSql = Me.SQL
        Else
            lSql = aSql
        End If

        Try
            lSql = String.Format("Select Count(*) As qCNT from ({0}) XQR", lSql)

            Using IQryCmd As IDbCommand = _Database.createDBCommand(lSql)
                rowCount = CType(IQryCmd.ExecuteScalar(), Integer)
            End Using

        Catch ex As Exception
            rowCount = -1
        End Try

        Return rowCount
    End Function

    Friend Function SqlRowCountChecker(Optional ByVal aSql As String = "") As Windows.Forms.DialogResult
        ' Maps the count to a dialog result. More than 0 rows gives OK, and 0 rows asks the user
        ' Abort, Retry or Ignore and returns that choice. -1 is logged and shown with the query
        ' kind and name, and gives Cancel.
        Dim qryRowCount As Integer = SqlRowCount(aSql)

        If qryRowCount > 0 Then
            Return DialogResult.OK
        ElseIf qryRowCount = 0 Then
            Dim msgStr As String = ElriMexModule.gElriMex.GetResTerm("qryRowCountChecker_Err010")
            Return MessageBox.Show(msgStr, ElriMexModule.gElriMex.GetResTitle("qryDlgTitle_SqlError", ""), MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Exclamation)
        Else
            ElriMexModule.gElriMex.Log.Message = String.Format(ElriMexModule.gElriMex.GetResTerm("dlgMsg_Com_CriticalError"), vbNewLine, Reflection.MethodBase.GetCurrentMethod().Name)
            ElriMexModule.gElriMex.Log.Message = String.Format(ElriMexModule.gElriMex.GetResTerm("dlgMsg_Qry_CriticalError"), vbNewLine, ElriMexModule.gElriMex.Log.Message, Me._QryDesc.ToString, Me.Name)
            ElriMexModule.gElriMex.Log.Critical(ElriMexModule.gElriMex.Log.Message)
            MessageBox.Show(ElriMexModule.gElriMex.Log.Message, ElriMexModule.gElriMex.GetResTitle("qryDlgTitle_SqlError", ""), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return DialogResult.Cancel
        End If

    End Function

    ''' <summary>
    ''' Runs the SQL schema-only and checks that every column named in FieldNames is present with a
    ''' fitting type. It builds one message that lists each field as ok, missing or of the wrong
    ''' type. It returns OK when all fields pass; otherwise the message is shown and Retry is
    ''' returned, also when the SQL itself failed to run.
    ''' </summary>
    Friend Function SqlRequiredFieldChecker(ByVal aSql As String) As DialogResult
        Dim FRQDef As DataRow
        Dim qrySchemaTable As DataTable
        Dim userMsg As String
        Dim gotError As Boolean = False
        Dim tmpFCode As Integer

        Dim lDlgResult As DialogResult = DialogResult.None
        Using qryCmd As IDbCommand = _Database.createDBCommand(aSql)
            Try
                Using qryRdr As IDataReader = qryCmd.ExecuteReader(CommandBehavior.SchemaOnly)
                    qrySchemaTable = qryRdr.GetSchemaTable()
                    lDlgResult = DialogResult.OK
                End Using
            Catch ex As Exception
                userMsg = ElriMexModule.gElriMex.GetResTerm("qryRequiredFieldChecker_ErrSQL")
                lDlgResult = DialogResult.None
            End Try

        End Using

        If lDlgResult = DialogResult.OK Then
            ' Test 1: field names and data types ok ?
            For Each fld As KeyValuePair(Of ElriMexDatabase.EnumFieldName, String) In Me.FieldNames
                ' Seek each required field
                For Each FRQDef In qrySchemaTable.Rows
                    tmpFCode = Type.GetTypeCode(CType(FRQDef("DataType"), Type))
                    If fld.Value = FRQDef("ColumnName") Then
                        Exit For
                    End If
                Next
                ' After the inner loop FRQDef is the matching schema row or, without a match, the
                ' last row scanned, so comparing the name again tells a found column from a
                ' missing one.
                If fld.Value <> FRQDef("ColumnName") Then
                    userMsg = String.Format(ElriMexModule.gElriMex.GetResTerm("qryRequiredFieldChecker_ErrName"), vbNewLine, userMsg, fld.Value)
                    lDlgResult = DialogResult.None
                ElseIf Not SqlRequiredFieldType(fld.Key, FRQDef("DataType")) Then
                    userMsg = String.Format(ElriMexModule.gElriMex.GetResTerm("qryRequiredFieldChecker_ErrType"), vbNewLine, userMsg, fld.Value, FRQDef("DataType"))
                    lDlgResult = DialogResult.None
                Else
                    userMsg = String.Format(ElriMexModule.gElriMex.GetResTerm("qryRequiredFieldChecker_Ok"), vbNewLine, userMsg, fld.Value)
                End If
            Next

            If lDlgResult <> DialogResult.OK Then
                ' Any failed field wraps the whole list in the error text, so the user sees the
                ' fields that passed as well as those that failed.
                userMsg = String.Format(ElriMexModule.gElriMex.GetResTerm("qryRequiredFieldChecker_Err"), vbNewLine, userMsg)
            End If
        End If

        If lDlgResult <> DialogResult.OK Then
            MsgBox(userMsg, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, ElriMexModule.gElriMex.GetResTitle("qryDlgTitle_SqlError", ""))
            lDlgResult = DialogResult.Retry
        End If

        Return lDlgResult

    End Function

    ''' <summary>
    ''' Accepts a column type when the required role carries the matching flag. Object needs
    ''' sqlText, the integer types need sqlNumeric, Single and Double need sqlDecimal, and Decimal
    ''' needs either sqlDecimal or sqlNumeric. DateTime needs sqlDateTime, and Char and String need
    ''' sqlChar. Empty, DBNull, Boolean and every other code leave the Select and return False.
    ''' </summary>
    Private Function SqlRequiredFieldType(ByVal aFieldDesc As ElriMexDatabase.EnumFieldName, ByVal aSqlType As Object) As Boolean
        Select Case Type.GetTypeCode(CType(aSqlType, Type))
            Case TypeCode.Empty
            Case TypeCode.Object
                Return (aFieldDesc And ElriMexDatabase.EnumFieldName.sqlText) <> 0
            Case TypeCode.DBNull
            Case TypeCode.Boolean
            Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64
                Return (aFieldDesc And ElriMexDatabase.EnumFieldName.sqlNumeric) <> 0
            Case TypeCode.Single, TypeCode.Double
                Return (aFieldDesc And ElriMexDatabase.EnumFieldName.sqlDecimal) <> 0
            Case TypeCode.Decimal
                Return ((aFieldDesc And ElriMexDatabase.EnumFieldName.sqlDecimal) <> 0 OrElse (aFieldDesc And ElriMexDatabase.EnumFieldName.sqlNumeric) <> 0)
            Case TypeCode.DateTime
                Return (aFieldDesc And ElriMexDatabase.EnumFieldName.sqlDateTime) <> 0
            Case TypeCode.Char, TypeCode.String
                Return (aFieldDesc And ElriMexDatabase.EnumFieldName.sqlChar) <> 0
        End Select

        Return False
    End Function
#End Region

#Region "Feature Layer"
    ''' <summary>
    ''' Builds the tag attached to each layer this query creates: XtnID, query GUID and database
    ''' GUID. MapLyrRefCollection, GetQryFromFLayer, GetDbFromFLayer, DB_ID and RemoveLayerExtension
    ''' all read these three names back.
    ''' </summary>
    Private Function GetLayerExtension() As ESRI.ArcGIS.esriSystem.IPropertySet2
        Dim pPropSet2 As ESRI.ArcGIS.esriSystem.IPropertySet2 = New ESRI.ArcGIS.esriSystem.PropertySet()

        pPropSet2.SetProperty("XtnID", Me.XtnID)
        pPropSet2.SetProperty("GUID", Me.GUID)
        pPropSet2.SetProperty("DBID", Me.Database.GUID)
        Return pPropSet2
    End Function

    ''' <summary>
    ''' Adds a new feature layer for this query to the focus map, first building the feature class
    ''' if the state says there is none. An optional layer file lends only its renderer; the layer
    ''' itself is always new and is tagged by GetLayerExtension.
    ''' </summary>
    Public Sub CreateFLayer(Optional ByVal aLyrFileName As String = "")
        Dim pFLayer As IFeatureLayer
        Dim pLayer As ILayer
        Dim pLayerX As ILayerExtensions
        Dim pMap As IMap
        Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
        Dim shpFldIdx As Integer
        Dim pSRef As esriGeometry.ISpatialReference
        Dim pRenderer As IFeatureRenderer
        Dim pGeoFLayer As IGeoFeatureLayer
        Dim pGxFile As ESRI.ArcGIS.Catalog.IGxFile
        Dim pGxLayer As ESRI.ArcGIS.Catalog.IGxLayer
        Dim extIdx, extFoundIdx As Integer
        Dim pLyrFileX As ILayerExtensions
        Dim pLayerFile As ILayerFile
        Dim msgStr As String
        Dim pPropSet As IPropertySet2
        Dim exUpdate As GoQueryUpdateException = Nothing
        Dim pFLayer2 As IFeatureLayer2

        Try
            If (Me._State And EnumState.FClassExists) = 0 Then
                Try
                    Me.FClassUpdate()
                Catch ex As GoQueryUpdateException
                    exUpdate = ex
                End Try
            End If

            If String.IsNullOrEmpty(aLyrFileName) Then
                pRenderer = Nothing
            Else
                ' The layer file must be a layer file, load a layer, hold a feature layer and have
                ' a compatible shape type. Each failure throws a message that the outer Catch
                ' shows and logs.
                pLayerFile = New LayerFileClass
                If Not pLayerFile.IsLayerFile(aLyrFileName) Then
                    Throw New Exception(String.Format("{2} ist kein Layer-Files{0}{1}", vbNewLine, aLyrFileName, System.IO.Path.GetFileName(aLyrFileName)))
                End If

                pGxLayer = New ESRI.ArcGIS.Catalog.GxLayerClass
                pGxFile = CType(pGxLayer, ESRI.ArcGIS.Catalog.IGxFile)
                pGxFile.Path = aLyrFileName

                If pGxLayer.Layer Is Nothing Then
                    Throw New Exception(String.Format("Fehler beim Laden des Layer-Files{0}{1}", vbNewLine, aLyrFileName))
                End If

                Try
                    pFLayer = CType(pGxLayer.Layer, IFeatureLayer)
                Catch ex As Exception
                    Throw New Exception(String.Format("Kein Feature Layer definiert im Layer-File{0}{1}", vbNewLine, aLyrFileName))
                End Try

                pFLayer2 = CType(pFLayer, IFeatureLayer2)
                ' Shape types must match, except that point and multipoint are accepted in either
                ' direction; the classes built by FClassCreate and AlterFClass_FST have a point
                ' shape.
                If pFLayer2.ShapeType <> Me._aoFClass.ShapeType _
                    AndAlso Not (pFLayer2.ShapeType = esriGeometry.esriGeometryType.esriGeometryMultipoint AndAlso Me._aoFClass.ShapeType = esriGeometry.esriGeometryType.esriGeometryPoint) _
                    AndAlso Not (pFLayer2.ShapeType = esriGeometry.esriGeometryType.esriGeometryPoint AndAlso Me._aoFClass.ShapeType = esriGeometry.esriGeometryType.esriGeometryMultipoint) Then
                    Throw New Exception(String.Format("Feature Layer unterstützt keine Point-Feature{0}{1}", vbNewLine, aLyrFileName))
                End If

                ' A tag of this extension carried in the file is looked up, comparing the XtnID
                ' without regard to case against the ClassId in braces. The last such tag found is
                ' removed from the file's layer.
                extFoundIdx = -1
                pLyrFileX = CType(pFLayer, ILayerExtensions)
                For extIdx = 0 To pLyrFileX.ExtensionCount - 1
                    Try
                        pPropSet = CType(pLyrFileX.Extension(extIdx), IPropertySet2)
                        If UCase(pPropSet.GetProperty("XtnID")) = ("{" & ElriMexExtension.ClassId & "}").ToUpper Then
                            extFoundIdx = extIdx
                        End If
                    Catch ex As Exception
                    End Try
                Next

                If extFoundIdx > -1 Then
                    pLyrFileX.RemoveExtension(extFoundIdx)
                End If

                pGeoFLayer = CType(pFLayer, IGeoFeatureLayer)
                pRenderer = pGeoFLayer.Renderer
            End If

            pMxDoc = CType(ElriMexModule.gElriMex.Application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            pMap = pMxDoc.FocusMap

            pFLayer = New FeatureLayerClass
            ' The layer takes the spatial reference of the class's shape field, so it uses the
            ' reference the points were stored in.
            shpFldIdx = Me._aoFClass.FindField(Me._aoFClass.ShapeFieldName)
            pSRef = Me._aoFClass.Fields.Field(shpFldIdx).GeometryDef.SpatialReference
            pFLayer.FeatureClass = Me._aoFClass
            pFLayer.SpatialReference = pSRef

            pLayer = pFLayer
            ' The label shows the database name for the database's own project and the project
            ' name otherwise, for example 'Query 3 (Main)'.
            pLayer.Name = String.Format("{0} ({1})", Me.Name, IIf(Me.PrjID = Me.Database.PrjID, Me.Database.Name, Me.PrjName))

            pLayerX = CType(pFLayer, ILayerExtensions)
            pLayerX.AddExtension(GetLayerExtension())

            If pRenderer IsNot Nothing Then
                pGeoFLayer = CType(pFLayer, IGeoFeatureLayer)
                pGeoFLayer.Renderer = pRenderer
            End If

            ' An unknown coordinate system only informs the user; otherwise CheckGeoTransformation
            ' runs for the map and the new layer before the layer is added.
            If TypeOf pSRef Is esriGeometry.IUnknownCoordinateSystem Then
                MsgBox("UnknownCoordinateSystem", MsgBoxStyle.Information, ElriMexModule.gElriMex.GetResTitle("", "Add FeatureLayer"))
            Else
                AGS.agsCommon.CheckGeoTransformation(pMap, pLayer)
            End If

            pMap.AddLayer(pLayer)
            pMxDoc.UpdateContents()
            pMxDoc.CurrentContentsView.SelectedItem = pFLayer
        Catch ex As Exception
            ' Errors while building the layer are shown and logged but not rethrown. Only the
            ' geometry warning from the earlier update leaves this method, wrapped in a new
            ' GoQueryUpdateException.
            msgStr = String.Format("Fehler beim Erstellen des ElriMex-Layers{0}{0}{1}", vbNewLine, ex.Message)
            MsgBox(msgStr, MsgBoxStyle.Exclamation, "ElriMexXtn - create ElriMex-Layer")
            ElriMexModule.gElriMex.Log.Critical("Fehler beim erstellen des FLayers", ex.Message, ex.StackTrace)
        End Try

        If exUpdate IsNot Nothing Then
            Throw New GoQueryUpdateException(exUpdate.Message, exUpdate)
        End If
    End Sub

    Public Sub RemoveFLayers()
        ' Deletes every layer tagged with this query in all maps. The collection is a fresh list,
        ' so deleting layers while iterating it does not disturb the loop.
        For Each MapLyrRef As ElriMexQuery.MapLyrReference In Me.MapLyrRefCollection
            MapLyrRef.DeleteLayer()
        Next
    End Sub

    ''' <summary>
    ''' Takes the DBID from the first of the layer's tags from this extension that names a loaded
    ''' database; extensions that are not property sets, or lack the properties, are skipped. It
    ''' throws ApplicationException when nothing matches, so callers can use it to test whether a
    ''' layer belongs to the extension.
    ''' </summary>
    Public Shared Function GetDbFromFLayer(ByRef aFLayer As IFeatureLayer) As ElriMexDatabase
        Dim pLayerX As ILayerExtensions
        Dim pPropSet As IPropertySet2
        Dim dbID As String
        Dim aDatabase As ElriMexDatabase = Nothing

        pLayerX = CType(aFLayer, ILayerExtensions)
        For i As Integer = 0 To pLayerX.ExtensionCount - 1
            Try
                pPropSet = CType(pLayerX.Extension(i), IPropertySet2)
                If pPropSet.GetProperty("XtnID") = ElriMexBase.Item.ExtensionUID.Value.ToString Then
                    dbID = CStr(pPropSet.GetProperty("DBID"))
                    aDatabase = ElriMexModule.gElriMex.Databases.Find(Function(aDb As ElriMexDatabase) aDb.GUID = dbID)
                End If
            Catch ex As Exception
            End Try

            If aDatabase IsNot Nothing Then Exit For
        Next

        If aDatabase Is Nothing Then
            Throw New ApplicationException("Kein ElriMexLayer")
        End If

        Return aDatabase
    End Function

    ''' <summary>
    ''' Works the same way with the tag's GUID through Databases.FindQuery. The first tag that
    ''' resolves to a query wins, and no match throws ApplicationException.
    ''' </summary>
    Public Shared Function GetQryFromFLayer(ByRef aFLayer As IFeatureLayer) As ElriMexQuery
        Dim pLayerX As ILayerExtensions
        Dim pPropSet As IPropertySet2
        Dim aQuery As ElriMexQuery = Nothing

        pLayerX = CType(aFLayer, ILayerExtensions)
        For i As Integer = 0 To pLayerX.ExtensionCount - 1
            Dim qryGUID As String
            Try
                pPropSet = CType(pLayerX.Extension(i), IPropertySet2)
                If pPropSet.GetProperty("XtnID") = ElriMexBase.Item.ExtensionUID.Value.ToString Then
                    qryGUID = CStr(pPropSet.GetProperty("GUID"))
                    aQuery = ElriMexModule.gElriMex.Databases.FindQuery(qryGUID)
                End If
            Catch ex As Exception
            End Try

            If aQuery IsNot Nothing Then Exit For
        Next

        If aQuery Is Nothing Then
            Throw New ApplicationException("Kein ElriMexLayer")
        End If

        Return aQuery
    End Function
#End Region

#Region "FClass"
    Public Sub FClassDrop()
        'Trennen des Verweises auf die Feature-Klasse
        'Mit dem Ziel, eine frische Feature-Klasse zu erstellen (Dereferenz)

        Me._aoFClass = Nothing
        ' ResetState with only FClassExists clears that flag without touching atMXD, QryID or the
        ' dataset. The next FClassUpdate finds no class and rebuilds from scratch, deleting the
        ' stale dataset of the same name.
        Me.ResetState(EnumState.FClassExists)
    End Sub

    ''' <summary>
    ''' Reports whether the dataset could be replaced. A held class reports its CanDelete; otherwise
    ''' the class named QryName is opened and asked, and if opening throws, True is returned.
    ''' </summary>
    Public Function FClassCanCreate() As Boolean
        Dim xDataset As IDataset
        Dim xFwSpace As IFeatureWorkspace

        xFwSpace = CType(ElriMexModule.gElriMex.Workspace, IFeatureWorkspace)
        If Not Me._aoFClass Is Nothing Then
            xDataset = CType(Me._aoFClass, IDataset)
            Return xDataset.CanDelete
        Else
            Try
                xDataset = CType(xFwSpace.OpenFeatureClass(Me.QryName), IDataset)
                Return xDataset.CanDelete
            Catch ex As Exception
                'Possibly an Error ...
                Return True
            End Try
        End If

    End Function

    ''' <summary>
    ''' Deletes the query's dataset. With a held class, the dataset is deleted and the reference,
    ''' the field map, the FClassExists flag and the QryID slot are cleared, while errors are only
    ''' logged. Without one, a dataset of the same name is opened and deleted if it allows this,
    ''' with a warning in the log, and nothing happens when none can be opened. No exception leaves
    ''' this method.
    ''' </summary>
    Public Sub FClassDelete()
        Dim xDataset As IDataset
        Dim xFwSpace As IFeatureWorkspace

        If Not Me._aoFClass Is Nothing Then
            'Erst mal löschen, dann kommt der Rest ...
            Try
                xDataset = CType(Me._aoFClass, IDataset)
                xDataset.Delete()
                Me._aoFClass = Nothing
                Me._ValidatedFldNames.Clear()
                Me.ResetState(EnumState.FClassExists)

                ' Not atMXD lacks the atMXD bit, so SetQryID sets the slot to -1.
                Me.SetQryID(Not EnumState.atMXD)

            Catch ex As Exception
                ElriMexModule.gElriMex.Log.Critical(String.Format("ElriMexQuery.DeleteFClass:: Unable to delete dataset {0}", Me.QryName), ex.Message, ex.StackTrace)
            End Try
        Else
            Try
                xFwSpace = CType(ElriMexModule.gElriMex.Workspace, IFeatureWorkspace)
                Try
                    xDataset = CType(xFwSpace.OpenFeatureClass(Me.QryName), IDataset)
                    Try
                        If xDataset.CanDelete Then
                            xDataset.Delete()
                            ElriMexModule.gElriMex.Log.Warning(String.Format("ElriMexQuery.DeleteFClass:: Dataset {0} was deleted", Me.QryName))

                        Else
                            ElriMexModule.gElriMex.Log.Critical(String.Format("ElriMexQuery.DeleteFClass:: Dataset {0} exists, but can't be deleted", Me.QryName))

                        End If
                    Catch ex As Exception
                        ElriMexModule.gElriMex.Log.Critical(String.Format("ElriMexQuery.DeleteFClass:: Error on deleting dataset {0}", Me.QryName), ex.Message, ex.StackTrace)

                    End Try

                Catch ex As Exception
                End Try

            Catch ex As Exception
                ElriMexModule.gElriMex.Log.Critical(String.Format("ElriMexQuery.DeleteFClass:: Error on deleting dataset {0}", Me.QryName), ex.Message, ex.StackTrace)

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Leaves an empty point feature class for FClassAlter to add the result columns to. Without a
    ''' held class, a stale dataset of the same name is deleted and a new class is created with only
    ''' the required fields and a Z-aware point shape in the query's spatial reference. With a held
    ''' class, its rows and every field that can be removed are deleted instead, keeping the dataset
    ''' and its name.
    ''' </summary>
    Public Sub FClassCreate()
        Dim xWorkSpace As IWorkspace
        Dim xGeomDef As IGeometryDefEdit
        Dim xGeomDefZ As GeometryDefClass

        Dim xFld As IField
        Dim xFldShape As IFieldEdit

        If Me._aoFClass Is Nothing Then
            Try
                Me.FClassDelete()
                Me._ValidatedFldNames.Clear()

                ' While ElriMexExtension.OpenDoc is set, the extent loaded from the stream is
                ' kept and not re-read from the map.
                If ElriMexExtension.OpenDoc Then

                Else
                    ' Parent and current extents are read again from the map before building.
                    ' SetQueryExtent finds no class here, so it only stores the bounds, and the
                    ' empty Catch has nothing to refill.
                    If (_QryExtentType = oxModul.elrimexQueryExtentType.ParentExtent OrElse _
                       _QryExtentType = oxModul.elrimexQueryExtentType.CurrentExtent) Then
                        Try
                            Me.SetQueryExtent(Nothing, _QryExtentType)
                        Catch exUpdate As GoQueryUpdateException
                        End Try
                    End If
                End If

                xWorkSpace = ElriMexModule.gElriMex.GetWorkspace()
                xGeomDefZ = New GeometryDefClass
                xGeomDef = xGeomDefZ
                ' The shape is Z-aware with one spatial index grid of size 1000. FClassUpdate
                ' later checks each point against the XY and Z domains of this reference.
                With xGeomDef
                    .HasZ = True
                    .GeometryType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint
                    .SpatialReference = Me.SpatialReference
                    .GridCount = 1
                    .GridSize(0) = 1000
                End With


                'Create Shape-Field with GeometryDef
                xFld = New FieldClass
                xFldShape = CType(xFld, IFieldEdit)
                With xFldShape
                    .Name = "SHAPE"
                    .Type = esriFieldType.esriFieldTypeGeometry
                    .GeometryDef = xGeomDefZ
                End With


                'FeatureClass
                Me._aoFClass = funcCreateGDBFeatureClass(xWorkSpace, Nothing, Me.QryName, xFld, Nothing, Nothing, Nothing, "")

                '-----------------------------------------------------------------------------------------------------
                Me.SetState(EnumState.FClassExists)
            Catch ex As Exception
                ElriMexModule.gElriMex.Log.Critical(String.Format("FeatureClass {0} der Query {1} konnte nicht erstellt werden", Me.QryName, Me.Name), ex.Message, ex.StackTrace)
                Throw ex
            End Try

        Else
            Try
                Dim xtbl As ITable
                Dim xCls As IClass
                Dim xFlds As IFields
                Dim xFldE As IField2
                '-----------------------------------------
                xtbl = CType(Me._aoFClass, ITable)
                'Delete all rows
                xtbl.DeleteSearchedRows(Nothing)
                xtbl = Nothing
                '-----------------------------------------
                xCls = Me._aoFClass
                xFlds = xCls.Fields
                ' Fields are deleted from the last index down, so a deletion does not shift the
                ' indexes still to be visited. A COM error with this code is logged as a required
                ' field that was kept, and any other COM error is rethrown.
                For FIx As Integer = xFlds.FieldCount - 1 To 0 Step -1
                    xFldE = CType(xFlds.Field(FIx), IField2)
                    ' RequiredField kann nicht entfernt werden 
                    Try
                        xCls.DeleteField(xFldE)
                    Catch exCom As System.Runtime.InteropServices.COMException
                        If exCom.ErrorCode = -2147219877 Then
                            ElriMexModule.gElriMex.Log.Information(String.Format("ElriMexQuery.CreateDClass:: Required Field {0} of FClass {1} was not deleted!", xFldE.Name, Me.QryName))
                        Else
                            Throw
                        End If
                    End Try
                Next
            Catch ex As Exception
                ElriMexModule.gElriMex.Log.Critical(String.Format("FeatureClass {0} der Query {1} konnte nicht geändert werden", Me.QryName, Me.Name), ex.Message, ex.StackTrace)
                Throw ex
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Gives the feature class one field per column of the SQL result. The SQL is executed and its
    ''' schema table read. Each column gets a field with the column's size, its name, an alias with
    ''' dots turned into underscores, and a mapped type: Int32 gives Integer, String gives String,
    ''' Double and Decimal give Double, DateTime gives Date, and anything else gives Integer.
    ''' </summary>
    Public Sub FClassAlter()
        Me.FClassCreate()
        Me._ValidatedFldNames.Clear()

        Dim aMissingFields As IEnumFieldError
        Dim aFieldChecker As IFieldChecker

        Dim aNewFieldIndex As Integer
        Dim aFClass As IClass
        Dim aNewField As IField
        Dim aNewFieldEdit As IFieldEdit
        Dim aNewFields As IFields = New FieldsClass
        Dim aNewFieldsEdit As IFieldsEdit = CType(aNewFields, IFieldsEdit)
        Dim aValidatedFields As IFields


        Using cmd As System.Data.IDbCommand = _Database.createDBCommand(Me._SQL)
            Using rdr As System.Data.IDataReader = cmd.ExecuteReader
                For Each schemRow As System.Data.DataRow In rdr.GetSchemaTable.Rows
                    aNewFieldEdit = New FieldClass()
                    With aNewFieldEdit
                        .Length = CInt(schemRow("ColumnSize"))
                        .Name = CStr(schemRow("ColumnName"))
                        .AliasName = (Replace(CStr(schemRow("ColumnName")), ".", "_"))
                        Select Case schemRow("DataType").ToString
                            Case "System.Int32"
                                .Type = esriFieldType.esriFieldTypeInteger
                            Case "System.String"
                                .Type = esriFieldType.esriFieldTypeString
                            Case "System.Double"
                                .Type = esriFieldType.esriFieldTypeDouble
                            Case "System.Decimal"
                                .Type = esriFieldType.esriFieldTypeDouble
                            Case "System.DateTime"
                                .Type = esriFieldType.esriFieldTypeDate
                            Case Else
                                .Type = esriFieldType.esriFieldTypeInteger
                        End Select
                    End With

                    aNewFieldsEdit.AddField(aNewFieldEdit)

                    aNewField = aNewFieldEdit

                    ' Maps the result column name to the feature class field name for
                    ' FClassUpdate; the name the field checker gives it replaces it below. A
                    ' column name repeated in the result makes Add throw ArgumentException.
                    Me._ValidatedFldNames.Add(CStr(schemRow("ColumnName")), aNewField.Name)
                Next

            End Using
        End Using

        ' The field checker may rename fields that are invalid for the workspace. Each validated
        ' field is added to the class, and the map entry for its original column is pointed at the
        ' new name, so FClassUpdate writes the column's values to the renamed field. The pairing
        ' relies on validated field i matching new field i.
        aFieldChecker = New FieldCheckerClass()
        'Set the FieldChecker properties
        aMissingFields = Nothing
        aValidatedFields = Nothing
        aFieldChecker.ValidateWorkspace = ElriMexModule.gElriMex.GetWorkspace()
        'Get the following ByRef output arguments after calling Validate
        aFieldChecker.Validate(aNewFields, aMissingFields, aValidatedFields)
        'Add into Featureclass

        aFClass = Me._aoFClass
        Try
            For aNewFieldIndex = 0 To aValidatedFields.FieldCount - 1
                aFClass.AddField(aValidatedFields.Field(aNewFieldIndex))
                Me._ValidatedFldNames(aNewFields.Field(aNewFieldIndex).Name) = aValidatedFields.Field(aNewFieldIndex).Name
            Next
        Catch ex As Exception
            ElriMexModule.gElriMex.Log.Critical(String.Format("Struktur der FeatureClass {0} (Query {1}) konnte nicht erstellt werden", Me.QryName, Me.Name), ex.Message, ex.StackTrace)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Builds the class in one step with all result columns, instead of adding fields afterwards as
    ''' FClassAlter does. The field map keeps each column under its own name. The shape field and
    ''' the fields go to funcCreateGDBFeatureClass, which validates them and creates the class, and
    ''' FClassExists is set on success.
    ''' </summary>
    Public Sub AlterFClass_FST()
        Me.FClassCreate()
        ' funcCreateGDBFeatureClass reopens a class that exists, so the one just made goes again.
        Me.FClassDelete()

        Dim aNewField As IField
        Dim aNewFieldEdit As IFieldEdit
        Dim aNewFields As IFields
        Dim aNewFieldsEdit As IFieldsEdit
        Dim xGeomDefZ As GeometryDefClass
        Dim xGeomDef As IGeometryDefEdit
        Dim xFld As IField
        Dim xWorkSpace As IWorkspace

        Using cmd As System.Data.IDbCommand = _Database.createDBCommand(Me._SQL)
            Using rdr As System.Data.IDataReader = cmd.ExecuteReader
                Me._ValidatedFldNames.Clear()

                xWorkSpace = ElriMexModule.gElriMex.GetWorkspace()
                xGeomDefZ = New GeometryDefClass
                xGeomDef = xGeomDefZ
                With xGeomDef
                    .HasZ = True
                    .GeometryType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint
                    .SpatialReference = Me.SpatialReference
                    .GridCount = 1
                    .GridSize(0) = 1000
                End With

                'Create Shape-Field with GeometryDef
                xFld = New FieldClass
                aNewFieldEdit = CType(xFld, IFieldEdit)
                With aNewFieldEdit
                    .Name = "SHAPE"
                    .Type = esriFieldType.esriFieldTypeGeometry
                    .GeometryDef = xGeomDefZ
                End With

                aNewFields = New FieldsClass
                aNewFieldsEdit = CType(aNewFields, IFieldsEdit)

                For Each schemRow As System.Data.DataRow In rdr.GetSchemaTable.Rows
                    aNewField = New FieldClass
                    aNewFieldEdit = CType(aNewField, IFieldEdit)
                    With aNewFieldEdit
                        .Length = CInt(schemRow("ColumnSize"))
                        .Name = CStr(schemRow("ColumnName"))
                        .AliasName = (Replace(CStr(schemRow("ColumnName")), ".", "_"))
                        Select Case schemRow("DataType").ToString
                            Case "System.Int32"
                                .Type = esriFieldType.esriFieldTypeInteger
                            Case "System.String"
                                .Type = esriFieldType.esriFieldTypeString
                            Case "System.Double"
                                .Type = esriFieldType.esriFieldTypeDouble
                            Case "System.Decimal"
                                .Type = esriFieldType.esriFieldTypeDouble
                            Case "System.DateTime"
                                .Type = esriFieldType.esriFieldTypeDate
                            Case Else
                                .Type = esriFieldType.esriFieldTypeInteger
                        End Select
                    End With

                    aNewFieldsEdit.AddField(aNewField)

                    Me._ValidatedFldNames.Add(CStr(schemRow("ColumnName")), aNewField.Name)
                Next

                Try
                    Me._aoFClass = funcCreateGDBFeatureClass(xWorkSpace, Nothing, Me.QryName, xFld, aNewFields, Nothing, Nothing, "")
                    Me.SetState(EnumState.FClassExists)
                Catch ex As Exception
                    ElriMexModule.gElriMex.Log.Critical(String.Format("FeatureClass {0} der Query {1} konnte nicht erstellt werden", Me.QryName, Me.Name), ex.Message, ex.StackTrace)
                    Throw ex
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Detaches every layer of the query and deletes the dataset, while the FClassExists flag, the
    ''' field map and the QryID stay. FClassUpdate afterwards recreates the class under the same
    ''' name so the layers can be rebound. ApplicationException is thrown first when the dataset
    ''' cannot be deleted.
    ''' </summary>
    Public Sub FClassHide()
        Dim xDataset As IDataset

        If Me.FClassCanCreate = False Then
            Throw New ApplicationException(String.Format("ElriMexQuery.FClassHide:: Unable to hide FClass {0} of Query {1}", Me.QryName, Me.Name))
        End If

        For Each MapLyrRef As ElriMexQuery.MapLyrReference In Me.MapLyrRefCollection
            MapLyrRef.SetDataSource()
        Next

        If Not Me._aoFClass Is Nothing Then
            'Erst mal löschen, dann kommt der Rest ...
            Try
                xDataset = CType(Me._aoFClass, IDataset)
                xDataset.Delete()
                Me._aoFClass = Nothing
            Catch ex As Exception
                ElriMexModule.gElriMex.Log.Critical(String.Format("ElriMexQuery.DeleteFClass:: Unable to delete dataset {0}", Me.QryName), ex.Message, ex.StackTrace)
            End Try
        Else
            Dim xFwSpace As IFeatureWorkspace

            Try
                xFwSpace = CType(ElriMexModule.gElriMex.Workspace, IFeatureWorkspace)
                Try
                    xDataset = CType(xFwSpace.OpenFeatureClass(Me.QryName), IDataset)
                    Try
                        If xDataset.CanDelete Then
                            xDataset.Delete()
                            ElriMexModule.gElriMex.Log.Warning(String.Format("ElriMexQuery.HideFClass:: Dataset {0} was deleted", Me.QryName))

                        Else
                            ElriMexModule.gElriMex.Log.Critical(String.Format("ElriMexQuery.HideFClass:: Dataset {0} exists, but can't be deleted", Me.QryName))
                        End If
                    Catch ex As Exception
                        ElriMexModule.gElriMex.Log.Critical(String.Format("ElriMexQuery.HideFClass:: Error on deleting dataset {0}", Me.QryName), ex.Message, ex.StackTrace)
                    End Try

                Catch ex As Exception
                End Try

            Catch ex As Exception
                ElriMexModule.gElriMex.Log.Critical(String.Format("ElriMexQuery.HideFClass:: Error on deleting dataset {0}", Me.QryName), ex.Message, ex.StackTrace)
            End Try
        End If

    End Sub

    Public Sub FClassClearSelection()
        ' Does nothing unless the flag is set and a class is held; it runs at the start of
        ' FClassUpdate, before any rows are deleted.
        If (Me.State And EnumState.FClassExists) = 0 Then
            Exit Sub
        End If

        If Not Me._aoFClass Is Nothing Then
            For Each MapLyrRef As ElriMexQuery.MapLyrReference In Me.MapLyrRefCollection
                MapLyrRef.ClearSelection()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Refills the feature class from the SQL. With aOptionFClassAlter, or when no class is held,
    ''' FClassAlter rebuilds the schema; otherwise all rows are deleted. Rows are then read through
    ''' a filtered SQL and inserted as Z-aware points together with every mapped column. Geometry
    ''' problems are counted in GeometryErrors and, after a schema rebuild, reported as
    ''' GoQueryUpdateException; any other failure is shown, logged and also raised as
    ''' GoQueryUpdateException.
    ''' </summary>
    Public Sub FClassUpdate(Optional ByVal aOptionFClassAlter As Boolean = True)
        Dim xRowCount As Long = 0
        Dim xNoGeometry As Long = 0

        Dim xXYZ_inside As esriGeometry.ISpatialReference

        Dim aQrySql As String
        Dim aQryFlt As String

        'Get Cursor on new created Feature Class to insert rows...
        Dim xFeatureCursorIns As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim xFeatureBuffer As IFeatureBuffer
        Dim xFeature As IFeature
        Dim aoCult As System.Globalization.CultureInfo
        Dim aoTable As ITable

        Dim LblFmtExUpdate As String
        Dim exUpdate As GoQueryUpdateException = Nothing

        Try
            Me.FClassClearSelection()

            aOptionFClassAlter = aOptionFClassAlter Or (Me._aoFClass Is Nothing)
            If aOptionFClassAlter Then
                Me.FClassAlter()
            Else
                aoTable = CType(Me._aoFClass, ITable)

                aoTable.DeleteSearchedRows(Nothing)
            End If

            'Get Filterdefinition
            If Me.QryExtent = oxModul.elrimexQueryExtentType.FullExtent Then
                aQryFlt = String.Empty
            Else
                ' The bounds are formatted with the en-GB culture, so the decimal separator is a
                ' point whatever the user's locale: 2600000.5 stays '2600000.5'. The filter reads
                ' 'X >= xmin and X <= xmax and Y >= ymin and Y <= ymax', with the column names
                ' taken from FieldNames.
                aoCult = System.Globalization.CultureInfo.CreateSpecificCulture("en-GB")

                aQryFlt = String.Concat(FieldNames(ElriMexDatabase.EnumFieldName.CoordX1), " >= ", _QryExtentXmin.ToString(aoCult), " and ", _
                                        FieldNames(ElriMexDatabase.EnumFieldName.CoordX1), " <= ", _QryExtentXmax.ToString(aoCult), " and ", _
                                        FieldNames(ElriMexDatabase.EnumFieldName.CoordY1), " >= ", _QryExtentYmin.ToString(aoCult), " and ", _
                                        FieldNames(ElriMexDatabase.EnumFieldName.CoordY1), " <= ", _QryExtentYmax.ToString(aoCult))
            End If

            ' A project filter is added only for editable (extension) queries of a project other
            ' than the database's own. The condition 'PrjID column = 'P7'' is then joined with the
            ' extent filter by 'and' inside 'select * from (SQL) XQR where ...'.
            If Me.PrjID = Me.Database.PrjID OrElse Not Me.CanEdit Then
                If String.IsNullOrEmpty(aQryFlt) Then aQrySql = Me._SQL Else aQrySql = "select * from (" & Me._SQL & ") XQR where " & aQryFlt
            Else
                Dim aPrjIDv As String = String.Concat(FieldNames(ElriMexDatabase.EnumFieldName.PrjID), " = '", Me.PrjID, "'")
                If String.IsNullOrEmpty(aQryFlt) Then
                    aQrySql = "select * from (" & Me._SQL & ") XQR where " & aPrjIDv
                Else
                    aQrySql = "select * from (" & Me._SQL & ") XQR where " & aPrjIDv & " and " & aQryFlt
                End If
            End If

            '===============================================================
            Using aCmd As System.Data.IDbCommand = _Database.createDBCommand(aQrySql)
                Using rdr As System.Data.IDataReader = aCmd.ExecuteReader

                    '===============================================================
                    'Loop over the dbSQLdata
                    Dim xFldShpIdx As Integer
                    Dim xFldCoordX As Integer
                    Dim xFldCoordY As Integer
                    Dim xFldCoordZ As Integer
                    Dim xCoordX1 As Double
                    Dim xCoordY1 As Double
                    Dim xCoordZ1 As Double
                    Dim xPoint As esriGeometry.IPoint
                    Dim xPointZA As esriGeometry.IZAware

                    Dim xXMin, xXMax, xYMin, xYMax As Double
                    Dim xZMin, xZMax As Double

                    ' Coordinates are checked against the domain of the class's own shape spatial
                    ' reference, which FClassCreate set from the query's reference.
                    xFldShpIdx = Me._aoFClass.FindField(Me._aoFClass.ShapeFieldName)
                    xXYZ_inside = Me._aoFClass.Fields.Field(xFldShpIdx).GeometryDef.SpatialReference()
                    xFeatureBuffer = Me._aoFClass.CreateFeatureBuffer

                    ' One feature buffer is reused for every row through an insert cursor with
                    ' buffering on. Rows reach the class at Flush, and the cursor is released in
                    ' Finally.
                    xFeatureCursorIns = Me._aoFClass.Insert(True)
                    xFeature = CType(xFeatureBuffer, IFeature)

                    xXYZ_inside.GetDomain(xXMin, xXMax, xYMin, xYMax)
                    xXYZ_inside.GetZDomain(xZMin, xZMax)

                    ' GetOrdinal throws when a coordinate column is missing from the result, and
                    ' that failure lands in the general Catch.
                    xFldCoordX = rdr.GetOrdinal(Me.FieldNames(ElriMexDatabase.EnumFieldName.CoordX1))
                    xFldCoordY = rdr.GetOrdinal(Me.FieldNames(ElriMexDatabase.EnumFieldName.CoordY1))
                    xFldCoordZ = rdr.GetOrdinal(Me.FieldNames(ElriMexDatabase.EnumFieldName.CoordZ1))

                    While rdr.Read
                        xRowCount += 1

                        ' A row with any null coordinate, or with X or Y outside the XY domain, or
                        ' Z outside the Z domain, keeps an empty point and counts once in
                        ' xNoGeometry. The row is still inserted with its attributes. Example: 10
                        ' rows with one null Z and one X below the domain give 2.
                        xPoint = New esriGeometry.Point
                        xPointZA = CType(xPoint, esriGeometry.IZAware)
                        xPointZA.ZAware = True

                        'Are Coordinates given ?
                        If rdr.IsDBNull(xFldCoordX) Or rdr.IsDBNull(xFldCoordY) Or rdr.IsDBNull(xFldCoordZ) Then
                            'Entweder hat der Punkt keine Coordinaten oder es steht überhaupt kein Punkt zu erwarten: Geometry = END
                            xNoGeometry += 1
                            xPoint.SetEmpty()
                        Else
                            xCoordX1 = CType(rdr.Item(Me.FieldNames(ElriMexDatabase.EnumFieldName.CoordX1)), Double)
                            xCoordY1 = CType(rdr.Item(Me.FieldNames(ElriMexDatabase.EnumFieldName.CoordY1)), Double)
                            xCoordZ1 = CType(rdr.Item(Me.FieldNames(ElriMexDatabase.EnumFieldName.CoordZ1)), Double)

                            'Are the Values inside the domain ?
                            If (xCoordX1 < xXMin Or xXMax < xCoordX1 Or xCoordY1 < xYMin Or xYMax < xCoordY1) Then
                                xNoGeometry += 1
                                xPoint.SetEmpty()
                            ElseIf (xCoordZ1 < xZMin Or xZMax < xCoordZ1) Then
                                xNoGeometry += 1
                                xPoint.SetEmpty()
                            Else
                                xPoint.X = xCoordX1
                                xPoint.Y = xCoordY1
                                xPoint.Z = xCoordZ1
                            End If
                        End If

                        xFeature.Shape = xPoint

                        ' Attribute values are copied through the column-to-field map. A value
                        ' that cannot be set only logs a warning for that field, and the row is
                        ' still inserted.
                        For Each fields As KeyValuePair(Of String, String) In Me._ValidatedFldNames
                            Try
                                If IsDBNull(rdr.Item(fields.Key)) Then
                                    xFeature.Value(xFeature.Fields.FindField(fields.Value)) = DBNull.Value
                                Else
                                    xFeature.Value(xFeature.Fields.FindField(fields.Value)) = rdr.Item(fields.Key)
                                End If
                            Catch ex As Exception
                                ElriMexModule.gElriMex.Log.Warning(String.Format("Feld {0} der Query {1} konnte nicht gesetzt werden", fields.Value, Me.Name), ex.Message)
                            End Try
                        Next

                        xFeatureCursorIns.InsertFeature(xFeatureBuffer)
                    End While

                    xFeatureCursorIns.Flush()
                End Using 'rdr As System.Data.IDataReader = aCmd.ExecuteReader
            End Using 'aCmd As System.Data.IDbCommand = _Database.createDBCommand(aQrySql)

            'Finally... Recalculate view-extent (if "fulle-extent" was chosen)

            If Me.QryExtent = oxModul.elrimexQueryExtentType.FullExtent Then
                Dim aFClassX As IFeatureClassManage = CType(Me._aoFClass, IFeatureClassManage)
                Dim aGeoDs As IGeoDataset

                aFClassX.UpdateExtent()
                aGeoDs = CType(Me._aoFClass, IGeoDataset)

                If aGeoDs.Extent.IsEmpty Then
                    _QryExtentXmax = 0 : _QryExtentXmin = 0
                    _QryExtentYmax = 0 : _QryExtentYmin = 0
                Else
                    _QryExtentXmax = aGeoDs.Extent.XMax
                    _QryExtentXmin = aGeoDs.Extent.XMin
                    _QryExtentYmax = aGeoDs.Extent.YMax
                    _QryExtentYmin = aGeoDs.Extent.YMin
                End If
            End If

            ' A warning is raised only when rows were read, at least one lacked a geometry and the
            ' schema was rebuilt; a refill of rows only just records the count. One missing point
            ' uses the _1 message, and more use the _N message.
            If xRowCount <> 0 Then
                If xNoGeometry > 0 And aOptionFClassAlter Then
                    LblFmtExUpdate = CStr(IIf(xNoGeometry = 1, "excMsg_QueryUpdate_1", "excMsg_QueryUpdate_N"))
                    ElriMexModule.gElriMex.Log.Message = String.Format(ElriMexModule.gElriMex.GetResTerm(LblFmtExUpdate), vbNewLine, xNoGeometry, Me.PrjName, Me.Name)
                    ElriMexModule.gElriMex.Log.Warning(ElriMexModule.gElriMex.Log.Message)
                    exUpdate = New GoQueryUpdateException(ElriMexModule.gElriMex.Log.Message)
                End If
            End If

            Me._UpdPntErrors = CInt(xNoGeometry)

        Catch ex As Exception
            ' Every other failure is logged and shown here, GeometryErrors becomes -1, and the
            ' error is wrapped so that callers only need to catch GoQueryUpdateException.
            ElriMexModule.gElriMex.Log.Message = String.Format(ElriMexModule.gElriMex.GetResTerm("dlgMsg_Com_CriticalError"), vbNewLine, Reflection.MethodBase.GetCurrentMethod().Name)
            ElriMexModule.gElriMex.Log.Message = String.Format(ElriMexModule.gElriMex.GetResTerm("dlgMsg_Qry_CriticalError"), vbNewLine, ElriMexModule.gElriMex.Log.Message, Me._QryDesc.ToString, Me.Name)
            ElriMexModule.gElriMex.Log.Critical(ElriMexModule.gElriMex.Log.Message, ex.Message, ex.StackTrace)
            MsgBox(ElriMexModule.gElriMex.Log.Message, CType(MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, MsgBoxStyle), ElriMexModule.gElriMex.GetResTitle("dlgTitel_Com_CriticalError", ""))

            Me._UpdPntErrors = -1
            exUpdate = New GoQueryUpdateException(ElriMexModule.gElriMex.Log.Message, ex)
        Finally
            ' Release accepts Nothing, so an update that failed before the cursor existed still
            ' passes here. The update time is stamped even after a failure.
            Release(xFeatureCursorIns)
            Me._UpdDate = Now
        End Try

        If exUpdate IsNot Nothing Then
            Throw exUpdate
        End If
    End Sub

    Public Function SpatialReferenceCanUpdate() As Boolean
        Return Me.FClassCanCreate
    End Function

    ''' <summary>
    ''' Applies a new spatial reference by rebuilding the class. FClassHide deletes the dataset, and
    ''' FClassUpdate recreates it with the new reference because no class is held any more. A
    ''' geometry warning is swallowed, and in Finally every layer gets the new class and reference.
    ''' CheckGeoTransformation runs for the first layer's map and then only for layers on that same
    ''' map. Without a held class only the permission check runs.
    ''' </summary>
    Public Sub SpatialReferenceUpdate()
        If Not Me.SpatialReferenceCanUpdate Then
            Throw New ApplicationException(String.Format("Spatial Reference of Query {0} could not be altered", Me.Name))
        End If

        Dim pMap As ESRI.ArcGIS.Carto.IMap = Nothing

        If Not Me._aoFClass Is Nothing Then
            Try
                Me.FClassHide()
                Me.FClassUpdate()

            Catch exUpdate As GoQueryUpdateException
            Finally
                If TypeOf Me.SpatialReference Is esriGeometry.IUnknownCoordinateSystem Then
                    MsgBox("UnknownCoordinateSystem", MsgBoxStyle.Information, ElriMexModule.gElriMex.GetResTitle("", "Add FeatureLayer"))
                End If

                Dim pMapFLyr As ElriMexQuery.MapLyrReference
                For Each pMapFLyr In Me.MapLyrRefCollection()
                    pMapFLyr.FeatureLayer.FeatureClass = Me._aoFClass

                    pMapFLyr.Layer.SpatialReference = Me.SpatialReference

                    If pMap Is Nothing OrElse pMap Is pMapFLyr.Map Then
                        AGS.agsCommon.CheckGeoTransformation(pMapFLyr.Map, pMapFLyr.Layer)

                        pMap = pMapFLyr.Map
                    End If
                Next
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Creates or reopens a simple feature class. An empty name returns Nothing, and a name that
    ''' already exists in the workspace is opened and returned unchanged, ignoring every field
    ''' argument. Otherwise the required fields of a standard feature class are taken, the geometry
    ''' field gets the shape field's definition and name, and the extra fields are added except OID
    ''' and geometry fields. The field checker validates the set before the class is created in the
    ''' workspace or in the given dataset.
    ''' </summary>
    Private Function funcCreateGDBFeatureClass(ByVal pWorkspace As IWorkspace, ByVal featureDataset As IFeatureDataset, ByVal featureClassName As String, ByVal pShapeField As IField, ByVal extrafields As IFields, ByVal CLSID As UID, ByVal CLSEXT As UID, ByVal strConfigKeyword As String) As IFeatureClass
        Dim pEnumFieldError As IEnumFieldError
        Dim pFeatureClass As IFeatureClass
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim pFieldChecker As IFieldChecker
        Dim pFields As IFields
        Dim i As Integer
        Dim pObjectClassDescription As IObjectClassDescription
        Dim strShapeFieldName As String
        Dim pValidatedFields As IFields
        Dim pWorkspace2 As IWorkspace2 = TryCast(pWorkspace, IWorkspace2)
        Dim pFieldEdit As IFieldEdit
        Dim pFieldsEdit As IFieldsEdit

        If featureClassName = "" Then
            Return Nothing
        End If

        pFeatureWorkspace = CType(pWorkspace, IFeatureWorkspace)

        'Existing feature class is reused
        If pWorkspace2 IsNot Nothing AndAlso pWorkspace2.NameExists(esriDatasetType.esriDTFeatureClass, featureClassName) Then
            pFeatureClass = pFeatureWorkspace.OpenFeatureClass(featureClassName)
            Return pFeatureClass
        End If

        ' Without a class ID the generic esriGeoDatabase.Feature class is used.
        If CLSID Is Nothing Then
            CLSID = New UIDClass
            CLSID.Value = "esriGeoDatabase.Feature"
        End If

        pObjectClassDescription = New FeatureClassDescriptionClass
        pFields = pObjectClassDescription.RequiredFields
        strShapeFieldName = ""

        For i = 0 To pFields.FieldCount - 1
            If pFields.Field(i).Type = esriFieldType.esriFieldTypeGeometry Then
                pFieldsEdit = CType(pFields, IFieldsEdit)
                pFieldEdit = CType(pFields.Field(i), IFieldEdit)
                pFieldEdit.GeometryDef = pShapeField.GeometryDef
                pFieldEdit.Name = pShapeField.Name
                strShapeFieldName = pFields.Field(i).Name
            End If
        Next

        If extrafields IsNot Nothing Then
            pFieldsEdit = CType(pFields, IFieldsEdit)
            For j As Integer = 0 To extrafields.FieldCount - 1
                If Not (extrafields.Field(j).Type = esriFieldType.esriFieldTypeOID Or extrafields.Field(j).Type = esriFieldType.esriFieldTypeGeometry) Then
                    pFieldsEdit.AddField(extrafields.Field(j))
                End If
            Next
        End If

        pFieldChecker = New FieldCheckerClass
        pEnumFieldError = Nothing
        pValidatedFields = Nothing
        pFieldChecker.ValidateWorkspace = pWorkspace
        pFieldChecker.Validate(pFields, pEnumFieldError, pValidatedFields)

        If featureDataset Is Nothing Then
            pFeatureClass = pFeatureWorkspace.CreateFeatureClass(featureClassName, pValidatedFields, CLSID, CLSEXT, esriFeatureType.esriFTSimple, strShapeFieldName, strConfigKeyword)
        Else
            pFeatureClass = featureDataset.CreateFeatureClass(featureClassName, pValidatedFields, CLSID, CLSEXT, esriFeatureType.esriFTSimple, strShapeFieldName, strConfigKeyword)
        End If

        Return pFeatureClass
    End Function

    ''' <summary>
    ''' Calls ReleaseComObject until the count reaches 0, so the runtime wrapper lets go of the COM
    ''' object entirely; Nothing and non-COM objects are ignored. The object must not be used
    ''' afterwards.
    ''' </summary>
    Public Sub Release(ByVal comObj As Object)
        If Not IsNothing(comObj) AndAlso System.Runtime.InteropServices.Marshal.IsComObject(comObj) Then
            Dim refCount As Integer = 0
            Do
                refCount = System.Runtime.InteropServices.Marshal.ReleaseComObject(comObj)
            Loop While refCount > 0
        End If
    End Sub
#End Region

    ''' <summary>
    ''' The per-database list of queries. Its filters return new lists, so callers can change the
    ''' collection while iterating a result.
    ''' </summary>
    Public Class Collection
        Inherits System.Collections.Generic.List(Of ElriMexQuery)

        Public Sub New()
        End Sub

        Public ReadOnly Property AtMXDCount() As Long
            Get
                ' Builds the filtered list on every call just to count it.
                Return atMXD.Count
            End Get
        End Property

        Public ReadOnly Property atMXD() As List(Of ElriMexQuery)
            Get
                Return Me.FindAll(Function(qry As ElriMexQuery) (qry.State And EnumState.atMXD) <> 0)
            End Get
        End Property

        Public ReadOnly Property atMXD_SaveLoad() As List(Of ElriMexQuery)
            Get
                ' Queries handled with the document on save and load: those with atMXD or
                ' FClassExists, where either bit is enough.
                Dim aState As EnumState = EnumState.atMXD Or EnumState.FClassExists

                Return Me.FindAll(Function(qry As ElriMexQuery) (qry.State And aState) <> 0)
            End Get
        End Property

        Public ReadOnly Property DistinctProjects() As IEnumerable(Of ElriMexQuery)
            Get
                ' Gives one query per project: PrjEqualityComparer compares only PrjID, and
                ' Distinct keeps the first query of each project in list order.
                Return Me.Distinct(New PrjEqualityComparer)
            End Get
        End Property

        ''' <summary>
        ''' Builds a temporary query from the row and looks for an equal one (same project, kind and
        ''' ID). A new row is added as that instance; a known row only updates the existing query
        ''' through its Friend update, and the temporary object with its own GUID is discarded.
        ''' </summary>
        Public Sub update(ByRef aDatabase As ElriMexDatabase, ByVal aPrjID As String, ByVal aPrjName As String, ByVal aDesc As String, ByVal aID As Long, ByVal aName As String, Optional ByVal aOwner As String = "")
            Dim UpdateQuery As New ElriMexQuery(aDatabase, aPrjID, aPrjName, aDesc, aID, aName, aOwner)
            Dim idx As Integer

            idx = Me.IndexOf(UpdateQuery)

            If idx = -1 Then
                Me.Add(UpdateQuery)
            Else
                Me.Item(idx).update(UpdateQuery)
            End If
        End Sub

        Public Function findQry(ByVal aPrjID As String, ByVal aDesc As EnumDesc) As List(Of ElriMexQuery)
            ' Requires an exact kind match; And here does not short-circuit, so both comparisons
            ' always run.
            Return Me.FindAll(Function(p As ElriMexQuery) p._PrjID = aPrjID And p._QryDesc = aDesc)
        End Function

        Public Function findQryWithFClasses() As List(Of ElriMexQuery)
            Return Me.FindAll(Function(qry As ElriMexQuery) (qry._State And EnumState.FClassExists) <> 0)
        End Function

        Public Function findQryWithFClasses(ByVal aPrjID As String) As List(Of ElriMexQuery)
            Return Me.FindAll(Function(qry As ElriMexQuery) (qry._PrjID = aPrjID) AndAlso (qry._State And EnumState.FClassExists) <> 0)
        End Function

        Public Function findQryWithFClasses(ByVal aPrjID As String, ByVal aDesc As EnumDesc) As List(Of ElriMexQuery)
            ' A pure class value such as MesClass (&H200) selects every kind of that class, since
            ' a MesQuery (&H204) And &H200 equals &H200. Any other value needs an exact kind
            ' match. In both cases only queries with a feature class count.
            If (aDesc And EnumDesc.ClsMask) = aDesc Then
                'Class selected...
                Return Me.FindAll(Function(qry As ElriMexQuery) (qry._PrjID = aPrjID) AndAlso (qry._State And EnumState.FClassExists) <> 0 AndAlso (qry._QryDesc And aDesc) = aDesc)
            Else
                Return Me.FindAll(Function(qry As ElriMexQuery) (qry._PrjID = aPrjID) AndAlso (qry._State And EnumState.FClassExists) <> 0 AndAlso (qry._QryDesc = aDesc))
            End If
        End Function

        Public Function findQryWithCurrentExtent() As List(Of ElriMexQuery)
            ' True when the query has a feature class and its effective extent type, after
            ' QryExtent resolves ParentExtent, is CurrentExtent.
            Return Me.FindAll(Function(qry As ElriMexQuery) Not (((qry._State And EnumState.FClassExists) = 0) OrElse (qry.QryExtent <> oxModul.elrimexQueryExtentType.CurrentExtent)))
        End Function

        Public Function findQryWithCurrentExtent(ByVal aPrjID As String) As List(Of ElriMexQuery)
            Return Me.FindAll(Function(qry As ElriMexQuery) (qry._PrjID = aPrjID) AndAlso Not (((qry._State And EnumState.FClassExists) = 0) OrElse (qry.QryExtent <> oxModul.elrimexQueryExtentType.CurrentExtent)))
        End Function

        Public Function findQryWithCurrentExtent(ByVal aPrjID As String, ByVal aDesc As EnumDesc) As List(Of ElriMexQuery)
            If (aDesc And EnumDesc.ClsMask) = aDesc Then
                'Class selected...
                Return Me.FindAll(Function(qry As ElriMexQuery) (qry._PrjID = aPrjID) AndAlso (qry._QryDesc And aDesc) = aDesc AndAlso Not (((qry._State And EnumState.FClassExists) = 0) OrElse (qry.QryExtent <> oxModul.elrimexQueryExtentType.CurrentExtent)))
            Else
                Return Me.FindAll(Function(qry As ElriMexQuery) (qry._PrjID = aPrjID) AndAlso (qry._QryDesc = aDesc) AndAlso Not (((qry._State And EnumState.FClassExists) = 0) OrElse (qry.QryExtent <> oxModul.elrimexQueryExtentType.CurrentExtent)))
            End If
        End Function

        Public Function newXtnQueryID() As Integer
            ' One more than the highest ID among extension queries, with other kinds counting as
            ' 0. Extension IDs 2 and 5 give 6, and a list whose queries are all of other kinds
            ' gives 1.
            Return CInt(1 + Me.Max(Function(qry As ElriMexQuery) IIf(qry._QryDesc = EnumDesc.XtnQuery, qry._ID, 0)))
        End Function


        'RemoveQueriesAtMXD
        Public Sub RemoveQryAtMXD()
            ' FindAll takes a snapshot first, because Remove deletes extension queries from this
            ' very list during the loop.
            For Each pXtnQuery As ElriMexQuery In Me.FindAll(Function(qry As ElriMexQuery) (qry._State And EnumState.atMXD) <> 0) 'Remove MXD-Query-Layer
                pXtnQuery.Remove()
            Next
        End Sub

        'DeleteFClasses
        Public Sub FClassesDrop()
            For Each pXtnQuery As ElriMexQuery In Me 'Remove FeatureClass from
                pXtnQuery.FClassDrop()
            Next
        End Sub

        'ReplaceFClasses
        Public Sub ReplaceFClasses()
            Dim exMsg As String = ""
            ' Forgets each held class so that FClassUpdate rebuilds it from scratch, then rebinds
            ' the query's layers to the new class. Geometry warnings are collected and raised
            ' together at the end, so one failing query does not stop the others. Trim removes
            ' only carriage returns at the ends of the joined text.
            For Each pXtnQuery As ElriMexQuery In Me.FindAll(Function(qry As ElriMexQuery) (qry._State And EnumState.FClassExists) <> 0) 'Replace FeatureClass from Layer (asumed, that layer exsists)
                pXtnQuery._aoFClass = Nothing
                Try
                    pXtnQuery.FClassUpdate()
                Catch ex As GoQueryUpdateException
                    exMsg = exMsg & vbNewLine & ex.Message
                End Try

                For Each pMapFLyr As ElriMexQuery.MapLyrReference In pXtnQuery.MapLyrRefCollection()
                    pMapFLyr.SetDataSource(pXtnQuery._aoFClass)
                Next

            Next

            If Not String.IsNullOrEmpty(exMsg) Then
                Throw New GoQueryUpdateException(exMsg.Trim(ControlChars.Cr))
            End If
        End Sub

        'RefreshFClasses
        Public Sub RefreshFClasses()
            ' Refills rows only (False), keeping each schema; warnings are collected and raised
            ' together as in ReplaceFClasses.
            Dim query As List(Of ElriMexQuery) = Me.FindAll(Function(qry As ElriMexQuery) Not 0 = (qry._State And EnumState.FClassExists))
            Dim exStr As String = ""

            For Each pXtnQuery As ElriMexQuery In query 'Refresh FeatureClass
                Try
                    pXtnQuery.FClassUpdate(False)
                Catch ex As GoQueryUpdateException
                    exStr = exStr & vbNewLine & ex.Message
                End Try
            Next

            If Not String.IsNullOrEmpty(exStr) Then
                Throw New GoQueryUpdateException(exStr.Trim(ControlChars.Cr))
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Treats queries as equal by PrjID alone and hashes PrjID to match; DistinctProjects is where
    ''' it is used.
    ''' </summary>
    Private Class PrjEqualityComparer
        Implements IEqualityComparer(Of ElriMexQuery)

        Public Overloads Function Equals(ByVal x As ElriMexQuery, ByVal y As ElriMexQuery) As Boolean Implements IEqualityComparer(Of ElriMexQuery).Equals
            If (x.PrjID = y.PrjID) Then
                Return True
            Else
                Return False
            End If

        End Function

        Public Overloads Function GetHashCode(ByVal obj As ElriMexQuery) As Integer Implements IEqualityComparer(Of ElriMexQuery).GetHashCode
            Return obj.PrjID.GetHashCode
        End Function
    End Class

End Class
