' Loads the ElriMex configuration from elrimex.ini in an application folder and answers database
' queries from it. Setting ElriMexAFolder reads the ini text and caches it. When the folder, the
' text or the read status changed, UpdateConfig derives ProgramData and the user-database switch
' from that text. Sections and key=value lines are picked out with regular expressions by
' GetConfigSection and GetConfigParameter. Databases combine two sources: the [Systemdatabases]
' list of the ini, resolved through GetDbSource, GetDbConfig and GetDbADOConnection, and user
' databases under a registry key. A single shared instance, set by every constructor call, serves
' as the default configuration.
Imports System
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Public Class ElriMexConfiguration
    ''' <summary>
    ''' The most recently constructed instance is the one that getElriMexConfiguration returns.
    ''' </summary>
    Private Shared sElriMexConf As ElriMexConfiguration
    ''' <summary>
    ''' Holds the folder with exactly one trailing separator, or "" when none is set.
    ''' </summary>
    Private _ElriMexAFolder As String
    Private _ElriMexIniText As String
    Private _ElriMexIniAltered As Boolean
    ''' <summary>
    ''' The failure of the previous read is remembered, so the next folder assignment always counts
    ''' as a change and reloads the derived values.
    ''' </summary>
    Private _ElriMexIniFailure As Boolean
    Private _ProgramData As String
    Private _UserADODataBases As Boolean

    Public Sub New(Optional ByVal aAppFolder As String = Nothing)
        ' The shared reference is set before the folder assignment. Code reached from the setter
        ' that calls getElriMexConfiguration therefore already sees this instance.
        sElriMexConf = Me
        _ElriMexIniFailure = False
        If aAppFolder IsNot Nothing Then
            ElriMexAFolder = aAppFolder
        Else
            ElriMexAFolder = GetElriMexRootDir()
        End If
    End Sub

    Public Shared Function getElriMexConfiguration() As ElriMexConfiguration
        If ElriMexConfiguration.sElriMexConf Is Nothing Then sElriMexConf = New ElriMexConfiguration(Nothing)
        Return sElriMexConf
    End Function

    ''' <summary>
    ''' Returns "" when the registered root has no elrimex.ini or the lookup throws, and Nothing when
    ''' the registry gives Nothing.
    ''' </summary>
    Friend Shared Function GetElriMexRootDir() As String
        Dim strRes As String
        Try
            strRes = ElriMex.Registry.getRootDir()
            If Not String.IsNullOrEmpty(strRes) Then
                If Not File.Exists(Path.Combine(strRes, "elrimex.ini")) Then
                    strRes = ""
                End If
            End If
        Catch ex As Exception
            strRes = ""
        End Try
        Return strRes
    End Function

    Public Property ElriMexAFolder As String
        Get
            Return _ElriMexAFolder
        End Get
        Set(value As String)
            Dim strElriMexIniFile As String
            Dim strElriMexIniText As String
            ' The change flag starts with the previous read failure and is then widened by the
            ' comparison below.
            _ElriMexIniAltered = _ElriMexIniFailure
            If String.IsNullOrEmpty(value) Then
                value = ""
                strElriMexIniFile = ""
                strElriMexIniText = ""
                _ElriMexIniFailure = False
            Else
                ' This keeps exactly one trailing separator, for example "C:\ElriMex\\" becomes
                ' "C:\ElriMex\".
                value = value.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
                strElriMexIniFile = Path.Combine(value, "elrimex.ini")
                Try
                    ' ReadAllText lets exceptions through, so a missing or unreadable ini lands in
                    ' the Catch, which marks the failure and shows a message.
                    strElriMexIniText = Me.ReadAllText(strElriMexIniFile)
                    _ElriMexIniFailure = False
                Catch ex As Exception
                    ' Lesefehler!
                    strElriMexIniText = ""
                    _ElriMexIniFailure = True
                    MsgBox(strElriMexIniFile & " nicht gefunden!", MsgBoxStyle.Exclamation)
                End Try
            End If
            ' String.Equals, not "<>": the first set of a new instance (Nothing to "") counts as a change.
            _ElriMexIniAltered = _ElriMexIniAltered Or _ElriMexIniFailure Or Not String.Equals(_ElriMexAFolder, value) Or Not String.Equals(_ElriMexIniText, strElriMexIniText)
            _ElriMexAFolder = value
            _ElriMexIniText = strElriMexIniText
            If _ElriMexIniAltered Then
                UpdateConfig()
            End If
            ' The normalized folder is pushed to the shared extension settings on every
            ' assignment, whether or not anything changed.
            With ArcMapClassElriMex.ElriMexXtn.ocSettings.GetSelf
                .XtnElriMexAF = Me.ElriMexAFolder
            End With
        End Set
    End Property

    Public ReadOnly Property ElriMexIniFile As String
        Get
            ' An empty folder yields "" rather than a path relative to the working directory.
            If String.IsNullOrEmpty(Me.ElriMexAFolder) Then
                Return ""
            Else
                Return Path.Combine(Me.ElriMexAFolder, "elrimex.ini")
            End If
        End Get
    End Property

    Public ReadOnly Property ElriMexIniAltered As Boolean
        Get
            Return _ElriMexIniAltered
        End Get
    End Property

    Public ReadOnly Property ProgramData As String
        Get
            Return _ProgramData
        End Get
    End Property

    Public ReadOnly Property UserDataBasesEnabled As Boolean
        Get
            Return _UserADODataBases
        End Get
    End Property

    ''' <summary>
    ''' Lists the [Systemdatabases] entries of elrimex.ini first, with source SYS, and then the
    ''' registry user databases, with source REG.
    ''' </summary>
    Public Function Databases() As List(Of elrimexDBShortDef)
        Dim lstRes As New List(Of elrimexDBShortDef)
        Dim strADOConnection As String
        Dim strSecData As String
        Dim intSecData As Integer
        Dim lstDbs As New List(Of String)
        Dim match As Match
        Dim strPattern As String
        Dim strDbName As String
        ' intSecData is 0 only when the section exists; otherwise the ini part is skipped and only
        ' registry databases can appear.
        strSecData = GetConfigSection(Me._ElriMexIniText, "Systemdatabases", intSecData)
        If intSecData = 0 Then
            ' Each line of the form key = value is matched. The key has no blanks, and blanks
            ' around "=" and at the end of the value are trimmed. The value is the database name,
            ' and the key is stored as the fourth constructor argument.
            strPattern = "(^|\n)(?<key>\S*?)[ \t]*?=[ \t]*?(?<val>\S[ \S]*?)[ \t]*?(\r|$)"
            match = Regex.Match(strSecData, strPattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            Do While match.Success
                strDbName = match.Groups("key").Value
                strSecData = match.Groups("val").Value
                strADOConnection = GetDbADOConnection(strSecData)
                ' An entry is kept only when an ADO connection string could be resolved for its
                ' name.
                If strADOConnection IsNot Nothing Then lstRes.Add(New elrimexDBShortDef(strSecData, strADOConnection, elrimexDBSource.SYS, strDbName))
                match = match.NextMatch
            Loop
        End If
        If UserDataBasesEnabled Then
            Dim strKey As String
            Dim regKey As RegistryKey
            strKey = ElriMex.Registry.Key.Database
            ' The HKEY_CURRENT_USER prefix is stripped because OpenSubKey is called on
            ' Registry.CurrentUser, which expects a relative path.
            regKey = Registry.CurrentUser.OpenSubKey(strKey.Replace("HKEY_CURRENT_USER\", ""))
            If regKey Is Nothing Then
                gElriMex.Log.Warning("insertRegSubKeys:: RegistryKey " & strKey & " nicht gefunden!")
            Else
                gElriMex.Log.Information("insertRegSubKeys:: RegistryKey " & strKey & " wird geladen...")
                For Each child As String In regKey.GetSubKeyNames()
                    strSecData = child
                    strADOConnection = Registry.GetValue(ElriMex.Registry.Key.Database(strSecData), "ADOConnection", Nothing)
                    ' Registry databases without a connection string, or whose name matches an
                    ' entry already listed (compared upper-cased), are skipped, so ini entries win
                    ' over registry entries of the same name.
                    If Not String.IsNullOrEmpty(strADOConnection) AndAlso lstRes.FindIndex(Function(db) db.Name.ToUpper = strSecData.ToUpper) = -1 Then
                        lstRes.Add(New elrimexDBShortDef(strSecData, strADOConnection, elrimexDBSource.REG, ""))
                    End If
                Next
                regKey.Close()
            End If
        End If
        Return lstRes
    End Function

    ''' <summary>
    ''' Chooses the encoding from the byte-order mark in the first four bytes of the file and falls
    ''' back to Encoding.Default when no known mark is found.
    ''' </summary>
    Private Function DetectFileEncoding(ByVal FileName As String) As Encoding
        Dim r As Encoding = Encoding.Default
        Dim byteSequence() As Byte = New Byte(4) {}
        Dim fs As FileStream = New FileStream(FileName, FileMode.Open, FileAccess.Read)
        fs.Read(byteSequence, 0, 4)
        fs.Close()
        fs.Dispose()
        If byteSequence(0) = &HEF AndAlso byteSequence(1) = &HBB AndAlso byteSequence(2) = &HBF Then
            r = Encoding.UTF8
        ElseIf byteSequence(0) = &HFE AndAlso byteSequence(1) = &HFF Then
            r = Encoding.Unicode
        ElseIf byteSequence(0) = 0 AndAlso byteSequence(1) = 0 AndAlso byteSequence(2) = &HFE AndAlso byteSequence(3) = &HFF Then
            r = Encoding.UTF32
        ElseIf byteSequence(0) = &H2B AndAlso byteSequence(1) = &H2F AndAlso byteSequence(2) = &H76 Then
            r = Encoding.UTF7
        End If
        Return r
    End Function

    ''' <summary>
    ''' Runs only from the folder setter after a detected change, so both derived values always
    ''' match the cached ini text.
    ''' </summary>
    Private Sub UpdateConfig()
        ' When the ini file has no ProgramData value, the ElriMex folder itself is used.
        Me._ProgramData = UpdateConfigParameter("System", "ProgramData", ElriMexAFolder)
        ' ProgramData gets one trailing separator so that it can be joined directly before a file
        ' name when the connection placeholder is replaced.
        If Not String.IsNullOrEmpty(_ProgramData) Then Me._ProgramData = _ProgramData.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Try
            ' The string result is converted to Boolean. Missing values give the default "true",
            ' and text that cannot be converted throws, which the Catch turns into True.
            Me._UserADODataBases = UpdateConfigParameter("Database", "UserADODataBases", "true")
        Catch ex As Exception
            Me._UserADODataBases = True
        End Try
    End Sub

    Private Function UpdateConfigParameter(ByVal aSecName As String, ByRef aParamName As String, Optional ByVal aDefaultValue As String = Nothing) As String
        Dim strRes As String
        Dim intSecError As Integer
        Dim strSecData As String
        If String.IsNullOrEmpty(aSecName) Then Throw New ApplicationException("Parameter aSecName nicht definiert")
        If String.IsNullOrEmpty(aParamName) Then Throw New ApplicationException("Parameter aParamName nicht definiert")
        ' Without ini text the default is returned directly. A missing section gives "" to
        ' GetConfigParameter, which also ends in the default because no line matches.
        If String.IsNullOrEmpty(Me._ElriMexIniText) Then
            strRes = aDefaultValue
        Else
            strSecData = GetConfigSection(Me._ElriMexIniText, aSecName, intSecError)
            strRes = GetConfigParameter(strSecData, aParamName, aDefaultValue)
        End If
        UpdateConfigParameter = strRes
    End Function


    ''' <summary>
    ''' Errors are passed to the caller unchanged, and the folder setter depends on them to detect a
    ''' failed read.
    ''' </summary>
    Friend Function ReadAllText(ByVal FileName As String) As String
        Try
            Return My.Computer.FileSystem.ReadAllText(FileName, DetectFileEncoding(FileName))
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Existence is tested by opening the file for reading, so a file that exists but cannot be
    ''' opened also reports False.
    ''' </summary>
    Friend Function FileExists(ByVal FullFileName As String) As Boolean
        Try
            With New System.IO.StreamReader(FullFileName)
                .Close()
            End With
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' outSecError is 0 when the section was found and 1 when the text is Nothing or the section is
    ''' absent. An empty or Nothing section name throws before outSecError is set.
    ''' </summary>
    Friend Function GetConfigSection(ByVal aText As String, ByVal aSecName As String, ByRef outSecError As Integer) As String
        Dim strRes As String
        Dim intRes As Integer = -1
        Dim strPattern As String
        Dim match As Match

        If aSecName = "" Then
            intRes = 3
            Throw New ApplicationException("Parameter aSecName nicht definiert")
        End If
        If aText Is Nothing Then
            intRes = 1
            strRes = ""
        Else
            ' The section body runs from just after "[name]" up to the next CRLF followed by "["
            ' or to the end of the text. The header must start the text or follow a CRLF and
            ' matches case-insensitively.
            strPattern = "(^|\r\n)\[" & Regex.Escape(aSecName) & "\](?<sec>[\s\S]*?)(\r\n\[|$)"
            match = Regex.Match(aText, strPattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            If match.Success Then
                intRes = 0
                strRes = match.Groups("sec").Value
            Else
                intRes = 1
                strRes = ""
            End If
        End If
        outSecError = intRes
        Return strRes
    End Function

    Friend Shared Function GetConfigParameter(ByVal aText As String, ByVal aParamName As String, Optional ByVal aDefaultValue As String = Nothing) As String
        Dim strRes As String = ""
        Dim strPattern As String
        Dim match As Match

        If aParamName Is Nothing OrElse aParamName = "" Then Throw New ApplicationException("Parameter aParamName nicht definiert")
        If aText Is Nothing Then
            strRes = aDefaultValue
        Else
            ' The parameter name becomes part of the pattern as given. The value starts at its
            ' first non-blank character and runs to the next carriage return or the end. Example:
            ' "adoconnection = Provider=X" followed by CRLF yields "Provider=X". The first
            ' matching line wins.
            strPattern = "(^|\n)" & aParamName & "[ \t]*?=[ \t]*?(?<val>\S[ \S]*?)(\r|$)"
            match = Regex.Match(aText, strPattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            If match.Success Then
                strRes = match.Groups("val").Value
            Else
                strRes = aDefaultValue
            End If
        End If
        Return strRes
    End Function

    Friend Function GetDbSource(ByVal aName As String) As elrimexDBSource
        Dim enumRes As elrimexDBSource
        ' A registry entry with an ADOConnection value marks the database as REG. The check below
        ' can still override this.
        If Registry.GetValue(ElriMex.Registry.Key.Database(aName), "ADOConnection", Nothing) Is Nothing Then
            enumRes = elrimexDBSource.None
        Else
            enumRes = elrimexDBSource.REG
        End If
        Dim intSecError As Integer
        Dim strSecData As String = GetConfigSection(Me._ElriMexIniText, "Systemdatabases", intSecError)
        Dim strPattern As String = "(^|\n)(?<key>\S*?)[ \t]*?=[ \t]*?" & Regex.Escape(aName) & "[ \t]*?(\r|$)"
        Dim match As Match = Regex.Match(strSecData, strPattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        ' Listing the name as a value in [Systemdatabases] makes it SYS even when a registry entry
        ' exists. Example: the line "Main=DB1" makes GetDbSource("DB1") return SYS.
        If intSecError = 0 AndAlso match.Success Then
            enumRes = elrimexDBSource.SYS
        End If
        Return enumRes
    End Function

    Friend Function GetDbConfig(ByVal aName As String) As String
        Dim strRes As String
        Dim strFile As String
        Dim strText As String
        Dim intSecError As Integer
        Dim enumSource As elrimexDBSource

        enumSource = GetDbSource(aName)
        Select Case enumSource
            Case elrimexDBSource.SYS
                strRes = GetConfigSection(Me._ElriMexIniText, aName, intSecError)
                ' For SYS databases, a file <name>.ini next to elrimex.ini may add a [Database]
                ' section. That section comes before the elrimex.ini section of the same name, so
                ' its parameters are found first by GetConfigParameter.
                strFile = Path.Combine(Me.ElriMexAFolder, Path.ChangeExtension(aName, "ini"))
                If Me.FileExists(strFile) Then
                    strText = Me.ReadAllText(strFile)
                    strText = GetConfigSection(strText, "Database", intSecError)
                    strRes = strText & vbCrLf & strRes
                End If
            Case elrimexDBSource.REG
                ' REG databases take their configuration only from the [Database] section of the
                ' file named in the registry value DBConfigFile. A missing value or an unreadable
                ' file gives "".
                strFile = Registry.GetValue(ElriMex.Registry.Key.Database(aName), "DBConfigFile", "")
                If strFile = "" Then
                    strRes = ""
                ElseIf Me.FileExists(strFile) Then
                    strText = Me.ReadAllText(strFile)
                    strText = GetConfigSection(strText, "Database", intSecError)
                    strRes = strText
                Else
                    strRes = ""
                End If
            Case Else
                ' Nothing, not "", signals an unknown database; GetDbADOConnection relies on this.
                strRes = Nothing
        End Select
        Return strRes
    End Function

    Friend Function GetDbADOConnection(ByVal aName As String) As String
        Dim strRes As String
        Dim strConfig As String

        Select Case GetDbSource(aName)
            Case elrimexDBSource.SYS
                strConfig = GetDbConfig(aName)
                If strConfig Is Nothing Then
                    strRes = Nothing
                Else
                    strRes = GetConfigParameter(strConfig, "ADOConnection")
                    If Not strRes Is Nothing Then
                        ' The token is "$%" followed by exactly ten letters and an optional "$",
                        ' directly after "Data Source=". Only the exact upper-case token compared
                        ' below is replaced by ProgramData.
                        Dim strPattern As String = "Data Source=[ ]*(?<val>\$%[A-Z]{10,10}\$?)"
                        Dim match As Match = Regex.Match(strRes, strPattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
                        If match.Success AndAlso match.Groups("val").Value = "$%GEODINROOT$" Then
                            ' The matched text has "$" escaped so that it can serve as a pattern.
                            ' Example: "Data Source=$%GEODINROOT$db.mdb" with ProgramData
                            ' "C:\Data\" becomes "Data Source=C:\Data\db.mdb".
                            strPattern = strRes.Substring(match.Index, match.Length).Replace("$", "\$")
                            strRes = Regex.Replace(strRes, strPattern, strPattern.Replace("\$%GEODINROOT\$", Me._ProgramData))
                        End If
                    End If
                End If
            Case elrimexDBSource.REG
                strRes = Registry.GetValue(ElriMex.Registry.Key.Database(aName), "ADOConnection", Nothing)
            Case Else
                strRes = Nothing
        End Select
        Return strRes
    End Function

    ''' <summary>
    ''' Accepts either a file, whose folder is searched, or a folder, and requires elrimex.ini
    ''' there. On success it returns True and rewrites aFile to that folder with one trailing
    ''' separator. Empty input succeeds with "". On failure it shows a localized message, returns
    ''' False and leaves aFile unchanged.
    ''' </summary>
    Friend Shared Function IsElriMexRoot(ByRef aFile As String) As Boolean
        Dim blnRes As Boolean = False
        Dim strMessage As String
        Dim strFileName As String = "elrimex.ini"
        Dim strAFolder As String
        Dim strFile As String = Nothing

        Try
            strFile = aFile
            If aFile Is Nothing OrElse aFile = "" Then
                strFile = ""
            ElseIf My.Computer.FileSystem.FileExists(aFile) Then
                strFile = Path.Combine(My.Computer.FileSystem.GetParentPath(aFile), strFileName)
            ElseIf My.Computer.FileSystem.DirectoryExists(aFile) Then
                strFile = Path.Combine(aFile, strFileName)
            Else
                strFile = aFile
                Throw New FileNotFoundException("File or Directory not found", strFile)
            End If
            If strFile = "" Then
                strAFolder = ""
            ElseIf My.Computer.FileSystem.FileExists(strFile) Then
                strAFolder = My.Computer.FileSystem.GetParentPath(strFile)
                strAFolder = strAFolder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Else
                Throw New FileNotFoundException("File or Directory not found", strFile)
            End If
            blnRes = True
            aFile = strAFolder
        Catch ex As System.IO.FileNotFoundException
            With ElriMexExtension.GetElriMexExtension
                ' The detail message names the missing path and is then wrapped into the general
                ' root-folder error text.
                strMessage = String.Format(.GetResTerm("xtnProp_ElriMexRoot_Err012"), vbCrLf, strFile)
                strMessage = String.Format(.GetResTerm("xtnProp_ElriMexRoot_Err010"), vbCrLf, strMessage)
                MsgBox(strMessage, MsgBoxStyle.Exclamation, .GetResTitle("xtnPropTitle", ""))
            End With
        Catch ex As Exception
            With ElriMexExtension.GetElriMexExtension
                strMessage = String.Format(.GetResTerm("xtnProp_ElriMexRoot_Err013"), vbCrLf, ex.Message)
                strMessage = String.Format(.GetResTerm("xtnProp_ElriMexRoot_Err010"), vbCrLf, strMessage)
                MsgBox(strMessage, MsgBoxStyle.Exclamation, .GetResTitle("xtnPropTitle", ""))
            End With
        End Try
        Return blnRes
    End Function
End Class
