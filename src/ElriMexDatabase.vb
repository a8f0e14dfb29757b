' Holds one database entry: its connection string and configuration, the state bits that say
' whether it is used, open or failed, the SQL templates it runs, and the lists of projects and
' queries read from it. A new entry gets its settings through Initialize and a saved one through
' Load. Both end in InitializeSqlSettings, which fixes the owner, table prefix and backend type
' that every getDbSql template uses. setState and resetState drive the life cycle: marking an
' entry used gives it an extension ID, and opening it runs ConnectionInitialize, which tests the
' connection, checks for the system tables and reads the types, projects and queries. Save and
' Load write and read the entry and its saved queries in one stream, in the same order.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase

Partial Public Class ElriMexDatabase

    ''' <summary>
    ''' Backend kinds. InitializeSqlSettings fills _DbTyp and slot 0 of mSqlSettings from the
    ''' configured provider, while the DbTyp property derives its value from the provider found when
    ''' connecting and returns NoValue while none is known.
    ''' </summary>
    Public Enum EnumDbTyp
        NoValue
        Unknown
        MsAccess
        MsSdf
        MSDAORA
        ODBC
        OraOLEDB
        Oracle
        SQLOLEDB
    End Enum

    ''' <summary>
    ''' Keys of FieldNames, which maps the location columns to the aliases the SQL templates
    ''' produce; e.g. CoordX1 maps to SQL_X1, as in XCOORD AS SQL_X1.
    ''' </summary>
    Public Enum EnumFieldName
        PrjID = 19976
        LocID = 19458
        InvID = 18952
        CoordX1 = 11782
        CoordY1 = 11270
        CoordZ1 = 10758

        ' Type flags in the low byte of the names above (as EnumFieldType), tested by
        ' ElriMexQuery.SqlRequiredFieldType: integer, floating point, character, date, long text.
        sqlNumeric = 2
        sqlDecimal = 4
        sqlChar = 8
        sqlDateTime = 16
        sqlText = 32
    End Enum

    Public Enum EnumFieldType
        Coord = 8198
        FieldType = 254
        FieldTypeInteger = 2
        FieldTypeDouble = 4
        FieldTypeString = 8
        FieldTypeDate = 16
        FieldTypeBlob = 32
        FieldTypeGUID = 64
    End Enum

    ''' <summary>
    ''' Keys for the getDbSql templates. The string overload of getDbSql parses member names, so
    ''' renaming a member breaks callers that pass the name as text.
    ''' </summary>
    Public Enum EnumDbSql
        Unknown = 0
        Cnt_LocGType
        Cnt_MesGType
        Cnt_MesGType_LOCREG
        Cnt_MesGType_FILREG
        Cnt_MesGType_PRBREG
        Qry_LocGType_BASTAB
        Qry_LocGType_LOCREG
        Qry_LocGType_LOCREG_New
        Qry_MesGType_LOCREG
        Qry_MesGType_FILREG
        Qry_MesGType_PRBREG
        Qry_GlqGType
        SYS_PROJECTS
        SYS_GLQEXEC
        SYS_PRJDEFS_GLQEXEC
        SYS_PRJDEFS_ROW
        GLQ_EXECUTE_ROW
        SYS_LOCTYPES
        SYS_LOCTYPES_Cnt
        SYS_LOC_BASTAB
        SYS_LOC_BASTAB_OPT
        SYS_INVTYPES
        SYS_GenTypes_LocType
        SYS_GenTypes_InvType
        SYS_GenTypes_Else

        APP_FieldExists
        APP_TableExists

        LOC_LOCREG_COUNT
        LOC_LOCREG_INVID
        LOC_LOCREG_WHERE_PrjID_AND
        GLQ_LAYER_WHERE_PrjID_AND

        ' Used by ElriMexQuery: project clauses of the location and measurement (GLQ) templates
        ' and the start SQL of a new extension query.
        qryEigeneProjekte
        qryEigeneMessungen
        qryXtnSQL
    End Enum

    ''' <summary>
    ''' Bit flags combined with Or and tested with And, so an entry can be used, open and failed at
    ''' once; e.g. 12 is used and open, and 9 is DbsUsedFailure.
    ''' </summary>
    Public Enum EnumState
        Unknown = 0
        DbsFailure = 1
        DbsInit = 2
        DbsOpen = 4
        DbsUsed = 8
        DbsUsedFailure = DbsUsed Or DbsFailure
        DbsUsedInit = DbsUsed Or DbsInit
    End Enum

    ''' <summary>
    ''' Projects and queries read from or loaded for this database; Save writes only the queries
    ''' listed by atMXD_SaveLoad.
    ''' </summary>
    Public Projects As New ElriMexProject.Collection
    Public Queries As New ElriMexQuery.Collection

    Private _GUID As String
    Private _Name As String
    ''' <summary>
    ''' Extension ID set by SetXtnID: 0 to &amp;HFFF while the entry is used, -1 when it is not.
    ''' </summary>
    Private _DbID As Integer
    Private _State As EnumState

    ''' <summary>
    ''' Holds the elrimexDBSource bits, including the Lost bit that Overload adds when the
    ''' configuration drops this entry.
    ''' </summary>
    Private _Source As Integer
    Private _ADOCnn As String
    Private _Config As String
    ''' <summary>
    ''' Tested connection, stored closed; createDBCommand opens it on first use. It is replaced
    ''' through the DbCnn setter, so the old connection is disposed and DbsOpen is cleared.
    ''' </summary>
    Private _DbCnn As IDbConnection
    Private _DbPro As String
    Private _DbUsr As String
    Private _DbPwd As String
    Private _DbTyp As EnumDbTyp
    Private _DbObjectMask As String
    Private _DbSchemaMask As String
    Private _GenTypes As New List(Of ElriMexGenType)

    Private _DS As DataSet

    Private _PrjListVisual As String
    Private _PrjListOrder As String
    ''' <summary>
    ''' 1 when the database works without a project list, either because the configuration says so
    ''' or because ReadDBProjects could not run its project query.
    ''' </summary>
    Private _UniqueLocID As Integer

    Private _SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference
    Private _QryExtent As oxModul.elrimexQueryExtentType4DB

    ''' <summary>
    ''' Used by Load: no GUID, name or connection string is set here, since Load reads them from the
    ''' stream.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me._Source = 0
        Me._QryExtent = oxModul.elrimexQueryExtentType4DB.ParentExtent
        InitializeFieldNames()
    End Sub

    ''' <summary>
    ''' Builds an entry from a name, a connection string and its source, then runs Initialize, which
    ''' may replace the connection string with the one from the configuration.
    ''' </summary>
    Public Sub New(ByRef Name As String, ByRef ADOConnection As Object, ByRef Source As oxModul.elrimexDBSource)
        MyBase.New()
        Me._GUID = System.Guid.NewGuid.ToString
        Me._Name = Name
        Me._Source = Source
        Me._QryExtent = oxModul.elrimexQueryExtentType4DB.ParentExtent
        ' A connection object that is not a string is ignored, so _ADOCnn stays empty unless the
        ' configuration supplies one. It is set first, as the name may come from it.
        If TypeOf ADOConnection Is String Then
            Me._ADOCnn = CStr(ADOConnection)
        End If

        ' IIf evaluates both branches, so the connection string is parsed even when a name is
        ' given. An empty name falls back to the Data Source file name, e.g. Data Source=Wells.mdb
        ' gives Wells, and then to New Connection.
        Me._Name = IIf(Me._Name <> "", Me._Name, getNameFromADOConnection())
        Me._Name = IIf(Me._Name <> "", Me._Name, "New Connection")

        Dim cnt As Integer
        Dim BasisName As String
        Dim exDb As ElriMexExtension = ElriMexExtension.GetElriMexExtension

        ' Only user entries are made unique, by numbering: Wells, then Wells (2), Wells (3) while
        ' the name exists in the extension's list. Configured entries keep their names, which
        ' Initialize uses as keys into the configuration.
        If exDb IsNot Nothing AndAlso Me._Source = oxModul.elrimexDBSource.USR Then
            BasisName = Me._Name
            cnt = 1
            Do While exDb.Databases.Exists(Function(qdb As ElriMexDatabase) qdb.Name = Me._Name)
                cnt += 1
                Me._Name = String.Format("{0} ({1})", BasisName, cnt)
            Loop
        End If
        Me.Initialize()
    End Sub

    ''' <summary>
    ''' Applies a configuration reload to this entry. Nothing means the entry is gone from the
    ''' configuration: a configured entry gets the Lost bit, loses its connection and is marked
    ''' failed, while a user entry is left as it is. Otherwise the connection is dropped and all
    ''' settings are read again from the configuration; the argument's own values are not used.
    ''' </summary>
    Friend Sub Overload(ByRef aDatabase As ElriMexDatabase)
        If aDatabase Is Nothing Then
            ' Favorit removed from Configuration
            If Me._Source <> oxModul.elrimexDBSource.USR Then
                ' The Lost bit is added to the original source bits, so Save can mask it away, and
                ' ConnectionInitialize refuses to connect while it is set.
                Me._Source = Me._Source Or oxModul.elrimexDBSource.Lost
                Me.ConnectionDispose()
                Me.setState(ElriMexDatabase.EnumState.DbsFailure)
            End If
        Else
            ' Favorit reloaded from Configuration
            Me.ConnectionDispose()
            Me.Initialize()
        End If
    End Sub

    ''' <summary>
    ''' Reads the source, config text and connection string for this name from the configuration,
    ''' then rebuilds the field names, SQL settings and registry properties. InitializeSqlSettings
    ''' must run after _ADOCnn is final, since it reads the provider from it.
    ''' </summary>
    Private Sub Initialize()
        Dim aDbADOConnection As String
        Dim xtn As ElriMexConfiguration = ElriMexConfiguration.getElriMexConfiguration
        aDbADOConnection = xtn.GetDbADOConnection(Me.Name)
        ' A user connection (Source 2) is known to no configuration and keeps its source.
        If Me._Source <> oxModul.elrimexDBSource.USR Then Me._Source = xtn.GetDbSource(Me.Name)
        Me._Config = xtn.GetDbConfig(Me.Name)
        ' A name unknown to the configuration gives Nothing here, and the connection string passed
        ' to the constructor is kept.
        Me._ADOCnn = IIf(aDbADOConnection IsNot Nothing, aDbADOConnection, Me._ADOCnn)
        Me._DbObjectMask = "%"
        Me._DbSchemaMask = "%"
        Me.InitializeFieldNames()
        Me.InitializeSqlSettings(Me._Config)
        Me.LoadProperties()
    End Sub

    ''' <summary>
    ''' Filled by InitializeFieldNames, which clears the dictionary first, so repeated
    ''' initialization never adds a key twice.
    ''' </summary>
    Friend FieldNames As New Dictionary(Of EnumFieldName, String)

    Private Sub InitializeFieldNames()
        FieldNames.Clear()

        FieldNames.Add(EnumFieldName.PrjID, "PRJ_ID")
        FieldNames.Add(EnumFieldName.LocID, "LOCID")
        FieldNames.Add(EnumFieldName.InvID, "INVID")
        FieldNames.Add(EnumFieldName.CoordX1, "SQL_X1")
        FieldNames.Add(EnumFieldName.CoordY1, "SQL_Y1")
        FieldNames.Add(EnumFieldName.CoordZ1, "SQL_Z1")
    End Sub

    ''' <summary>
    ''' Format arguments {0} to {9} for every getDbSql template: 0 is the backend type number, 1 the
    ''' table-set prefix (default ELRIMEX), 2 and 3 the owner with a trailing dot or empty, 4 to 7
    ''' empty, 8 and 9 LIKE masks (default %). Caller tags start at {10}. Example: owner GDO and
    ''' prefix ELRIMEX turn {2}{1}_LOC_LOCREG into GDO.ELRIMEX_LOC_LOCREG; without an owner it becomes
    ''' ELRIMEX_LOC_LOCREG.
    ''' </summary>
    Private mSqlSettings() As String


    ''' <summary>
    ''' Rebuilds all ten SQL settings from the connection string and the config text. Example:
    ''' provider OraOLEDB.Oracle with OWNER=GDO,REF gives slot 0 the Oracle type number, slot 2
    ''' GDO., slot 3 REF. and slot 8 GDO%. Without a config text, only slot 0 changes from the
    ''' defaults.
    ''' </summary>
    Private Sub InitializeSqlSettings(Optional ByRef aDbConfig As String = Nothing)
        Dim Cnv As Data.Common.DbConnectionStringBuilder = New Data.Common.DbConnectionStringBuilder

        With Me
            Dim defList() As String = {"Unknown", "ELRIMEX", _
                                       "", "", _
                                       "", "", _
                                       "", "", _
                                       "%", "%"}
            .mSqlSettings = defList
            ' genList gathers the parsed values; Nothing in a slot means the default stays in
            ' place.
            Dim genList() As String = {.mSqlSettings(0), .mSqlSettings(1), _
                                       Nothing, Nothing, _
                                       Nothing, Nothing, _
                                       Nothing, Nothing, _
                                       Nothing, Nothing}

            Dim keyName As String
            ' Only the provider key is read; a connection string without one gives the type
            ' Unknown.
            Cnv.ConnectionString = Me._ADOCnn
            For Each keyName In Cnv.Keys
                If keyName.ToLower = "provider" Then
                    genList(0) = Cnv(keyName)
                    Exit For
                End If
            Next

            If aDbConfig IsNot Nothing AndAlso aDbConfig <> "" Then
                Dim xtn As ElriMexConfiguration = ElriMexConfiguration.getElriMexConfiguration
                ' OneTableSetPrefix replaces ELRIMEX as the table name prefix.
                genList(1) = ElriMexConfiguration.GetConfigParameter(aDbConfig, "OneTableSetPrefix", .mSqlSettings(1))
                Dim aOwner As String = ElriMexConfiguration.GetConfigParameter(aDbConfig, "OWNER", Nothing)
                ' OWNER takes one name, or two separated by a comma; a single name fills both
                ' owner slots. Spaces around each part are trimmed, e.g. A , B gives A and B.
                If aOwner IsNot Nothing Then
                    genList(2) = aOwner.Split(","c)(0).Trim
                    If aOwner.Split(","c).Count = 1 Then
                        genList(3) = genList(2)
                    Else
                        genList(3) = aOwner.Split(","c)(1).Trim
                    End If
                End If
            End If
            .mSqlSettings(1) = genList(1)
            If genList(2) IsNot Nothing Then
                .mSqlSettings(2) = genList(2) & "."
            End If
            If genList(3) IsNot Nothing Then
                .mSqlSettings(3) = genList(3) & "."
            End If
            ' Like matches a pattern with * as the wildcard, so any provider version matches; e.g.
            ' Microsoft.ACE.OLEDB.12.0 gives MsAccess. Slot 0 holds the enum's number as text.
            If genList(0) Like "Microsoft.Jet.OLEDB*" Or genList(0) Like "Microsoft.ACE.OLEDB*" Then
                Me._DbTyp = EnumDbTyp.MsAccess
                .mSqlSettings(0) = CStr(EnumDbTyp.MsAccess)
            ElseIf genList(0) Like "Microsoft.SQLSERVER.CE.OLEDB*" Then
                Me._DbTyp = EnumDbTyp.MsSdf
                .mSqlSettings(0) = CStr(EnumDbTyp.MsSdf)
            ElseIf genList(0) Like "MSDAORA*" Or genList(0) Like "OraOLEDB.Oracle*" Then
                Me._DbTyp = EnumDbTyp.Oracle
                .mSqlSettings(0) = CStr(EnumDbTyp.Oracle)
                ' For Oracle the first owner also narrows the LIKE mask in slot 8; e.g. owner GDO
                ' gives GDO%.
                If genList(2) IsNot Nothing Then
                    .mSqlSettings(8) = genList(2) & "%"
                End If
            ElseIf genList(0) Like "SQLOLEDB*" Then
                Me._DbTyp = EnumDbTyp.SQLOLEDB
                .mSqlSettings(0) = CStr(EnumDbTyp.SQLOLEDB)
            ElseIf genList(0) Like "MSDASQL*" Then
                Me._DbTyp = EnumDbTyp.ODBC
                .mSqlSettings(0) = CStr(EnumDbTyp.ODBC)
            Else
                Me._DbTyp = EnumDbTyp.Unknown
                .mSqlSettings(0) = CStr(EnumDbTyp.Unknown)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Builds the config text saved with the document. It writes CRLF-separated key=value lines,
    ''' leaves out the prefix when it is the default ELRIMEX, and leaves out OWNER when both owner
    ''' slots are empty.
    ''' </summary>
    Private Function SaveDBConfig() As String
        ' Example: prefix X with owners A and B gives CRLF OneTableSetPrefix=X CRLF OWNER=A,B.
        ' With the default prefix and no owner the result is empty. Each line is preceded by CRLF,
        ' so a non-empty text starts with a line break. Load passes this text to
        ' InitializeSqlSettings.
        SaveDBConfig = ""
        If mSqlSettings(1) <> "ELRIMEX" Then
            SaveDBConfig = String.Format("{1}{0}OneTableSetPrefix={2}", _
                                         vbCrLf, SaveDBConfig, Me.mSqlSettings(1))
        End If
        ' Every owner slot ends in the "." that InitializeSqlSettings adds, whatever the database
        ' type, so one character is cut off for each.
        If mSqlSettings(2) = mSqlSettings(3) Then
            If mSqlSettings(2) <> "" Then
                SaveDBConfig = String.Format("{1}{0}OWNER={2}", vbCrLf, SaveDBConfig, mSqlSettings(2).Substring(0, mSqlSettings(2).Length - 1))
            End If
        Else
            SaveDBConfig = String.Format("{1}{0}OWNER={2},{3}", vbCrLf, SaveDBConfig, mSqlSettings(2).Substring(0, mSqlSettings(2).Length - 1), mSqlSettings(3).Substring(0, mSqlSettings(3).Length - 1))
        End If
    End Function

    ''' <summary>
    ''' Reads how projects are shown and ordered from this entry's registry key and turns both into
    ''' format patterns in braces. Registry.GetValue returns Nothing when the key itself is missing,
    ''' so both then get the default {1}. With the key present, ProjectListOrder is read, e.g. 3
    ''' gives {3}.
    ''' </summary>
    Private Sub LoadProperties()
        Dim defOrd As Integer
        Dim defView As Integer
        Dim prjOrder As String
        Dim prjVisual As String
        Dim dbKey As String
        dbKey = ArcMapClassElriMex.ElriMex.Registry.Key.Database(Me.Name)
        defView = 1
        defOrd = 1
        prjVisual = Microsoft.Win32.Registry.GetValue(dbKey, "VisualDefinition", "")
        If prjVisual Is Nothing Then
            prjVisual = "{" & Convert.ToString(defView) & "}"
            prjOrder = "{" & Convert.ToString(defOrd) & "}"
        Else
            prjOrder = "{" & Convert.ToString(Microsoft.Win32.Registry.GetValue(dbKey, "ProjectListOrder", defOrd)) & "}"
            ' An empty VisualDefinition falls back to the numeric ProjectListVisual value, e.g. 2
            ' gives {2}.
            If prjVisual = "" Then
                prjVisual = "{" & Convert.ToString(Microsoft.Win32.Registry.GetValue(dbKey, "ProjectListVisual", defView)) & "}"
            Else
                ' Otherwise the German field words become format placeholders, e.g. Kennung - Name
                ' becomes {0} - {1}; indices 3 and 4 are never produced here.
                prjVisual = prjVisual.Replace("Kennung", "{0}")
                prjVisual = prjVisual.Replace("Name", "{1}")
                prjVisual = prjVisual.Replace("Alias", "{2}")
                prjVisual = prjVisual.Replace("Autor", "{5}")
                prjVisual = prjVisual.Replace("Datum", "{6}")
            End If
        End If
        Me._PrjListVisual = prjVisual
        Me._PrjListOrder = prjOrder
    End Sub

    Public ReadOnly Property GUID() As String
        Get
            GUID = Me._GUID
        End Get
    End Property

    ''' <summary>
    ''' Only user entries can be renamed. For configured entries the name is the key into the
    ''' configuration and the registry, so the setter leaves the name unchanged without any error.
    ''' </summary>
    Public Property Name() As String
        Get
            Name = Me._Name
        End Get
        Set(ByVal value As String)
            If Me.Source = oxModul.elrimexDBSource.USR Then
                Me._Name = value
            End If
        End Set
    End Property

    Public ReadOnly Property Source() As String
        Get
            Source = Me._Source
        End Get
    End Property

    ''' <summary>
    ''' Only entries whose source is exactly SYS can open automatically, and only when their config
    ''' text has AutoOpen=1; any other value or source gives 0. A Lost SYS entry carries an extra
    ''' bit, so it never matches.
    ''' </summary>
    Public ReadOnly Property AutoOpen() As Integer
        Get
            Dim xtn As ElriMexConfiguration
            Dim strAutoOpen As String
            If Me._Source = oxModul.elrimexDBSource.SYS Then
                xtn = ElriMexConfiguration.getElriMexConfiguration
                strAutoOpen = ElriMexConfiguration.GetConfigParameter(Me._Config, "AutoOpen", "0")

                If strAutoOpen = "1" Then
                    AutoOpen = 1
                Else
                    AutoOpen = 0
                End If
            Else
                AutoOpen = 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reads UniqueLocationID from the config text with a default of 0; a value that cannot be
    ''' converted to an integer also gives 0.
    ''' </summary>
    Public ReadOnly Property ConfigUniqueLocationID() As Integer
        Get
            Dim result As Integer
            Try
                result = ElriMexConfiguration.GetConfigParameter(Me._Config, "UniqueLocationID", "0")
            Catch ex As Exception
                result = 0
            End Try
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Name of the table the project list is read from, by default LOCPRMGR; ReadDBProjects puts it
    ''' after the owner without the table prefix.
    ''' </summary>
    Public ReadOnly Property ConfigProjectListDataSource() As String
        Get
            Dim result As String
            Try
                result = ElriMexConfiguration.GetConfigParameter(Me._Config, "ProjectListDataSource", "LOCPRMGR")
            Catch ex As Exception
                result = "LOCPRMGR"
            End Try
            Return result
        End Get
    End Property

    ''' <summary>
    ''' 1 when either the value found by ReadDBProjects or the configuration says 1; any other value
    ''' counts as 0.
    ''' </summary>
    Public ReadOnly Property UniqueLocationID() As Integer
        Get
            If Me._UniqueLocID = 1 OrElse Me.ConfigUniqueLocationID = 1 Then
                Return 1
            Else
                Return 0
            End If
        End Get
    End Property

    Public Property DbPro() As String
        Get
            Return Me._DbPro
        End Get
        Private Set(ByVal value As String)
            Me._DbPro = value
        End Set
    End Property

    Public Property DbUsr() As String
        Get
            Return Me._DbUsr
        End Get
        Friend Set(ByVal value As String)
            Me._DbUsr = value
        End Set
    End Property

    Public Property DbPwd() As String
        Get
            Return Me._DbPwd
        End Get
        Friend Set(ByVal value As String)
            Me._DbPwd = value
        End Set
    End Property

    ''' <summary>
    ''' The getter throws when no connection exists, so callers such as createDBCommand fail with
    ''' the database name in the message.
    ''' </summary>
    Public Property DbCnn() As IDbConnection
        Get
            If Me._DbCnn IsNot Nothing Then
                Return Me._DbCnn
            Else
                Throw New ApplicationException(Me.Name & " DBConnection is not initialized!")
            End If
        End Get
        Set(ByVal value As IDbConnection)
            ' Replacing a connection disposes the old one and clears the provider and user found
            ' when connecting, which makes DbTyp return NoValue until the next connect, and clears
            ' DbsOpen. Setting Nothing is how setState, resetState and ConnectionInitialize close
            ' the connection.
            If Me._DbCnn IsNot Nothing Then
                Me._DbCnn.Dispose()
                Me._DbCnn = Nothing
                Me._DbPro = Nothing
                Me._DbUsr = Nothing
                Me._State = Me._State And Not EnumState.DbsOpen
            End If
            Me._DbCnn = value
        End Set
    End Property

    ''' <summary>
    ''' Derived from the provider read by ConnectionInitialize, not from _DbTyp, so it is NoValue
    ''' until a provider has been read.
    ''' </summary>
    Public ReadOnly Property DbTyp() As EnumDbTyp
        Get
            If Me._DbPro Is Nothing Then
                DbTyp = EnumDbTyp.NoValue
            ElseIf Me._DbPro Like "Microsoft.Jet.OLEDB*" Or Me._DbPro Like "Microsoft.ACE.OLEDB*" Then
                DbTyp = EnumDbTyp.MsAccess
            ElseIf Me._DbPro Like "Microsoft.SQLSERVER.CE.OLEDB*" Then
                DbTyp = EnumDbTyp.MsSdf
            ElseIf Me._DbPro Like "MSDAORA*" Or Me._DbPro Like "OraOLEDB.Oracle*" Then
                DbTyp = EnumDbTyp.Oracle
            ElseIf Me._DbPro Like "SQLOLEDB*" Then
                DbTyp = EnumDbTyp.SQLOLEDB
            ElseIf Me._DbPro Like "MSDASQL**" Then
                DbTyp = EnumDbTyp.ODBC
            Else
                DbTyp = EnumDbTyp.Unknown
            End If
        End Get
    End Property

    Friend ReadOnly Property AppName() As String
        Get
            Return Me._Name
        End Get
    End Property

    ''' <summary>
    ''' For Access an empty user becomes a single space, so callers never get an empty value. Other
    ''' backends get the value unchanged, which may be Nothing; AppPwd follows the same rule.
    ''' </summary>
    Friend ReadOnly Property AppUsr() As String
        Get
            If _DbTyp = EnumDbTyp.MsAccess Then
                Return IIf(_DbUsr = "", " ", _DbUsr)
            Else
                Return _DbUsr
            End If
        End Get
    End Property

    Friend ReadOnly Property AppPwd() As String
        Get
            If _DbTyp = EnumDbTyp.MsAccess Then
                Return IIf(_DbPwd = "", " ", _DbPwd)
            Else
                Return _DbPwd
            End If
        End Get
    End Property

    Public ReadOnly Property XtnID() As Integer
        Get
            XtnID = Me._DbID
        End Get
    End Property

    Public ReadOnly Property State() As EnumState
        Get
            State = Me._State
        End Get
    End Property

    Public ReadOnly Property PrjListVisual() As String
        Get
            PrjListVisual = Me._PrjListVisual
        End Get
    End Property

    Public ReadOnly Property PrjListOrder() As String
        Get
            PrjListOrder = Me._PrjListOrder
        End Get
    End Property

    ''' <summary>
    ''' Changing the connection string drops the connection and clears DbsOpen; the next open uses
    ''' the new string.
    ''' </summary>
    Public Property ADOConnection() As String
        Get
            ADOConnection = Me._ADOCnn
        End Get
        Set(ByVal value As String)
            Me._ADOCnn = value
            Me.ConnectionDispose()
        End Set
    End Property

    Public ReadOnly Property ObjectMask() As String
        Get
            ObjectMask = Me._DbObjectMask
        End Get
    End Property

    Public ReadOnly Property SchemaMask() As String
        Get
            SchemaMask = Me._DbSchemaMask
        End Get
    End Property

    ''' <summary>
    ''' The getter falls back to the global default spatial reference on the first read and keeps
    ''' it, so later changes to the default do not reach this entry until resetState clears the
    ''' field.
    ''' </summary>
    Public Property SpatialReference() As ESRI.ArcGIS.Geometry.ISpatialReference
        Get
            If Me._SpatialReference Is Nothing Then
                Me._SpatialReference = ArcMapClassElriMex.ElriMexXtn.ocSettings.GetSpatialReference
            End If
            Return Me._SpatialReference
        End Get
        Set(ByVal value As ESRI.ArcGIS.Geometry.ISpatialReference)
            Dim MyQry As ElriMexQuery
            Dim MyOldVal As ESRI.ArcGIS.Geometry.ISpatialReference
            Dim MyMxD As IMxDocument = CType(gElriMex.Application.Document, IMxDocument)
            Dim MyQueryList As List(Of ElriMexQuery) = New List(Of ElriMexQuery)
            ' Nothing is accepted when a reference exists. Otherwise a reference equal to the
            ' current one ends the setter without touching any query or the view.
            If value Is Nothing AndAlso Me._SpatialReference IsNot Nothing Then ' OK
            ElseIf AGS.agsCommon.CompareSpatialReferences(value, Me._SpatialReference) Then
                Exit Property ' no changes
            End If

            MyOldVal = Me._SpatialReference

            Me._SpatialReference = CType(ArcMapClassElriMex.AGS.agsCommon.CloneMe(value), ESRI.ArcGIS.Geometry.ISpatialReference)
            Try
                ' Only queries with feature classes and without their own spatial reference follow
                ' the database's reference. All of them are checked before any is changed, so a
                ' refusal leaves every query on the old reference.
                MyQueryList = Me.Queries.findQryWithFClasses.FindAll(Function(qry As ElriMexQuery) Not qry.HasSpatialReference)

                For Each MyQry In MyQueryList
                    If Not MyQry.SpatialReferenceCanUpdate() Then
                        Throw New ApplicationException(String.Format("Spatial Reference of Database {0} could not be altered", Me.Name))
                    End If
                Next
                For Each MyQry In MyQueryList
                    MyQry.SpatialReferenceUpdate()
                Next
            Catch MyAppExp As ApplicationException
                ' On any failure the old reference is restored before the exception is rethrown,
                ' so the database keeps its previous value.
                Me._SpatialReference = MyOldVal
                Throw MyAppExp
            Catch Exp As Exception
                Me._SpatialReference = MyOldVal
                Throw Exp
            End Try
            If MyQueryList.Count > 0 Then MyMxD.ActiveView.Refresh()
        End Set
    End Property

    ''' <summary>
    ''' ParentExtent means the entry makes no choice of its own: the getter then returns the global
    ''' extent type from ocSettings, so it never returns ParentExtent itself.
    ''' </summary>
    Public Property QryExtent() As oxModul.elrimexQueryExtentType4DB
        Get
            If Me._QryExtent = oxModul.elrimexQueryExtentType4DB.ParentExtent Then
                Dim ox As ElriMexXtn.ocSettings = ElriMexXtn.ocSettings.GetSelf
                Return ox.QryExtentType
            Else
                Return Me._QryExtent
            End If
        End Get
        Set(ByVal value As oxModul.elrimexQueryExtentType4DB)
            ' Undefined values are refused with ArgumentException; a defined value equal to the
            ' current one is ignored.
            If [Enum].IsDefined(GetType(oxModul.elrimexQueryExtentType4DB), value) Then
                If Me._QryExtent <> value Then
                    Try
                        Me._QryExtent = value
                    Catch ex As Exception
                    End Try
                End If
            Else
                Throw New ArgumentException("elrimexQueryExtent " & CInt(value) & " is not defined!")
            End If
        End Set
    End Property

    ''' <summary>
    ''' An entry whose queries would be saved with the document cannot be dropped.
    ''' </summary>
    Public ReadOnly Property CanDrop() As Boolean
        Get
            Dim bReadOnly As Boolean = False
            bReadOnly = bReadOnly Or (Me.Queries.atMXD_SaveLoad.Count > 0) ' Queries are used

            Return Not bReadOnly
        End Get
    End Property

    Public Sub SetDirty()
        gElriMex.SetDirty()
    End Sub

    ''' <summary>
    ''' Assigns the extension ID in up to three tries within 0 to &amp;HFFF, with -1 meaning none.
    ''' First it takes one above the highest ID in use; e.g. IDs 0, 3 and -1 give 4, and the first
    ''' used entry gets 0. If that passes &amp;HFFF, it takes one below the lowest ID, where -1
    ''' counts as &amp;H1000. If that falls below 0, it takes the first free ID from 1 to &amp;HFFE.
    ''' Any state without DbsUsed gives -1.
    ''' </summary>
    Private Sub SetXtnID(ByVal aState As EnumState)
        Dim MaxID As Integer
        Dim MinID As Integer
        Dim NullID As Integer
        MinID = 0
        MaxID = &HFFF
        NullID = MinID - 1
        Dim NewID As Integer = NullID
        If (aState And EnumState.DbsUsed) <> 0 Then
            If NewID = NullID Then
                NewID = gElriMex.Databases.Max(Function(db) IIf(db.XtnID = NullID, MinID - 1, db.XtnID)) + 1
                NewID = IIf(NewID > MaxID, NullID, NewID)
            End If
            If NewID = NullID Then
                NewID = gElriMex.Databases.Min(Function(db) IIf(db.XtnID = NullID, MaxID + 1, db.XtnID)) - 1
                NewID = IIf(NewID < MinID, NullID, NewID)
            End If
            If NewID = NullID Then
                ' Final scan for a gap; if no ID is free, the ID stays -1 even though the entry is
                ' used.
                For ID As Integer = MinID + 1 To MaxID - 1
                    If gElriMex.Databases.FindIndex(Function(db) db.XtnID = ID) = -1 Then
                        NewID = ID
                        Exit For
                    End If
                Next
            End If
        Else
            NewID = NullID
        End If
        Me._DbID = NewID
    End Sub

    ''' <summary>
    ''' Adds state bits and does the work each one needs. DbsUsed is handled only on the change from
    ''' unused: the document is marked dirty and an extension ID assigned. The order matters,
    ''' because ConnectionInitialize sets the DbsUsed bit itself; handling DbsOpen first would skip
    ''' the ID. DbsOpen builds the connection and rereads the registry properties, and DbsFailure
    ''' closes the connection and sets the failure bit.
    ''' </summary>
    Public Sub setState(ByVal aState As EnumState)
        If (aState And EnumState.DbsUsed) <> 0 AndAlso (Me._State And EnumState.DbsUsed) = 0 Then
            ' Favorite is used
            Me.SetDirty()
            Me.SetXtnID(EnumState.DbsUsed)
            Me._State = Me._State Or EnumState.DbsUsed
        End If
        ' DbsOpen is not set here. ConnectionInitialize sets it only after the connection and the
        ' system tables were found, so callers test State afterwards.
        If (aState And EnumState.DbsOpen) <> 0 Then
            ' Build Connection
            Me.ConnectionInitialize()
            ' Read Query Settings
            Me.LoadProperties()
        End If
        If (aState And EnumState.DbsFailure) <> 0 Then
            ' ERROR
            Me.DbCnn = Nothing
            Me._State = Me._State Or EnumState.DbsFailure
        End If
    End Sub

    ''' <summary>
    ''' Clears state bits. Clearing DbsUsed also clears DbsOpen, drops the feature classes, forgets
    ''' the spatial reference so the default applies again, and releases the ID, since Not DbsUsed
    ''' lacks the used bit. Example: state 13 reset with DbsUsed clears 12 and leaves 1, the failure
    ''' bit.
    ''' </summary>
    Public Sub resetState(ByVal aState As EnumState)
        Dim clearState As EnumState
        clearState = aState
        If (clearState And EnumState.DbsUsed) <> 0 Then
            ' Favorit reset to Unknown
            Me.SetDirty()
            clearState = clearState Or EnumState.DbsOpen
            Me.Queries.FClassesDrop()
            Me._SpatialReference = Nothing
            Me.SetXtnID(Not EnumState.DbsUsed)
        End If
        If (clearState And EnumState.DbsOpen) <> 0 Then
            ' Close DB-Connection
            Me.DbCnn = Nothing
        End If
        Me._State = Me._State And Not clearState 'Bitwise And Not
    End Sub

    ''' <summary>
    ''' Removes only this entry's tree node and menu item; the entry itself and its connection are
    ''' untouched. Without a dock window nothing happens.
    ''' </summary>
    Friend Sub Clear()
        If gElriMex.DockWin IsNot Nothing Then
            gElriMex.DockWin.TVwDatabases_RemoveNode(Me)
            gElriMex.DockWin.ConMenDatabaseAdd_RemoveItem(Me)
        End If
    End Sub

    ''' <summary>
    ''' Returns the file name without extension of the Data Source value, e.g. Wells.mdb gives
    ''' Wells, or Nothing when the key is missing; the key is matched without regard to case.
    ''' </summary>
    Private Function getNameFromADOConnection()
        Dim dbName As String = Nothing
        Dim keyName As String
        Dim Cnv As Data.Common.DbConnectionStringBuilder = New Data.Common.DbConnectionStringBuilder
        Cnv.ConnectionString = Me._ADOCnn
        For Each keyName In Cnv.Keys
            If keyName.ToLower = "data source" Then
                dbName = System.IO.Path.GetFileNameWithoutExtension(Cnv(keyName))
                Exit For
            End If
        Next
        Return dbName
    End Function

    Private Function getSchemaMaskFromADOConnection()
        Dim dbPro As String = Nothing
        Dim keyName As String
        Dim Cnv As Data.Common.DbConnectionStringBuilder = New Data.Common.DbConnectionStringBuilder
        Cnv.ConnectionString = Me._ADOCnn
        For Each keyName In Cnv.Keys
            If keyName.ToLower = "user id" Then
                Dim dbUsr As String = System.IO.Path.GetFileNameWithoutExtension(Cnv(keyName))
                Exit For
            End If
        Next
        Return dbPro
    End Function

    ''' <summary>
    ''' Compares the full connection strings without regard to case. For example, Data Source=A.mdb
    ''' and data source=a.MDB are equal, but the same keys in another order are not.
    ''' </summary>
    Friend Shared Function ADOConnectionEquals(ByRef ObjA As ElriMexDatabase, ByRef ObjB As ElriMexDatabase) As Boolean
        Return (ObjA._ADOCnn.ToLower = ObjB._ADOCnn.ToLower)
    End Function

    ''' <summary>
    ''' Classifies two entries for Compress. Equal objects give SameObjects. Equal connection
    ''' strings give ObjA_DuplicateFavorit when A is unused, else ObjB_DuplicateFavorit when B is
    ''' unused, else Duplicates when both are used. Anything else is Different.
    ''' </summary>
    Friend Shared Function Compare(ByRef ObjA As ElriMexDatabase, ByRef ObjB As ElriMexDatabase) As ElriMexDatabaseComparison
        Dim result As ElriMexDatabaseComparison = ElriMexDatabaseComparison.Different
        If Object.Equals(ObjA, ObjB) Then
            result = ElriMexDatabaseComparison.SameObjects
        ElseIf ADOConnectionEquals(ObjA, ObjB) Then
            If (ObjA.State And ElriMexDatabase.EnumState.DbsUsed) = 0 Then
                result = ElriMexDatabaseComparison.ObjA_DuplicateFavorit
            ElseIf (ObjB.State And ElriMexDatabase.EnumState.DbsUsed) = 0 Then
                result = ElriMexDatabaseComparison.ObjB_DuplicateFavorit
            Else
                result = ElriMexDatabaseComparison.Duplicates
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Checks the queries saved with the document. For a failed database their feature classes are
    ''' only hidden; otherwise each query is validated and its error message collected, so one bad
    ''' query does not stop the rest. Exceptions of other types are swallowed, and the collected
    ''' messages are thrown as one GoQueryUpdateException.
    ''' </summary>
    Friend Sub Validate()
        Dim MyQry As ElriMexQuery
        Dim MyMsg As String = ""
        Try
            If (Me.State And ElriMexDatabase.EnumState.DbsFailure) = ElriMexDatabase.EnumState.DbsFailure Then
                For Each MyQry In Me.Queries.atMXD_SaveLoad
                    MyQry.FClassHide()
                Next
            Else
                For Each MyQry In Me.Queries.atMXD_SaveLoad
                    Try
                        MyQry.validate()
                    Catch MyUpdExcp As GoQueryUpdateException
                        MyMsg = String.Format("{0}{1}{2}", MyMsg, vbCrLf, MyUpdExcp.Message)
                    End Try
                Next
            End If
        Catch exp As Exception
        End Try
        If Not String.IsNullOrEmpty(MyMsg) Then Throw New GoQueryUpdateException(MyMsg)
    End Sub

    ''' <summary>
    ''' Writes a property set with the entry's data, followed by each saved query, one after another
    ''' in the same stream. QCnt records how many queries follow, which Load needs to read them
    ''' back.
    ''' </summary>
    Public Sub Save(ByVal pstm As ESRI.ArcGIS.esriSystem.IStream, ByVal fClearDirty As Integer)
        Dim MyList As List(Of ElriMexQuery) = Me.Queries.atMXD_SaveLoad
        Dim MyPStrm As IPersistStream
        Dim MyPropSet As IPropertySet2 = New ESRI.ArcGIS.esriSystem.PropertySetClass

        MyPropSet.SetProperty("GUID", Me._GUID)
        MyPropSet.SetProperty("DbID", Me._DbID)
        MyPropSet.SetProperty("Name", Me._Name)
        ' Masking with UsrRegSys keeps only the 2, 4 and 8 bits, so a lost entry is saved as its
        ' plain source; e.g. 24 becomes 8.
        MyPropSet.SetProperty("CSrc", Me._Source And oxModul.elrimexDBSource.UsrRegSys)
        MyPropSet.SetProperty("CStr", Me._ADOCnn)
        MyPropSet.SetProperty("Conf", Me.SaveDBConfig)
        MyPropSet.SetProperty("ExtentType", Me._QryExtent)
        MyPropSet.SetProperty("SRef", Me._SpatialReference)
        MyPropSet.SetProperty("QCnt", MyList.Count)

        ' The property set is cast to IPersistStream so that it can write itself into the stream.
        MyPStrm = MyPropSet
        MyPStrm.Save(pstm, fClearDirty)
        For Each MyQuery As ElriMexQuery In MyList
            MyQuery.Save(pstm, fClearDirty)
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds an entry from the stream in the order Save wrote it. Keys are read one by one, each
    ''' in its own Try, so a missing or unconvertible value leaves that field at its default.
    ''' Initialize is not run, so the configuration is not consulted; the saved Conf text alone
    ''' drives the SQL settings.
    ''' </summary>
    Public Shared Function Load(ByVal pstm As ESRI.ArcGIS.esriSystem.IStream) As ElriMexDatabase
        Dim MyStrKeys As Object = Nothing
        Dim MyStrVals As Object = Nothing
        Dim MyPropSet As IPropertySet2 = New ESRI.ArcGIS.esriSystem.PropertySetClass
        Dim MyPStrm As IPersistStream = MyPropSet
        Call MyPStrm.Load(pstm)
        Dim StrKeys() As String
        Dim StrVals() As Object
        Dim MyDatabase As New ElriMexDatabase
        MyPropSet.GetAllProperties(MyStrKeys, MyStrVals)
        StrKeys = MyStrKeys
        StrVals = MyStrVals
        For cnt As Integer = 0 To StrKeys.Length - 1
            Try
                Select Case StrKeys(cnt)
                    Case "GUID"
                        MyDatabase._GUID = CStr(MyPropSet.GetProperty("GUID"))
                    Case "DbID"
                        MyDatabase._DbID = CInt(MyPropSet.GetProperty("DbID"))
                    Case "Name"
                        MyDatabase._Name = CStr(MyPropSet.GetProperty("Name"))
                    Case "CSrc"
                        MyDatabase._Source = CInt(MyPropSet.GetProperty("CSrc"))
                    Case "CStr"
                        MyDatabase._ADOCnn = CStr(MyPropSet.GetProperty("CStr"))
                    Case "Conf"
                    ' Conf is read after the loop, once CStr has set the connection string that
                    ' InitializeSqlSettings needs for the provider.
                    Case "ExtentType"
                        MyDatabase._QryExtent = CInt(MyPropSet.GetProperty("ExtentType"))
                    Case "SRef"
                        MyDatabase._SpatialReference = TryCast(MyPropSet.GetProperty("SRef"), ESRI.ArcGIS.Geometry.ISpatialReference)
                End Select
            Catch ExpErr As Exception
            End Try
        Next
        Dim MyConfig As String
        Try
            MyConfig = CStr(MyPropSet.GetProperty("Conf"))
        Catch ExpErr As Exception
            MyConfig = Nothing
        Finally
            ' Runs in Finally, so the SQL settings are built even when Conf is missing; they then
            ' come from the connection string and the defaults alone.
            MyDatabase.InitializeSqlSettings(MyConfig)
        End Try
        ' LoadProperties needs the loaded name to find the registry key.
        MyDatabase.LoadProperties()
        Try
            Dim QryCnt As Integer = CInt(MyPropSet.GetProperty("QCnt"))
            ' Queries are read from the stream right after the property set; an error stops
            ' reading but keeps the queries read so far.
            For QryIDX As Integer = 1 To QryCnt
                MyDatabase.Queries.Add(New ElriMexQuery(MyDatabase, pstm))
            Next
        Catch ExpErr As Exception
        End Try
        ' Each distinct project of the loaded queries, other than the database's own fixed ID,
        ' gets a project entry with state PrjUnknown, an empty alias and user, and the minimum
        ' date.
        For Each MyQry As ElriMexQuery In MyDatabase.Queries.DistinctProjects
            If MyQry.PrjID <> MyQry.Database.PrjID Then
                MyDatabase.Projects.Add(New ElriMexProject(MyDatabase, MyQry.PrjID, MyQry.PrjName, "", "", DateTime.MinValue, ElriMexProject.StateEnum.PrjUnknown))
            End If
        Next
        ' Marks the entry used, which sets the document dirty and lets SetXtnID assign an ID in
        ' place of the DbID read from the stream.
        MyDatabase.setState(ElriMexDatabase.EnumState.DbsUsed)
        Return MyDatabase
    End Function

    ''' <summary>
    ''' Unlike setting DbCnn to Nothing, this keeps the provider and user found when connecting, so
    ''' DbTyp keeps its value.
    ''' </summary>
    Private Sub ConnectionDispose()
        If Me._DbCnn IsNot Nothing Then
            Me._DbCnn.Dispose()
            Me._DbCnn = Nothing
        End If
        Me._State = Me._State And Not EnumState.DbsOpen 'Bitwise And Not
    End Sub

    ''' <summary>
    ''' Builds and tests the connection, asks for credentials when the first attempt fails, then
    ''' checks for the system tables and reads types, projects and queries. Every exception inside
    ''' is caught by the outer handler, which drops the connection. Callers therefore see the
    ''' outcome only in State: DbsOpen on success, DbsFailure when the system tables are missing,
    ''' and neither bit after a failed or cancelled login.
    ''' </summary>
    Private Sub ConnectionInitialize()
        Dim localError As String
        Dim localError2 As String
        Dim localMessage As String
        Dim xtn As ElriMexConfiguration
        Dim aDbConnection As IDbConnection
        Dim odbcCnn As New System.Data.Odbc.OdbcConnectionStringBuilder
        Dim errOpen As Exception

        Dim Provider As String
        Dim dSource As String
        Dim dbUsr As String
        Dim dbPwd As String
        Dim keyName As String
        Dim keyUsrName As String
        Dim keyPwdName As String
        Dim boolOdbc As Boolean

        ' An existing connection ends the call without any check. A Lost entry only gets a message
        ' box.
        If Me._DbCnn IsNot Nothing Then
            Exit Sub
        ElseIf CBool(Me.Source And oxModul.elrimexDBSource.Lost) Then
            ' Favorit lost in Configuration
            xtn = ElriMexConfiguration.getElriMexConfiguration
            localError = String.Format(gElriMex.GetResTerm("dlgMsg_DbCnn_ErrorOnOpen"), vbCrLf, Me.Name)
            localError = String.Format(gElriMex.GetResTerm("dlgMsg_DbCnn_ErrorLost"), vbCrLf, localError, Me.Name, xtn.ElriMexIniFile)
            Microsoft.VisualBasic.MsgBox(localError, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, _
                                         gElriMex.GetResTitle("dlgTitel_DbCnn_Open", ""))
        Else
            Try
                ' The entry counts as used from here on, and an earlier failure is forgotten for
                ' this attempt.
                Me._State = Me._State Or EnumState.DbsUsed
                Me._State = Me._State And Not EnumState.DbsFailure

                Dim Cnv As Data.Common.DbConnectionStringBuilder = New Data.Common.DbConnectionStringBuilder

                keyUsrName = "user id"
                keyPwdName = "password"
                Provider = Nothing
                dSource = Nothing
                dbUsr = Nothing
                dbPwd = Nothing
                boolOdbc = False


                ' Key names are compared in lower case while the spellings found are kept, so the
                ' retry below writes credentials under the same keys. Provider, user and password
                ' are stored on the entry as they are found.
                Cnv.ConnectionString = Me._ADOCnn
                For Each keyName In Cnv.Keys
                    Select Case keyName.ToLower
                        Case "provider"
                            ' "MSDASQL"   -->  Account wird an ODBCCOnnection weitergegeben
                            ' "Microsoft.Jet.OLEDB.4.0"
                            ' "Microsoft.ACE.OLEDB.12.0"
                            Provider = Cnv(keyName)
                            Me._DbPro = Provider
                            boolOdbc = Provider Like "MSDASQL*"

                        Case "data source"
                            ' "C:\Test.mdb"                     -->  Database Path and Name (Microsfot Jet OLE DB-Provider)
                            dSource = Cnv(keyName)

                        Case "user id"
                            ' "ELRIMEX","Admin",... -->  Account
                            keyUsrName = keyName
                            dbUsr = Cnv(keyName)
                            Me._DbUsr = dbUsr

                        Case "password", "pwd"
                            ' "ELRIMEX","",... -->  Credential
                            keyPwdName = keyName
                            dbPwd = Cnv(keyName)
                            Me._DbPwd = dbPwd
                    End Select
                Next

                Try
                    ' MSDASQL means ODBC: the Data Source value is used as the DSN name and the
                    ' credentials are moved into Uid and Pwd. Any other provider goes to
                    ' OleDbConnection with the unchanged string.
                    If boolOdbc Then
                        ' Connection with OdbcConnection
                        odbcCnn.Dsn = dSource
                        If dbUsr IsNot Nothing Then odbcCnn("Uid") = dbUsr
                        If dbPwd IsNot Nothing Then odbcCnn("Pwd") = dbPwd
                        aDbConnection = New System.Data.Odbc.OdbcConnection(odbcCnn.ConnectionString)
                    Else
                        ' Connection with OleDbConnection (not implemented in Mono, whose half-built
                        ' OleDbConnection would throw again in its finalizer)
                        If Type.GetType("Mono.Runtime") IsNot Nothing Then Throw New NotSupportedException("OleDb is not implemented.")
                        aDbConnection = New System.Data.OleDb.OleDbConnection(Me._ADOCnn)
                    End If
                    ' Open and Close only prove that the connection works; it is kept closed and
                    ' opened later by createDBCommand.
                    aDbConnection.Open()
                    aDbConnection.Close()
                    Me.DbCnn = aDbConnection
                    aDbConnection = Nothing
                Catch errOpen
                    ' Any open failure shows the login dialog, which gets this entry through Tag;
                    ' the retry takes the user and password from the entry after the dialog
                    ' closes.
                    aDbConnection = Nothing
                    Dim FrmLogin As New ElriMexDatabaseLogin
                    FrmLogin.Tag = Me
                    FrmLogin.ShowDialog()
                    If FrmLogin.DialogResult = System.Windows.Forms.DialogResult.OK Then
                        Dim errOpen2 As Exception
                        Try
                            ' For OLE DB the credentials go back under the key names found in the
                            ' string, or under user id and password when the string had none.
                            If boolOdbc Then
                                ' Connection with Credential from Dialog
                                odbcCnn("Uid") = _DbUsr
                                odbcCnn("Pwd") = _DbPwd
                                aDbConnection = New System.Data.Odbc.OdbcConnection(odbcCnn.ConnectionString)
                            Else
                                ' Connection with Credential from Dialog
                                Cnv.Add(keyUsrName, _DbUsr)
                                Cnv.Add(keyPwdName, _DbPwd)
                                If Type.GetType("Mono.Runtime") IsNot Nothing Then Throw New NotSupportedException("OleDb is not implemented.")
                                aDbConnection = New System.Data.OleDb.OleDbConnection(Cnv.ConnectionString)
                            End If
                            aDbConnection.Open()
                            aDbConnection.Close()
                            Me.DbCnn = aDbConnection
                            aDbConnection = Nothing
                        Catch errOpen2
                            ' A failed retry is logged and shown with the first error's text, then
                            ' rethrown; the outer handler catches it and clears the connection.
                            aDbConnection = Nothing
                            localError = String.Format(gElriMex.GetResTerm("dlgMsg_DbCnn_ErrorOnOpen"), vbCrLf, Me.Name)
                            gElriMex.Log.Exlamation(localError, errOpen.Message)
                            Microsoft.VisualBasic.MsgBox(localError & vbCrLf & errOpen.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, _
                                                         gElriMex.GetResTitle("dlgTitel_DbCnn_Open", ""))
                            Throw errOpen2
                        End Try
                    Else
                        localError = String.Format(gElriMex.GetResTerm("dlgMsg_DbCnn_ErrorOnOpen"), vbCrLf, Me.Name)
                        localError2 = String.Format(gElriMex.GetResTerm("dlgMsg_DbCnn_LoginCanceled"), vbCrLf, Me.Name)
                        gElriMex.Log.Exlamation(localError, localError2)
                        Microsoft.VisualBasic.MsgBox(localError & localError2, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, _
                                                     gElriMex.GetResTitle("dlgTitel_DbCnn_Open", ""))
                        ' A cancelled login ends the attempt with an ApplicationException, which
                        ' the outer handler also catches.
                        Throw New ApplicationException(localError2)
                    End If
                End Try


                ' Both system tables must exist under the configured owner and prefix. Otherwise
                ' the database is not treated as a ElriMex database and DbsFailure is set.
                If Me.DbTblExists("SYS_LOCTYPES") And Me.DbTblExists("SYS_INVTYPES") Then
                    ' And evaluates both checks, so both table tests are logged. ReadDBProjects
                    ' must run before ReadDBQueries because it sets _UniqueLocID, which decides
                    ' which query kinds are read for the fixed PrjID.
                    Me.readDBGenTypes(ElriMexGenTypeEnum.LocType)
                    Me.readDBGenTypes(ElriMexGenTypeEnum.InvType)
                    Me.ReadDBProjects("%")
                    Me.ReadDBQueries(Me.PrjID)
                Else
                    localMessage = String.Format(gElriMex.GetResTerm("dlgMsg_DbCnn_NoElriMex"), vbCrLf, Me._Name)
                    gElriMex.Log.Exlamation(localMessage)
                    Me._State = Me._State Or EnumState.DbsFailure
                    Throw New ApplicationException(localMessage)
                End If

                ' Reached only when every step above succeeded.
                Me._State = Me._State Or EnumState.DbsOpen

            Catch errOpen
                ' Clearing DbCnn disposes the connection and clears DbsOpen; the DbsUsed bit set
                ' earlier stays.
                Me.DbCnn = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Decides from the connection string whether a login dialog is needed, and shows it if so.
    ''' Access and SQL Server CE ask only when Persist Security Info is no or false. Server
    ''' providers, and unknown ones, ask unless Persist Security Info is yes or true or integrated
    ''' security is yes, true or sspi. Example: SQLOLEDB with Integrated Security=SSPI gets no
    ''' dialog. A cancelled dialog throws ApplicationException.
    ''' </summary>
    Private Sub ConnectionCheck()
        Dim Provider As String
        Dim persistState As String
        Dim trustedConn As String
        Dim keyName As String
        Dim keyNameLC As String
        Dim keyUsrName As String
        Dim keyPwdName As String

        Dim cnvBuilderDb As Data.Common.DbConnectionStringBuilder = New Data.Common.DbConnectionStringBuilder
        Dim boolDialog As Boolean
        Dim dlgResult As System.Windows.Forms.DialogResult
        Dim localMessage As String
        Dim localError As String
        Dim localError2 As String

        ' Parse & Validate [Persist Security Info]
        Provider = ""
        keyUsrName = "user id"
        keyPwdName = "password"
        ' The ¿ character marks a key that was not found, since it matches none of the value lists
        ' below.
        persistState = "¿"
        trustedConn = "¿"
        cnvBuilderDb.ConnectionString = Me._ADOCnn
        For Each keyName In cnvBuilderDb.Keys
            keyNameLC = keyName.ToLower
            If keyNameLC = "provider" Then
                Provider = cnvBuilderDb(keyName)
            ElseIf keyNameLC = "user id" Then
                keyUsrName = keyName
                Me._DbUsr = cnvBuilderDb(keyName)
            ElseIf keyNameLC = "password" OrElse keyNameLC = "pwd" Then
                keyPwdName = keyName
                Me._DbPwd = cnvBuilderDb(keyName)
            ElseIf keyNameLC = "persist security info" Then
                persistState = cnvBuilderDb(keyName)
            ElseIf keyNameLC = "integrated security" OrElse keyNameLC = "trusted_connection" Then
                trustedConn = cnvBuilderDb(keyName)
            End If
        Next
        If Provider Like "Microsoft.Jet.OLEDB*" Or Provider Like "Microsoft.ACE.OLEDB*" Then
            Me._DbTyp = EnumDbTyp.MsAccess
            boolDialog = False
            boolDialog = IIf("|no|false|".IndexOf(persistState.ToLower) = -1, boolDialog, True)
        ElseIf Provider Like "Microsoft.SQLSERVER.CE.OLEDB*" Then
            Me._DbTyp = EnumDbTyp.MsSdf
            boolDialog = False
            boolDialog = IIf("|no|false|".IndexOf(persistState.ToLower) = -1, boolDialog, True)
        ElseIf Provider Like "MSDAORA*" Or Provider Like "OraOLEDB.Oracle*" Then
            Me._DbTyp = EnumDbTyp.Oracle
            boolDialog = True
            boolDialog = IIf("|yes|true|".IndexOf(persistState.ToLower) = -1, boolDialog, False)
            boolDialog = IIf("|yes|true|sspi|".IndexOf(trustedConn.ToLower) = -1, boolDialog, False)
        ElseIf Provider Like "SQLOLEDB*" Then
            Me._DbTyp = EnumDbTyp.SQLOLEDB
            boolDialog = True
            boolDialog = IIf("|yes|true|".IndexOf(persistState.ToLower) = -1, boolDialog, False)
            boolDialog = IIf("|yes|true|sspi|".IndexOf(trustedConn.ToLower) = -1, boolDialog, False)
        Else
            localError = String.Format(gElriMex.GetResTerm("dlgMsg_DbCnn_ProviderUnknown"), vbCrLf, Provider)
            localMessage = String.Format(gElriMex.GetResTerm("dlgMsg_DbCnn_ProviderQuestion"), vbCrLf, Me._Name)
            gElriMex.Log.Warning(localError)

            dlgResult = System.Windows.Forms.DialogResult.OK
            If dlgResult <> System.Windows.Forms.DialogResult.OK Then
                localMessage = String.Format(gElriMex.GetResTerm("dlgMsg_DbCnn_ProviderCanceled"), vbCrLf, Me._Name, Provider)
                gElriMex.Log.Warning(localMessage)
                Me._State = Me._State Or ElriMexDatabase.EnumState.DbsFailure
                Throw New ApplicationException(localMessage)
            End If
            Me._DbTyp = EnumDbTyp.Unknown
            boolDialog = True
            boolDialog = IIf("|yes|true|".IndexOf(persistState.ToLower) = -1, boolDialog, False)
            boolDialog = IIf("|yes|true|sspi|".IndexOf(trustedConn.ToLower) = -1, boolDialog, False)
        End If

        If boolDialog Then
            Dim FrmLogin As New ElriMexDatabaseLogin
            FrmLogin.Tag = Me
            FrmLogin.ShowDialog()
            If FrmLogin.DialogResult <> System.Windows.Forms.DialogResult.OK Then
                localError = String.Format(gElriMex.GetResTerm("dlgMsg_DbCnn_ErrorOnOpen"), vbCrLf, Me.Name)
                localError2 = String.Format(gElriMex.GetResTerm("dlgMsg_DbCnn_LoginCanceled"), vbCrLf, Me.Name)
                gElriMex.Log.Exlamation(localError, localError2)
                Microsoft.VisualBasic.MsgBox(localError & localError2, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, _
                                             gElriMex.GetResTitle("dlgTitel_DbCnn_Open", ""))
                Throw New ApplicationException(localError2)
            Else
                ' Login successful - credentials as entered by the user
                cnvBuilderDb.Add(keyUsrName, _DbUsr)
                cnvBuilderDb.Add(keyPwdName, _DbPwd)
            End If
        End If
    End Sub


    Private Sub ConnectionOpen()
        If Me.DbCnn.State = ConnectionState.Closed Then
            Me.DbCnn.Open()
        End If
    End Sub

    Private Sub ConnectionClose()
        If Me.DbCnn IsNot Nothing Then
            Me.DbCnn.Close()
        End If
    End Sub

    ''' <summary>
    ''' Opens the stored connection on first use and leaves it open for later commands; it throws
    ''' through DbCnn when no connection exists. An empty text leaves CommandText unset for the
    ''' caller to fill.
    ''' </summary>
    Friend Function createDBCommand(Optional ByVal CommandText As String = "") As IDbCommand
        If Me.DbCnn.State = ConnectionState.Closed Then Me.DbCnn.Open()
        Dim aCmd As IDbCommand = Me.DbCnn.CreateCommand
        If CommandText <> String.Empty Then
            aCmd.CommandText = CommandText
        End If
        Return aCmd
    End Function


    ''' <summary>
    ''' Tests existence by running SELECT * ... WHERE 0=9, which returns no rows; any error counts
    ''' as missing. The name gets the owner and prefix, so SYS_LOCTYPES is queried as
    ''' ELRIMEX_SYS_LOCTYPES.
    ''' </summary>
    Private Function DbTblExists(ByVal aTblName As String) As Boolean
        Dim Exist As Boolean = False
        Dim SqlStm As String
        Try
            SqlStm = String.Format("SELECT * FROM {0} WHERE 0=9", aTblName)

            SqlStm = getDbSql(EnumDbSql.APP_TableExists, aTblName)

            ' Errors while running the query count as a missing table and are logged as a notice.
            ' Errors before that, such as a missing connection, are logged as critical. Both
            ' return False.
            Dim TableCmd As IDbCommand = createDBCommand(SqlStm)
            Try
                Dim TableRdr As IDataReader = TableCmd.ExecuteReader
                TableRdr.Dispose()
                gElriMex.Log.Information(String.Format(gElriMex.GetResTerm("dbTblExists_LogInformation"), Me.Name, aTblName))
                Exist = True
            Catch exp1 As Exception
                gElriMex.Log.Exlamation(String.Format(gElriMex.GetResTerm("dbTblEixsts_LogExlamation"), Me.Name, aTblName))
            End Try
            TableCmd.Dispose()
        Catch exp0 As Exception
            gElriMex.Log.Critical(String.Format("ElriMexDatabase.DbTblExists(""{0}"")", aTblName), exp0.Message, exp0.StackTrace)
        End Try
        DbTblExists = Exist
    End Function

    ''' <summary>
    ''' Tests a column by selecting it from the prefixed table; any error counts as missing.
    ''' ExecuteScalar gives Nothing when the table has no rows, so a column of an empty table also
    ''' reports False.
    ''' </summary>
    Friend Function DbFldExists(ByVal aTblName As String, ByVal aFldName As String) As Boolean
        Dim result As Boolean
        Dim FldCmd As IDbCommand
        Dim FldExists As Object
        Dim SqlStm As String
        Try
            SqlStm = getDbSql(EnumDbSql.APP_FieldExists, aTblName, aFldName)

            FldCmd = createDBCommand(SqlStm)
            Try
                FldExists = FldCmd.ExecuteScalar()
            Catch exp1 As Exception
                FldExists = Nothing
            End Try
            FldCmd.Dispose()
            result = Not (FldExists Is Nothing)
        Catch exp0 As Exception
            gElriMex.Log.Critical(String.Format("ElriMexDatabase.DbFldExists(""{0}"", ""{1}"")", aTblName, aFldName), exp0.Message, exp0.StackTrace)
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Merges types into _GenTypes. An entry already present, by the type's own equality, is
    ''' overwritten rather than duplicated. Errors are logged and leave whatever was read so far.
    ''' </summary>
    Private Sub readDBGenTypes(ByVal aKind As ElriMexGenTypeEnum)
        Dim aCmd As IDbCommand
        Dim aRec As IDataReader
        Dim aSql As String
        Select Case aKind
            Case ElriMexGenTypeEnum.LocType
                aSql = "select GEN_DESC as qDESC, GEN_NAME as qNAME, GEN_OPT as qOPT from ELRIMEX_SYS_LOCTYPES"
                aSql = getDbSql(EnumDbSql.SYS_GenTypes_LocType)
            Case ElriMexGenTypeEnum.InvType
                aSql = "select INV_TYPE as qDESC, INV_NAME as qNAME, INV_OPT as qOPT from ELRIMEX_SYS_INVTYPES"
                aSql = getDbSql(EnumDbSql.SYS_GenTypes_InvType)
            Case Else
                aSql = "select GEN_DESC as qDESC, GEN_NAME as qNAME, GEN_OPT as qOPT from ELRIMEX_SYS_LOCTYPES where 0=9"
                aSql = getDbSql(EnumDbSql.SYS_GenTypes_Else)
        End Select
        Try
            ' Each row's description, name and option come through the qDESC, qNAME and qOPT
            ' aliases that all three templates share.
            aCmd = createDBCommand(aSql)
            aRec = aCmd.ExecuteReader
            While aRec.Read
                Dim GenType As New ElriMexGenType(aKind, aRec("qDESC"), aRec("qNAME"), aRec("qOPT"))
                Dim idx As Long = Me._GenTypes.IndexOf(GenType)
                If idx = -1 Then
                    Me._GenTypes.Add(GenType)
                Else
                    Me._GenTypes(idx).overwrite(GenType)
                End If

            End While
        Catch exp0 As Exception
            gElriMex.Log.Critical(String.Format("ElriMexDatabase.readDBGenTypes({0})", aKind), aSql, exp0.Message, exp0.StackTrace)
        Finally
            If aRec IsNot Nothing Then aRec.Dispose()
            If aCmd IsNot Nothing Then aCmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the project list unless the database works with unique location IDs. The config value
    ''' is copied to _UniqueLocID first. When it is 0 the query runs, and if the command cannot
    ''' execute, e.g. because the list table is missing, _UniqueLocID becomes 1, which changes what
    ''' ReadDBQueries and QrySubTrees offer. A null alias or user becomes an empty string.
    ''' </summary>
    Friend Sub ReadDBProjects(Optional ByVal aPrjID As String = "%")
        Me._UniqueLocID = Me.ConfigUniqueLocationID
        If Me._UniqueLocID <> 0 Then Exit Sub

        Dim aCmd As IDbCommand
        Dim aRec As IDataReader
        Dim aSql As String
        Try
            ' The list table comes from the config; e.g. LOCPRMGR with owner GDO gives SELECT *
            ' FROM GDO.LOCPRMGR WHERE PRJ_ID LIKE '%'.
            aSql = getDbSql(EnumDbSql.SYS_PROJECTS, Me.ConfigProjectListDataSource, aPrjID)
            aCmd = createDBCommand(aSql)
            Try
                aRec = aCmd.ExecuteReader
                Me._UniqueLocID = 0
                Try
                    Do While aRec.Read
                        Projects.update(Me, _
                            aRec("PRJ_ID"), _
                            aRec("PRJ_NAME"), _
                            IIf(IsDBNull(aRec("PRJ_ALIAS")), "", aRec("PRJ_ALIAS")), _
                            IIf(IsDBNull(aRec("PRJ_USER")), "", aRec("PRJ_USER")), _
                            aRec("PRJ_DATE"), _
                            ElriMexProject.StateEnum.Unknown)
                    Loop
                Catch errExecRead As Exception
                    gElriMex.Log.Critical("ElriMexDatabase.ReadDBProjects:: Projekt-Liste konnte nicht erstellt werden!", aSql, errExecRead.Message, errExecRead.StackTrace)
                Finally
                    aRec.Dispose()
                End Try
            Catch errCreate As Exception
                Me._UniqueLocID = 1
            Finally
                aCmd.Dispose()
            End Try
        Catch err As Exception
            gElriMex.Log.Critical("ElriMexDatabase.ReadDBProjects:: DB-Kommando konnte nicht erstellt werden!", err.Message, err.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Adds a query for each type found in the database, unless one with the same project, kind and
    ''' key already exists, so repeated calls add only new ones. A real project, or any project in
    ''' unique-location mode, gets the location, measurement and GLQ kinds; the fixed PrjID in
    ''' normal mode gets only GLQ.
    ''' </summary>
    Friend Sub ReadDBQueries(ByVal aPrjID As String)
        Dim curTreeIDs() As ElriMexQuery.EnumDesc
        If Me.PrjID <> aPrjID OrElse Me._UniqueLocID = 1 Then
            curTreeIDs = {ElriMexQuery.EnumDesc.LocGType,
                          ElriMexQuery.EnumDesc.MesGType,
                          ElriMexQuery.EnumDesc.GlqGType}
        Else
            curTreeIDs = {ElriMexQuery.EnumDesc.GlqGType}
        End If
        For Each curTreeID As ElriMexQuery.EnumDesc In curTreeIDs
            For Each kv As KeyValuePair(Of String, String) In ReadDbGTypes(aPrjID, curTreeID)
                If Not Queries.Exists(Function(qry) qry.PrjID = aPrjID And
                                      qry.QryDesc = curTreeID And
                                      qry.Desc = kv.Key) Then
                    Queries.Add(New ElriMexQuery(Me, aPrjID, curTreeID, kv.Key, kv.Value))
                End If
            Next
        Next
    End Sub

    Friend Sub ReadDBQueries_01(ByVal aPrjID As String, Optional ByVal aDescString As String = "%")
        Dim aCmd As IDbCommand
        Dim aRec As IDataReader
        Dim aSql As String
        Try
            ' SQL-Anweisung definieren
            If aPrjID = Me.PrjID Then
                aSql = "SELECT '' AS PRJ_NAME, ELRIMEX_SYS_PRJDEFS.PRJ_ID, ELRIMEX_SYS_PRJDEFS.OBJ_DESC, ELRIMEX_SYS_PRJDEFS.OBJ_ID, ELRIMEX_SYS_PRJDEFS.OBJ_NAME, ELRIMEX_SYS_PRJDEFS.OBJ_OWNER FROM ELRIMEX_SYS_PRJDEFS AS SYS_PRJDEFSWHERE ( ELRIMEX_SYS_PRJDEFS.PRJ_ID = '{0}' ) AND ( ELRIMEX_SYS_PRJDEFS.OBJ_DESC LIKE '{1}' ) ORDER BY ELRIMEX_SYS_PRJDEFS.PRJ_ID DESC , ELRIMEX_SYS_PRJDEFS.OBJ_DESC, ELRIMEX_SYS_PRJDEFS.OBJ_ID, ELRIMEX_SYS_PRJDEFS.OBJ_NAME DESC"
            Else
                aSql = "SELECT LOCPRMGR.PRJ_NAME, ELRIMEX_SYS_PRJDEFS.PRJ_ID, ELRIMEX_SYS_PRJDEFS.OBJ_DESC, ELRIMEX_SYS_PRJDEFS.OBJ_ID, ELRIMEX_SYS_PRJDEFS.OBJ_NAME, ELRIMEX_SYS_PRJDEFS.OBJ_OWNER FROM ELRIMEX_SYS_PRJDEFS LEFT JOIN LOCPRMGR ON ELRIMEX_SYS_PRJDEFS.PRJ_ID = LOCPRMGR.PRJ_ID WHERE ( ELRIMEX_SYS_PRJDEFS.PRJ_ID = '{0}' ) AND ( ELRIMEX_SYS_PRJDEFS.OBJ_DESC LIKE '{1}' ) ORDER BY ELRIMEX_SYS_PRJDEFS.PRJ_ID DESC , ELRIMEX_SYS_PRJDEFS.OBJ_DESC, ELRIMEX_SYS_PRJDEFS.OBJ_ID, ELRIMEX_SYS_PRJDEFS.OBJ_NAME DESC"
            End If

            ' Single quotes are doubled for SQL, a null project becomes empty, and the description
            ' mask is upper-cased; e.g. the description o'b gives O''B.
            aSql = String.Format(aSql, If(aPrjID, "").Replace("'", "''"), aDescString.ToUpper.Replace("'", "''"))
            aCmd = createDBCommand(aSql)
            Try
                aRec = aCmd.ExecuteReader
                Try
                    Do While aRec.Read
                        Queries.update(Me, _
                                       aRec("PRJ_ID"), _
                                       IIf(IsDBNull(aRec("PRJ_NAME")), "", aRec("PRJ_NAME")), _
                                       aRec("OBJ_DESC"), _
                                       aRec("OBJ_ID"), _
                                       aRec("OBJ_NAME"), _
                                       IIf(IsDBNull(aRec("OBJ_OWNER")), "", aRec("OBJ_OWNER")))
                    Loop
                Catch errExecRead As Exception
                    gElriMex.Log.Critical(String.Format("ElriMexDatabase.ReadDBQueries:: {0}-Liste konnte nicht erstellt werden!", aDescString), aSql, errExecRead.Message, errExecRead.StackTrace)
                Finally
                    aRec.Dispose()
                End Try
            Catch errExecute As Exception
                gElriMex.Log.Warning("ElriMexDatabase.ReadDBQueries:: SQL-Abfrage konnte nicht ausgeführt werden!", aSql, errExecute.Message, errExecute.StackTrace)
            Finally
                aCmd.Dispose()
            End Try
        Catch err As Exception
            gElriMex.Log.Critical("ElriMexDatabase.ReadDBQueries:: DB-Kommando konnte nicht erstellt werden!", err.Message, err.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Dispatches to the reader for one query kind; each reader returns pairs of type key and
    ''' display name. Other kinds are logged and refused with ApplicationException.
    ''' </summary>
    Friend Function ReadDbGTypes(ByVal aPrjID As String, ByVal aQryDesc As ElriMexQuery.EnumDesc) As List(Of KeyValuePair(Of String, String))
        Dim result As New List(Of KeyValuePair(Of String, String))
        Select Case aQryDesc
            Case ElriMexQuery.EnumDesc.LocGType
                result = Me.ReadDbGTypesLoc(aPrjID)
            Case ElriMexQuery.EnumDesc.MesGType
                result = Me.ReadDbInvTypes(aPrjID)
            Case ElriMexQuery.EnumDesc.GlqGType
                result = Me.ReadDbGlqQueries(aPrjID)
            Case Else
                result = Nothing
                Dim Msg As String =
                    String.Format("Function ElriMexDatabase.ReadDbGTypes does not support ElriMexQuery.Desc »{0}«!", aQryDesc.ToString)
                gElriMex.Log.Critical(Msg)
                Throw New ApplicationException(Msg)
        End Select
        Return result
    End Function

    Private Function ReadDbGTypesMes_01(ByVal aPrjID As String) As List(Of KeyValuePair(Of String, String))
        Dim result As New List(Of KeyValuePair(Of String, String))
        Dim mesTab As String
        Dim LocTypeX As String
        Dim locTab As String
        Dim locSql As String
        Dim locCnt As Long
        For Each mesTab In {"BRG", "FIL", "PRB"}
            Select Case mesTab
                Case "BRG"
                    locTab = "ELRIMEX_LOC_LOCREG"
                    LocTypeX = mesTab & "-MPoint"
                Case "FIL"
                    locTab = "ELRIMEX_LOC_FILREG"
                    LocTypeX = mesTab & "-MPoint"
                Case "PRB"
                    locTab = "ELRIMEX_LOC_PRBREG"
                    LocTypeX = mesTab & "-MPoint"
            End Select
            ' For the fixed PrjID only the existence of the register table decides; no rows are
            ' counted.
            If Me.PrjID = aPrjID Then
                If Me.DbTblExists(locTab) Then
                    locCnt = 1
                Else
                    locCnt = -1
                End If
            Else
                locSql = "SELECT Count(*) AS qCnt " & _
                         "FROM {10} " & _
                         "WHERE ({10}.PRJ_ID)=""{11}"") " & _
                         "AND ({10}.INVID<>"""")"""
                locSql = String.Format(locSql, mSqlSettings, locTab, aPrjID)
                Try
                    Dim locCmd As IDbCommand = createDBCommand(locSql)

                    locCnt = CInt(locCmd.ExecuteScalar())
                Catch Exp As Exception
                    locCnt = -1
                End Try
            End If
            If locCnt > 0 Then
                result.Add(New KeyValuePair(Of String, String)(mesTab, LocTypeX))
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Lists the inventory types that have rows. Each type from the inventory table is counted in
    ''' LOCREG, FILREG and PRBREG in one UNION query ordered by count, and only the first row is
    ''' read. The result key therefore names the register with the most rows, e.g. AB@FILREG. Errors
    ''' are not caught here and reach the caller.
    ''' </summary>
    Private Function ReadDbInvTypes(ByVal aPrjID As String) As List(Of KeyValuePair(Of String, String))
        Dim invTypes As New List(Of KeyValuePair(Of String, String)) 'Code - Name 
        Dim result As New List(Of KeyValuePair(Of String, String))     'Code - Name 
        Dim sqlCmd As String
        Dim sqlWhr As String


        'Step 1: Full set of "inv"-Types = Option & Visibility
        sqlCmd = getDbSql(EnumDbSql.SYS_INVTYPES)
        Using aCmd As IDbCommand = createDBCommand(sqlCmd)
            Using aRec As IDataReader = aCmd.ExecuteReader
                While aRec.Read
                    invTypes.Add(New KeyValuePair(Of String, String)(aRec("qDESC"), aRec("qNAME")))
                End While
            End Using
        End Using

        'Step 2: Select "inv"-Types defined and filled for PRJ_ID = aPrjID
        sqlWhr = getSqlClause(Me.PrjID = aPrjID, EnumDbSql.LOC_LOCREG_WHERE_PrjID_AND, aPrjID)

        ' The template's LIKE pattern puts the type code after ten single-character wildcards and
        ' before three more, so code AB matches a 15-character INVID with AB at positions 11 and
        ' 12. The project clause is empty for the fixed PrjID.
        For Each invType As KeyValuePair(Of String, String) In invTypes
            sqlCmd = getDbSql(EnumDbSql.Cnt_MesGType, sqlWhr, invType.Key, invType.Value)

            Using aCmd As IDbCommand = createDBCommand(sqlCmd)
                Using aRec As IDataReader = aCmd.ExecuteReader
                    ' A UNION of three COUNT queries without grouping always returns three rows,
                    ' so Read is not checked; the first row carries the highest count.
                    aRec.Read()
                    If aRec.Item("qCNT") > 0 Then
                        result.Add(New KeyValuePair(Of String, String)(aRec("qDESC"), aRec("qNAME")))
                    End If
                End Using
            End Using
        Next

        Return result
    End Function

    ''' <summary>
    ''' Turns a GLQ_EXECUTE row into a key and a name: GLQ_ID 17 with OP_COMMENT Sand gives
    ''' 17@GLQEXEC and Sand [17]. DbGlqExists compares against a name built the same way.
    ''' </summary>
    Private Function DbGlqKeyValuePair(ByRef dbQry As IDataReader) As KeyValuePair(Of String, String)
        Dim GLQ_ID As String = CStr(dbQry("GLQ_ID")) & "@GLQEXEC"
        Dim GLQ_Name As String = dbQry("OP_COMMENT") & " [" & CStr(dbQry("GLQ_ID")) & "]"
        Return New KeyValuePair(Of String, String)(GLQ_ID, GLQ_Name)
    End Function

    ''' <summary>
    ''' Works in two steps: the project's GLQEXEC definitions give the GLQ IDs in OBJ_NAME, and
    ''' those IDs are then read from GLQ_EXECUTE. The IDs are joined without quotes, e.g. 12 and 15
    ''' give in (12,15), so they must be numeric. Reader and command are disposed in Finally in both
    ''' steps, and errors reach the caller.
    ''' </summary>
    Private Function ReadDbGlqQueries(ByVal aPrjID As String) As List(Of KeyValuePair(Of String, String))
        Dim qryIDs As New List(Of String)
        Dim sqlKeys As String
        Dim dbCmd As IDbCommand
        Dim dbQry As IDataReader

        sqlKeys = getDbSql(EnumDbSql.SYS_PRJDEFS_GLQEXEC, aPrjID)
        dbCmd = createDBCommand(sqlKeys)
        Try
            dbQry = dbCmd.ExecuteReader
            Try
                Do While dbQry.Read
                    qryIDs.Add(dbQry("OBJ_NAME"))
                Loop
            Finally
                dbQry.Dispose()
            End Try
        Finally
            dbCmd.Dispose()
        End Try
        Dim result As New List(Of KeyValuePair(Of String, String))
        ' Without IDs the second query is skipped, since an empty IN list would not be valid SQL,
        ' and the result is empty.
        If qryIDs.Count > 0 Then
            Dim qrys As String = String.Join(",", qryIDs.ToArray)
            sqlKeys = getDbSql(EnumDbSql.SYS_GLQEXEC, qrys)
            dbCmd = createDBCommand(sqlKeys)
            Try
                dbQry = dbCmd.ExecuteReader
                Try
                    Do While dbQry.Read
                        result.Add(DbGlqKeyValuePair(dbQry))
                    Loop
                Finally
                    dbQry.Dispose()
                End Try
            Finally
                dbCmd.Dispose()
            End Try
        End If
        Return result
    End Function

    ''' <summary>
    ''' Lists the location types that occur in the location register, with their names, counted and
    ''' grouped by type. For a real project with at least one type, a first entry with key % and the
    ''' localized all label is added; % is the LIKE wildcard used by the location templates. Any
    ''' error returns Nothing instead of a list.
    ''' </summary>
    Private Function ReadDbGTypesLoc(ByVal aPrjID As String) As List(Of KeyValuePair(Of String, String))
        Dim result As New List(Of KeyValuePair(Of String, String))
        Dim sqlCmd As String
        Dim sqlWhr As String
        Dim aCmd As IDbCommand
        Dim aRec As IDataReader
        Dim locGTypeName As String = ElriMexQuery.EnumDesc.LocGType.ToString
        Try
            sqlWhr = getSqlClause(Me.PrjID = aPrjID, EnumDbSql.LOC_LOCREG_WHERE_PrjID_AND, aPrjID)

            sqlCmd = getDbSql(EnumDbSql.SYS_LOCTYPES_Cnt, sqlWhr)
            aCmd = createDBCommand(sqlCmd)
            Try
                aRec = aCmd.ExecuteReader
                Try
                    Do While aRec.Read
                        result.Add(New KeyValuePair(Of String, String)(aRec("qDESC"), aRec("qNAME")))
                    Loop
                    If (Me.PrjID <> aPrjID) And (result.Count > 0) Then
                        result.Insert(0, New KeyValuePair(Of String, String)("%", gElriMex.GetResTerm(String.Format("dbsTNode{0}All", locGTypeName))))
                    End If
                Catch errExec As Exception
                    result = Nothing
                    gElriMex.Log.Critical(String.Format("ElriMexDatabase.ReadGTypes:: {0}-Liste konnte nicht erstellt werden!", locGTypeName), sqlCmd, errExec.Message, errExec.StackTrace)
                Finally
                    aRec.Dispose()
                End Try
            Catch errExecute As Exception
                result = Nothing
                gElriMex.Log.Warning("ElriMexDatabase.ReadGTypes:: SQL-Abfrage konnte nicht ausgeführt werden!", sqlCmd, errExecute.Message, errExecute.StackTrace)
            Finally
                aCmd.Dispose()
            End Try
        Catch err As Exception
            result = Nothing
            gElriMex.Log.Critical("ElriMexDatabase.ReadGTypes:: DB-Kommando konnte nicht erstellt werden!", err.Message, err.StackTrace)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Finds the base table of a location type: first a table marked optional, then any table of
    ''' type 1, with LOC_ put in front; e.g. WELL gives LOC_WELL. Errors are logged.
    ''' </summary>
    Friend Function ReadDbLocBasTab(ByVal aLocType) As String
        Dim result As String = Nothing
        Try
            Dim sqlStm As String
            Dim sqlCmd As IDbCommand

            sqlStm = getDbSql(EnumDbSql.SYS_LOC_BASTAB_OPT, CStr(aLocType))
            sqlCmd = createDBCommand(sqlStm)


            result = CStr(sqlCmd.ExecuteScalar())
            If result IsNot Nothing AndAlso result IsNot DBNull.Value Then
                result = "LOC_" & result
            Else
                sqlCmd.Dispose()

                sqlStm = getDbSql(EnumDbSql.SYS_LOC_BASTAB, CStr(aLocType))
                sqlCmd = createDBCommand(sqlStm)

                result = CStr(sqlCmd.ExecuteScalar())
                If result IsNot Nothing AndAlso result IsNot DBNull.Value Then
                    result = "LOC_" & result
                Else
                    result = Nothing
                End If
            End If
            sqlCmd.Dispose()
        Catch ex As Exception
            gElriMex.Log.Critical(String.Format("ElriMexDatabase.ReadDbLocBasTab(""{0}"")", aLocType), ex.Message, ex.StackTrace)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns the INVIDs of locations linked to the given INVIDs. Keys are quoted with doubled
    ''' single quotes, e.g. a and b'c give 'a','b''c'. With no matching rows, the result is a
    ''' one-element array holding an empty string; a failed read gives an empty array.
    ''' </summary>
    Friend Function ReadDbLocINVID(ByVal ParamArray aINVIDs() As String) As String()
        Dim sqlKeys As String = Nothing
        Dim dbCmd As IDbCommand
        Dim strKeys() As String
        Dim dbRead As IDataReader
        Dim strRslts As String
        Dim inKeys As String = ""
        For Each xKey As String In aINVIDs
            inKeys = String.Format("{0}{1}'{2}'", inKeys, ",", If(xKey, "").Replace("'", "''"))
        Next
        inKeys = inKeys.TrimStart(",")
        Try


            sqlKeys = getDbSql(EnumDbSql.LOC_LOCREG_INVID, inKeys)

            dbCmd = createDBCommand(sqlKeys)
            dbRead = dbCmd.ExecuteReader

            ' Each non-null INVID is appended after a comma, and the leading comma is trimmed on
            ' every pass; e.g. rows A and B give A,B.
            strRslts = ""
            Try
                Do While dbRead.Read
                    If Not IsDBNull(dbRead("INVID")) Then
                        strRslts = String.Format("{0}{1}{2}", strRslts, ",", dbRead("INVID"))
                    End If
                    strRslts = strRslts.TrimStart(",")
                Loop

            Catch errExec As Exception
                gElriMex.Log.Critical(String.Format("ElriMexDatabase.ReadDbObjectKeys:: {0}-Liste konnte nicht erstellt werden!", "????"), sqlKeys, errExec.Message, errExec.StackTrace)
                strRslts = Nothing
            Finally
                dbRead.Dispose()
            End Try
        Catch ex As Exception
            gElriMex.Log.Critical(String.Format("ElriMexDatabase.ReadDbLocBasTab(""{0}"")", "xxxx"), ex.Message, ex.StackTrace)
            strRslts = Nothing
        Finally
            If dbCmd IsNot Nothing Then dbCmd.Dispose()
        End Try
        ' A failed read gives no keys.
        strKeys = If(strRslts Is Nothing, New String() {}, strRslts.Split(","))
        Return strKeys
    End Function
    ''' <summary>
    ''' Uses the same query and quoting as ReadDbLocINVID but returns the LOCID column of each
    ''' matching row. No match gives one empty string, and a failed read gives an empty array.
    ''' </summary>
    Friend Function ReadDbLocLOCID(ByVal ParamArray aINVIDs() As String) As String()
        Dim sqlKeys As String = Nothing
        Dim dbCmd As IDbCommand
        Dim strKeys() As String
        Dim dbRead As IDataReader
        Dim strRslts As String
        Dim inKeys As String = ""

        For Each xKey As String In aINVIDs
            inKeys = String.Format("{0}{1}'{2}'", inKeys, ",", If(xKey, "").Replace("'", "''"))
        Next
        inKeys = inKeys.TrimStart(",")
        Try


            sqlKeys = getDbSql(EnumDbSql.LOC_LOCREG_INVID, inKeys)

            dbCmd = createDBCommand(sqlKeys)
            dbRead = dbCmd.ExecuteReader

            strRslts = ""

            Try
                Do While dbRead.Read
                    If Not IsDBNull(dbRead("LOCID")) Then
                        strRslts = String.Format("{0}{1}{2}", strRslts, ",", dbRead("LOCID"))
                    End If
                    strRslts = strRslts.TrimStart(",")
                Loop

            Catch errExec As Exception
                gElriMex.Log.Critical(String.Format("ElriMexDatabase.ReadDbObjectKeys:: {0}-Liste konnte nicht erstellt werden!", "????"), sqlKeys, errExec.Message, errExec.StackTrace)
                strRslts = Nothing
            Finally
                dbRead.Dispose()
            End Try
        Catch ex As Exception
            gElriMex.Log.Critical(String.Format("ElriMexDatabase.ReadDbLocBasTab(""{0}"")", "xxxx"), ex.Message, ex.StackTrace)
            strRslts = Nothing
        Finally
            If dbCmd IsNot Nothing Then dbCmd.Dispose()
        End Try
        ' A failed read gives no keys.
        strKeys = If(strRslts Is Nothing, New String() {}, strRslts.Split(","))
        Return strKeys
    End Function

    ''' <summary>
    ''' Returns 0 when at least one location register row has one of the INVIDs, and 1 when none
    ''' does or the query fails. Example: INVIDs a and b with one matching row give 0.
    ''' </summary>
    Friend Function ReadDbObjectType(ByVal ParamArray aINVIDs() As String) As Integer
        Dim sqlKeys As String = Nothing
        Dim dbCmd As IDbCommand
        Dim cRslts As Long
        Dim inKeys As String = ""

        For Each xKey As String In aINVIDs
            inKeys = String.Format("{0}{1}'{2}'", inKeys, ",", If(xKey, "").Replace("'", "''"))
        Next
        inKeys = inKeys.TrimStart(",")
        Try

            sqlKeys = getDbSql(EnumDbSql.LOC_LOCREG_COUNT, inKeys)

            dbCmd = createDBCommand(sqlKeys)
            cRslts = CLng(dbCmd.ExecuteScalar())
            dbCmd.Dispose()
            If cRslts > 0 Then
                Return 0
            Else
                Return 1
            End If
        Catch ex As Exception
            gElriMex.Log.Critical(String.Format("ElriMexDatabase.ReadDbObjectTypes:: {0}-Liste konnte nicht erstellt werden!", "????"), sqlKeys, ex.Message, ex.StackTrace)
            Return 1
        End Try


    End Function

    ''' <summary>
    ''' Checks that a saved GLQ query still matches the database, returning 0 when it does and 123
    ''' otherwise. The project must list the GLQ_ID under GLQEXEC, the GLQ_EXECUTE row must be
    ''' readable, and its name built by DbGlqKeyValuePair must equal GLQ_Name; e.g. GLQ_ID 17 with
    ''' comment Sand needs the name Sand [17].
    ''' </summary>
    Friend Function DbGlqExists(ByVal PRJ_ID As String, ByVal GLQ_ID As String, ByVal GLQ_Name As String) As Integer
        Dim errNumb As Integer
        Dim sqlCmd As IDbCommand
        Dim sqlRes As Object
        Dim sqlStm As String
        Dim GLQEXEC As KeyValuePair(Of String, String) = New KeyValuePair(Of String, String)("", "")
        errNumb = 0 'Clear all

        If errNumb = 0 Then
            Try
                sqlStm = getDbSql(EnumDbSql.SYS_PRJDEFS_ROW, PRJ_ID, _
                                                             "GLQEXEC", GLQ_ID)
                sqlCmd = createDBCommand(sqlStm)
                Try
                    sqlRes = sqlCmd.ExecuteScalar
                    If sqlRes Is Nothing Then
                        ' GlqExec does not exist -> Query has been dropped?
                        errNumb = 123
                    End If
                Finally
                    sqlCmd.Dispose()
                End Try
            Catch exp As Exception ' Error in SQL-Statement
                errNumb = 123
            End Try
        End If
        ' A missing GLQ_EXECUTE row leaves GLQEXEC as the empty pair, so the name check below
        ' fails for any non-empty name.
        If errNumb = 0 Then
            Try
                sqlStm = getDbSql(EnumDbSql.GLQ_EXECUTE_ROW, GLQ_ID)
                sqlCmd = createDBCommand(sqlStm)
                Try
                    Dim sqlRec As IDataReader = sqlCmd.ExecuteReader
                    Try
                        If sqlRec.Read Then
                            GLQEXEC = DbGlqKeyValuePair(sqlRec)
                        End If
                    Finally
                        sqlRec.Dispose()
                    End Try
                Finally
                    sqlCmd.Dispose()
                End Try


            Catch exp As Exception ' Error in SQL-Statement
                errNumb = 123
            End Try
        End If

        'Verify GLQ_Name
        If (errNumb = 0) AndAlso (GLQEXEC.Value <> GLQ_Name) Then    ' GLQ_Name <> ExecName
            errNumb = 123
        End If

        DbGlqExists = errNumb

    End Function

    ''' <summary>
    ''' Asks only for the column layout, using CommandBehavior.SchemaOnly, so no rows are read.
    ''' Returns 0 with the schema table, or 1 with Nothing on any error, such as invalid SQL.
    ''' </summary>
    Friend Function try_GetSchemaTable(ByVal SQL As String, ByRef SchemaTable As DataTable) As Integer
        'Remark:    Getting the schema is the preferred way (http://msdn.microsoft.com/en-us/library/ms135568.aspx#datatypes),
        '           but this might fail for ambiguous fields (E.g. ProjektID).
        Try
            Using sqlCmd As IDbCommand = createDBCommand(SQL)
                Using sqlRec As IDataReader = sqlCmd.ExecuteReader(CommandBehavior.SchemaOnly)
                    SchemaTable = sqlRec.GetSchemaTable
                    Return 0 ' OK
                End Using
            End Using
        Catch Exp As Exception
            SchemaTable = Nothing
            Return 1 ' Error
        End Try
    End Function

    ''' <summary>
    ''' Only tests whether the SQL runs in schema-only mode; the schema table is discarded.
    ''' </summary>
    Friend Function try_GetSchemaTable(ByVal SQL As String) As Integer
        Dim SchemaTable As DataTable = Nothing
        Return try_GetSchemaTable(SQL, SchemaTable)
    End Function

    ''' <summary>
    ''' Returns an empty clause when aExpression is true. Callers pass PrjID = aPrjID, so the pseudo
    ''' project gets no project filter. Example: project P1 gives "(ELRIMEX_LOC_LOCREG.PRJ_ID = 'P1')
    ''' AND ".
    ''' </summary>
    Friend Function getSqlClause(ByVal aExpression As Boolean, ByVal aSqlKey As EnumDbSql, ByVal ParamArray aSqlTags() As String) As String
        Dim result As String
        If aExpression Then
            result = ""
        Else
            result = getDbSql(aSqlKey, aSqlTags)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Looks up the template by an EnumDbSql member name; Enum.Parse throws ArgumentException for a
    ''' name that is not a member.
    ''' </summary>
    Friend Function getDbSql(ByVal aSqlKey As String, ByVal ParamArray aSqlTags() As String) As String

        Dim aEnumDbSql As EnumDbSql
        aEnumDbSql = [Enum].Parse(GetType(EnumDbSql), aSqlKey)
        Return getDbSql(aEnumDbSql, aSqlTags)
    End Function

    ''' <summary>
    ''' Builds the SQL of a template with the ten SQL settings as {0} to {9} and the caller's tags
    ''' from {10} on. Tags are inserted verbatim, so callers quote values themselves, as
    ''' ReadDbLocINVID does. Example: Cnt_LocGType with tags empty and BH gives SELECT COUNT(*) AS
    ''' SQL_CNT FROM ELRIMEX_LOC_LOCREG WHERE (ELRIMEX_LOC_LOCREG.LOCTYPE  LIKE 'BH').
    ''' </summary>
    Friend Function getDbSql(ByVal aSqlKey As EnumDbSql, ByVal ParamArray aSqlTags() As String) As String
        Dim localSqlTags As New List(Of String)
        ' The settings come first, so the caller's tags start at index 10 of the list.
        localSqlTags.AddRange(Me.mSqlSettings)
        localSqlTags.AddRange(aSqlTags)
        Select Case aSqlKey
            Case EnumDbSql.Cnt_LocGType
                getDbSql = "SELECT COUNT(*) AS SQL_CNT " & _
                                  "FROM {2}{1}_LOC_LOCREG " & _
                                  "WHERE {10}" & _
                                        "({2}{1}_LOC_LOCREG.LOCTYPE  LIKE '{11}')"
            Case EnumDbSql.Qry_LocGType_BASTAB
                ' Tag 13 is formatted with the SQL settings before use, so a caller can pass a
                ' column list containing {1} and {2}; e.g. {2}{1}_X.A, becomes GDO.ELRIMEX_X.A,
                ' for owner GDO. This template needs four tags, {10} to {13}.
                localSqlTags(13) = String.Format(localSqlTags(13), mSqlSettings)
                getDbSql = "SELECT {2}{1}_LOC_LOCREG.XCOORD AS SQL_X1, " & _
                                  "{2}{1}_LOC_LOCREG.YCOORD AS SQL_Y1, " & _
                                  "{2}{1}_LOC_LOCREG.ZCOORDB AS SQL_Z1, " & _
                                  "({2}{1}_LOC_LOCREG.ZCOORDB - {2}{1}_LOC_LOCREG.ZCOORDE) AS SQL_Z2, " & _
                                  "{13}{2}{1}_{12}.* " & _
                           "FROM {2}{1}_LOC_LOCREG " & _
                                "INNER JOIN {2}{1}_{12} " & _
                                "ON ({2}{1}_LOC_LOCREG.PRJ_ID = {2}{1}_{12}.PRJ_ID) " & _
                                "AND ({2}{1}_LOC_LOCREG.LOCID = {2}{1}_{12}.LOCID)" & _
                           "WHERE {10}" & _
                                 "({2}{1}_LOC_LOCREG.LOCTYPE = '{11}')"
            Case EnumDbSql.Qry_LocGType_LOCREG
                getDbSql = "SELECT {2}{1}_LOC_LOCREG.INVID, " & _
                                  "{2}{1}_LOC_LOCREG.LONGNAME, " & _
                                  "{2}{1}_LOC_LOCREG.XCOORD AS SQL_X1, " & _
                                  "{2}{1}_LOC_LOCREG.YCOORD AS SQL_Y1, " & _
                                  "{2}{1}_LOC_LOCREG.ZCOORDB AS SQL_Z1, " & _
                                  "({2}{1}_LOC_LOCREG.ZCOORDB - {2}{1}_LOC_LOCREG.ZCOORDE) AS SQL_Z2, " & _
                                  "{2}{1}_LOC_LOCREG.SHORTNAME, " & _
                                  "{2}{1}_LOC_LOCREG.ZCOORDB, " & _
                                  "{2}{1}_LOC_LOCREG.ZCOORDE, " & _
                                  "{2}{1}_LOC_LOCREG.PRJ_ID, " & _
                                  "{2}{1}_LOC_LOCREG.LOCID, " & _
                                  "{2}{1}_LOC_LOCREG.LOCTYPE " & _
                           "FROM {2}{1}_LOC_LOCREG " & _
                           "WHERE {10}" & _
                                 "({2}{1}_LOC_LOCREG.LOCTYPE  LIKE '{11}')"
            ' The GLQ_ID in {11} is compared without quotes, and depths are turned into elevations
            ' by subtracting them from ZCOORDB.
            Case EnumDbSql.Qry_GlqGType
                getDbSql = "SELECT {2}{1}_GLQ_LAYER.*, " & _
                                  "{2}{1}_GLQ_RESDESC.RES_NAME, " & _
                                  "{2}{1}_GLQ_RESDESC.RES_EXPR, " & _
                                  "{2}{1}_LOC_LOCREG.INVID, " & _
                                  "{2}{1}_LOC_LOCREG.SHORTNAME, " & _
                                  "{2}{1}_LOC_LOCREG.LONGNAME, " & _
                                  "{2}{1}_LOC_LOCREG.XCOORD AS SQL_X1, " & _
                                  "{2}{1}_LOC_LOCREG.YCOORD AS SQL_Y1, " & _
                                  "{2}{1}_LOC_LOCREG.ZCOORDB, " & _
                                  "{2}{1}_LOC_LOCREG.ZCOORDE, " & _
                                  "({2}{1}_LOC_LOCREG.ZCOORDB - {2}{1}_GLQ_LAYER.DEPTHFROM) AS SQL_Z1, " & _
                                  "({2}{1}_LOC_LOCREG.ZCOORDB - {2}{1}_GLQ_LAYER.DEPTHTO) AS SQL_Z2 " & _
                           "FROM ({2}{1}_GLQ_LAYER " & _
                                         "LEFT JOIN {2}{1}_GLQ_RESDESC " & _
                                         "ON ({2}{1}_GLQ_LAYER.GLQ_ID = {2}{1}_GLQ_RESDESC.GLQ_ID) " & _
                                         "AND ({2}{1}_GLQ_LAYER.RES_ID = {2}{1}_GLQ_RESDESC.RES_ID)) " & _
                                        "LEFT JOIN {2}{1}_LOC_LOCREG " & _
                                        "ON ({2}{1}_GLQ_LAYER.LOCID = {2}{1}_LOC_LOCREG.LOCID) " & _
                                        "AND ({2}{1}_GLQ_LAYER.PRJ_ID = {2}{1}_LOC_LOCREG.PRJ_ID) " & _
                           "WHERE {10}" & _
                                 "({2}{1}_GLQ_LAYER.GLQ_ID={11})"
            ' WHERE {10}(0=0) lets a clause ending in AND, or an empty one, be put in front and
            ' still give valid SQL; SYS_LOCTYPES_Cnt uses the same form.
            Case EnumDbSql.Qry_LocGType_LOCREG_New, EnumDbSql.qryXtnSQL
                getDbSql = "SELECT {2}{1}_LOC_LOCREG.INVID, " & _
                                  "{2}{1}_LOC_LOCREG.LONGNAME, " & _
                                  "{2}{1}_LOC_LOCREG.XCOORD AS SQL_X1, " & _
                                  "{2}{1}_LOC_LOCREG.YCOORD AS SQL_Y1, " & _
                                  "{2}{1}_LOC_LOCREG.ZCOORDB AS SQL_Z1, " & _
                                  "({2}{1}_LOC_LOCREG.ZCOORDB - {2}{1}_LOC_LOCREG.ZCOORDE) AS SQL_Z2, " & _
                                  "{2}{1}_LOC_LOCREG.SHORTNAME, " & _
                                  "{2}{1}_LOC_LOCREG.ZCOORDB, " & _
                                  "{2}{1}_LOC_LOCREG.ZCOORDE, " & _
                                  "{2}{1}_LOC_LOCREG.PRJ_ID, " & _
                                  "{2}{1}_LOC_LOCREG.LOCID, " & _
                                  "{2}{1}_LOC_LOCREG.LOCTYPE " & _
                           "FROM {2}{1}_LOC_LOCREG " & _
                           "WHERE {10}(0=0)"
            ' Gives one COUNT row per register, each labelled with its register in qDESC;
            ' ReadDbInvTypes reads only the first row after the rows are ordered by count.
            Case EnumDbSql.Cnt_MesGType
                getDbSql = "SELECT Count(*) AS qCNT, '{11}@LOCREG' AS qDESC, '{12}' AS qNAME " & _
                                  "FROM {2}{1}_LOC_LOCREG " & _
                                  "WHERE {10}" & _
                                        "({2}{1}_LOC_LOCREG.INVID  LIKE '__________{11}___') " & _
                           "UNION " & _
                           "SELECT Count(*) AS qCNT, '{11}@FILREG' AS qDESC, '{12}' AS qNAME " & _
                                        "FROM {2}{1}_LOC_LOCREG " & _
                                             "INNER JOIN {2}{1}_LOC_FILREG " & _
                                             "ON ({2}{1}_LOC_LOCREG.PRJ_ID = {2}{1}_LOC_FILREG.PRJ_ID) " & _
                                             "AND ({2}{1}_LOC_LOCREG.LOCID = {2}{1}_LOC_FILREG.LOCID) " & _
                                        "WHERE {10}" & _
                                              "({2}{1}_LOC_FILREG.INVID Like '__________{11}___') " & _
                           "UNION " & _
                           "SELECT Count(*) AS qCNT, '{11}@PRBREG' AS qDESC, '{12}' AS qNAME " & _
                                        "FROM {2}{1}_LOC_LOCREG " & _
                                             "INNER JOIN {2}{1}_LOC_PRBREG " & _
                                             "ON ({2}{1}_LOC_LOCREG.PRJ_ID = {2}{1}_LOC_PRBREG.PRJ_ID) " & _
                                             "AND ({2}{1}_LOC_LOCREG.LOCID = {2}{1}_LOC_PRBREG.LOCID) " & _
                                        "WHERE {10}" & _
                                              "({2}{1}_LOC_PRBREG.INVID Like '__________{11}___') " & _
                           "ORDER BY qCNT DESC"
            Case EnumDbSql.Cnt_MesGType_LOCREG
                getDbSql = "SELECT COUNT(*) AS SQL_CNT " & _
                                  "FROM {2}{1}_LOC_LOCREG " & _
                                  "WHERE {10}" & _
                                        "({2}{1}_LOC_LOCREG.INVID  LIKE '__________{11}___')"
            Case EnumDbSql.Qry_MesGType_LOCREG
                getDbSql = "SELECT {2}{1}_LOC_LOCREG.INVID, " & _
                                  "{2}{1}_LOC_LOCREG.LONGNAME, " & _
                                  "{2}{1}_LOC_LOCREG.XCOORD AS SQL_X1, " & _
                                  "{2}{1}_LOC_LOCREG.YCOORD AS SQL_Y1, " & _
                                  "{2}{1}_LOC_LOCREG.ZCOORDB AS SQL_Z1, " & _
                                  "({2}{1}_LOC_LOCREG.ZCOORDB - {2}{1}_LOC_LOCREG.ZCOORDE) AS SQL_Z2, " & _
                                  "{2}{1}_LOC_LOCREG.SHORTNAME, " & _
                                  "{2}{1}_LOC_LOCREG.ZCOORDB, " & _
                                  "{2}{1}_LOC_LOCREG.ZCOORDE, " & _
                                  "{2}{1}_LOC_LOCREG.PRJ_ID, " & _
                                  "{2}{1}_LOC_LOCREG.LOCID " & _
                           "FROM {2}{1}_LOC_LOCREG " & _
                           "WHERE {10}" & _
                                 "({2}{1}_LOC_LOCREG.INVID  LIKE '__________{11}___')"
            Case EnumDbSql.Cnt_MesGType_FILREG
                getDbSql = "SELECT COUNT(*) AS SQL_CNT " & _
                                  "FROM {2}{1}_LOC_LOCREG " & _
                                        "INNER JOIN {2}{1}_LOC_FILREG " & _
                                        "ON ({2}{1}_LOC_LOCREG.LOCID = {2}{1}_LOC_FILREG.LOCID) " & _
                                        "AND ({2}{1}_LOC_LOCREG.PRJ_ID = {2}{1}_LOC_FILREG.PRJ_ID) " & _
                                  "WHERE {10}" & _
                                        "({2}{1}_LOC_FILREG.INVID  LIKE '__________{11}___')"
            Case EnumDbSql.Qry_MesGType_FILREG
                getDbSql = "SELECT {2}{1}_LOC_FILREG.INVID, " & _
                                  "{2}{1}_LOC_LOCREG.SHORTNAME, " & _
                                  "{2}{1}_LOC_LOCREG.XCOORD AS SQL_X1, " & _
                                  "{2}{1}_LOC_LOCREG.YCOORD AS SQL_Y1, " & _
                                  "({2}{1}_LOC_LOCREG.ZCOORDB - {2}{1}_LOC_FILREG.INVZBEG) AS SQL_Z1, " & _
                                  "({2}{1}_LOC_LOCREG.ZCOORDB - {2}{1}_LOC_FILREG.INVZEND) AS SQL_Z2, " & _
                                  "{2}{1}_LOC_FILREG.INVNAME, " & _
                                  "{2}{1}_LOC_FILREG.INVZBEG, " & _
                                  "{2}{1}_LOC_FILREG.INVZEND, " & _
                                  "{2}{1}_LOC_FILREG.PRJ_ID, " & _
                                  "{2}{1}_LOC_FILREG.LOCID " & _
                           "FROM {2}{1}_LOC_LOCREG " & _
                                "INNER JOIN {2}{1}_LOC_FILREG " & _
                                "ON ({2}{1}_LOC_LOCREG.LOCID = {2}{1}_LOC_FILREG.LOCID) " & _
                                "AND ({2}{1}_LOC_LOCREG.PRJ_ID = {2}{1}_LOC_FILREG.PRJ_ID) " & _
                           "WHERE {10}" & _
                                 "({2}{1}_LOC_FILREG.INVID  LIKE '__________{11}___')"
            Case EnumDbSql.Cnt_MesGType_PRBREG
                getDbSql = "SELECT COUNT(*) AS SQL_CNT " & _
                                  "FROM {2}{1}_LOC_LOCREG " & _
                                       "INNER JOIN {2}{1}_LOC_PRBREG" & _
                                       " ON ({2}{1}_LOC_LOCREG.LOCID = {2}{1}_LOC_PRBREG.LOCID) " & _
                                       "AND ({2}{1}_LOC_LOCREG.PRJ_ID = {2}{1}_LOC_PRBREG.PRJ_ID) " & _
                                  "WHERE {10}" & _
                                        "({2}{1}_LOC_PRBREG.INVID  LIKE '__________{11}___')"
            Case EnumDbSql.Qry_MesGType_PRBREG
                getDbSql = "SELECT {2}{1}_LOC_PRBREG.INVID, " & _
                                  "{2}{1}_LOC_LOCREG.SHORTNAME, " & _
                                  "{2}{1}_LOC_LOCREG.XCOORD AS SQL_X1, " & _
                                  "{2}{1}_LOC_LOCREG.YCOORD AS SQL_Y1, " & _
                                  "({2}{1}_LOC_LOCREG.ZCOORDB - {2}{1}_LOC_PRBREG.INVZBEG) AS SQL_Z1, " & _
                                  "({2}{1}_LOC_LOCREG.ZCOORDB - {2}{1}_LOC_PRBREG.INVZEND) AS SQL_Z2, " & _
                                  "{2}{1}_LOC_PRBREG.INVNAME, " & _
                                  "{2}{1}_LOC_PRBREG.INVZBEG, " & _
                                  "{2}{1}_LOC_PRBREG.INVZEND, " & _
                                  "{2}{1}_LOC_PRBREG.PRJ_ID, " & _
                                  "{2}{1}_LOC_PRBREG.LOCID " & _
                           "FROM {2}{1}_LOC_LOCREG " & _
                                "INNER JOIN {2}{1}_LOC_PRBREG" & _
                                " ON ({2}{1}_LOC_LOCREG.LOCID = {2}{1}_LOC_PRBREG.LOCID) " & _
                                "AND ({2}{1}_LOC_LOCREG.PRJ_ID = {2}{1}_LOC_PRBREG.PRJ_ID) " & _
                           "WHERE {10}" & _
                                 "({2}{1}_LOC_PRBREG.INVID  LIKE '__________{11}___')"
            ' SYS_LOC_BASTAB and SYS_LOC_BASTAB_OPT differ only in the extra TAB_OPT = 1
            ' condition; ReadDbLocBasTab tries the optional one first.
            Case EnumDbSql.SYS_LOC_BASTAB
                getDbSql = "SELECT {2}{1}_SYS_LOCTABS.TAB_DESC " & _
                           "FROM {2}{1}_SYS_LOCTABS " & _
                                "INNER JOIN {2}{1}_SYS_LOCTABTY" & _
                                " ON {2}{1}_SYS_LOCTABS.TAB_DESC = {2}{1}_SYS_LOCTABTY.TAB_DESC " & _
                           "WHERE ({2}{1}_SYS_LOCTABS.GEN_DESC = '{10}') " & _
                             "AND ({2}{1}_SYS_LOCTABTY.TAB_TYPE = 1)"
            Case EnumDbSql.SYS_LOC_BASTAB_OPT
                getDbSql = "SELECT {2}{1}_SYS_LOCTABS.TAB_DESC " & _
                           "FROM {2}{1}_SYS_LOCTABS " & _
                                "INNER JOIN {2}{1}_SYS_LOCTABTY" & _
                                " ON {2}{1}_SYS_LOCTABS.TAB_DESC = {2}{1}_SYS_LOCTABTY.TAB_DESC " & _
                           "WHERE ({2}{1}_SYS_LOCTABS.GEN_DESC = '{10}') " & _
                             "AND ({2}{1}_SYS_LOCTABTY.TAB_TYPE = 1) " & _
                             "AND ({2}{1}_SYS_LOCTABTY.TAB_OPT = 1)"
            ' The inner join counts only types present in the register, so a type without
            ' locations is not listed.
            Case EnumDbSql.SYS_LOCTYPES_Cnt
                getDbSql = "SELECT COUNT(*) AS qCNT, " & _
                                   "{2}{1}_SYS_LOCTYPES.GEN_DESC AS qDESC, " & _
                                   "{2}{1}_SYS_LOCTYPES.GEN_NAME AS qNAME " & _
                            "FROM {2}{1}_LOC_LOCREG " & _
                                         "INNER JOIN {2}{1}_SYS_LOCTYPES " & _
                                         "ON {2}{1}_LOC_LOCREG.LOCTYPE = {2}{1}_SYS_LOCTYPES.GEN_DESC " & _
                           "WHERE {10}(0=0) " & _
                            "GROUP BY {2}{1}_SYS_LOCTYPES.GEN_DESC, " & _
                                     "{2}{1}_SYS_LOCTYPES.GEN_NAME"
            Case EnumDbSql.SYS_PRJDEFS_GLQEXEC
                getDbSql = "SELECT OBJ_ID, " & _
                                  "OBJ_DESC, " & _
                                  "OBJ_NAME, " & _
                                  "OBJ_OPT, " & _
                                  "OBJ_OWNER " & _
                           "FROM {2}{1}_SYS_PRJDEFS " & _
                           "WHERE ({2}{1}_SYS_PRJDEFS.PRJ_ID = '{10}') " & _
                             "AND ({2}{1}_SYS_PRJDEFS.OBJ_DESC LIKE 'GLQEXEC') "
            ' Finds one definition row by project, object kind and object name; DbGlqExists passes
            ' GLQEXEC as the kind.
            Case EnumDbSql.SYS_PRJDEFS_ROW
                getDbSql = "SELECT * FROM {2}{1}_SYS_PRJDEFS " & _
                                  "WHERE ({2}{1}_SYS_PRJDEFS.PRJ_ID = '{10}') " & _
                                    "AND ({2}{1}_SYS_PRJDEFS.OBJ_DESC LIKE '{11}') " & _
                                    "AND ({2}{1}_SYS_PRJDEFS.OBJ_NAME = '{12}') "
            Case EnumDbSql.GLQ_EXECUTE_ROW
                getDbSql = "SELECT * FROM {2}{1}_GLQ_EXECUTE " & _
                                  "WHERE ({2}{1}_GLQ_EXECUTE.GLQ_ID = {10})"
            ' {10} is a comma-separated ID list inserted without quotes.
            Case EnumDbSql.SYS_GLQEXEC
                getDbSql = "SELECT * FROM {2}{1}_GLQ_EXECUTE " & _
                                  "WHERE ({2}{1}_GLQ_EXECUTE.GLQ_ID in ({10})) "
            Case EnumDbSql.SYS_INVTYPES
                getDbSql = "SELECT INV_TYPE AS qDESC, " & _
                                  "INV_NAME AS qNAME, " & _
                                  "INV_OPT AS qOPT " & _
                           "FROM {2}{1}_SYS_INVTYPES " & _
                           "ORDER BY INV_NAME"
            ' Unlike the other templates, the table in {10} gets the owner but not the table
            ' prefix.
            Case EnumDbSql.SYS_PROJECTS
                getDbSql = "SELECT * " & _
                           "FROM {2}{10} " & _
                           "WHERE PRJ_ID LIKE '{11}'"
            Case EnumDbSql.SYS_GenTypes_LocType
                getDbSql = "select GEN_DESC as qDESC, GEN_NAME as qNAME, GEN_OPT as qOPT from {2}{1}_SYS_LOCTYPES"
            Case EnumDbSql.SYS_GenTypes_InvType
                getDbSql = "select INV_TYPE as qDESC, INV_NAME as qNAME, INV_OPT as qOPT from {2}{1}_SYS_INVTYPES"
            Case EnumDbSql.SYS_GenTypes_Else
                getDbSql = "select GEN_DESC as qDESC, GEN_NAME as qNAME, GEN_OPT as qOPT from {2}{1}_SYS_LOCTYPES where 0=9"
            ' APP_FieldExists and APP_TableExists add the prefix to the table name in {10}, so
            ' callers pass the name without it.
            Case EnumDbSql.APP_FieldExists
                getDbSql = "SELECT {2}{1}_{10}.{11} FROM {2}{1}_{10}"
            Case EnumDbSql.APP_TableExists
                getDbSql = "SELECT * FROM {2}{1}_{10} WHERE 0=9"
            ' Returns each location that has one of the INVIDs itself, or whose FILREG or PRBREG
            ' rows carry one; the grouping lists each location once.
            Case EnumDbSql.LOC_LOCREG_INVID
                getDbSql = "SELECT {2}{1}_LOC_LOCREG.PRJ_ID, " & _
                                  "{2}{1}_LOC_LOCREG.LOCID, " & _
                                  "{2}{1}_LOC_LOCREG.INVID " & _
                           "FROM ({2}{1}_LOC_LOCREG LEFT JOIN {2}{1}_LOC_FILREG " & _
                                "ON ({2}{1}_LOC_LOCREG.LOCID = {2}{1}_LOC_FILREG.LOCID) " & _
                                "AND ({2}{1}_LOC_LOCREG.PRJ_ID = {2}{1}_LOC_FILREG.PRJ_ID)) " & _
                                "LEFT JOIN {2}{1}_LOC_PRBREG " & _
                                "ON ({2}{1}_LOC_LOCREG.LOCID = {2}{1}_LOC_PRBREG.LOCID) " & _
                                "AND ({2}{1}_LOC_LOCREG.PRJ_ID = {2}{1}_LOC_PRBREG.PRJ_ID) " & _
                           "WHERE ({2}{1}_LOC_LOCREG.INVID In ({10})) OR " & _
                                 "({2}{1}_LOC_FILREG.INVID In ({10})) OR " & _
                                 "({2}{1}_LOC_PRBREG.INVID In ({10})) " & _
                           "GROUP BY {2}{1}_LOC_LOCREG.PRJ_ID, " & _
                                    "{2}{1}_LOC_LOCREG.LOCID, " & _
                                    "{2}{1}_LOC_LOCREG.INVID"
            Case EnumDbSql.LOC_LOCREG_COUNT
                getDbSql = "SELECT count(*) AS SQL_LOCID_CNT " & _
                           "FROM {2}{1}_LOC_LOCREG " & _
                           "WHERE ({2}{1}_LOC_LOCREG.INVID In ({10}))"
            ' Clause templates end in AND so they can be put directly before a condition;
            ' qryEigeneProjekte and qryEigeneMessungen share the text of these two.
            Case EnumDbSql.LOC_LOCREG_WHERE_PrjID_AND, EnumDbSql.qryEigeneProjekte
                getDbSql = "({2}{1}_LOC_LOCREG.PRJ_ID = '{10}') AND "
            Case EnumDbSql.GLQ_LAYER_WHERE_PrjID_AND, EnumDbSql.qryEigeneMessungen
                getDbSql = "({2}{1}_GLQ_LAYER.PRJ_ID = '{10}') AND "
            ' A key without a template is logged and refused with ApplicationException.
            Case Else
                Dim Msg As String = String.Format("ElriMexDatabase.getDbSql() - SQL-Statement »{0}« is not defined!", aSqlKey)
                gElriMex.Log.Critical(Msg)
                Throw New ApplicationException(Msg)
        End Select
        Select Case Me.DbTyp
            Case EnumDbTyp.MsAccess
            Case EnumDbTyp.MsSdf
            Case EnumDbTyp.MSDAORA
            Case EnumDbTyp.ODBC
            Case EnumDbTyp.OraOLEDB
            Case EnumDbTyp.Oracle
            Case EnumDbTyp.SQLOLEDB
        End Select
        ' String.Format throws FormatException when a template uses a tag the caller did not pass,
        ' e.g. Cnt_LocGType called with only one tag.
        getDbSql = String.Format(getDbSql, localSqlTags.ToArray)
    End Function
End Class
