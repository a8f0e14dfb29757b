Imports System.IO
Imports System.Reflection

Namespace ElriMex

    ''' <summary>
    ''' Wraps one shared COM instance of the program. Each call reports its status through
    ''' ReturnValue: 0 means success, a positive value is an error reported by the program, and -1
    ''' means not connected.
    ''' </summary>
    Public Class ocElriMexApplication
        ''' <summary>
        ''' Default TimeOut in seconds. It is also the divisor that turns TimeOut into the polling
        ''' interval.
        ''' </summary>
        Const mcTimeOut As Integer = 100

#Region " Object "
        ''' <summary>
        ''' These fields are shared across all instances, so a closeProg on any instance disconnects
        ''' every instance.
        ''' </summary>
        Private Shared Self As ocElriMexApplication
        Private Shared Prog As Object
        Private Shared ProgType As Type

        Private _ExceptionVal As Integer = 0
        Private _ExceptionMsg As String = ""
        Private _LicenceInfo As String
        Private _TimeOut As Integer = mcTimeOut
        Private _Logging As Integer
        Private _LogFile As String

        Public Sub New()
            ' "#" resolves to a timestamped file in the temp folder. The first openProg replaces
            ' this through setLogFile.
            LogFile = "#"
            ' Every construction replaces Self, so getSelf returns the most recently created
            ' instance.
            Self = Me
        End Sub

        Private Property ReturnValue As Integer
            Get
                Return _ExceptionVal
            End Get
            Set(ByVal Value As Integer)
                ' Every assignment is logged. 0 clears the message, -1 reports "not connected",
                ' and any other negative value gets a generic text.
                _ExceptionVal = Value
                Dim aText As String = "Return"
                If Value = 0 Then
                    _ExceptionMsg = ""
                ElseIf Value > 0 Then
                    ' A positive value fetches the message from the program over COM, so assign
                    ' one only while Prog is set.
                    _ExceptionMsg = getExceptionMsg()
                ElseIf Value = -1 Then
                    aText = "Error"
                    _ExceptionMsg = ProgID & " is not connected!"
                Else
                    aText = "Error"
                    _ExceptionMsg = "Unkown exception value!"
                End If
                logCOM("", String.Format("{0}{1} <<{2}>> {3}", vbCrLf, aText, _ExceptionVal, _ExceptionMsg))
            End Set
        End Property

        Friend ReadOnly Property Licence As ocLicence
            Get
                Dim aLicenceInfo As New ocLicence(_LicenceInfo)
                Return aLicenceInfo
            End Get
        End Property
        Friend ReadOnly Property LicenceKey As String
            Get
                Return ocLicence.Casual(_LicenceInfo, vbCrLf)
            End Get
        End Property
        Default Friend ReadOnly Property IsLicenced(ByVal aModuleName As String) As Boolean
            Get
                ' An empty name throws. "#" asks whether any module at all is licensed.
                If String.IsNullOrEmpty(aModuleName) Then
                    Throw New ArgumentException("xxx", "aModuleName")
                End If
                ' The module list is parsed from the licence text on every call and is not cached.
                Dim aModuleNames As List(Of String) = ocLicence.extractModules(_LicenceInfo)
                If aModuleName = "#" Then
                    Return aModuleNames.Count > 0
                Else
                    Return aModuleNames.Contains(aModuleName)
                End If
            End Get
        End Property
        ''' <summary>
        ''' Überprüft, ob die Versionsnummer kleiner als die anzugebende ist.
        ''' </summary>
        ''' <param name="aBuild">Version, z.B. "3" oder "3.5" oder "3.5.1"</param>
        ''' <value>Anzugebender Wert</value>
        ''' <returns>True, wenn die Version kleiner ist als die bestehende, ansonsten false.</returns>
        ''' <remarks>Die Rückgabe entspricht in etwa, ob die bestehende Version größer ist als die geforderte</remarks>
        Friend ReadOnly Property IsBuildEG(ByVal aBuild) As Boolean
            Get
                Dim aElriMexBuild As String = ocLicence.extractBuild(_LicenceInfo)
                Dim aComp As Integer = ocLicence.BuildComp(aBuild, aElriMexBuild)
                Return aComp < 1
            End Get
        End Property
        Friend ReadOnly Property ModuleArcGisExtensionAvailable(ByVal aDbName As String) As Boolean
            Get
                Dim aText As String = "- ArcGIS Extension"
                aText = aDbName
                If String.IsNullOrEmpty(_LicenceInfo) Then Return False
                Return _LicenceInfo.Contains(aText)
            End Get
        End Property

        ''' <summary>
        ''' Seconds, compared against elapsed TotalSeconds in the wait loops.
        ''' </summary>
        Friend Property TimeOut As Integer
            Get
                Return _TimeOut
            End Get
            Set(ByVal value As Integer)
                _TimeOut = value
            End Set
        End Property

        Friend Property LogFile As String
            Get
                Return _LogFile
            End Get
            Set(value As String)
                ' An empty value switches logging off, because logCOM writes only when LogFile is
                ' non-empty.
                If String.IsNullOrEmpty(value) Then
                    _LogFile = ""
                ElseIf value = "#" Then
                    Dim aFilePath As String = System.IO.Path.GetTempPath
                    ' This yields a name such as ElriMexXtn_yyyyMMdd_HHmmss_COM.log with the
                    ' current time filled in.
                    Dim aFileName As String = "ElriMexXtn_" & Date.Now.ToString("yyyyMMdd_HHmmss") & "_COM.log"
                    _LogFile = IO.Path.Combine(aFilePath, aFileName)
                Else
                    _LogFile = value
                End If
            End Set
        End Property

        ''' <summary>Liefert die auszuführende Anwendung.<br/>
        ''' Wenn ElriMex nicht installiert ist, dann kann der Pfad nicht bestimmt und die ProgID nicht konstruiert werden!</summary>
        Friend ReadOnly Property ProgID As String
            Get
                Return getProgID()
            End Get
        End Property
        ''' <summary>Liefert die momentan verfügbaren Status
        ''' <list type="bullet">
        ''' <item>Nicht installiert
        ''' <description>Das Programm LOTB.exe ist nicht in der Registry hinterlegt.</description></item>
        ''' <item>Installiert
        ''' <description>Das Programm LOTB.exe ist in der Registry hinterlegt, aber nicht in Betrieb oder im Gebrauch.</description></item>
        ''' <item>Betrieb
        ''' <description>Das Programm LOTB.exe ist in Betrieb oder das OnMenuClick-Event ist schon ausgelöst wurden.</description></item>
        ''' <item>Geöffnet
        ''' <description>Das Programm LOTB wurde mittels SQL Server-Verbindung geöffnet. Wurde mit Parameter "EnableControling=1" geöffnet.</description></item>
        ''' </list>
        ''' </summary>
        ''' <remarks>Wenn LOTB.exe nicht laufen, dann wird auch keine enumProgState.Running angezeigt. Die Property basiert auf winRegElriMexApplication</remarks>
        Friend ReadOnly Property ProgState As Long
            Get
                Return getProgState()
            End Get
        End Property


        ''' <summary>Resultat der letzten Aktion.<br/>
        ''' Wenn der Wert kleiner 0 ist, dann es liegt kein ExceptionWert.</summary>
        Friend ReadOnly Property ExceptionValue As Integer
            Get
                Return _ExceptionVal
            End Get
        End Property
        ''' <summary>Inhalt des letzten ExceptionWertes.<br/>
        ''' Wenn das Wert des ExceptionValue kleiner 0 ist, dann wird "" angezeigt.</summary>
        Friend ReadOnly Property ExceptionMsg As String
            Get
                Return _ExceptionMsg
            End Get
        End Property

        ''' <summary>Liefert die Lizenz-Information als XML-Struktur</summary>
        Friend ReadOnly Property LicenceInfo As String
            Get
                ' An empty result is not cached, so every read asks the program again until it
                ' returns text. closeProg clears the cache.
                If String.IsNullOrEmpty(_LicenceInfo) Then
                    _LicenceInfo = getLicenceInfo()
                End If
                Return _LicenceInfo
            End Get
        End Property

#End Region

#Region " ComQueryBuilderClass "

        ''' <summary>
        ''' Resolves one "*%NAME%" or "*%NAME:format%" token. Names other than TEMP and DATE are
        ''' returned unchanged.
        ''' </summary>
        Private Function LogFileEvaluator(aMatch As Text.RegularExpressions.Match) As String
            Dim aStr As String = aMatch.ToString
            Dim aValue As String
            ' This strips the leading "*%" and the trailing "%". For example, "*%TEMP%" has 7
            ' characters, so Mid from 3 for 4 characters gives "TEMP".
            aValue = Mid(aStr, 3, Len(aStr) - 3)
            If aValue.ToUpper = "TEMP" Then
                aStr = IO.Path.GetTempPath
            ElseIf aValue.ToUpper.StartsWith("DATE") Then
                Dim aPar() As String
                Dim aFormat As String
                ' Only the text between the first and second colon is used as the format, so
                ' "DATE:HH:mm" formats with "HH" alone.
                aPar = aValue.Split(":"c)
                ' "DATE" or "DATE:" with nothing after it falls back to the default format.
                If aPar.Length < 2 OrElse String.IsNullOrEmpty(aPar(1)) Then
                    aFormat = "yyyyMMdd_HHmmss"
                Else
                    aFormat = aPar(1)
                End If
                aStr = Date.Now.ToString(aFormat)
            End If
            Return aStr
        End Function
        ''' <summary>Entscheidet, welche Datei geloggt wird und evtl. die Variablen aufloesen. Die folgenden Angaben sind erlaubt:
        ''' <list type="bullet">
        ''' <item>#: <b>Standardverzeichnis und "ElriMexXtn_COM.log"</b></item>
        ''' <item>*%TEMP%\ElriMexXtn_*%DATE:yyyyMMdd_HHmss%_COM.log! lk: <b>Temp-Verzeichnis und Dateiname ElriMexXtn_ gefolgt der aktuellen Datenangabe IN COM.log</b></item>
        ''' </list>
        ''' </summary>
        ''' <param name="aFile">Aufzulösenden Text, es werden die Variablen TEMP und DATE unterstuetzt</param>
        ''' <remarks>Log-Datei in Benutzerverzeichns</remarks>
        Private Sub setLogFile(Optional ByVal aFile As String = "#")
            ' An empty argument switches logging off.
            If String.IsNullOrEmpty(aFile) Then
                _LogFile = ""
            Else
                ' Logging is enabled only when this marker file exists in the user folder. The
                ' marker itself is never written to.
                Dim aLocalName As String = IO.Path.Combine(ArcMapClassElriMex.ElriMexXtn.ocSettings.getUserPath, "ElriMexXtn_COM.log")
                If Not IO.File.Exists(aLocalName) Then
                    _LogFile = ""
                    Exit Sub
                End If
                Dim aText As String
                Dim aFileName As String
                If aFile = "#" Then
                    ' This is the default pattern: temp folder plus a date-stamped file name.
                    aFileName = "*%TEMP%\ElriMexXtn_*%DATE:yyyyMMdd_HHmss%_COM.log"
                Else
                    aFileName = aFile
                End If
                ' The pattern matches "*%", a word, optional ":"-separated parts made of word
                ' characters or "-", and a closing "%".
                Dim aRx As New Text.RegularExpressions.Regex("\*%(\w+(:[-\w]+)*)%")
                _LogFile = aRx.Replace(aFileName, AddressOf LogFileEvaluator)
                Dim aDirName As String
                ' If the folder cannot be resolved or created, the temp folder is used and the
                ' file name is kept.
                Try
                    aDirName = IO.Path.GetDirectoryName(_LogFile)
                    aDirName = IO.Path.GetFullPath(aDirName)
                    My.Computer.FileSystem.CreateDirectory(aDirName)
                Catch ex As Exception
                    aDirName = IO.Path.GetTempPath
                    'e replace illegal chars in file name by any other specified chars
                    ' e.g. !"§$%&/()=?\*'_:;,<>|{[]} and "./" to "_"
                End Try
                ' The backslash is doubled because inside a regex character class it would
                ' otherwise escape the next character.
                aText = String.Format("[{0}]", Replace(New String(IO.Path.GetInvalidFileNameChars), "\", "\\"))
                Dim aPathSep() As Char = {IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar}
                aRx = New Text.RegularExpressions.Regex(aText)
                ' Only the last path segment is sanitised, so invalid file-name characters there
                ' become "_", while the folder comes from aDirName.
                aFileName = _LogFile.Split(aPathSep).Last
                aFileName = aRx.Replace(aFileName, "_")
                _LogFile = IO.Path.Combine(aDirName, aFileName)
            End If
        End Sub
        ''' <summary>Schreibt in die Log-Datei eine Textzeile und eine weitere mit einem Gleichheitszeichen dynamischer Länge.
        ''' Wenn aText eine Beschreibung zum Aufruf, sollte aDesc den Parameter enthalten, wobei z.B. Pfade, Schlüssel und Passwörter auszuashen sind.</summary>
        ''' <param name="aText">Beschriebung des Aufrufs</param>
        ''' <param name="aDesc">Optionales Feld, wenn aText den Aufruf nicht beschreibt. Wird unter einer neuen Zeile geschrieben.</param>
        Private Sub logCOM(ByVal aText As String, Optional ByVal aDesc As String = "")
            ' This timestamp is written only to lines that have a header text.
            Dim aStamp As String = Date.Now.ToString("dd.MM.yyyy HH:mm:ss:fff")
            If Not String.IsNullOrEmpty(LogFile) Then
                Dim aln As String
                If String.IsNullOrEmpty(aText) Then
                    ' With no header, aDesc is appended raw, with no timestamp and no line break
                    ' added.
                    If String.IsNullOrEmpty(aDesc) Then aln = "" Else aln = aDesc
                Else
                    aln = String.Format("{0} {1}", aStamp, aText)
                    Dim aLog As New StringWriter
                    aLog.WriteLine("")
                    ' The row of "=" is exactly as long as the stamped header line below it.
                    aLog.WriteLine(StrDup(aln.Length, "="))
                    aLog.WriteLine(aln)
                    If Not String.IsNullOrEmpty(aDesc) Then
                        ' This removes every "ArcElriMex = value" token from the description before
                        ' it reaches the log.
                        Dim aRx As New Text.RegularExpressions.Regex("ArcElriMex\s*=\s*\S+\s*")
                        aDesc = aRx.Replace(aDesc, "")
                        aLog.WriteLine("")
                        aLog.WriteLine(aDesc)
                    End If
                    aln = aLog.ToString
                    aLog.Dispose()
                End If
                ' Appends to the log file, creating it if missing.
                My.Computer.FileSystem.WriteAllText(LogFile, aln, True)
            End If
        End Sub
        ''' <summary>
        ''' Erstellt eine Verbindung zu ElriMex, wenn LOTB ausgeführt wurde.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function openProg() As Integer
            ' The log target is re-evaluated on every open, replacing whatever LogFile held
            ' before.
            setLogFile()
            logCOM(System.Reflection.MethodBase.GetCurrentMethod.Name)
            Dim aResult As Integer
            ' If already connected, no new instance is created, but the module check below still
            ' runs.
            If Prog Is Nothing Then
                Dim aProgType As Type = getProgType()
                If aProgType Is Nothing Then
                    aResult = 1
                Else
                    Prog = Activator.CreateInstance(aProgType)
                    ' The licence may not be available right after creation, so this polls for up
                    ' to TimeOut seconds.
                    aResult = waitForElriMexLicence()
                End If
            Else
                aResult = 0
            End If
            If aResult = 0 Then aResult = waitForElriMexModules()
            ' A nonzero Integer converts to True, so any failure releases the COM object and
            ' leaves the class disconnected. The return value is then 1.
            If aResult Then closeProg()
            Return aResult
        End Function

        Private Function waitForElriMexLicence() As Integer
            Dim aStart As Date = Date.Now
            Dim aResult As Integer = -1
            While aResult < 0
                Dim aLicence As String = getLicenceInfo()
                ' getLicenceInfo sets ReturnValue, so it must be called before this check.
                If Me.ReturnValue = 0 AndAlso Not String.IsNullOrEmpty(aLicence) Then
                    _LicenceInfo = aLicence
                    aResult = 0
                ElseIf Me.TimeOut < Date.Now.Subtract(aStart).TotalSeconds Then
                    _LicenceInfo = ""
                    aResult = 1
                Else
                    ' The interval is TimeOut \ 100 seconds with a minimum of 1. For example,
                    ' TimeOut 500 gives 5 s, while 100 and 50 both give 1 s.
                    Delay(IIf(TimeOut < mcTimeOut, 1, TimeOut \ mcTimeOut))
                End If
            End While
            Return aResult
        End Function
        Private Function waitForElriMexModules() As Integer
            Dim aStart As Date = Date.Now
            Dim aResult As Integer = -1
            While aResult < 0
                ' Succeeds as soon as the licence names at least one module.
                If Me.IsLicenced("#") Then
                    aResult = 0
                ElseIf Me.TimeOut < Date.Now.Subtract(aStart).TotalSeconds Then
                    aResult = 1
                Else
                    Delay(IIf(TimeOut < mcTimeOut, 1, TimeOut \ mcTimeOut))
                    ' Modules are parsed from the cached licence text, so the text is refreshed
                    ' after each wait.
                    _LicenceInfo = getLicenceInfo()
                End If
            End While
            Return aResult
        End Function
        ''' <summary>
        ''' Löst die Verbindung zu ElriMex.
        ''' </summary>
        ''' <remarks>leer</remarks>
        Friend Function closeProg() As Integer
            Dim aCount As Integer = 0
            If Prog IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(Prog) Then
                ' ReleaseComObject returns the remaining reference count. Looping to zero drops
                ' every reference this process holds on the COM object.
                Do
                    aCount = System.Runtime.InteropServices.Marshal.ReleaseComObject(Prog)
                Loop While aCount > 0
            End If
            Prog = Nothing
            ' Clearing the type forces a fresh registration lookup on the next call.
            ProgType = Nothing
            _LicenceInfo = ""
            logCOM(System.Reflection.MethodBase.GetCurrentMethod.Name)
            Return 0
        End Function

        Friend Function renewLicence() As Integer
            Dim aLicenceInfo As String = getLicenceInfo()
            ' When not connected, ReturnValue is -1, so this path throws instead of returning.
            If ReturnValue = 0 Then
                _LicenceInfo = aLicenceInfo
                If String.IsNullOrEmpty(aLicenceInfo) Then
                    ' 1 means the program answered but returned no licence text.
                    Return 1
                Else
                    Return 0
                End If
            Else
                Throw New ApplicationException("renewLicence()")
            End If
        End Function
        ''' <summary>
        ''' Liefert das momentane Objekt erneut.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>Siehe ProgState</remarks>
        Friend Shared Function getSelf() As ocElriMexApplication
            ' Creates an instance on first use. Later constructions replace it.
            If Self Is Nothing Then Self = New ocElriMexApplication
            Return Self
        End Function
        ''' <summary>
        ''' Liefert die momentan verfügbaren Status
        ''' <list type="bullet">
        ''' <item>Nicht installiert
        ''' <description>Das Programm LOTB.exe ist nicht in der Registry hinterlegt.</description></item>
        ''' <item>Installiert
        ''' <description>Das Programm LOTB.exe ist in der Registry hinterlegt, aber nicht in Betrieb oder im Gebrauch.</description></item>
        ''' <item>Betrieb
        ''' <description>Das Programm LOTB.exe ist in Betrieb oder das OnMenuClick-Event ist schon ausgelöst wurden.</description></item>
        ''' <item>Geöffnet
        ''' <description>Das Programm LOTB wurde mittels SQL Server-Verbindung geöffnet. Wurde mit Parameter "EnableControling=1" geöffnet.</description></item>
        ''' </list>
        ''' </summary>
        ''' <returns>enumProgState</returns>
        ''' <remarks>Wenn LOTB.exe nicht läuft, kann winRegElriMexApplication nur arbeiten, wenn über die OnMenuClick-Event das Programm LOTB.Exe gestartet wird. DItees Event löst später winRegActiv.handle aus</remarks>
        Friend Shared Function getProgState() As enumProgState
            ' The order matters: an open connection reports Connected without touching the
            ' registration or the Registry lookup.
            If Not Prog Is Nothing Then Return enumProgState.Connected
            If getProgType() Is Nothing Then Return enumProgState.NotAvailable
            ' A handle greater than 0 counts as a running program.
            If Registry.getHandle > 0 Then
                Return enumProgState.Running
            Else
                Return enumProgState.Available
            End If
        End Function
        ''' <summary>
        ''' Bestimmt die Anwendung, mit der die Daten ausgetauscht werden können.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>leer</remarks>
        Friend Shared Function getProgID() As String
            Return "elrimex.ElriMexApplication"
        End Function
        ''' <summary>
        ''' Bestimmt den Datentyp der Anwendung "elrimex.ElriMexApplication".
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>leer</remarks>
        Friend Shared Function getProgType() As Type
            ' GetTypeFromProgID returns Nothing when the ProgID is not registered. Nothing is not
            ' cached, so the lookup is retried on each call.
            If ProgType Is Nothing Then
                Try
                    ProgType = Type.GetTypeFromProgID(getProgID)
                Catch ex As NotImplementedException
                    ' No COM (Mono): CreateObject finds the class by its ProgId attribute.
                    Try : ProgType = CreateObject(getProgID).GetType : Catch : End Try
                End Try
            End If
            Return ProgType
        End Function
        Public Shared Function getLicenceText() As String
            Dim aState As enumProgState = getProgState()
            Dim aLicenceInfo As String
            If aState = enumProgState.Connected Then
                aLicenceInfo = getSelf.LicenceInfo
                ' The Connected state reads build and modules from the licence, while Running
                ' falls back to the build from Registry.
                Return String.Format("ElriMex (Build: {0}; Modules: {1})", ocLicence.extractBuild(aLicenceInfo), ocLicence.extractModulesToString(aLicenceInfo))
            ElseIf aState = enumProgState.Running Then
                aLicenceInfo = Registry.getBuild
                Return String.Format("ElriMex (Build {0})", aLicenceInfo)
            ElseIf aState = enumProgState.Available Then
                Return "ElriMex (Software is installed)"
            Else
                Return "ElriMex (Software not installed)"
            End If
        End Function

        Friend Shared Function convertToImage(ByRef aByteArray As Object) As System.Drawing.Image
            Try
                Dim aByte() As Byte = CType(aByteArray, Byte())
                ' The stream is not disposed because GDI+ needs it open for the lifetime of the
                ' Image. Any conversion failure returns Nothing.
                Dim ms As New IO.MemoryStream(aByte)
                Return System.Drawing.Image.FromStream(ms)
            Catch ex As System.Exception
                Return Nothing
            End Try
        End Function

#Region " Invoke Member "

#Region " Properties "
        Private Function getExceptionValue() As Integer
            Dim aResult As Object = ProgType.InvokeMember("ExceptionValue", BindingFlags.GetProperty, Nothing, Prog, Nothing)
            ' Int rounds the returned value down to a whole number.
            Return Int(aResult)
        End Function
        Private Function getExceptionMsg(Optional ByVal aExceptionValue As Integer = -1) As String
            ' Only 0 skips the COM call. The default of -1 always queries the program.
            If aExceptionValue = 0 Then Return ""
            Dim aResult As Object = ProgType.InvokeMember("ExceptionMsg", BindingFlags.GetProperty, Nothing, Prog, Nothing)
            Return Convert.ToString(aResult)
        End Function
        Private Function getLicenceInfo() As String
            logCOM(ProgID & ".LicenceInfo")
            Dim aNull As Object = Nothing
            Dim aResult As Object
            If Prog Is Nothing Then
                aResult = ""
                ' Not connected: an empty licence is returned and the status is -1.
                Me.ReturnValue = -1
            Else
                aResult = ProgType.InvokeMember("LicenceInfo", BindingFlags.GetProperty, aNull, Prog, Nothing)
                Me.ReturnValue = getExceptionValue()
            End If
            Return Convert.ToString(aResult)
        End Function
        Friend WriteOnly Property ObjectManagerVisible As Boolean
            Set(ByVal Value As Boolean)
                logCOM(ProgID & ".ObjectManagerVisible")
                ' When connected, ReturnValue is left unchanged by this setter.
                If Prog Is Nothing Then
                    Me.ReturnValue = -1
                Else
                    ProgType.InvokeMember("ObjectManagerVisible", Reflection.BindingFlags.SetProperty, Nothing, Prog, New Object() {Value})
                End If
            End Set
        End Property
#End Region

#Region " Parameters "
        ''' <summary>
        ''' Keine Beschreibung
        ''' </summary>
        ''' <param name="Params">Keine Beschreibung</param>
        ''' <returns>eiThread</returns>
        ''' <remarks>Pre-Release-Version. Parameterliste noch nicht finalisiert.
        ''' Tuple is {Key}: {Type} [Default] ... Keine Beschreibung
        ''' <example>
        ''' <list type="bullet">
        ''' <item>SelectedObjects:System.String </item>
        ''' <item>RefName:System.String [] </item>
        ''' <item>...:System.String [] Keine Beschreibung </item>
        ''' </list>
        ''' </example>
        ''' </remarks>
        Friend Function SelectObject(Params As String) As Integer
            ' When not connected, nothing is logged and -1 is returned.
            If Prog Is Nothing Then
                Me.ReturnValue = -1
            Else
                logCOM(ProgID & ".SelectObject", Params)
                Me.ReturnValue = Int(ProgType.InvokeMember("SelectObject", BindingFlags.InvokeMethod, Nothing, Prog, New Object() {Params}))
            End If
            Return Me.ReturnValue
        End Function
        Friend Function SelectLocation(ByRef Database As ElriMexDatabase, ProjectID As String, LocationID As Integer) As Integer
            Return SelectLocation(Database.AppName, Database.AppUsr, Database.AppPwd, ProjectID, LocationID)
        End Function
        ''' <summary>Wird zum öffnen eines Projekts benötigt und muss vor dem Aufruf von CreateObjectSelection() aufgerufen werden. Wird SelectLocation() zurücgegeben, dann wurde das Projekt geöffnet.</summary>
        ''' <param name="Database">Name des Datenbanken auf der SQL Server, Das Projekt befindet.</param>
        ''' <param name="UserName">Der Nutzername, der für das Öffnen des Projektes verwendet wird.</param>
        ''' <param name="Password">Das Passwort, das für das Öffnen des Projektes verwendet wird.</param>
        ''' <param name="ProjectID">Die ID (GUID) des Projektes</param>
        ''' <param name="LocationID">Typische Nr. der LocationID, die in ElriMex festgelegt wurde</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function SelectLocation(Database As String, UserName As String, Password As String, ProjectID As String, LocationID As Integer) As Integer
            If Prog Is Nothing Then
                Me.ReturnValue = -1
            Else
                Dim aIn As Object() = {Database, UserName, Password, ProjectID, LocationID}
                ' The real password goes to the program. Only the log shows "***".
                logCOM(ProgID & ".SelectLocation", Join(New Object() {Database, UserName, "***", ProjectID, LocationID}, ", "))
                Me.ReturnValue = Int(ProgType.InvokeMember("SelectLocation", BindingFlags.InvokeMethod, Nothing, Prog, aIn))
            End If
            Return Me.ReturnValue
        End Function
        Friend Function CreateObjectSelection(Database As String, UserName As String, Password As String, ObjectIDs As String, ObjectTyp As Integer, RefName As String, MethodID As Integer, MethodParams As String) As Integer
            If Prog Is Nothing Then
                Me.ReturnValue = -1
            Else
                Dim aIn As Object() = {Database, UserName, Password, ObjectIDs, ObjectTyp, RefName, MethodID, MethodParams}
                ' The password is masked in the log only.
                logCOM(ProgID & ".CreateObjectSelection", Join(New Object() {Database, UserName, "***", ObjectIDs, ObjectTyp, RefName, MethodID, MethodParams}, ", "))
                Me.ReturnValue = Int(ProgType.InvokeMember("CreateObjectSelection", BindingFlags.InvokeMethod, Nothing, Prog, aIn))
            End If
            Return Me.ReturnValue
        End Function
        Friend Function ExecuteMethodParams(MethodID As Integer, MethodParams As String) As Integer
            If Prog Is Nothing Then
                Me.ReturnValue = -1
            Else
                Dim aIn As Object() = {MethodID, MethodParams}
                logCOM(ProgID & ".ExecuteMethodParams", Join(aIn, ", "))
                Me.ReturnValue = Int(ProgType.InvokeMember("ExecuteMethodParams", BindingFlags.InvokeMethod, Nothing, Prog, aIn))
            End If
            Return Me.ReturnValue
        End Function
        Friend Function GetImage(Database As String, UserName As String, Password As String, ProjectID As String, LocationID As Integer, VersionName As String, LayoutFileName As String, OutFileName As String, ImageType As Integer, MaxResolution As Integer, Scale As Integer, Compression As Integer, PageNumber As Integer, ByRef PageCount As Integer) As Object
            If Prog Is Nothing Then
                Me.ReturnValue = -1
            Else
                Dim aIn As Object() = {Database, UserName, Password, ProjectID, LocationID, VersionName, LayoutFileName, OutFileName, ImageType, MaxResolution, Scale, Compression, PageNumber, PageCount}
                ' The password is masked in the log only.
                logCOM(ProgID & ".GetImage", Join(New Object() {Database, UserName, "***", ProjectID, LocationID, VersionName, LayoutFileName, OutFileName, ImageType, MaxResolution, Scale, Compression, PageNumber, PageCount}, ", "))
                Me.ReturnValue = Int(ProgType.InvokeMember("GetImage", BindingFlags.InvokeMethod, Nothing, Prog, aIn))
                PageCount = CInt(aIn(13))
            End If
            ' The result is the status code held in ReturnValue.
            Return Me.ReturnValue
        End Function

        ''' <summary>
        ''' Keine Beschreibung
        ''' </summary>
        ''' <param name="Params">Keine Beschreibung</param>
        ''' <param name="ResultType">Keine Beschreibung</param>
        ''' <returns>eiThread</returns>
        ''' <remarks>Pre-Release-Version. Parameterliste noch nicht finalisiert.
        ''' Tuple is {Key}: {Type} [Default] ... Keine Beschreibung
        ''' <example>
        ''' <list type="bullet">
        ''' <item>ResultSettings:System.String </item>
        ''' <item>ResultType:System.Int32 Enumeration </item>
        ''' <item>...:System.Object [] </item>
        ''' </list>
        ''' </example>
        ''' </remarks>
        Friend Function ProduceData(Params As String, ByRef ResultType As Integer) As Object
            Dim aResult As Object = Nothing
            ' Marks the second argument as ByRef so the COM call can write ResultType back into
            ' aIn(1).
            Dim aModi As New System.Reflection.ParameterModifier(2)
            If Prog Is Nothing Then
                Me.ReturnValue = -1
            Else
                Dim aIn As Object() = {Params, ResultType}
                aModi(0) = False
                aModi(1) = True
                logCOM(ProgID & ".ProduceData", Join(aIn, ", "))
                aResult = ProgType.InvokeMember("ProduceData", BindingFlags.InvokeMethod, Nothing, Prog, aIn, New System.Reflection.ParameterModifier() {aModi}, Nothing, Nothing)
                ' The status is taken from the written-back ResultType, not from the method's
                ' return value.
                Me.ReturnValue = Convert.ToInt32(aIn(1))
            End If
            ' When not connected, ResultType becomes -1 and Nothing is returned.
            ResultType = Me.ReturnValue
            Return aResult
        End Function
#End Region
#End Region

        ''' <summary>Funktion verzögert den Programmablauf um <b>aSeconds Sekunden</b></summary>
        ''' <param name="aSeconds">Anzahl Sekunden um die der Programmablauf verzögert wird.</param>
        Private Function Delay(ByVal aSeconds As Integer) As Integer
            Dim aStart As Date = Date.Now
            Dim aStop As Date
            Dim aDiff As TimeSpan
            Do
                aStop = Date.Now
                aDiff = aStop.Subtract(aStart)
            Loop While aDiff.TotalSeconds < aSeconds
            aStop = Date.Now
            aDiff = aStop.Subtract(aStart)
            ' Returns the elapsed time rounded to whole seconds.
            Return CInt(aDiff.TotalSeconds)
        End Function
#End Region
    End Class
End Namespace
