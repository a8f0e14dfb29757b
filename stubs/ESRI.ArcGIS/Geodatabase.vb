' Stand-in for the host's ArcObjects library (ESRI.ArcGIS.Geodatabase): in-memory workspaces holding
' feature classes, fields and geometry definitions, a field checker, rows, cursors and selection sets.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

#Region "Enums"
    ''' <summary>
    ''' This stub defines only six of the ArcObjects field types. Types such as small integer,
    ''' single, blob and GUID are absent, so code that names them cannot build against it.
    ''' </summary>
    Public Enum esriFieldType
        esriFieldTypeInteger = 1
        esriFieldTypeDouble = 3
        esriFieldTypeString = 4
        esriFieldTypeDate = 5
        esriFieldTypeOID = 6
        esriFieldTypeGeometry = 7
    End Enum
    Public Enum esriDatasetType
        esriDTFeatureClass = 5
    End Enum
    Public Enum esriFeatureType
        esriFTSimple = 1
    End Enum
    Public Enum esriFieldNameErrorType
        esriNoFieldError = 0
        esriSQLReservedWord = 1
        esriDuplicatedFieldName = 2
        esriInvalidCharacter = 3
        esriInvalidFieldNameLength = 4
    End Enum
    Public Enum esriSelectionResultEnum
        esriSelectionResultNew = 0
        esriSelectionResultAdd = 1
        esriSelectionResultSubtract = 2
    End Enum
#End Region

#Region "Interfaces"
    Public Interface IGeometryDef
        Property GeometryType As esriGeometryType
        Property HasZ As Boolean
        Property SpatialReference As ISpatialReference
        Property GridCount As Integer
        Property GridSize(ByVal Index As Integer) As Double
    End Interface
    Public Interface IGeometryDefEdit : Inherits IGeometryDef : End Interface

    Public Interface IField
        Property Name As String
        Property AliasName As String
        Property Type As esriFieldType
        Property Length As Integer
        Property Required As Boolean
        Property GeometryDef As IGeometryDef
    End Interface
    Public Interface IField2 : Inherits IField : End Interface
    Public Interface IFieldEdit : Inherits IField : End Interface

    Public Interface IFields
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(ByVal Index As Integer) As IField
        Function FindField(ByVal Name As String) As Integer
    End Interface
    Public Interface IFieldsEdit : Inherits IFields
        Sub AddField(ByVal Field As IField)
    End Interface

    Public Interface IFieldError
        ReadOnly Property FieldIndex As Integer
        ReadOnly Property FieldError As esriFieldNameErrorType
    End Interface
    Public Interface IEnumFieldError
        Function [Next]() As IFieldError
        Sub Reset()
    End Interface
    Public Interface IFieldChecker
        Property ValidateWorkspace As IWorkspace
        Sub Validate(ByVal Fields As IFields, ByRef [Error] As IEnumFieldError, ByRef FixedFields As IFields)
    End Interface

    Public Interface IWorkspace
        ReadOnly Property PathName As String
    End Interface
    Public Interface IWorkspace2
        Function NameExists(ByVal Type As esriDatasetType, ByVal Name As String) As Boolean
    End Interface
    Public Interface IFeatureWorkspace
        Function CreateFeatureClass(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal FeatureType As esriFeatureType, ByVal ShapeFieldName As String, ByVal ConfigKeyword As String) As IFeatureClass
        Function OpenFeatureClass(ByVal Name As String) As IFeatureClass
    End Interface
    Public Interface IFeatureDataset
        Function CreateFeatureClass(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal FeatureType As esriFeatureType, ByVal ShapeFieldName As String, ByVal ConfigKeyword As String) As IFeatureClass
    End Interface

    Public Interface IDataset
        ReadOnly Property Name As String
        ReadOnly Property Type As esriDatasetType
        ReadOnly Property Workspace As IWorkspace
        Function CanDelete() As Boolean
        Sub Delete()
        Function CanRename() As Boolean
        Sub Rename(ByVal Name As String)
    End Interface
    Public Interface IGeoDataset
        ReadOnly Property Extent As IEnvelope
        ReadOnly Property SpatialReference As ISpatialReference
    End Interface

    Public Interface IClass
        ReadOnly Property Fields As IFields
        Function FindField(ByVal Name As String) As Integer
        Sub AddField(ByVal Field As IField)
        Sub DeleteField(ByVal Field As IField)
        ReadOnly Property OIDFieldName As String
        ReadOnly Property HasOID As Boolean
    End Interface
    Public Interface ITable : Inherits IClass
        Sub DeleteSearchedRows(ByVal QueryFilter As IQueryFilter)
    End Interface
    Public Interface IFeatureClass : Inherits IClass
        ReadOnly Property ShapeFieldName As String
        ReadOnly Property ShapeType As esriGeometryType
        ReadOnly Property FeatureType As esriFeatureType
        Function CreateFeatureBuffer() As IFeatureBuffer
        Function Insert(ByVal useBuffering As Boolean) As IFeatureCursor
        Function Search(ByVal Filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor
        Function FeatureCount(ByVal QueryFilter As IQueryFilter) As Integer
        Function GetFeature(ByVal ID As Integer) As IFeature
    End Interface
    Public Interface IFeatureClassManage
        Sub UpdateExtent()
    End Interface
    Public Interface IObjectClassDescription
        ReadOnly Property RequiredFields As IFields
    End Interface

    Public Interface IRow
        ReadOnly Property Fields As IFields
        Property Value(ByVal Index As Integer) As Object
        ReadOnly Property OID As Integer
        ReadOnly Property HasOID As Boolean
        Sub Store()
        Sub Delete()
    End Interface
    Public Interface IFeature : Inherits IRow
        Property Shape As IGeometry
    End Interface
    Public Interface IFeatureBuffer
        ReadOnly Property Fields As IFields
        Property Value(ByVal Index As Integer) As Object
        Property Shape As IGeometry
    End Interface
    Public Interface ICursor
        Function NextRow() As IRow
        Sub Flush()
    End Interface
    Public Interface IFeatureCursor
        Function NextFeature() As IFeature
        Function InsertFeature(ByVal buffer As IFeatureBuffer) As Object
        Sub Flush()
    End Interface

    ''' <summary>Without a spatial filter every row matches.</summary>
    Public Interface IQueryFilter : End Interface
    Public Interface ISpatialFilter : Inherits IQueryFilter
        ''' <summary>Rows whose shape envelope meets this geometry's envelope match.</summary>
        Property Geometry As IGeometry
    End Interface

    Public Interface ISelectionSet
        ReadOnly Property Count As Integer
        Sub Add(ByVal OID As Integer)
        Sub Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean, ByRef Cursor As ICursor)
    End Interface
#End Region

#Region "Fields"
    Public Class GeometryDefClass
        Implements IGeometryDefEdit
        Private mGrid As Double() = New Double() {}
        Public Property GeometryType As esriGeometryType Implements IGeometryDef.GeometryType
        Public Property HasZ As Boolean Implements IGeometryDef.HasZ
        Public Property SpatialReference As ISpatialReference Implements IGeometryDef.SpatialReference
        Public Property GridCount As Integer Implements IGeometryDef.GridCount
            Get
                Return mGrid.Length
            End Get
            Set(value As Integer)
                ReDim Preserve mGrid(value - 1)
            End Set
        End Property
        Public Property GridSize(ByVal Index As Integer) As Double Implements IGeometryDef.GridSize
            Get
                Return mGrid(Index)
            End Get
            Set(value As Double)
                mGrid(Index) = value
            End Set
        End Property
        Friend Function Copy() As GeometryDefClass
            Dim c As New GeometryDefClass With {.GeometryType = GeometryType, .HasZ = HasZ, .SpatialReference = SpatialReference}
            c.mGrid = CType(mGrid.Clone(), Double())
            Return c
        End Function
    End Class

    Public Class FieldClass
        Implements IField2, IFieldEdit
        Private mAlias As String
        Public Property Name As String = "" Implements IField.Name
        Public Property AliasName As String Implements IField.AliasName
            Get
                Return If(String.IsNullOrEmpty(mAlias), Name, mAlias)
            End Get
            Set(value As String)
                mAlias = value
            End Set
        End Property
        Public Property Type As esriFieldType = esriFieldType.esriFieldTypeString Implements IField.Type
        Public Property Length As Integer Implements IField.Length
        Public Property Required As Boolean Implements IField.Required
        Public Property GeometryDef As IGeometryDef Implements IField.GeometryDef
        Friend Shared Function Copy(ByVal f As IField) As FieldClass
            Dim gd As GeometryDefClass = TryCast(f.GeometryDef, GeometryDefClass)
            Return New FieldClass With {.Name = f.Name, .AliasName = f.AliasName, .Type = f.Type, .Length = f.Length,
                                        .Required = f.Required, .GeometryDef = If(gd Is Nothing, f.GeometryDef, gd.Copy())}
        End Function
    End Class

    Public Class FieldsClass
        Implements IFieldsEdit
        Friend ReadOnly Items As New List(Of IField)
        Public ReadOnly Property FieldCount As Integer Implements IFields.FieldCount
            Get
                Return Items.Count
            End Get
        End Property
        Public ReadOnly Property Field(ByVal Index As Integer) As IField Implements IFields.Field
            Get
                Return Items(Index)
            End Get
        End Property
        ''' <summary>Case-insensitive; -1 when no field has this name.</summary>
        Public Function FindField(ByVal Name As String) As Integer Implements IFields.FindField
            Return Items.FindIndex(Function(f) String.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Sub AddField(ByVal Field As IField) Implements IFieldsEdit.AddField
            Items.Add(Field)
        End Sub
    End Class

    ''' <summary>OBJECTID and SHAPE, both required.</summary>
    Public Class FeatureClassDescriptionClass
        Implements IObjectClassDescription
        Public ReadOnly Property RequiredFields As IFields Implements IObjectClassDescription.RequiredFields
            Get
                Dim flds As New FieldsClass
                flds.AddField(New FieldClass With {.Name = "OBJECTID", .Type = esriFieldType.esriFieldTypeOID, .Required = True, .Length = 4})
                flds.AddField(New FieldClass With {.Name = "SHAPE", .Type = esriFieldType.esriFieldTypeGeometry, .Required = True,
                                                   .GeometryDef = New GeometryDefClass With {.GeometryType = esriGeometryType.esriGeometryPoint}})
                Return flds
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Returns a validated copy: characters other than letters, digits and '_' become '_', a name not
    ''' starting with a letter gets an "F" prefix, names are cut to 64 characters, SQL words get a '_'
    ''' suffix and repeated names a "_n" suffix. Each fix is reported; no fix reports Nothing.
    ''' </summary>
    Public Class FieldCheckerClass
        Implements IFieldChecker
        Private Shared ReadOnly SqlWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "NULL", "IS", "IN", "LIKE", "AS", "BY", "ORDER", "GROUP",
            "TABLE", "INSERT", "UPDATE", "DELETE", "CREATE", "DROP", "JOIN", "DATE", "VALUES", "INTO", "SET"}
        ''' <summary>
        ''' ValidateWorkspace is stored but never read. Names are always checked against one fixed
        ''' list of SQL words and a 64-character limit, whereas the ArcObjects FieldChecker applies
        ''' the reserved words, characters and name length of the workspace set here.
        ''' </summary>
        Public Property ValidateWorkspace As IWorkspace Implements IFieldChecker.ValidateWorkspace

        Public Sub Validate(ByVal Fields As IFields, ByRef [Error] As IEnumFieldError, ByRef FixedFields As IFields) Implements IFieldChecker.Validate
            Dim errs As New FieldErrorEnum, outFlds As New FieldsClass
            For i As Integer = 0 To Fields.FieldCount - 1
                Dim f As FieldClass = FieldClass.Copy(Fields.Field(i))
                Dim nm As String = System.Text.RegularExpressions.Regex.Replace(f.Name, "[^A-Za-z0-9_]", "_")
                If nm.Length = 0 OrElse Not Char.IsLetter(nm(0)) Then nm = "F" & nm
                If nm <> f.Name Then errs.Add(i, esriFieldNameErrorType.esriInvalidCharacter)
                If nm.Length > 64 Then nm = nm.Substring(0, 64) : errs.Add(i, esriFieldNameErrorType.esriInvalidFieldNameLength)
                If SqlWords.Contains(nm) Then nm &= "_" : errs.Add(i, esriFieldNameErrorType.esriSQLReservedWord)
                If outFlds.FindField(nm) >= 0 Then
                    Dim n As Integer = 1
                    Do While outFlds.FindField(nm & "_" & n) >= 0 : n += 1 : Loop
                    nm = nm & "_" & n
                    errs.Add(i, esriFieldNameErrorType.esriDuplicatedFieldName)
                End If
                f.Name = nm
                outFlds.AddField(f)
            Next
            [Error] = If(errs.Items.Count = 0, Nothing, errs)
            FixedFields = outFlds
        End Sub

        Private Class FieldErrorEnum
            Implements IEnumFieldError
            Friend ReadOnly Items As New List(Of IFieldError)
            Private mPos As Integer
            Friend Sub Add(ByVal idx As Integer, ByVal kind As esriFieldNameErrorType)
                Items.Add(New FieldError(idx, kind))
            End Sub
            Public Function [Next]() As IFieldError Implements IEnumFieldError.Next
                If mPos >= Items.Count Then Return Nothing
                mPos += 1
                Return Items(mPos - 1)
            End Function
            Public Sub Reset() Implements IEnumFieldError.Reset
                mPos = 0
            End Sub
        End Class

        Private Class FieldError
            Implements IFieldError
            Private ReadOnly mIdx As Integer, mKind As esriFieldNameErrorType
            Sub New(ByVal idx As Integer, ByVal kind As esriFieldNameErrorType)
                mIdx = idx : mKind = kind
            End Sub
            Public ReadOnly Property FieldIndex As Integer Implements IFieldError.FieldIndex
                Get
                    Return mIdx
                End Get
            End Property
            Public ReadOnly Property FieldError As esriFieldNameErrorType Implements IFieldError.FieldError
                Get
                    Return mKind
                End Get
            End Property
        End Class
    End Class

    ''' <summary>
    ''' This query filter has no WhereClause or SubFields. A plain query filter therefore always
    ''' selects every row in this stub, while an ArcObjects query filter restricts rows by its where
    ''' clause.
    ''' </summary>
    Public Class QueryFilterClass
        Implements IQueryFilter
    End Class
    Public Class SpatialFilterClass
        Implements ISpatialFilter
        Public Property Geometry As IGeometry Implements ISpatialFilter.Geometry
    End Class
#End Region

#Region "Workspace"
    ''' <summary>
    ''' An in-memory workspace: feature classes by name (case-insensitive). Every workspace is
    ''' registered by its PathName so saved layers can find their feature class again.
    ''' </summary>
    Public Class MemoryWorkspace
        Implements IWorkspace, IWorkspace2, IFeatureWorkspace
        Private Shared ReadOnly mOpen As New Dictionary(Of String, MemoryWorkspace)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Classes As New Dictionary(Of String, MemoryFeatureClass)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mPath As String

        Public Sub New(ByVal aPathName As String)
            mPath = aPathName
            SyncLock mOpen
                mOpen(aPathName) = Me
            End SyncLock
        End Sub
        ''' <summary>The workspace registered under this PathName, or Nothing.</summary>
        Public Shared Function Find(ByVal aPathName As String) As MemoryWorkspace
            Dim ws As MemoryWorkspace = Nothing
            SyncLock mOpen
                mOpen.TryGetValue(If(aPathName, ""), ws)
            End SyncLock
            Return ws
        End Function

        Public ReadOnly Property PathName As String Implements IWorkspace.PathName
            Get
                Return mPath
            End Get
        End Property
        Public Function NameExists(ByVal Type As esriDatasetType, ByVal Name As String) As Boolean Implements IWorkspace2.NameExists
            Return Type = esriDatasetType.esriDTFeatureClass AndAlso Classes.ContainsKey(Name)
        End Function
        Public Function CreateFeatureClass(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal FeatureType As esriFeatureType, ByVal ShapeFieldName As String, ByVal ConfigKeyword As String) As IFeatureClass Implements IFeatureWorkspace.CreateFeatureClass
            If String.IsNullOrEmpty(Name) OrElse Classes.ContainsKey(Name) Then Throw New COMException(String.Format("Feature class '{0}' already exists or has no name", Name))
            ' CLSID, EXTCLSID and ConfigKeyword are ignored in this stub. ArcObjects uses them to
            ' set the class behaviour, the class extension and the storage settings of the new
            ' feature class.
            Dim fc As New MemoryFeatureClass(Me, Name, Fields, ShapeFieldName, FeatureType)
            Classes.Add(Name, fc)
            Return fc
        End Function
        Public Function OpenFeatureClass(ByVal Name As String) As IFeatureClass Implements IFeatureWorkspace.OpenFeatureClass
            Dim fc As MemoryFeatureClass = Nothing
            If Name Is Nothing OrElse Not Classes.TryGetValue(Name, fc) Then Throw New COMException(String.Format("Feature class '{0}' not found", Name))
            Return fc
        End Function
    End Class
#End Region

#Region "Feature class, rows, cursors"
    Friend Class MemoryFeatureClass
        Implements IFeatureClass, ITable, IFeatureClassManage, IDataset, IGeoDataset
        Private Const E_REQUIREDFIELD As Integer = -2147219877
        Private ReadOnly mWs As MemoryWorkspace
        Private mName As String
        Private ReadOnly mFields As New FieldsClass
        Private ReadOnly mShapeName As String
        Private ReadOnly mFType As esriFeatureType
        Friend ReadOnly Rows As New SortedDictionary(Of Integer, Object())
        Private mNextOID As Integer = 1

        Sub New(ByVal ws As MemoryWorkspace, ByVal name As String, ByVal fields As IFields, ByVal shapeName As String, ByVal fType As esriFeatureType)
            mWs = ws : mName = name : mFType = fType
            For i As Integer = 0 To fields.FieldCount - 1
                mFields.AddField(FieldClass.Copy(fields.Field(i)))
            Next
            Dim si As Integer = mFields.FindField(shapeName)
            If si < 0 OrElse mFields.Field(si).Type <> esriFieldType.esriFieldTypeGeometry Then
                si = mFields.Items.FindIndex(Function(f) f.Type = esriFieldType.esriFieldTypeGeometry)
            End If
            If si < 0 Then Throw New COMException("A feature class needs a geometry field")
            mShapeName = mFields.Field(si).Name
        End Sub

#Region "IClass / ITable"
        Public ReadOnly Property Fields As IFields Implements IClass.Fields
            Get
                Return mFields
            End Get
        End Property
        Public Function FindField(ByVal Name As String) As Integer Implements IClass.FindField
            Return mFields.FindField(Name)
        End Function
        Public Sub AddField(ByVal Field As IField) Implements IClass.AddField
            If mFields.FindField(Field.Name) >= 0 Then Throw New COMException(String.Format("Field '{0}' already exists", Field.Name))
            mFields.AddField(FieldClass.Copy(Field))
            For Each k As Integer In Rows.Keys.ToList()
                Dim v As Object() = Rows(k)
                ReDim Preserve v(mFields.FieldCount - 1)
                v(v.Length - 1) = DBNull.Value
                Rows(k) = v
            Next
        End Sub
        ''' <summary>Required fields (object ID, shape) refuse with a COMException.</summary>
        Public Sub DeleteField(ByVal Field As IField) Implements IClass.DeleteField
            Dim idx As Integer = mFields.FindField(Field.Name)
            If idx < 0 Then Throw New COMException(String.Format("Field '{0}' not found", Field.Name))
            Dim f As IField = mFields.Field(idx)
            If f.Required OrElse f.Type = esriFieldType.esriFieldTypeOID OrElse f.Type = esriFieldType.esriFieldTypeGeometry Then
                Throw New COMException(String.Format("Field '{0}' is required", f.Name), E_REQUIREDFIELD)
            End If
            mFields.Items.RemoveAt(idx)
            For Each k As Integer In Rows.Keys.ToList()
                Dim l As List(Of Object) = Rows(k).ToList()
                l.RemoveAt(idx)
                Rows(k) = l.ToArray()
            Next
        End Sub
        Public ReadOnly Property OIDFieldName As String Implements IClass.OIDFieldName
            Get
                Dim i As Integer = mFields.Items.FindIndex(Function(f) f.Type = esriFieldType.esriFieldTypeOID)
                Return If(i < 0, "", mFields.Field(i).Name)
            End Get
        End Property
        Public ReadOnly Property HasOID As Boolean Implements IClass.HasOID
            Get
                Return OIDFieldName <> ""
            End Get
        End Property
        Public Sub DeleteSearchedRows(ByVal QueryFilter As IQueryFilter) Implements ITable.DeleteSearchedRows
            For Each k As Integer In Rows.Keys.ToList()
                If Matches(Rows(k), QueryFilter) Then Rows.Remove(k)
            Next
        End Sub
#End Region

#Region "IFeatureClass"
        Public ReadOnly Property ShapeFieldName As String Implements IFeatureClass.ShapeFieldName
            Get
                Return mShapeName
            End Get
        End Property
        Friend ReadOnly Property ShapeIndex As Integer
            Get
                Return mFields.FindField(mShapeName)
            End Get
        End Property
        Public ReadOnly Property ShapeType As esriGeometryType Implements IFeatureClass.ShapeType
            Get
                Return mFields.Field(ShapeIndex).GeometryDef.GeometryType
            End Get
        End Property
        Public ReadOnly Property FeatureType As esriFeatureType Implements IFeatureClass.FeatureType
            Get
                Return mFType
            End Get
        End Property
        Public Function CreateFeatureBuffer() As IFeatureBuffer Implements IFeatureClass.CreateFeatureBuffer
            Return New MemoryRow(Me, -1, NewValues())
        End Function
        Public Function Insert(ByVal useBuffering As Boolean) As IFeatureCursor Implements IFeatureClass.Insert
            Return New MemoryCursor(Me, Nothing, useBuffering)
        End Function
        Public Function Search(ByVal Filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            ' Recycling is ignored: each NextFeature builds a new feature with its own copy of the
            ' values. An ArcObjects recycling cursor instead hands back the same feature object on
            ' every call.
            Return New MemoryCursor(Me, Rows.Keys.Where(Function(k) Matches(Rows(k), Filter)).ToList(), False)
        End Function
        Public Function FeatureCount(ByVal QueryFilter As IQueryFilter) As Integer Implements IFeatureClass.FeatureCount
            Return Enumerable.Count(Rows.Values, Function(v) Matches(v, QueryFilter))
        End Function
        Public Function GetFeature(ByVal ID As Integer) As IFeature Implements IFeatureClass.GetFeature
            If Not Rows.ContainsKey(ID) Then Throw New COMException(String.Format("No feature with ID {0} in '{1}'", ID, mName))
            Return New MemoryRow(Me, ID, CType(Rows(ID).Clone(), Object()))
        End Function
#End Region

#Region "Rows"
        Friend Function NewValues() As Object()
            Dim v(mFields.FieldCount - 1) As Object
            For i As Integer = 0 To v.Length - 1 : v(i) = DBNull.Value : Next
            Return v
        End Function
        ''' <summary>Stores a copy of the values (shape cloned) under the ID; -1 takes a new ID.</summary>
        Friend Function Write(ByVal oid As Integer, ByVal values As Object()) As Integer
            If oid < 0 Then oid = mNextOID : mNextOID += 1
            Dim v As Object() = NewValues()
            Array.Copy(values, v, Math.Min(values.Length, v.Length))
            Dim si As Integer = ShapeIndex
            v(si) = CloneGeometry(TryCast(v(si), IGeometry))
            Dim oi As Integer = mFields.FindField(OIDFieldName)
            If oi >= 0 Then v(oi) = oid
            Rows(oid) = v
            Return oid
        End Function
        Friend Shared Function CloneGeometry(ByVal g As IGeometry) As IGeometry
            Dim c As IClone = TryCast(g, IClone)
            Return If(c Is Nothing, g, CType(c.Clone(), IGeometry))
        End Function
        ''' <summary>Values are converted to the field's type; Nothing and DBNull give DBNull.</summary>
        Friend Function Coerce(ByVal idx As Integer, ByVal value As Object) As Object
            If value Is Nothing OrElse IsDBNull(value) Then Return DBNull.Value
            Select Case mFields.Field(idx).Type
                Case esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeOID : Return CInt(value)
                Case esriFieldType.esriFieldTypeDouble : Return CDbl(value)
                Case esriFieldType.esriFieldTypeString : Return CStr(value)
                Case esriFieldType.esriFieldTypeDate : Return CDate(value)
                Case Else : Return CType(value, IGeometry)
            End Select
        End Function
        ''' <summary>A spatial filter matches rows whose non-empty shape envelope meets the filter's.</summary>
        Friend Function Matches(ByVal values As Object(), ByVal filter As IQueryFilter) As Boolean
            Dim sf As ISpatialFilter = TryCast(filter, ISpatialFilter)
            If sf Is Nothing OrElse sf.Geometry Is Nothing Then Return True
            Dim g As IGeometry = TryCast(values(ShapeIndex), IGeometry)
            If g Is Nothing OrElse g.IsEmpty OrElse sf.Geometry.IsEmpty Then Return False
            Dim a As IEnvelope = g.Envelope, b As IEnvelope = sf.Geometry.Envelope
            ' Only envelopes are compared. Shapes whose bounding boxes overlap match even when the
            ' shapes themselves do not meet. An ArcObjects spatial filter tests the geometries
            ' themselves against its spatial relation.
            Return a.XMin <= b.XMax AndAlso b.XMin <= a.XMax AndAlso a.YMin <= b.YMax AndAlso b.YMin <= a.YMax
        End Function
#End Region

#Region "IDataset / IGeoDataset / IFeatureClassManage"
        Public ReadOnly Property Name As String Implements IDataset.Name
            Get
                Return mName
            End Get
        End Property
        Public ReadOnly Property Type As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTFeatureClass
            End Get
        End Property
        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return mWs
            End Get
        End Property
        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Return mWs.Classes.ContainsKey(mName) AndAlso mWs.Classes(mName) Is Me
        End Function
        Public Sub Delete() Implements IDataset.Delete
            If Not CanDelete() Then Throw New COMException(String.Format("Feature class '{0}' cannot be deleted", mName))
            mWs.Classes.Remove(mName)
            Rows.Clear()
        End Sub
        Public Function CanRename() As Boolean Implements IDataset.CanRename
            Return CanDelete()
        End Function
        Public Sub Rename(ByVal Name As String) Implements IDataset.Rename
            If Not CanRename() OrElse String.IsNullOrEmpty(Name) OrElse (mWs.Classes.ContainsKey(Name) AndAlso mWs.Classes(Name) IsNot Me) Then
                Throw New COMException(String.Format("Feature class '{0}' cannot be renamed to '{1}'", mName, Name))
            End If
            mWs.Classes.Remove(mName)
            mName = Name
            mWs.Classes.Add(mName, Me)
        End Sub
        ''' <summary>Union of the non-empty shape envelopes; empty without any.</summary>
        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Return EnvelopeUtil.Union(Rows.Values.Select(Function(v) TryCast(v(ShapeIndex), IGeometry)), SpatialReference)
            End Get
        End Property
        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return mFields.Field(ShapeIndex).GeometryDef.SpatialReference
            End Get
        End Property
        ''' <summary>Extent is computed from the rows on each read, so it is always up to date.</summary>
        Public Sub UpdateExtent() Implements IFeatureClassManage.UpdateExtent
        End Sub
#End Region
    End Class

    ''' <summary>A feature read from a class (own copy of the values until Store) or a feature buffer (ID -1).</summary>
    Friend Class MemoryRow
        Implements IFeature, IFeatureBuffer
        Private ReadOnly mClass As MemoryFeatureClass
        Private mOID As Integer
        Friend ReadOnly Values As Object()

        Sub New(ByVal fc As MemoryFeatureClass, ByVal oid As Integer, ByVal values As Object())
            mClass = fc : mOID = oid : Me.Values = values
        End Sub
        Public ReadOnly Property Fields As IFields Implements IRow.Fields, IFeatureBuffer.Fields
            Get
                Return mClass.Fields
            End Get
        End Property
        Public Property Value(ByVal Index As Integer) As Object Implements IRow.Value, IFeatureBuffer.Value
            Get
                Return Values(Index)
            End Get
            Set(value As Object)
                If mClass.Fields.Field(Index).Type = esriFieldType.esriFieldTypeOID Then Throw New COMException("The object ID field cannot be written")
                Values(Index) = mClass.Coerce(Index, value)
            End Set
        End Property
        Public Property Shape As IGeometry Implements IFeature.Shape, IFeatureBuffer.Shape
            Get
                Return TryCast(Values(mClass.ShapeIndex), IGeometry)
            End Get
            Set(value As IGeometry)
                Values(mClass.ShapeIndex) = value
            End Set
        End Property
        Public ReadOnly Property OID As Integer Implements IRow.OID
            Get
                Return mOID
            End Get
        End Property
        Public ReadOnly Property HasOID As Boolean Implements IRow.HasOID
            Get
                Return mOID >= 0
            End Get
        End Property
        Public Sub Store() Implements IRow.Store
            If mOID >= 0 AndAlso Not mClass.Rows.ContainsKey(mOID) Then Throw New COMException("The feature was deleted")
            mOID = mClass.Write(mOID, Values)
        End Sub
        Public Sub Delete() Implements IRow.Delete
            mClass.Rows.Remove(mOID)
        End Sub
    End Class

    ''' <summary>Search cursor over a snapshot of IDs, or insert cursor (IDs Nothing) with optional buffering until Flush.</summary>
    Friend Class MemoryCursor
        Implements IFeatureCursor, ICursor
        Private ReadOnly mClass As MemoryFeatureClass
        Private ReadOnly mIDs As List(Of Integer)
        Private mPos As Integer
        Private ReadOnly mBuffering As Boolean
        Private ReadOnly mPending As New List(Of Object())

        Sub New(ByVal fc As MemoryFeatureClass, ByVal ids As List(Of Integer), ByVal buffering As Boolean)
            mClass = fc : mIDs = ids : mBuffering = buffering
        End Sub
        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            If mIDs Is Nothing Then Throw New COMException("Insert cursors cannot be read")
            Do While mPos < mIDs.Count
                mPos += 1
                If mClass.Rows.ContainsKey(mIDs(mPos - 1)) Then Return mClass.GetFeature(mIDs(mPos - 1))
            Loop
            Return Nothing
        End Function
        Public Function NextRow() As IRow Implements ICursor.NextRow
            Return NextFeature()
        End Function
        ''' <summary>The buffer's values are copied, so one buffer can be refilled per row.</summary>
        Public Function InsertFeature(ByVal buffer As IFeatureBuffer) As Object Implements IFeatureCursor.InsertFeature
            If mIDs IsNot Nothing Then Throw New COMException("Search cursors cannot insert")
            Dim v As Object() = CType(CType(buffer, MemoryRow).Values.Clone(), Object())
            v(mClass.ShapeIndex) = MemoryFeatureClass.CloneGeometry(TryCast(v(mClass.ShapeIndex), IGeometry))
            ' Buffered rows reach the feature class only through an explicit Flush. This stub
            ' never writes them when the cursor is released, unlike an ArcObjects insert cursor,
            ' which flushes its buffer when it is released.
            If mBuffering Then
                mPending.Add(v)
                Return Nothing
            End If
            Return mClass.Write(-1, v)
        End Function
        Public Sub Flush() Implements IFeatureCursor.Flush, ICursor.Flush
            For Each v As Object() In mPending
                mClass.Write(-1, v)
            Next
            mPending.Clear()
        End Sub
    End Class

    ''' <summary>IDs of selected features of one feature class; Count and Search see only IDs still present.</summary>
    Friend Class MemorySelectionSet
        Implements ISelectionSet
        Private ReadOnly mClass As MemoryFeatureClass
        Friend ReadOnly IDs As New SortedSet(Of Integer)

        Sub New(ByVal fc As IFeatureClass)
            mClass = TryCast(fc, MemoryFeatureClass)
        End Sub
        Public ReadOnly Property Count As Integer Implements ISelectionSet.Count
            Get
                Return If(mClass Is Nothing, 0, Enumerable.Count(IDs, Function(i) mClass.Rows.ContainsKey(i)))
            End Get
        End Property
        Public Sub Add(ByVal OID As Integer) Implements ISelectionSet.Add
            If mClass Is Nothing OrElse Not mClass.Rows.ContainsKey(OID) Then Throw New COMException(String.Format("No feature with ID {0}", OID))
            IDs.Add(OID)
        End Sub
        Public Sub Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean, ByRef Cursor As ICursor) Implements ISelectionSet.Search
            Cursor = New MemoryCursor(mClass, If(mClass Is Nothing, New List(Of Integer),
                IDs.Where(Function(i) mClass.Rows.ContainsKey(i) AndAlso mClass.Matches(mClass.Rows(i), QueryFilter)).ToList()), False)
        End Sub
    End Class
#End Region

    Friend Module EnvelopeUtil
        ''' <summary>Envelope around the non-empty geometries, in sr; empty when there are none.</summary>
        Friend Function Union(ByVal geoms As IEnumerable(Of IGeometry), ByVal sr As ISpatialReference) As IEnvelope
            Dim env As IEnvelope = New Envelope()
            Dim any As Boolean = False, x0, y0, x1, y1 As Double
            For Each g As IGeometry In geoms
                If g Is Nothing OrElse g.IsEmpty Then Continue For
                Dim e As IEnvelope = g.Envelope
                If Not any Then
                    x0 = e.XMin : y0 = e.YMin : x1 = e.XMax : y1 = e.YMax : any = True
                Else
                    x0 = Math.Min(x0, e.XMin) : y0 = Math.Min(y0, e.YMin) : x1 = Math.Max(x1, e.XMax) : y1 = Math.Max(y1, e.YMax)
                End If
            Next
            If any Then env.PutCoords(x0, y0, x1, y1) Else env.SetEmpty()
            env.SpatialReference = sr
            Return env
        End Function
    End Module

End Namespace
