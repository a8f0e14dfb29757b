' Represents one project of an ElriMex database as a record with bit-flag state, a tree node in
' the databases dock window, and a property-grid adapter. Expanding the project's node calls
' setState with PrjOpen. That re-reads the project list through the owning ElriMexDatabase and
' adds one ElriMexQuery per group type missing from the database's shared Queries list.
' UpdateSubTree repeats that fill for the location and measure groups. Projects compare equal by
' ID alone, so Collection.update can refresh an existing instance in place instead of adding a
' duplicate.
Imports System.ComponentModel
Imports System.Drawing.Design

Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto

Imports System.Windows.Forms

Imports ArcMapClassElriMex.ElriMexQuery

''' <summary>
''' A project is identified only by its ID: equality, hashing and collection lookup all use _ID,
''' while the other fields feed the tree label.
''' </summary>
Public Class ElriMexProject
    Implements IEquatable(Of ElriMexProject)
    Implements IElriMexTreeNode

#Region " members of Project "
    Private _ID         As String
    Private _NAME       As String
    Private _ALIAS      As String
    Private _USER       As String
    Private _DATE       As DateTime
    Private _PATH       As String

    ''' <summary>
    ''' Label fields passed as format arguments: index 0 is the ID, 1 the name, 2 the alias, 3 and 4
    ''' are empty, 5 is the user and 6 is the date as a short date string.
    ''' </summary>
    Private mDesc()     As String

    ''' <summary>
    ''' Values are bit flags combined with And/Or, so both can be set at once; for example 6 means
    ''' open and still flagged unknown, which OnBeforeExpand shows with the exclamation image.
    ''' </summary>
    Public Enum StateEnum
        Unknown         = 0
        PrjUnknown      = 2
        PrjOpen         = 4
    End Enum

    Private _State      As StateEnum

    ''' <summary>
    ''' Owning database, which supplies the project re-read, group types, the shared Queries list,
    ''' label formats and the default spatial reference.
    ''' </summary>
    Private _Database   As ElriMexDatabase
#End Region

    Public Sub New(ByRef aDatabase As ElriMexDatabase, aID As String, aName As String, aAlias As String, aUser As String, aDate As DateTime, Optional aOption As StateEnum = Nothing)
        _ID     = aID
        _NAME   = aName
        _ALIAS  = aAlias
        _USER   = aUser
        _DATE   = aDate
        _PATH   = ""
        mDesc   = {_ID, _NAME, _ALIAS, "", "", _USER, _DATE.ToShortDateString}

        ' Only the PrjUnknown bit of aOption is kept, so a new project never starts open; the
        ' default Nothing gives Unknown (0).
        _State  = aOption And StateEnum.PrjUnknown

        _Database = aDatabase
    End Sub

    Public ReadOnly Property ID() As String
        Get
            Return _ID
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return _NAME
        End Get
    End Property

    Public ReadOnly Property State() As StateEnum
        Get
            Return _State
        End Get
    End Property

    Public ReadOnly Property QryDescList As List(Of EnumDesc)
        Get
            Dim mList As New List(Of EnumDesc)
            mList.Add(EnumDesc.LocQuery)    ' Locations
            mList.Add(EnumDesc.MesQuery)    ' Measures
            mList.Add(EnumDesc.XtnQuery)    ' Extensions
            Return mList
        End Get
    End Property

    Private _SpatialReference As ISpatialReference
    Private _HasSpatialReference As Boolean
    ''' <summary>
    ''' Falls back to the database's spatial reference until a project-specific one has been set.
    ''' </summary>
    Public Property SpatialReference As ISpatialReference
        Get
            If _HasSpatialReference Then
                Return _SpatialReference
            Else
                Return _Database.SpatialReference
            End If
        End Get
        Set(value As ISpatialReference)
            ' Nothing clears an existing reference; any other value replaces the stored one only
            ' when CompareSpatialReferences reports a difference, so assigning an equal reference
            ' keeps the current object.
            If value Is Nothing AndAlso _SpatialReference IsNot Nothing Then
                _SpatialReference = value
            ElseIf Not AGS.agsCommon.CompareSpatialReferences(value, _SpatialReference) Then
                _SpatialReference = value
            End If

            ' Recomputed after every set, so clearing the reference makes the getter return the
            ' database default again.
            _HasSpatialReference = (_SpatialReference IsNot Nothing)
        End Set
    End Property

    Public Overloads Function Equals(other As ElriMexProject) As Boolean Implements IEquatable(Of ElriMexProject).Equals
        If _ID = other._ID Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Nothing goes to Object.Equals, which returns False, while any non-project argument
        ' throws instead of returning False.
        If obj Is Nothing Then Return MyBase.Equals(obj)

        If Not (TypeOf obj Is ElriMexProject) Then _
            Throw New InvalidCastException("The 'obj' argument is not a ElriMexProject object.")
        Return Equals(TryCast(obj, ElriMexProject))
    End Function

    ''' <summary>
    ''' Hashing by ID matches Equals, so equal projects always produce equal hash codes.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return _ID.GetHashCode()
    End Function

    ''' <summary>
    ''' Project1 must not be Nothing, because the comparison is delegated to its Equals.
    ''' </summary>
    Public Shared Operator =(ByVal Project1 As ElriMexProject, ByVal Project2 As ElriMexProject) As Boolean
        Return Project1.Equals(Project2)
    End Operator

    Public Shared Operator <>(ByVal Project1 As ElriMexProject, ByVal Project2 As ElriMexProject) As Boolean
        Return Not Project1.Equals(Project2)
    End Operator


    ''' <summary>
    ''' Applies the requested flags after re-reading the project; PrjUnknown is stripped from the
    ''' request, so callers cannot set it through this method.
    ''' </summary>
    Public Sub setState(aState As StateEnum)
        Dim aOpts As StateEnum = aState And Not StateEnum.PrjUnknown
        ' Marks the project unknown before the re-read; within this class only update can clear
        ' the bit, taking it from the incoming record, so it stays set unless update runs with a
        ' record that lacks it.
        _State = State Or StateEnum.PrjUnknown
        _Database.ReadDBProjects(_ID)

        ' Opening loads the location, measure and GlqGType group types; each key becomes one query
        ' unless one with the same project, group and key already exists, so repeated opens add no
        ' duplicates.
        If (aOpts And StateEnum.PrjOpen) Then
            For Each mGrp In {EnumDesc.LocGType, EnumDesc.MesGType, EnumDesc.GlqGType}
                For Each mTyp In _Database.ReadDbGTypes(_ID, mGrp)
                    If (_Database.Queries.Exists(Function(qry) (qry.PrjID = _ID And _
                                                                qry.QryDesc = mGrp And _
                                                                qry.Desc = mTyp.Key))) Then Continue For
                    _Database.Queries.Add(New ElriMexQuery(_Database, _ID, mGrp, mTyp.Key, mTyp.Value))
                Next
            Next
        End If

        ' The requested flags are added after loading, keeping whatever PrjUnknown bit the re-read
        ' left.
        _State = _State Or aOpts
    End Sub

    ''' <summary>
    ''' Clears the requested flags after the same re-read as setState; queries already added to the
    ''' database stay in place.
    ''' </summary>
    Public Sub resetState(aState As StateEnum)
        Dim aOpts As StateEnum = aState And Not StateEnum.PrjUnknown
        _State = State Or StateEnum.PrjUnknown
        _Database.ReadDBProjects(_ID)

        _State = _State And Not aOpts
    End Sub

    ''' <summary>
    ''' Copies the record fields from a freshly read project while keeping this instance's database
    ''' and spatial reference; mDesc takes the other project's array itself.
    ''' </summary>
    Public Sub update(ByRef updPrj As ElriMexProject)
        _ID = updPrj._ID
        _NAME = updPrj._NAME
        _ALIAS = updPrj._ALIAS
        _USER = updPrj._USER
        _DATE = updPrj._DATE
        _PATH = updPrj._PATH
        mDesc = updPrj.mDesc

        ' PrjOpen is kept from this instance and PrjUnknown comes from updPrj: with _State 6 and
        ' updPrj._State 0, (6 And Not 2) Or 0 = 4, so the project is still open and no longer
        ' unknown.
        _State = (_State And Not StateEnum.PrjUnknown) Or (updPrj._State And StateEnum.PrjUnknown)
    End Sub


#Region " Implementation of Interface IElriMexTreeNode "
    ReadOnly Property PrjID As String
        Get
            Return _ID
        End Get
    End Property

    ReadOnly Property Label As String
        Get
            ' Database.PrjListVisual is a composite format over mDesc; for example a format "{1}
            ' ({0})" yields the name followed by the ID in brackets.
            Return String.Format(Database.PrjListVisual, mDesc)
        End Get
    End Property

    ReadOnly Property LabelOrder As String
        Get
            ' Built from the same mDesc fields as Label but with Database.PrjListOrder, so the two
            ' strings can differ.
            Return String.Format(Database.PrjListOrder, mDesc)
        End Get
    End Property

    ReadOnly Property Database As ElriMexDatabase
        Get
            Return _Database
        End Get
    End Property


    ReadOnly Property QrySubTrees As IList(Of EnumDesc)
        Get
            Return Array.AsReadOnly(New EnumDesc() {EnumDesc.LocClass,
                                                    EnumDesc.MesClass,
                                                    EnumDesc.XtnClass})
        End Get
    End Property

    Sub ShowFrmProperty() Implements IElriMexTreeNode.ShowFrmProperty
        gElriMex.FrmProp.ShowPropSet(New Settings(Me))
    End Sub

    Public Sub OnAppSelectLocation() Implements IElriMexTreeNode.OnAppSelectLocation
        gElriMex.App.SelectLocation(_Database, _ID, -1)
        gElriMex.App.ComObjectToTop()
    End Sub

    ''' <summary>
    ''' The root node is keyed by ID and tagged with this project so tree events can reach it; below
    ''' it go three fixed class nodes whose Tag holds the EnumDesc value.
    ''' </summary>
    Public Function GetNode() As TreeNode Implements IElriMexTreeNode.GetNode
        Dim mImgIdx As Integer = ImgElriMex_16.Project
        Dim mKey As String
        Dim mNode As New TreeNode(Label, mImgIdx, mImgIdx)
        mNode.Name = ID
        mNode.Tag = Me
        mNode.ContextMenuStrip = gElriMex.DockWin.ConMenProject

        Dim mText As String
        For Each mCls In {EnumDesc.LocClass, EnumDesc.MesClass, EnumDesc.XtnClass}
            mText = gElriMex.GetResTerm("dbsTNode" & mCls.ToString())
            ' Child key is the project ID, "::" and the numeric value of the class, so the same
            ' class under two projects gets different keys.
            mKey = ID & "::" & CStr(CInt(mCls))
            Select Case mCls
                Case EnumDesc.LocClass
                    mImgIdx = ImgElriMex_16.ObjectClass
                Case EnumDesc.MesClass
                    mImgIdx = ImgElriMex_16.MPointClass
                Case EnumDesc.XtnClass
                    mImgIdx = ImgElriMex_16.MXDFile
            End Select
            mNode.Nodes.Add(mKey, mText, mImgIdx, mImgIdx)
            mNode.Nodes(mKey).Tag = mCls
            mNode.Nodes(mKey).ContextMenuStrip = gElriMex.DockWin.ConMenQuery
        Next

        Return mNode
    End Function
#End Region

#Region " Implementation of Interface IElriMexTreeNode "
    ''' <summary>
    ''' Returns 0 when the node may expand and 1 when opening left the project closed; an already
    ''' open project returns at once without reloading.
    ''' </summary>
    Public Function OnBeforeExpand(ByRef aNode As TreeNode) As Integer Implements IElriMexTreeNode.OnBeforeExpand
        If Me.State And StateEnum.PrjOpen Then
            Return 0
        End If

        Call Me.setState(StateEnum.PrjOpen)

        If Me.State And StateEnum.PrjOpen Then  ' is open successfully
            ' The exclamation image signals that the PrjUnknown bit is still set after the
            ' re-read.
            aNode.ImageIndex = IIf(Me.State And StateEnum.PrjUnknown, ImgElriMex_16.ProjectExclamation, ImgElriMex_16.Project)
            aNode.SelectedImageIndex = aNode.ImageIndex

            ' Fills any missing location and measure queries, then passes EnumDesc.None to the
            ' dock window's query-tree update, the same value UpdateSubTree treats as all classes.
            Call UpdateSubTree(aNode)
            Call gElriMex.DockWin.TVwDatabases_UpdateQryTree(aNode, EnumDesc.None)
            Return 0
        Else
            aNode.ImageIndex = IIf(Me.State And StateEnum.PrjUnknown, ImgElriMex_16.ProjectExclamation, ImgElriMex_16.Project)
            aNode.SelectedImageIndex = aNode.ImageIndex
            Return 1
        End If
    End Function

    Public Sub OnClick(ByRef Node As TreeNode) Implements IElriMexTreeNode.OnClick

    End Sub

    Public Sub OnDoubleClick(ByRef Node As TreeNode) Implements IElriMexTreeNode.OnDoubleClick

    End Sub
#End Region

    ''' <summary>
    ''' Ensures queries exist for the location and measure groups of the chosen classes;
    ''' EnumDesc.None selects all three classes, and any other value is reduced to its class part
    ''' through ClsMask.
    ''' </summary>
    Friend Sub UpdateSubTree(ByRef aNode As TreeNode, Optional aQryDesc As EnumDesc = EnumDesc.None)
        Dim QueryDescList As New List(Of EnumDesc)

        If aQryDesc = EnumDesc.None Then
            QueryDescList.Add(EnumDesc.LocClass)
            QueryDescList.Add(EnumDesc.MesClass)
            QueryDescList.Add(EnumDesc.XtnClass)
        Else
            QueryDescList.Add(aQryDesc And EnumDesc.ClsMask)
        End If

        For Each mGrpType In {EnumDesc.LocGType, EnumDesc.MesGType}  ' Locations | Measures
            ' A group is loaded only if some selected class shares a bit with its group type;
            ' GlqGType, which setState also loads, is never visited here.
            If QueryDescList.FindIndex(Function(cls) (cls And mGrpType) <> 0) < 0 Then Continue For

            For Each mClType In _Database.ReadDbGTypes(_ID, mGrpType)
                ' Same duplicate check as setState, so calling this after an open adds only keys
                ' that appeared since.
                If _Database.Queries.Exists(Function(qry) (qry.PrjID = _ID And _
                                            qry.QryDesc = mGrpType And _
                                            qry.Desc = mClType.Key)) Then Continue For
                _Database.Queries.Add(New ElriMexQuery(_Database, _ID, mGrpType, mClType.Key, mClType.Value))
            Next
        Next
    End Sub

#Region " Class implementation of ICPropertySet / Settings "
    ''' <summary>
    ''' Adapter handed to the property form: the database values and the project ID and name are
    ''' read-only, and only SpatialReference writes back, through the project's setter and its
    ''' fallback rules.
    ''' </summary>
    Public Class Settings
        Implements AGS.CPropertyUI.ICPropertySet
        Private _ObjTag As ElriMexProject

        Public Sub New(ByRef aFromObject As ElriMexProject)
            _ObjTag = aFromObject
            Call Refresh()
        End Sub

        <DisplayName("Name")>
        <Description("Database Connection Name")>
        <Category("ElriMex Database")>
        ReadOnly Property Name As String
            Get
                Return _ObjTag.Database.Name
            End Get
        End Property


        <Description("Database User")>
        <Browsable(False)>
        <DisplayName("User")>
        <Category("ElriMex Database")>
        ReadOnly Property DbUsr As String
            Get
                Return _ObjTag.Database.DbUsr
            End Get
        End Property

        <DisplayName("Spatial Reference")>
        <Description("Default ESRI Spatial Reference for Queries")>
        <Category("ElriMex Database")>
        ReadOnly Property DbSpatialReference As String
            Get
                Return _ObjTag.Database.SpatialReference.Name
            End Get
        End Property


        <Description("Project ID")>
        <DisplayName("Project ID")>
        <Category("ElriMex Project")>
        ReadOnly Property PrjID As String
            Get
                Return _ObjTag.ID
            End Get
        End Property

        <DisplayName("Project Name")>
        <Description("Project Name")>
        <Category("ElriMex Project")>
        ReadOnly Property PrjName As String
            Get
                Return _ObjTag.Name
            End Get
        End Property

        <DisplayName("SpatialReference")>
        <Category("Extension")>
        <Browsable(False)>
        <Editor(GetType(FgSpatialReferenceEditor), GetType(UITypeEditor)), TypeConverterAttribute(GetType(FgSpatialReferenceConverter))>
        <Description("ESRI SpatialReference")>
        Public Property SpatialReference As ISpatialReference Implements AGS.CPropertyUI.ICPropertySet.SpatialReference
            Get
                Return _ObjTag.SpatialReference
            End Get
            Set(value As ISpatialReference)
                _ObjTag.SpatialReference = value
            End Set
        End Property

        ''' <summary>
        ''' Auto-property stored in Settings itself; it is not derived from the project's own
        ''' spatial reference flag.
        ''' </summary>
        <Browsable(False)>
        Public Property HasSpatialReference As Boolean Implements AGS.CPropertyUI.ICPropertySet.HasSpatialReference

        <Browsable(True)>
        ReadOnly Property IsChanged As Boolean Implements AGS.CPropertyUI.ICPropertySet.IsChanged
            Get
                ' Refresh, which the constructor calls, and Apply both reset this to False.
                Return _IsChanged
            End Get
        End Property
        Private _IsChanged As Boolean

        <Browsable(False)>
        ReadOnly Property ObjTag As Object Implements AGS.CPropertyUI.ICPropertySet.ObjTag
            Get
                Return _ObjTag
            End Get
        End Property

        <Browsable(False)>
        ReadOnly Property ObjTitle As String Implements AGS.CPropertyUI.ICPropertySet.ObjTitle
            Get
                Return gElriMex.GetResTitle("prjPropTitle", "")
            End Get
        End Property

        <Browsable(False)>
        ReadOnly Property HlpKeyword As String Implements AGS.CPropertyUI.ICPropertySet.HlpKeyword
            Get
                Return ""
            End Get
        End Property


        Public Sub Refresh() Implements AGS.CPropertyUI.ICPropertySet.Refresh
            _IsChanged = False
        End Sub

        Public Sub Apply() Implements AGS.CPropertyUI.ICPropertySet.Apply
            _IsChanged = False
        End Sub

        Public Sub OnPropertyValueChanged(s As Object, e As PropertyValueChangedEventArgs) Implements AGS.CPropertyUI.ICPropertySet.OnPropertyValueChanged

        End Sub
    End Class
#End Region

    ''' <summary>
    ''' List of projects whose update acts as an insert-or-refresh keyed by project ID.
    ''' </summary>
    Public Class Collection
        Inherits List(Of ElriMexProject)

        Public Sub New()
            MyBase.New
        End Sub

        Public Sub update(ByRef aDatabase As ElriMexDatabase, aID As String, aName As String, aAlias As String, aUser As String, aDate As DateTime, Optional aOption As StateEnum = Nothing)
            Dim mObjTmp As New ElriMexProject(aDatabase, aID, aName, aAlias, aUser, aDate, aOption)
            ' IndexOf uses the IEquatable Equals, so a match means the same ID regardless of name
            ' or state.
            Dim mObjIdx As Long = IndexOf(mObjTmp)
            If -1 = mObjIdx Then
                Add(mObjTmp)
            Else
                ' Refreshing the existing instance keeps references to it, such as tree node tags
                ' set by GetNode, pointing at current data; a newly added project keeps only the
                ' PrjUnknown bit of aOption.
                Item(mObjIdx).update(mObjTmp)
            End If
        End Sub
    End Class
End Class
