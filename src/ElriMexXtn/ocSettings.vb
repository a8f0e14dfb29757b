' Keeps the extension's settings in two ArcObjects property sets: application defaults built in
' code and per-user values persisted to a user.config file under the roaming application-data
' folder. The constructor registers the instance as the shared one, builds the defaults, creates
' user.config from them if it is missing, and then calls Reload. Reload reads user.config and, if
' the file names another config file, loads that file on top of it. Load and Save serialize a
' property set through a memory blob stream and check or stamp an identifying GUID. Shared helpers
' reach the single instance through GetSelf and read user values first, then defaults.
Imports System.Reflection
Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports Microsoft.Win32
Imports stdole
Imports oxModul = ArcMapClassElriMex.oxModul
Imports ArcMapClassElriMex.AGS

Namespace ElriMexXtn
<Serializable()> _
Public Class ocSettings

    ''' <summary>
    ''' Shared instance used by all Shared members. GetSelf creates it on first use, and every
    ''' constructor call replaces it.
    ''' </summary>
    Private Shared Self As ocSettings

    'Hidden variable
    Private mAppPropSet As PropertySetClass
    ''' <summary>
    ''' mAppPropSet holds the defaults from Initialize and is never written to a file. mUsrPropSet
    ''' holds the loaded and edited user values and is the only set that Save serializes.
    ''' </summary>
    Private mUsrPropSet As PropertySetClass

    ' Set by SetUserPath
    Private _UserPath As String
    ' Set by Conf/Load
    Private _ConfFile As String

    'User Settings 
    Private _XtnElriMexAF As String
    ''' <summary>
    ''' Cached values that OnAfterLoad sets from each loaded file, falling back to the defaults.
    ''' Their setters also write them back into the user set.
    ''' </summary>
    Private _QryMinScale As Double
    Private _QryExtentType As oxModul.elrimexQueryExtentType4Xtn
    ''' <summary>
    ''' Filled lazily by the SpatialReference getter and never handed out directly. Callers always
    ''' receive a clone.
    ''' </summary>
    Private _AgsSpatialReference As ISpatialReference

    'Property by other classes
    Public Event SettingsLoaded(ByVal Obj As Object, ByVal Names As Object)

    ''' <summary>
    ''' Self must be set before Reload, because OnAfterLoad reads the defaults through Self.
    ''' Initialize must run before SetUserPath, because OnMissingUserFile copies the default set.
    ''' </summary>
    Public Sub New()
        Self = Me
        Initialize()

        SetUserPath()
        Reload()
    End Sub

#Region "Settings"
    '-------------------------------------------------
    '       Settings of ElriMex Extension
    '-------------------------------------------------

    Friend ReadOnly Property UserProperties() As String()
        Get
            ' Per-user keys that are stripped when a separate config file is loaded over
            ' user.config, so that file cannot overwrite the user's timeout, language, config
            ' reference or AF folder.
            Return New String() {"usrTimeOut", "usrLanguage", "usrConfFile", "usrElriMexAF"}
        End Get
    End Property

    Friend Shared ReadOnly Property AppGUID() As String
        Get
            ' The extension UID as text. It is stamped into saved files as savGUID, and
            ' OnAfterLoad requires it to match.
            Return ElriMexBase.Item.ExtensionUID.Value.ToString
        End Get
    End Property

    ''' <summary>
    ''' The extension's own assembly: My.Application.Info describes the host's program wherever the host
    ''' is a managed program, and the extension only where it is not.
    ''' </summary>
    Friend Shared ReadOnly Info As New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(GetType(ocSettings).Assembly)

    Friend Shared ReadOnly Property AppName() As String
        Get
            Return Info.ProductName
        End Get
    End Property

    Friend Shared ReadOnly Property AppVersion() As String
        Get
            Dim sVersion As String = Info.Version.ToString
            If sVersion.EndsWith(".0") Then sVersion = sVersion.Substring(0, sVersion.LastIndexOf("."))
            Return sVersion
        End Get
    End Property

    Friend Shared ReadOnly Property AppPrefix() As String
        Get
            Return My.Settings.appPrefix
        End Get
    End Property

    Friend Property XtnLanguage() As String
        Get
            Dim sLanguage As String
            ' A missing user key raises, which falls through to the default. An empty result from
            ' either set becomes "en".
            Try
                'get user.config first
                sLanguage = CStr(mUsrPropSet.GetProperty("usrLanguage"))
            Catch ex As Exception
                sLanguage = CStr(mAppPropSet.GetProperty("usrLanguage"))
            End Try
            If String.IsNullOrEmpty(sLanguage) Then sLanguage = "en"
            Return sLanguage
        End Get
        Set(ByVal value As String)
            mUsrPropSet.SetProperty("usrLanguage", value)
        End Set
    End Property

    Friend Property XtnElriMexAF() As String
        Get
            Return _XtnElriMexAF
        End Get
        Set(ByVal value As String)
            ' An empty value clears the AF folder in the user set. A folder that contains the ini
            ' file is stored as given.
            If String.IsNullOrEmpty(value) Then
                value = ""
            ElseIf Not File.Exists(Path.Combine(value, "elrimex.ini")) Then
                ' A folder without elrimex.ini is not accepted; the previously stored user value is
                ' written back instead. _XtnElriMexAF changes only on the next Reload.
                value = CStr(mUsrPropSet.GetProperty("usrElriMexAF"))
            End If
            mUsrPropSet.SetProperty("usrElriMexAF", value)
        End Set
    End Property

    '-------------------------------------------------
    '       Settings of available All Configs 
    '-------------------------------------------------

    ' Set by method Conf/Load - Can also be User config file!
    Friend Property ConfFile() As String
        Get
            Return _ConfFile
        End Get
        Set(ByVal value As String)
            _ConfFile = value
        End Set
    End Property

    'Set the Path where xtnConfSubDirLyr expected to be found
    Friend ReadOnly Property ConfLyrDir() As String
        Get
            ' Empty when no config file is loaded. Otherwise it is the layer subfolder beside the
            ' loaded config file.
            Return GetFullLyrDir(ConfFile)
        End Get
    End Property

    '-------------------------------------------------
    '       Settings of User Config-Files only
    '-------------------------------------------------

    'Set the Path where xtnConfSubDirLyr expected to be found
    Friend ReadOnly Property UserLyrDir() As String
        Get
            Return GetFullLyrDir(UserFile)
        End Get
    End Property

    Friend Property ComTimeOut() As Integer
        Get
            Dim lTimeOut As Integer
            ' Reads the user value first. If the key is missing from the user set, it uses the
            ' default.
            Try
                'get user.config first
                lTimeOut = CInt(mUsrPropSet.GetProperty("usrTimeOut"))
            Catch ex As Exception
                lTimeOut = CInt(mAppPropSet.GetProperty("usrTimeOut"))
            End Try

            ' The result is never negative. A stored value of -30 is returned as 30.
            Return Math.Abs(lTimeOut)
        End Get
        Set(ByVal value As Integer)
            mUsrPropSet.SetProperty("usrTimeOut", Math.Abs(value))
        End Set
    End Property

    Friend Property QryExtentType() As oxModul.elrimexQueryExtentType4Xtn
        Get
            Return _QryExtentType
        End Get
        Set(ByVal value As oxModul.elrimexQueryExtentType4Xtn)
            ' Undefined numeric values are rejected with an exception, so neither the cache nor
            ' the user set ever holds them.
            If [Enum].IsDefined(GetType(oxModul.elrimexQueryExtentType4Xtn), value) Then
                _QryExtentType = value
                mUsrPropSet.SetProperty("qryExtentType", _QryExtentType)
            Else
                Throw New ArgumentException("elrimexQueryExtentType4Xtn " & CInt(value) & "is not defined!")
            End If
        End Set
    End Property

    Friend Property QryMinScale() As Double
        Get
            Return _QryMinScale
        End Get
        Set(ByVal value As Double)
            ' The sign is dropped before the value is cached and stored. For example, -5000
            ' becomes 5000.
            _QryMinScale = Math.Abs(value)
            mUsrPropSet.SetProperty("qryMinScale", _QryMinScale)
        End Set
    End Property

    Friend Property SpatialReference() As ISpatialReference
        Get
            ' On first access, the reference is taken from the user set. If the key is missing or
            ' the cast fails, an unknown coordinate system is used instead.
            If _AgsSpatialReference Is Nothing Then
                Try
                    _AgsSpatialReference = CType(mUsrPropSet.GetProperty("agsSpatialReference"), ISpatialReference)
                Catch ex As Exception
                    'Initialize Unknown Coordinate System if value in usrPropSet was not found
                    _AgsSpatialReference = UnknownCoordinateSystem()
                    mAppPropSet.SetProperty("agsSpatialReference", Self._AgsSpatialReference)
                End Try
            End If
            ' Returning a clone keeps callers from changing the cached reference in place.
            Dim x As IClone = _AgsSpatialReference
            Return CType(x.Clone, ISpatialReference)
        End Get
        Set(ByVal value As ISpatialReference)
            ' Nothing is rejected, so the getter's lazy fallback only applies when no value has
            ' been set.
            If value Is Nothing Then Throw New ArgumentNullException("Argument value as ISpatialReference was not defined!")
            _AgsSpatialReference = value
            mUsrPropSet.SetProperty("agsSpatialReference", _AgsSpatialReference)
        End Set
    End Property

#End Region

#Region " Paths "

    Friend ReadOnly Property UserFile() As String
        Get
            ' Always the fixed file name inside the per-version user folder, whether or not the
            ' file exists yet.
            Return Path.Combine(_UserPath, "user.config")
        End Get
    End Property

    Friend ReadOnly Property UserPath() As String
        Get
            ' Creates the folder on every access, so anything that writes through this property
            ' can rely on the folder existing.
            My.Computer.FileSystem.CreateDirectory(_UserPath)
            Return _UserPath
        End Get
    End Property

    Friend Shared Function getUserPath() As String
        Dim sCompany As String = Info.CompanyName
        Dim sProduct As String = Info.ProductName
        ' Only major and minor are used, so builds 2.3.0 and 2.3.7 share the folder "2.3", and a
        ' change of minor version starts with a new user.config.
        Dim sVersion As String = String.Format("{0}.{1}", Info.Version.Major, Info.Version.Minor)

        ' A company name whose first word matches this fixed name (ignoring case) is shortened to
        ' that name alone, so the folder does not vary with the suffix.
        If sCompany.Split(" "c)(0).ToUpper = "Drametix".ToUpper Then sCompany = "Drametix"
        Dim sPath As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)
        sPath = Path.Combine(sPath, sCompany)
        sPath = Path.Combine(sPath, sProduct)
        sPath = Path.Combine(sPath, sVersion)
        Return sPath
    End Function

    Private Sub SetUserPath()
        _UserPath = getUserPath()

        ' On first run for this version, a user.config is written from the defaults before Reload
        ' tries to read it.
        If Not File.Exists(UserFile) Then
            'Write initial User-File if doesn´t exists
            OnMissingUserFile()
        End If
    End Sub

    Private Function GetFullLyrDir(ByRef aConfigFile As String) As String
        Dim sPath As String

        ' No config file gives an empty directory. Any failure while building or creating the path
        ' also gives an empty directory, which GetLyrFiles then treats as having no files.
        If String.IsNullOrEmpty(aConfigFile) Then
            sPath = ""
        Else
            Try
                ' The parent folder of the config file joined with the configured layer subfolder
                ' name. The folder is created so that later copies into it can succeed.
                sPath = Path.Combine(My.Computer.FileSystem.GetParentPath(aConfigFile), My.Settings.xtnConfSubDirLyr)
                My.Computer.FileSystem.CreateDirectory(sPath)
            Catch ex As Exception
                sPath = ""
            End Try
        End If

        Return sPath
    End Function

    Private Function GetLyrFiles(ByVal aLyrDir As String) As FileInfo()
        Dim aLyrFiles() As FileInfo
        Dim aDir As DirectoryInfo

        If String.IsNullOrEmpty(aLyrDir) Then
            aLyrFiles = New FileInfo() {}
        Else
            aDir = New DirectoryInfo(aLyrDir)
            ' A three-letter extension pattern in GetFiles also matches longer extensions such as
            ' ".lyrx", so the next line keeps only exact ".lyr" files.
            aLyrFiles = aDir.GetFiles("*.lyr")
            aLyrFiles = Array.FindAll(aLyrFiles, Function(pFile) pFile.Extension.ToLower = ".lyr")
            ' Sorted by file name so callers get a stable order.
            Array.Sort(aLyrFiles, New FileComparer)
        End If

        Return aLyrFiles
    End Function

    Class FileComparer
        Implements IComparer(Of FileInfo)

        Public Function Compare(ByVal aFile1 As System.IO.FileInfo, ByVal aFile2 As System.IO.FileInfo) As Integer Implements System.Collections.Generic.IComparer(Of System.IO.FileInfo).Compare
            ' Culture-sensitive comparison of bare file names. Folders are not part of the
            ' comparison.
            Return String.Compare(aFile1.Name, aFile2.Name)
        End Function
    End Class

    Friend Shared Function GetUserLyrFiles() As FileInfo()
        ' Makes sure the shared instance exists before its user layer folder is used.
        GetSelf()
        Return Self.GetLyrFiles(Self.UserLyrDir)
    End Function

    Friend Shared Function GetConfLyrFiles() As FileInfo()
        GetSelf()
        Return Self.GetLyrFiles(Self.ConfLyrDir)
    End Function

#End Region

#Region " Shared Methodes "

    Friend Shared Function GetSelf() As ocSettings
        ' Lazily creates the shared instance. Because the constructor assigns Self itself, a
        ' second New also replaces it.
        If Self Is Nothing Then Self = New ocSettings
        Return Self
    End Function

    Friend Shared Function GetElriMexRootDir() As String
        Return ElriMexConfiguration.GetElriMexRootDir
    End Function

#End Region

#Region " UserSettings "

    Private Sub Initialize()
        ' Defaults come from application settings, except the AF folder, which comes from the root
        ' directory lookup. These keys seed a new user.config and serve as the fallback for every
        ' user lookup.
        mAppPropSet = New PropertySetClass
        mAppPropSet.SetProperty("xtnVersion", AppVersion)
        mAppPropSet.SetProperty("usrLanguage", My.Settings.Item("xtnLanguage"))
        mAppPropSet.SetProperty("usrElriMexAF", ElriMexConfiguration.GetElriMexRootDir)
        mAppPropSet.SetProperty("usrTimeOut", My.Settings.Item("comTimeOut"))
        mAppPropSet.SetProperty("qryMinScale", My.Settings.Item("qryMinScale"))
        mAppPropSet.SetProperty("qryExtentType", My.Settings.Item("qryExtentType"))
        mAppPropSet.SetProperty("comToolDescSelected", My.Settings.Item("comToolDescSelected"))
        'Initialize ToolSettings
        mAppPropSet.SetProperty("comToolSettings_0014", "")
        ' Tool settings keys start as empty strings, so reading them by name succeeds before any
        ' tool has stored a value.
        mAppPropSet.SetProperty("comToolSettings_0015", "")
        mAppPropSet.SetProperty("comToolSettings_0016", "")
        mAppPropSet.SetProperty("comToolSettings_0025", "")
    End Sub

    Private Sub InitializeAGS()
        mAppPropSet.SetProperty("agsSpatialReference", UnknownCoordinateSystem())
    End Sub

    Private Shared Function UnknownCoordinateSystem() As ISpatialReference
        Return New UnknownCoordinateSystemClass
    End Function

    ''' <summary>
    ''' A new catalog dialog for the config files (*.config) of cmdXtnConfOpen and cmdXtnConfSaveAs.
    ''' </summary>
    Friend Function ConfFileGxDialog() As ESRI.ArcGIS.CatalogUI.IGxDialog
        ' Only config files can be picked, one at a time, and the dialog reopens at the last used
        ' location.
        Dim pGxDialog As ESRI.ArcGIS.CatalogUI.IGxDialog = New ESRI.ArcGIS.CatalogUI.GxDialogClass
        pGxDialog.ObjectFilter = New GxFilterFileConfig
        pGxDialog.RememberLocation = True
        pGxDialog.AllowMultiSelect = False
        pGxDialog.Title = "ElriMexXtn - Config-File"
        Return pGxDialog
    End Function

    Private Sub DebugSettings(Optional ByVal aPropSet As IPropertySet2 = Nothing, Optional ByVal aNames As String() = Nothing)
    End Sub

    Friend Sub Reload()
        'Check user propeties first
        mUsrPropSet = New PropertySetClass
        ' Starts from an empty user set, so keys removed from the file do not survive a reload.
        ' Load also resolves any referenced config file.
        Load(UserFile)
        'Debug
        DebugSettings(mUsrPropSet)

        'Check elrimexAF
        Dim sAF As String

        ' An AF folder missing from the user set, or one that lacks the ini file, falls back to
        ' the default root directory.
        Try
            sAF = CStr(mUsrPropSet.GetProperty("usrElriMexAF"))
            ' An empty AF folder stays empty and is not replaced by the default. Only a folder
            ' lacking elrimex.ini falls back to the ElriMex root directory.
            If String.IsNullOrEmpty(sAF) Then
                sAF = ""
                Exit Try
            End If

            If Not File.Exists(Path.Combine(sAF, "elrimex.ini")) Then
                Throw New Exception(Path.Combine(sAF, "elrimex.ini") & " was not found!")
            End If

        Catch ex As Exception
            sAF = CStr(mAppPropSet.GetProperty("usrElriMexAF"))
        End Try

        ' Only Reload writes this cache. The property setter changes the user set alone.
        _XtnElriMexAF = sAF
    End Sub

    'Copy Settings from App.config
    Private Sub OnMissingUserFile()
        '------------------------------------------------------------    
        '   Set default values with those in App.config
        '------------------------------------------------------------    
        Dim sLanguage As String
        Dim aNames As Object = Nothing
        Dim aValues As Object = Nothing

        'Set default user strings
        mAppPropSet.GetAllProperties(aNames, aValues)
        ' The user set starts as a full copy of the defaults, so the first user.config contains
        ' every default key.
        mUsrPropSet = New PropertySetClass
        mUsrPropSet.SetProperties(aNames, aValues)

        'Get Values From App.config and write to user.config 
        Dim sRegSubPath As String = "Software\ElriMex-System\Extension\ArcElriMex"
        Dim sRegPath As String = "HKEY_CURRENT_USER\" & sRegSubPath
        Dim sRegSubKey As RegistryKey
        ' When the registry key exists, its TimeOut value replaces the default timeout. The
        ' Language value wins over sCulture, which wins over the default language, because each
        ' GetValue falls back to the previous result.
        sRegSubKey = Registry.CurrentUser.OpenSubKey(sRegSubPath)
        If sRegSubKey Is Nothing Then
        Else
            sRegSubKey.Close()
            Dim lTimeOut As Integer

            lTimeOut = CInt(mAppPropSet.GetProperty("usrTimeOut"))
            lTimeOut = CInt(Registry.GetValue(sRegPath, "TimeOut", lTimeOut))
            mUsrPropSet.SetProperty("usrTimeOut", lTimeOut)

            sLanguage = CStr(mAppPropSet.GetProperty("usrLanguage"))
            sLanguage = CStr(Registry.GetValue(sRegPath, "sCulture", sLanguage))
            sLanguage = CStr(Registry.GetValue(sRegPath, "Language", sLanguage))
            mUsrPropSet.SetProperty("usrLanguage", sLanguage)
        End If

        '------------------------------------------------------------    
        '   Write to user.config
        '------------------------------------------------------------    
        My.Computer.FileSystem.CreateDirectory(UserPath)
        ' Writes the first user.config. Because the file name is UserFile, Save also clears
        ' ConfFile and stores an empty usrConfFile.
        Save(UserFile)

        '------------------------------------------------------------    
        '   Install User-Lyr
        '------------------------------------------------------------    
        InstallUserLyrs()

        '------------------------------------------------------------    
        '   Delete HKey-Entries 
        '------------------------------------------------------------    
        Try
            ' The registry key is removed after its values are copied, so they are read at most
            ' once. Failures, including a missing key, are ignored.
            Registry.CurrentUser.DeleteSubKeyTree(sRegSubPath)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub InstallUserLyrs()
        '------------------------------------------------------------    
        '   Copy Layer-File to Install dir
        '------------------------------------------------------------    
        Dim aFileInfo As New FileInfo(System.Reflection.Assembly.GetExecutingAssembly().Location)
        ' Starts from the folder of this assembly and walks up toward the root.
        Dim sCurrentDirectory As String = aFileInfo.DirectoryName

        '   Get Source Lyr-Dir
        Dim sCurrentTargetDirectory As String = UserLyrDir
        ' The source is the "lyr" folder next to the nearest ancestor named "bin", e.g.
        ' ...\App\bin\x86\lib.dll gives ...\App\lyr. Without such an ancestor there is none.
        While sCurrentDirectory IsNot Nothing AndAlso Not Path.GetFileName(sCurrentDirectory).ToLower = "bin"
            sCurrentDirectory = Path.GetDirectoryName(sCurrentDirectory)
        End While
        ' GetDirectoryName returns Nothing at a root, which ends the walk without a match.
        If sCurrentDirectory Is Nothing Then Return

        ' For example, ...\App\bin\x86 gives ...\App\lyr.
        Dim sLyrDirSource As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(sCurrentDirectory), "lyr"))
        'Copy all Layer-Files to target dir 
        If Directory.Exists(sLyrDirSource) Then
            Dim aInfos() As FileInfo = Me.GetLyrFiles(sLyrDirSource)
            For Each aFileInfo In aInfos
                Try
                    ' Existing files are not overwritten. CopyTo fails on them, and that failure,
                    ' like any other per-file error, is ignored.
                    aFileInfo.CopyTo(Path.Combine(sCurrentTargetDirectory, aFileInfo.Name))
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    Private Sub OnBeforeSave(ByRef aPropSet As IPropertySet2, ByVal ParamArray aWithoutProperties As String())
        '------------------------------------------------------------    
        '    Change Value of usrConfFile before save if equal UserFile 
        '------------------------------------------------------------    
        If Me.ConfFile = UserFile Then
            ' When the current config is user.config itself, an empty usrConfFile is written, so
            ' the user file never refers to itself. Any other path is recorded so that Reload
            ' loads it again.
            aPropSet.SetProperty("usrConfFile", "")
        Else
            aPropSet.SetProperty("usrConfFile", ConfFile)
        End If

        '------------------------------------------------------------    
        '     Remove Properties 
        '------------------------------------------------------------    
        For Each sName As String In aWithoutProperties
            Try
                ' Names that are not present are skipped silently.
                aPropSet.RemoveProperty(sName)
            Catch ex As Exception
            End Try
        Next

        '------------------------------------------------------------    
        '    Set Save-Infos  savDate, savUser and savMain 
        '------------------------------------------------------------    
        aPropSet.SetProperty("savDate", Now)
        ' Save stamps. savGUID is what OnAfterLoad later checks to accept the file.
        aPropSet.SetProperty("savUser", Environment.UserName)
        aPropSet.SetProperty("savGUID", AppGUID)
        aPropSet.SetProperty("savInfo", String.Format("{0} (Build {1})", AppName, AppVersion))

    End Sub

    Friend Sub OnAfterLoad(ByRef aPropSet As IPropertySet2, ByVal ParamArray aWithoutProperties As String())
        '------------------------------------------------------------    
        '   Check Config-File if it was written with this application 
        '------------------------------------------------------------    
        If aPropSet.Count = 0 Then Throw New ArgumentException("Wrong Config-File (No entries found)")

        ' An empty set, a missing savGUID, or a GUID from another extension makes Load reject the
        ' whole file before anything is merged.
        Dim sGUID As String
        Try
            sGUID = CStr(aPropSet.GetProperty("savGUID"))
        Catch ex As Exception
            Throw New ArgumentException("Wrong Config-File (GUID was not found)")
        End Try
        If Not sGUID = AppGUID Then Throw New ArgumentException("Wrong Config-File (GUID is wrong)")

        '------------------------------------------------------------    
        '    Remove Properties 
        '------------------------------------------------------------    
        For Each sName As String In aWithoutProperties
            ' Stripping happens before the merge in Load, so the excluded keys in the user set
            ' keep their current values.
            Try : aPropSet.RemoveProperty(sName) : Catch ex As Exception : End Try
        Next

        '------------------------------------------------------------    
        '   QueryParameter 
        '------------------------------------------------------------    
        Try
            ' A missing, non-convertible or undefined extent type falls back to the default.
            _QryExtentType = CType(aPropSet.GetProperty("qryExtentType"), oxModul.elrimexQueryExtentType4Xtn)
            If Not [Enum].IsDefined(GetType(oxModul.elrimexQueryExtentType4Xtn), _QryExtentType) Then Throw New ArgumentException("elrimexQueryExtentType4Xtn " & CInt(_QryExtentType) & "is not defined!")
        Catch ex As Exception
            _QryExtentType = CType(Self.mAppPropSet.GetProperty("qryExtentType"), oxModul.elrimexQueryExtentType4Xtn)
        End Try

        Try
            ' A stored minimum scale of -2500 is cached as 2500. A missing or non-numeric value
            ' uses the default as stored.
            _QryMinScale = CType(aPropSet.GetProperty("qryMinScale"), Double)
            _QryMinScale = Math.Abs(_QryMinScale)
        Catch ex As Exception
            _QryMinScale = CType(Self.mAppPropSet.GetProperty("qryMinScale"), Double)
        End Try
    End Sub

    Friend Shared Sub SaveUserFile()
        GetSelf()

        ' Writes to a temporary file in the user folder first, so a failed write leaves the
        ' existing user.config intact.
        My.Computer.FileSystem.CreateDirectory(Self.UserPath)
        'Save to tmp-File and rename if succedded 
        Dim sTmpFile As String = Path.ChangeExtension("tmp_" & Path.GetRandomFileName, "config")
        sTmpFile = Path.Combine(Self.UserPath, sTmpFile)
        ' Save takes its target as the config file; the temporary file is none, so the reference stays.
        Dim sConfFile As String = Self.ConfFile
        Try
            Self.Save(sTmpFile)
            ' Save shows a failed write and leaves ConfFile as it was; the user file is then kept.
            Dim bWritten As Boolean = (Self.ConfFile = sTmpFile)
            Self.ConfFile = sConfFile
            If Not bWritten Then Throw New IOException(sTmpFile)
            ' The old user file is only deleted after the temporary file has been written
            ' successfully.
            File.Delete(Self.UserFile)
            File.Move(sTmpFile, Self.UserFile)
        Catch ex As Exception
            File.Delete(sTmpFile)
        End Try
    End Sub

    Friend Shared Function GetProperty(ByVal aName As String) As Object
        'Get Value from User then from Application
        If String.IsNullOrEmpty(aName) Then Throw New ArgumentNullException("Argument aName is null or empty!")

        GetSelf()

        ' The user value comes first. If the key is missing there, the default is used. If it is
        ' missing from both sets, an ArgumentException is raised.
        Try
            Return Self.mUsrPropSet.GetProperty(aName)
        Catch ex As Exception
            Try
                Return Self.mAppPropSet.GetProperty(aName)
            Catch ex2 As Exception
                Throw New ArgumentException("Property " & aName & "is not defined!")
            End Try
        End Try
    End Function

    Friend Shared Sub SetProperty(ByVal aName As String, ByVal aValue As Object)
        If String.IsNullOrEmpty(aName) Then Throw New ArgumentNullException("Argument aName is null or empty!")
        GetSelf()

        ' Only the user set changes. The value reaches disk on the next Save or SaveUserFile.
        Self.mUsrPropSet.SetProperty(aName, aValue)
    End Sub

    Friend Shared Function GetSpatialReference() As ISpatialReference
        GetSelf()

        ' Returns a copy, so callers can change it freely without touching the cached reference.
        Dim x As IClone = Self.SpatialReference
        Return CType(x.Clone, ISpatialReference)
    End Function

#End Region


#Region " Save/Load "

    Friend Sub Load(ByVal aFileName As String, ByVal ParamArray aWithoutProperties As String())

        Try
            '------------------------------------------------------------    
            '    Get PropertySet from File  
            '------------------------------------------------------------    
            Dim aPropStream As IBlobStream
            Dim aPropSet As PropertySetClass
            Dim aStream As IStream

            aPropSet = New PropertySetClass
            aPropStream = New MemoryBlobStreamClass
            ' Reads the whole file into memory, then deserializes it into a fresh set. A
            ' deserialization error is reported as a wrong config file.
            aPropStream.LoadFromFile(aFileName)
            aStream = aPropStream
            Try
                aPropSet.Load(aStream)
            Catch ex As Exception

                Throw New ArgumentException("Wrong Config-File (File is wrong)")
            End Try

            ' Validation and exclusion happen on the loaded set before anything is merged, so a
            ' rejected file leaves the user set untouched.
            OnAfterLoad(aPropSet, aWithoutProperties)

            Dim aNames As Object = Nothing
            Dim aValues As Object = Nothing
            aPropSet.GetAllProperties(aNames, aValues)
            ' Merges the loaded keys over the user set. Keys that exist only in the user set are
            ' kept.
            mUsrPropSet.SetProperties(aNames, aValues)

            'Set ConfigFile
            If aFileName = UserFile Then
                'UserFile
                If aWithoutProperties.Contains("usrConfFile") Then
                    'For SettingsVerwalten.ocSavePanel.MyLoadValues because @conf here is used for the default conf value
                    mUsrPropSet.SetProperty("usrConfFile", "")
                    _ConfFile = ""
                    RaiseEvent SettingsLoaded(Me, aNames)
                Else
                    'Try to set  Config from user.config 
                    Try
                        ' A referenced config file is loaded recursively with UserProperties
                        ' stripped. That nested Load records its own path in _ConfFile and raises
                        ' the event itself.
                        _ConfFile = CStr(mUsrPropSet.GetProperty("usrConfFile"))
                        If _ConfFile = UserFile Then
                            _ConfFile = ""
                            RaiseEvent SettingsLoaded(Me, aNames)
                            Exit Try
                        End If
                        If Not String.IsNullOrEmpty(_ConfFile) Then Load(_ConfFile, UserProperties)
                    Catch ex As Exception
                        _ConfFile = ""
                        RaiseEvent SettingsLoaded(Me, aNames)
                    End Try
                End If
            Else
                ' Any other file becomes the current config file.
                _ConfFile = aFileName
                RaiseEvent SettingsLoaded(Me, aNames)
            End If

        Catch ex As Exception
            ' Every failure in loading, including a missing file or a GUID check, ends here with a
            ' message box. The exception is not passed on to the caller.
            Dim sMsg As String
            sMsg = String.Format("Settings could not be load from file{0}{1}{0}", vbNewLine, aFileName)
            MsgBox(sMsg, MsgBoxStyle.Critical, "ElriMexXtn - Load Settings")
        End Try
    End Sub

    Friend Sub Save(ByVal aFileName As String, ByVal ParamArray aWithoutProperties As String())
        Dim aPropStream As IBlobStream
        Dim aPropSet As PropertySetClass
        Dim aStream As IStream
        Dim aNames As Object
        Dim aValues As Object
        aNames = Nothing
        aValues = Nothing
        ' Save works on a copy of the user set, so the removals and save stamps from OnBeforeSave
        ' never reach mUsrPropSet.
        mUsrPropSet.GetAllProperties(aNames, aValues)
        ' A fresh set filled from the name and value arrays of the user set.
        aPropSet = New PropertySetClass
        aPropSet.SetProperties(aNames, aValues)

        ' Adds the config reference and save stamps, and strips excluded names, in the copy only.
        OnBeforeSave(aPropSet, aWithoutProperties)
        aPropStream = New MemoryBlobStreamClass
        aStream = aPropStream
        aPropSet.Save(aStream, 0)

        Try
            ' ConfFile is updated only after a successful write, and it is cleared for
            ' user.config. SaveUserFile relies on this to detect a failed write.
            aPropStream.SaveToFile(aFileName)
            If aFileName = UserFile Then
                'UserFile
                _ConfFile = ""
            Else
                _ConfFile = aFileName
            End If
        Catch ex As Exception
            Dim sMsg As String = String.Format("Settings could not be saved into file{0}{1}{0}{0}{2}", vbNewLine, aFileName, ex.Message)
            MsgBox(sMsg, MsgBoxStyle.Critical, "ElriMexXtn - Save Settings")
        End Try


    End Sub


#End Region

End Class
End Namespace
