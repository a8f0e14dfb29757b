' Stand-in for the host's ArcObjects library (ESRI.ArcGIS.Catalog): catalog objects for files and folders,
' layer files, object filters and the catalog's file types, as the file dialogs (CatalogUI) offer them.
Imports ESRI.ArcGIS.Carto

Namespace ESRI.ArcGIS.Catalog

    Public Enum esriDoubleClickResult
        esriDCRDefault = 0
        esriDCRChooseAndDismiss = 1
        esriDCRShowChildren = 2
        esriDCRChooseOnly = 3
    End Enum

    Public Interface IGxObject
        ReadOnly Property Name As String
        ReadOnly Property BaseName As String
        ReadOnly Property FullName As String
        ReadOnly Property Category As String
    End Interface

    Public Interface IGxFile
        Property Path As String
    End Interface

    Public Interface IGxLayer
        Property Layer As ILayer
    End Interface

    Public Interface IEnumGxObject
        Function [Next]() As IGxObject
        Sub Reset()
    End Interface

    ''' <summary>Decides which catalog objects a dialog shows, lets choose, and where it lets save.</summary>
    Public Interface IGxObjectFilter
        Function CanChooseObject(ByVal [object] As IGxObject, ByRef result As esriDoubleClickResult) As Boolean
        Function CanDisplayObject(ByVal [object] As IGxObject) As Boolean
        Function CanSaveObject(ByVal Location As IGxObject, ByVal newObjectName As String, ByRef objectAlreadyExists As Boolean) As Boolean
        ReadOnly Property Description As String
        ReadOnly Property Name As String
    End Interface

    Public Interface IGxCatalog
        ReadOnly Property FileFilter As IGxFileFilter
    End Interface

    ''' <summary>The file types (by extension) the catalog lists besides its own.</summary>
    Public Interface IGxFileFilter
        Function FindFileType(ByVal extension As String) As Integer
        Sub AddFileType(ByVal extension As String, ByVal description As String, ByVal imagePath As String)
        Sub DeleteFileType(ByVal index As Integer)
    End Interface

    ''' <summary>A file or folder of the file system as a catalog object (Category "File" or "Folder").</summary>
    Public Class GxFileClass
        Implements IGxObject, IGxFile

        Private mPath As String = ""

        Public Sub New()
        End Sub
        Public Sub New(ByVal aPath As String)
            Path = aPath
        End Sub

        Public Overridable Property Path As String Implements IGxFile.Path
            Get
                Return mPath
            End Get
            Set(value As String)
                mPath = value
            End Set
        End Property

        Public ReadOnly Property FullName As String Implements IGxObject.FullName
            Get
                Return mPath
            End Get
        End Property

        Public ReadOnly Property Name As String Implements IGxObject.Name
            Get
                Dim aName As String = System.IO.Path.GetFileName(mPath.TrimEnd(System.IO.Path.DirectorySeparatorChar))
                Return If(aName = "", mPath, aName)
            End Get
        End Property

        Public ReadOnly Property BaseName As String Implements IGxObject.BaseName
            Get
                If IsFolder Then Return Name
                Return System.IO.Path.GetFileNameWithoutExtension(mPath)
            End Get
        End Property

        Public Overridable ReadOnly Property Category As String Implements IGxObject.Category
            Get
                Return If(IsFolder, "Folder", "File")
            End Get
        End Property

        Friend ReadOnly Property IsFolder As Boolean
            Get
                Return mPath <> "" AndAlso System.IO.Directory.Exists(mPath)
            End Get
        End Property
    End Class

    ''' <summary>A layer file (.lyr); its Layer is read through LayerFileClass when first asked for.</summary>
    Public Class GxLayerClass
        Inherits GxFileClass
        Implements IGxLayer

        Private mLayer As ILayer

        Public Overrides Property Path As String
            Get
                Return MyBase.Path
            End Get
            Set(value As String)
                MyBase.Path = value
                mLayer = Nothing
            End Set
        End Property

        Public Overrides ReadOnly Property Category As String
            Get
                Return "Layer"
            End Get
        End Property

        Public Property Layer As ILayer Implements IGxLayer.Layer
            Get
                If mLayer Is Nothing AndAlso System.IO.File.Exists(Path) Then
                    Dim aLayerFile As ILayerFile = New LayerFileClass
                    If aLayerFile.IsLayerFile(Path) Then
                        aLayerFile.Open(Path)
                        mLayer = aLayerFile.Layer
                        aLayerFile.Close()
                    End If
                End If
                Return mLayer
            End Get
            Set(value As ILayer)
                mLayer = value
            End Set
        End Property
    End Class

    Friend Class EnumGxObjectClass
        Implements IEnumGxObject

        Private ReadOnly mItems As List(Of IGxObject)
        Private mPos As Integer

        Public Sub New(ByVal aItems As List(Of IGxObject))
            mItems = aItems
        End Sub

        Public Function [Next]() As IGxObject Implements IEnumGxObject.Next
            If mPos >= mItems.Count Then Return Nothing
            mPos += 1
            Return mItems(mPos - 1)
        End Function

        Public Sub Reset() Implements IEnumGxObject.Reset
            mPos = 0
        End Sub
    End Class

    ''' <summary>The basic types: folders are shown (double click opens them), no file is.</summary>
    Public Class GxFilterBasicTypesClass
        Implements IGxObjectFilter

        Public Function CanChooseObject(ByVal [object] As IGxObject, ByRef result As esriDoubleClickResult) As Boolean Implements IGxObjectFilter.CanChooseObject
            result = If(CanDisplayObject([object]), esriDoubleClickResult.esriDCRShowChildren, esriDoubleClickResult.esriDCRDefault)
            Return False
        End Function

        Public Function CanDisplayObject(ByVal [object] As IGxObject) As Boolean Implements IGxObjectFilter.CanDisplayObject
            Return [object] IsNot Nothing AndAlso [object].Category = "Folder"
        End Function

        Public Function CanSaveObject(ByVal Location As IGxObject, ByVal newObjectName As String, ByRef objectAlreadyExists As Boolean) As Boolean Implements IGxObjectFilter.CanSaveObject
            If Not CanDisplayObject(Location) Then Return False
            objectAlreadyExists = System.IO.File.Exists(System.IO.Path.Combine(Location.FullName, newObjectName))
            Return True
        End Function

        Public ReadOnly Property Description As String Implements IGxObjectFilter.Description
            Get
                Return "Basic Types"
            End Get
        End Property

        Public ReadOnly Property Name As String Implements IGxObjectFilter.Name
            Get
                Return "Basic Types"
            End Get
        End Property
    End Class

    ''' <summary>The catalog's file types: (extension without dot, description, image path) each.</summary>
    Friend Class GxFileFilterClass
        Implements IGxFileFilter

        Friend ReadOnly Types As New List(Of String())

        Public Function FindFileType(ByVal extension As String) As Integer Implements IGxFileFilter.FindFileType
            Return Types.FindIndex(Function(t) String.Equals(t(0), extension.TrimStart("."c), StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub AddFileType(ByVal extension As String, ByVal description As String, ByVal imagePath As String) Implements IGxFileFilter.AddFileType
            Types.Add(New String() {extension.TrimStart("."c), description, imagePath})
        End Sub

        Public Sub DeleteFileType(ByVal index As Integer) Implements IGxFileFilter.DeleteFileType
            Types.RemoveAt(index)
        End Sub
    End Class

    Friend Class GxCatalogClass
        Implements IGxCatalog

        Friend ReadOnly Filter As New GxFileFilterClass

        Public ReadOnly Property FileFilter As IGxFileFilter Implements IGxCatalog.FileFilter
            Get
                Return Filter
            End Get
        End Property
    End Class

End Namespace
