-- Stand-in schema: the plainest MariaDB version of the geotechnical database that the plug-in reads over
-- ODBC. It stands in for the real database, which is not available here. It holds only the tables and columns
-- that the SQL in ElriMexDatabase.getDbSql (and ElriMexQuery, ElriMexObject through it) reads. No data.
-- The names use the default table-set prefix ELRIMEX ({1} of the templates) and no owner ({2}). With
-- OWNER=<database> in the database's config, the templates read <database>.ELRIMEX_...; with
-- OneTableSetPrefix=<P> they read <P>_... instead. The project list LOCPRMGR (config ProjectListDataSource)
-- gets the owner only, not the prefix.
-- A location type's base table is <prefix>_LOC_<TAB_DESC> (ELRIMEX_SYS_LOCTABS, TAB_TYPE 1) with at least
-- PRJ_ID and LOCID, INVID optional (Qry_LocGType_BASTAB); it is made together with its data.
-- Load: mariadb <database> < elrimex_mariadb.sql (tests/db-setup.sh does this).

CREATE TABLE IF NOT EXISTS LOCPRMGR (
    PRJ_ID    VARCHAR(50)  NOT NULL PRIMARY KEY,
    PRJ_NAME  VARCHAR(255) NOT NULL,
    PRJ_ALIAS VARCHAR(255),
    PRJ_USER  VARCHAR(255),
    PRJ_DATE  DATETIME     NOT NULL
);

CREATE TABLE IF NOT EXISTS ELRIMEX_SYS_LOCTYPES (
    GEN_DESC VARCHAR(50)  NOT NULL PRIMARY KEY,
    GEN_NAME VARCHAR(255),
    GEN_OPT  INT
);

CREATE TABLE IF NOT EXISTS ELRIMEX_SYS_INVTYPES (
    INV_TYPE VARCHAR(50)  NOT NULL PRIMARY KEY,
    INV_NAME VARCHAR(255),
    INV_OPT  INT
);

CREATE TABLE IF NOT EXISTS ELRIMEX_SYS_LOCTABS (
    GEN_DESC VARCHAR(50) NOT NULL,
    TAB_DESC VARCHAR(50) NOT NULL,
    PRIMARY KEY (GEN_DESC, TAB_DESC)
);

CREATE TABLE IF NOT EXISTS ELRIMEX_SYS_LOCTABTY (
    TAB_DESC VARCHAR(50) NOT NULL PRIMARY KEY,
    TAB_TYPE INT,
    TAB_OPT  INT
);

CREATE TABLE IF NOT EXISTS ELRIMEX_SYS_PRJDEFS (
    PRJ_ID    VARCHAR(50)  NOT NULL,
    OBJ_ID    INT          NOT NULL,
    OBJ_DESC  VARCHAR(50)  NOT NULL,
    OBJ_NAME  VARCHAR(255),
    OBJ_OPT   INT,
    OBJ_OWNER VARCHAR(255),
    PRIMARY KEY (PRJ_ID, OBJ_DESC, OBJ_ID)
);

CREATE TABLE IF NOT EXISTS ELRIMEX_LOC_LOCREG (
    PRJ_ID    VARCHAR(50)  NOT NULL,
    LOCID     INT          NOT NULL,
    INVID     VARCHAR(50),
    LOCTYPE   VARCHAR(50),
    SHORTNAME VARCHAR(255),
    LONGNAME  VARCHAR(255),
    XCOORD    DOUBLE,
    YCOORD    DOUBLE,
    ZCOORDB   DOUBLE,
    ZCOORDE   DOUBLE,
    PRIMARY KEY (PRJ_ID, LOCID)
);

CREATE TABLE IF NOT EXISTS ELRIMEX_LOC_FILREG (
    PRJ_ID  VARCHAR(50)  NOT NULL,
    LOCID   INT          NOT NULL,
    INVID   VARCHAR(50)  NOT NULL,
    INVNAME VARCHAR(255),
    INVZBEG DOUBLE,
    INVZEND DOUBLE,
    PRIMARY KEY (PRJ_ID, LOCID, INVID)
);

CREATE TABLE IF NOT EXISTS ELRIMEX_LOC_PRBREG (
    PRJ_ID  VARCHAR(50)  NOT NULL,
    LOCID   INT          NOT NULL,
    INVID   VARCHAR(50)  NOT NULL,
    INVNAME VARCHAR(255),
    INVZBEG DOUBLE,
    INVZEND DOUBLE,
    PRIMARY KEY (PRJ_ID, LOCID, INVID)
);

CREATE TABLE IF NOT EXISTS ELRIMEX_GLQ_EXECUTE (
    GLQ_ID     INT NOT NULL PRIMARY KEY,
    OP_COMMENT VARCHAR(255)
);

-- Rows of a stored query's result (Qry_GlqGType selects GLQ_LAYER.* next to LOCREG columns, so no
-- column here may share a name with INVID, SHORTNAME, LONGNAME, ZCOORDB, ZCOORDE, RES_NAME, RES_EXPR).
CREATE TABLE IF NOT EXISTS ELRIMEX_GLQ_LAYER (
    GLQ_ID    INT         NOT NULL,
    PRJ_ID    VARCHAR(50) NOT NULL,
    LOCID     INT         NOT NULL,
    RES_ID    INT,
    DEPTHFROM DOUBLE,
    DEPTHTO   DOUBLE
);

CREATE TABLE IF NOT EXISTS ELRIMEX_GLQ_RESDESC (
    GLQ_ID   INT NOT NULL,
    RES_ID   INT NOT NULL,
    RES_NAME VARCHAR(255),
    RES_EXPR VARCHAR(255),
    PRIMARY KEY (GLQ_ID, RES_ID)
);
