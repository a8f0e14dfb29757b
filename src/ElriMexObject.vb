' Wraps one ElriMex COM application object (_ComObject) for ArcMap. It starts the program after
' configuration and licence checks, closes it, and sends it selections built from query and
' feature-key data. Construction stores the instance in a shared field, and each nested tool reads
' that field once when it is built, so tools need an existing instance. ComObjectInitialize
' validates the settings and then calls ComObjectGet, which opens the program and checks the
' licence. The selection methods then refuse to run unless ComState is Connected. Layer discovery
' scans the focus map for selectable feature layers whose extensions carry a marker property.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports Microsoft.Win32
Imports System.Text.RegularExpressions
Imports AGSc = ArcMapClassElriMex.AGS.Common.modCommon
Imports AGSa = ArcMapClassElriMex.AGS.ArcGIS.modArcGIS

''' <summary>
''' Wraps the ElriMex COM application for the add-in. The last instance constructed is kept in a
''' shared field so that the nested tool classes can reach it through GetElriMexObject.
''' </summary>
Public Class ElriMexObject

    ''' <summary>
    ''' Assigned in New, so each new construction replaces it. It is Nothing until the first
    ''' instance exists, and ReleaseElriMexObject does not clear it.
    ''' </summary>
    Private Shared sElriMexObject As ElriMexObject

    ''' <summary>
    ''' Created in New and used by every COM call here. The nested tool classes also read this
    ''' private field directly through their ElriMexObject reference.
    ''' </summary>
    Private _ComObject As ElriMex.ocElriMexApplication
    ''' <summary>
    ''' Joined with the current date in GetArcElriMex.
    ''' </summary>
    Private _ComLicDNo As String


#Region "Class ElriMexObject Enum/Public Fields/Properties ..."

    ''' <summary>
    ''' The values are explicit and not contiguous: 9 to 11 are absent. An integer cast to this type
    ''' keeps its number even when no member carries that value.
    ''' </summary>
    Public Enum enumMethod As Integer
        Keine = 0
        Datenerfassung = 1
        GrafikBearbeiten = 2
        MesswerteBearbeiten = 3
        GrafikdateiOeffnen = 4
        ProfilschnittStarten = 5
        LageplanStarten = 6
        DokumentVoransicht = 7
        DokumentOeffnen = 8
        MesswerteImportieren = 12
        GrafikBerichtDrucken = 13
        PluginStarten = 14
    End Enum
    ''' <summary>
    ''' Set to Keine in New and otherwise changed only through the Method property.
    ''' </summary>
    Private _Method As enumMethod

    ''' <summary>
    ''' ComObjectGet declares a local of the same name, so this field is not set there.
    ''' </summary>
    Private mAppHWnd As IntPtr
    ''' <summary>
    ''' Hold the result of the last COM selection call and, when it was nonzero, the server's
    ''' ExceptionMsg. Both are overwritten by each such call.
    ''' </summary>
    Private mComExcVal As Integer
    Private mComExcMsg As String


#Region " Application Settings/Properties "

    Private mExtension As ElriMexExtension
    ''' <summary>
    ''' Captured once in New. TryCast leaves it Nothing when the application document is not an
    ''' IMxDocument. The layer scans read FocusMap from it on each access, so they follow the
    ''' current focus map of this document.
    ''' </summary>
    Private mMxDocument As ESRI.ArcGIS.ArcMapUI.IMxDocument

    ''' <summary>
    ''' The layer extension property name and the value that mark a feature layer as linked.
    ''' SelectableElriMexLayers compares the value without regard to case.
    ''' </summary>
    Private mElriMexLyrProp As String = "XtnID"
    ''' <summary>
    ''' The marker value is ClassId wrapped in braces; for example, a ClassId of "ABC" gives
    ''' "{ABC}".
    ''' </summary>
    Private mElriMexLyrGUID As String = "{" & ElriMexExtension.ClassId & "}"

#End Region

#End Region

#Region "Class ElriMexObject (private functions and subs) ..."

    ''' <summary>
    ''' Win32 focus functions. ComObjectGet guards GetForegroundWindow against a TypeLoadException.
    ''' ComObjectToTop and the tool's Execute rely on their surrounding catch blocks instead.
    ''' </summary>
    Private Declare Function GetForegroundWindow Lib "User32" () As IntPtr

    Private Declare Function SetForegroundWindow Lib "User32" (ByVal hWnd As IntPtr) As Boolean

    Private Declare Function ShowWindow Lib "User32" (ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean

#End Region

#Region "Class ElriMexObject (internal readonly/notoverridable functions and subs) ..."

    ''' <summary>
    ''' Returns the most recently constructed instance, or Nothing before the first construction.
    ''' </summary>
    Friend Shared Function GetElriMexObject() As ElriMexObject
        Return sElriMexObject
    End Function

    ''' <summary>
    ''' Closes the program only when an instance exists. The shared reference is kept, so
    ''' GetElriMexObject still returns it afterwards.
    ''' </summary>
    Friend Shared Sub ReleaseElriMexObject()
        If sElriMexObject Is Nothing Then
        Else
            sElriMexObject.ComObjectReset()
        End If
    End Sub

    ''' <summary>
    ''' Calls closeProg unless aRequirement is False. New, ComObjectLicence, ComObjectInitialize and
    ''' ReleaseElriMexObject all call it without an argument, so for them it always closes.
    ''' </summary>
    Friend Sub ComObjectReset(Optional ByVal aRequirement As Boolean = True)
        If aRequirement Then
            _ComObject.closeProg()
        End If
    End Sub

    ''' <summary>
    ''' Parses INI-style text into a list with one dictionary per section, in order, holding the
    ''' section name under the key "Section". Example: "[A]", "x=1", "y=2" on separate lines give
    ''' one dictionary {Section=A, x=1, y=2}. Lines that match neither pattern are ignored. A key
    ''' repeated within one section, or a body key named "Section", makes Dictionary.Add throw.
    ''' </summary>
    Private Function ConvertComResToList(ByVal aComRes As String) As List(Of Dictionary(Of String, String))
        Dim mComRes As List(Of Dictionary(Of String, String))
        Dim mMtchSection As Match
        Dim mComResGroup As Dictionary(Of String, String)

        Dim mRegexSection As Regex
        Dim mRegexKeyVal As Regex

        mComRes = New List(Of Dictionary(Of String, String))
        ' \S+ allows no spaces, so "[My Sec]" is not a section header and is tested as a key/value
        ' line instead; the header is the whole line, so "X=[a]" is a key/value line.
        mRegexSection = New Regex("^(\s*)\[(?<sec>\S+)\](\s*)$")
        ' The pattern is unanchored, so it can match inside a longer line. The greedy val group
        ' also keeps trailing spaces: "  k = v  " gives key "k" and value "v  ".
        mRegexKeyVal = New Regex("(\s*)(?<key>\w+)(\s*)=(\s*)(?<val>.+)(\s*)")

        Dim mArr() As String
        ' The text is split on CR LF only, so text that uses bare LF line ends stays a single
        ' line.
        mArr = Split(aComRes, vbNewLine)
        For Each mLine As String In mArr
            mMtchSection = mRegexSection.Match(mLine)
            If mMtchSection.Success Then
                mComResGroup = New Dictionary(Of String, String)
                mComRes.Add(mComResGroup)
                mComResGroup.Add("Section", mMtchSection.Groups("sec").Value)
            Else
                mMtchSection = mRegexKeyVal.Match(mLine)
                If mMtchSection.Success Then
                    ' Key lines that come before any header go into a group named "¿Unknown?".
                    ' That group is created once and reused until the next header appears.
                    If mComResGroup Is Nothing Then
                        mComResGroup = New Dictionary(Of String, String)
                        mComRes.Add(mComResGroup)
                        mComResGroup.Add("Section", "¿Unknown?")
                    End If
                    mComResGroup.Add(mMtchSection.Groups("key").Value, _
                                     mMtchSection.Groups("val").Value)
                End If
            End If
        Next

        Return mComRes
    End Function

    ''' <summary>
    ''' Accepts the licence only when LicenceInfo contains "- ArcGIS Extension". Empty info fails
    ''' without a message. Non-empty info without the module is logged and shown together with the
    ''' full licence text. On any failure ComObjectReset closes the program, so a False result
    ''' leaves nothing open.
    ''' </summary>
    Private Function ComObjectLicence() As Boolean
        Dim mAllowedModule As String = "- ArcGIS Extension"
        Dim mReturn As Boolean
        Dim mMsg As String

        Dim mLicInfo As String = _ComObject.LicenceInfo
        If String.IsNullOrEmpty(mLicInfo) Then
            mReturn = False
        Else
            mReturn = mLicInfo.Contains(mAllowedModule)
            If mReturn Then
            Else
                mMsg = "ElriMex-Modul " & mAllowedModule & " is not licenced!" & vbCrLf & vbCrLf & mLicInfo
                gElriMex.Log.Exlamation(mMsg)
                MsgBox(mMsg, vbExclamation, "ElriMex")
            End If
        End If

        If Not mReturn Then ComObjectReset()

        ComObjectLicence = mReturn
    End Function

    ''' <summary>ElriMexApplication abrufen bzw. Starten. Es werden alle noch
    ''' nicht abgehandelten Ausnahmen direkt weitergereicht.</summary>
    ''' <remarks>Der ComState von _ComObject wird bei Starten nicht verändert.</remarks>
    Friend Sub ComObjectGet()
        Dim mComRes As Integer
        Dim mComCmd As String = ""
        Dim mCursor As IMouseCursor


        Try
            mCursor = New MouseCursor()
            mCursor.SetCursor(2)

            ' The foreground window is taken before openProg and given back after it, so focus
            ' returns to the window that had it before the start.
            ' Without User32 (Mono: DLL or entry point missing, both a TypeLoadException) the handle stays zero and focus is left alone.
            Dim mAppHWnd As IntPtr
            ' A missing User32 leaves the handle at IntPtr.Zero. Both SetForegroundWindow calls
            ' below are then skipped.
            Try : mAppHWnd = GetForegroundWindow() : Catch exU As TypeLoadException : End Try

            ' The timeout is set before openProg so the start uses the configured value.
            _ComObject.TimeOut = ComTimeOut
            mComRes = _ComObject.openProg()

            If mAppHWnd <> IntPtr.Zero Then SetForegroundWindow(mAppHWnd)

            ' Loops while the licence check fails and the user picks Retry; Cancel leaves the loop
            ' and ComObjectLicence decides the outcome. Each retry sets the cursor again, because
            ' the message box ran in between, and renews the licence before checking again.
            While Not _ComObject.IsLicenced("#") AndAlso _
                  MsgBoxResult.Retry = MsgBox("ElriMex - Module could not be found!" & vbCrLf & vbCrLf & mComCmd, _
                                              MsgBoxStyle.RetryCancel + _
                                              MsgBoxStyle.Exclamation, _
                                              "ElriMex")
                mCursor.SetCursor(2)

                _ComObject.renewLicence()
            End While

            ' The object manager is shown only after the module licence passes. On failure
            ' ComObjectLicence has already closed the program.
            If ComObjectLicence() Then
                _ComObject.ObjectManagerVisible = True
            End If

            ' Focus is given back a second time because the licence dialogs and the object manager
            ' were opened after the first restore.
            If mAppHWnd <> IntPtr.Zero Then SetForegroundWindow(mAppHWnd)
        Catch ex As System.Exception
            gElriMex.Log.Critical(ex.Message)
            MsgBox(ex.Message, vbCritical + vbOKOnly, "ElriMex")
            ' Rethrown after logging and the message box, so ComObjectInitialize's catch still
            ' receives it.
            Throw ex
        Finally
            mCursor = Nothing
        End Try
    End Sub

    ''' <summary>Initiales Starten der ElriMexApplication:
    ''' - check ArcGIS Param
    ''' - check EG Build
    ''' - check ElriMexIni zugriff.
    ''' Gefangene Ausnahmen werden nach unten weitergereicht.</summary>
    Friend Sub ComObjectInitialize()
        Dim mMsg As String

        Try
            ' When getProgType returns Nothing, the exception text is the enum name NotAvailable
            ' rather than a resource key.
            If ElriMex.ocElriMexApplication.getProgType() Is Nothing Then
                mMsg = String.Format(gElriMex.GetResTerm("ComObj_NotAvailable"), vbNewLine, ElriMex.Registry.getBuild)
                gElriMex.Log.Exlamation(mMsg)
                MsgBox(mMsg, vbExclamation + vbOKOnly, gElriMex.GetResTitle("ComOpen_dlgTitel"))
                Throw New ApplicationException(ElriMex.enumProgState.NotAvailable.ToString)
            End If

            Dim mCfg As ElriMexConfiguration
            mCfg = ElriMexConfiguration.getElriMexConfiguration()
            ' An empty root folder stops here, before the ini file is tested.
            If mCfg.ElriMexAFolder = "" Then
                mMsg = String.Format(gElriMex.GetResTerm("ComObj_ElriMexRootNotSet"), vbNewLine, ElriMex.Registry.getBuild)
                gElriMex.Log.Exlamation(mMsg)
                MsgBox(mMsg, vbExclamation + vbOKOnly, gElriMex.GetResTitle("ComOpen_dlgTitel"))
                Throw New ApplicationException("ComObj_ElriMexRootNotSet")
            End If

            If Not System.IO.File.Exists(mCfg.ElriMexIniFile) Then
                mMsg = String.Format(gElriMex.GetResTerm("ComObj_ElriMexIniNotFound"), vbNewLine, mCfg.ElriMexIniFile)
                gElriMex.Log.Exlamation(mMsg)
                MsgBox(mMsg, vbExclamation + vbOKOnly, gElriMex.GetResTitle("ComOpen_dlgTitel"))
                Throw New ApplicationException("ComObj_ElriMexIniNotFound")
            End If

            ' With a positive registry handle, the configured root must equal RegRootDir ignoring
            ' case. "C:\ElriMex" and "c:\elrimex" pass, but a difference such as a trailing
            ' backslash fails.
            If RegHandle > 0 Then
                If mCfg.ElriMexAFolder.ToLower = RegRootDir.ToLower Then
                Else
                    mMsg = String.Format(gElriMex.GetResTerm("ComObj_ElriMexRootDifferent"), vbNewLine, mCfg.ElriMexAFolder, RegRootDir)
                    gElriMex.Log.Warning(mMsg)
                    MsgBox(mMsg, vbExclamation + vbOKOnly, gElriMex.GetResTitle("ComOpen_dlgTitel"))
                    Throw New ApplicationException("ComObj_ElriMexRootDifferent")
                End If
            Else
                ' Without a handle, the configured folder is written as ApplicationFolder under
                ' HKCU\Software\ElriMex-System\ComServer. The key is created when it is missing,
                ' and the value is overwritten on every start.
                Dim mCsrKey As RegistryKey

                mCsrKey = Registry.CurrentUser.OpenSubKey("Software\ElriMex-System\ComServer", True)
                If mCsrKey Is Nothing Then
                    gElriMex.Log.Warning("LoadSettings:: RegistryKey Software\ElriMex-System\Extension\ArcElriMex nicht gefunden!")
                    mCsrKey = Registry.CurrentUser.CreateSubKey("Software\ElriMex-System\ComServer")
                End If
                mCsrKey.SetValue("ApplicationFolder", mCfg.ElriMexAFolder)
                mCsrKey.Close()
            End If

            ' Reached only when every check above has passed.
            ComObjectGet()
        Catch ex As System.Exception
            ' Closes the program for any failure, including those that ComObjectGet rethrows.
            ComObjectReset()
        End Try
    End Sub

    ''' <summary>Aktives/höchstes ElriMex Fenster holen und auf top stellen
    ''' (Brauche ich evtl. Bei Export nach ElriMex als Layer)</summary>
    Friend Function ComObjectToTop() As IntPtr
        Dim mAppHWnd As IntPtr = IntPtr.Zero
        Try
            mAppHWnd = GetForegroundWindow()

            Dim mProcess As System.Diagnostics.Process

            mProcess = System.Diagnostics.Process.GetProcessesByName("elrimex")(0)

            ShowWindow(mProcess.MainWindowHandle, 9)
            SetForegroundWindow(mProcess.MainWindowHandle)
        Catch ex As System.Exception
        End Try

        ComObjectToTop = mAppHWnd
    End Function

#End Region

#Region "Class ElriMexObject (COM-Server selections) ..."

    ''' <summary>
    ''' Every error is only logged, including a disconnected program or a nonzero server result.
    ''' Since the catch swallows all exceptions and nothing is assigned, the result is 0 in every
    ''' case.
    ''' </summary>
    Friend Function SelectLocation(ByRef aDatabase As ElriMexDatabase, _
                                   ByVal aPrjID As String, _
                                   ByVal aLocID As Integer) As Integer
        Try
            If ComState <> ElriMex.enumProgState.Connected Then
                Throw New System.ApplicationException("ElriMex ist nicht verbunden!")
            End If

            _ComObject.ObjectManagerVisible = True
            ' A nonzero result counts as failure. The server's ExceptionMsg then becomes the
            ' logged text and stays in mComExcMsg.
            mComExcVal = _ComObject.SelectLocation(aDatabase, aPrjID, aLocID)
            If mComExcVal <> 0 Then
                mComExcMsg = _ComObject.ExceptionMsg
                Throw New System.ApplicationException(mComExcMsg)
            End If
        Catch ex As System.Exception
            gElriMex.Log.Critical("ElriMex-Error: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same as the database overload, but first looks up the database from the layer. A failed
    ''' lookup is logged like the other errors, and the result is 0.
    ''' </summary>
    Friend Function SelectLocation(ByRef aFLayer As IFeatureLayer, _
                                   ByVal aPRJID As String, _
                                   ByVal aLOCID As Integer) As Integer
        Dim mDatabase As ElriMexDatabase

        Try
            mDatabase = ElriMexQuery.GetDbFromFLayer(aFLayer)
            If ComState <> ElriMex.enumProgState.Connected Then
                Throw New System.ApplicationException("ElriMex ist nicht verbunden!")
            End If

            _ComObject.ObjectManagerVisible = True
            mComExcVal = _ComObject.SelectLocation(mDatabase, aPRJID, aLOCID)
            If mComExcVal <> 0 Then
                mComExcMsg = _ComObject.ExceptionMsg
                Throw New System.ApplicationException(mComExcMsg)
            End If
        Catch ex As System.Exception
            gElriMex.Log.Critical("ElriMex-Error: " & ex.Message)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Chooses between the server's SelectObject, driven by a parameter text, and
    ''' CreateObjectSelection for a single object. Errors are shown, logged and rethrown, so the
    ''' caller gets an exception rather than a nonzero value. On success the result is 0.
    ''' </summary>
    Friend Function SelectObject(ByRef aQry As ElriMexQuery, _
                                 ByVal aPRJID As String, _
                                 ByVal aLOCID As Integer, _
                                 ByVal aINVID As String) As Integer
        Dim mObjID As String
        Dim mObjType As Integer
        Dim mParentNode As String
        Dim mParams As String
        Dim mCreateSelection As Boolean
        Dim mRetVal As Integer

        Try
            If ComState <> ElriMex.enumProgState.Connected Then
                Throw New System.ApplicationException("ElriMex ist nicht verbunden!")
            End If

            _ComObject.ObjectManagerVisible = True

            ' Location queries and unknown kinds use the project ID followed by the location
            ' number padded to four digits; "P1" and 7 give "P10007". Measurement queries use the
            ' InvID as it is.
            Select Case aQry.QryDesc
                Case ElriMexQuery.EnumDesc.LocGType
                    mObjType = 1
                    mObjID = aPRJID & aLOCID.ToString("0000")
                Case ElriMexQuery.EnumDesc.MesGType
                    mObjType = 2
                    mObjID = aINVID
                Case Else
                    mObjType = 1
                    mObjID = aPRJID & aLOCID.ToString("0000")
            End Select

            ' A direct selection is used when the query belongs to the database's own project or
            ' the database uses unique location IDs. Otherwise SelectObject under ProjectQueries
            ' is tried first.
            mCreateSelection = (aQry.PrjID = aQry.Database.PrjID) OrElse (aQry.Database.ConfigUniqueLocationID = 1)

            If Not mCreateSelection Then
                mParentNode = "ProjectQueries"
                mParams = "[Params]"
                ' The finished text has one CR LF line each for "[Params]", Database, UserName,
                ' Password, Expand=false, ObjectType, ParentNode=ProjectQueries, an optional Query
                ' line and ObjectID. For a location this ends "ObjectType=1",
                ' "ParentNode=ProjectQueries", "ObjectID=P10007".
                mParams = String.Format("{1}{0}Database={2}{0}UserName={3}{0}Password={4}", _
                                        vbNewLine, mParams, aQry.Database.AppName, aQry.Database.AppUsr, aQry.Database.AppPwd)
                mParams = String.Format("{1}{0}Expand={2}", vbNewLine, mParams, "false")

                Select Case aQry.QryDesc
                    Case ElriMexQuery.EnumDesc.LocGType
                        mParams = String.Format("{1}{0}ObjectType={2}{0}ParentNode={3}", vbNewLine, mParams, 1, mParentNode)
                        ' IIf evaluates both branches. The Query line is added only when the query
                        ' description is not "%".
                        mParams = IIf(aQry.Desc = "%", mParams, String.Format("{1}{0}Query={2}", vbNewLine, mParams, aQry.Name))
                        mParams = String.Format("{1}{0}ObjectID={2}", vbNewLine, mParams, mObjID)
                    Case ElriMexQuery.EnumDesc.MesGType
                        mParams = String.Format("{1}{0}ObjectType={2}{0}ParentNode={3}", vbNewLine, mParams, 2, mParentNode)
                        mParams = String.Format("{1}{0}ObjectID={2}", vbNewLine, mParams, mObjID)
                    Case Else
                        mParams = String.Format("{1}{0}ObjectType={2}{0}ParentNode={3}", vbNewLine, mParams, 1, mParentNode)
                        mParams = String.Format("{1}{0}ObjectID={2}", vbNewLine, mParams, mObjID)
                End Select

                mComExcVal = _ComObject.SelectObject(mParams)
                ' A failed SelectObject switches to CreateObjectSelection below instead of raising
                ' an error.
                mCreateSelection = Not (mComExcVal = 0)
            End If

            If mCreateSelection Then
                ' Types are shifted down by one, so 1 becomes 0 for locations and 2 becomes 1 for
                ' measurements. These are the same values the list overload of
                ' CreateObjectSelection passes.
                mObjType = mObjType - 1
                ' A single-object selection: empty name, parent ID -1 and empty parent name.
                mComExcVal = _ComObject.CreateObjectSelection(aQry.Database.Name, aQry.Database.AppUsr, aQry.Database.AppPwd, _
                                                              mObjID, mObjType, "", -1, "")
            End If

            mRetVal = mComExcVal
            If mComExcVal <> 0 Then
                mComExcMsg = _ComObject.ExceptionMsg
                Throw New System.ApplicationException(mComExcMsg)
            End If
        Catch ex As System.Exception
            MsgBox("ElriMex-Error: " & ex.Message, MsgBoxStyle.Critical, gElriMex.GetResTitle(, "COM-Server"))
            gElriMex.Log.Critical("ElriMex-Error: " & ex.Message)
            mRetVal = 999
            Throw ex
        End Try

        Return mRetVal
    End Function

    ''' <summary>
    ''' Builds the same object ID and parameter text as SelectObject, but the branch is fixed. It
    ''' makes either a direct selection or a SelectObject call, and a failed SelectObject is raised
    ''' as an error with no fallback.
    ''' </summary>
    Friend Function SelectObject_02(ByRef aQry As ElriMexQuery, _
                                    ByVal aPRJID As String, _
                                    ByVal aLOCID As Integer, _
                                    ByVal aINVID As String) As Integer
        Dim mObjID As String
        Dim mObjType As Integer
        Dim mParentNode As String
        Dim mParams As String
        Dim mRetVal As Integer

        Try
            If ComState <> ElriMex.enumProgState.Connected Then
                Throw New System.ApplicationException("ElriMex ist nicht verbunden!")
            End If

            _ComObject.ObjectManagerVisible = True

            Select Case aQry.QryDesc
                Case ElriMexQuery.EnumDesc.LocGType
                    mObjType = 1
                    mObjID = aPRJID & aLOCID.ToString("0000")
                Case ElriMexQuery.EnumDesc.MesGType
                    mObjType = 2
                    mObjID = aINVID
                Case Else
                    mObjType = 1
                    mObjID = aPRJID & aLOCID.ToString("0000")
            End Select

            If aQry.PrjID = aQry.Database.PrjID OrElse aQry.Database.ConfigUniqueLocationID = 1 Then
                mObjType = mObjType - 1
                mComExcVal = _ComObject.CreateObjectSelection(aQry.Database.Name, aQry.Database.AppUsr, aQry.Database.AppPwd, _
                                                              mObjID, mObjType, "", -1, "")
            Else
                mParentNode = "ProjectQueries"
                mParams = "[Params]"
                mParams = String.Format("{1}{0}Database={2}{0}UserName={3}{0}Password={4}", _
                                        vbNewLine, mParams, aQry.Database.AppName, aQry.Database.AppUsr, aQry.Database.AppPwd)
                mParams = String.Format("{1}{0}Expand={2}", vbNewLine, mParams, "false")

                Select Case aQry.QryDesc
                    Case ElriMexQuery.EnumDesc.LocGType
                        mParams = String.Format("{1}{0}ObjectType={2}{0}ParentNode={3}", vbNewLine, mParams, 1, mParentNode)
                        mParams = IIf(aQry.Desc = "%", mParams, String.Format("{1}{0}Query={2}", vbNewLine, mParams, aQry.Name))
                        mParams = String.Format("{1}{0}ObjectID={2}", vbNewLine, mParams, mObjID)
                    Case ElriMexQuery.EnumDesc.MesGType
                        mParams = String.Format("{1}{0}ObjectType={2}{0}ParentNode={3}", vbNewLine, mParams, 2, mParentNode)
                        mParams = String.Format("{1}{0}ObjectID={2}", vbNewLine, mParams, mObjID)
                    Case Else
                        mParams = String.Format("{1}{0}ObjectType={2}{0}ParentNode={3}", vbNewLine, mParams, 1, mParentNode)
                        mParams = String.Format("{1}{0}ObjectID={2}", vbNewLine, mParams, mObjID)
                End Select

                mComExcVal = _ComObject.SelectObject(mParams)
            End If

            mRetVal = mComExcVal
            If mComExcVal <> 0 Then
                mComExcMsg = _ComObject.ExceptionMsg
                Throw New System.ApplicationException(mComExcMsg)
            End If
        Catch ex As System.Exception
            MsgBox("ElriMex-Error: " & ex.Message, MsgBoxStyle.Critical, gElriMex.GetResTitle(, "COM-Server"))
            gElriMex.Log.Critical("ElriMex-Error: " & ex.Message)
            mRetVal = 999
            Throw ex
        End Try

        Return mRetVal
    End Function

    ''' <summary>
    ''' Always calls SelectObject. With unique location IDs the parent node is DatabaseQueries, and
    ''' the project part of the object ID is AppPrefix plus a 14-digit timestamp; the ID is then
    ''' prefix, 14 digits and the 4-digit location. Otherwise the given project ID is used under
    ''' ProjectQueries.
    ''' </summary>
    Friend Function SelectObject_01(ByRef aQry As ElriMexQuery, _
                                    ByVal aPRJID As String, _
                                    ByVal aLOCID As Integer, _
                                    ByVal aINVID As String) As Integer
        Dim mParentNode As String
        Dim mPrjID As String
        Dim mParams As String
        Dim mRetVal As Integer

        Try
            If ComState <> ElriMex.enumProgState.Connected Then
                Throw New System.ApplicationException("ElriMex ist nicht verbunden!")
            End If

            _ComObject.ObjectManagerVisible = True

            If aQry.Database.ConfigUniqueLocationID = 1 Then
                mParentNode = "DatabaseQueries"
                ' "HH" is the 24-hour clock, so the morning and the afternoon differ.
                mPrjID = ElriMexXtn.ocSettings.AppPrefix & Now.ToString("yyyyMMddHHmmss")
            Else
                mParentNode = "ProjectQueries"
                mPrjID = aPRJID
            End If

            mParams = "[Params]"
            mParams = String.Format("{1}{0}Database={2}{0}UserName={3}{0}Password={4}", _
                                    vbNewLine, mParams, aQry.Database.AppName, aQry.Database.AppUsr, aQry.Database.AppPwd)
            mParams = String.Format("{1}{0}Expand={2}", vbNewLine, mParams, "false")

            Select Case aQry.QryDesc
                Case ElriMexQuery.EnumDesc.LocGType
                    mParams = String.Format("{1}{0}ObjectType={2}{0}ParentNode={3}", vbNewLine, mParams, 1, mParentNode)
                    mParams = IIf(aQry.Desc = "%", mParams, String.Format("{1}{0}Query={2}", vbNewLine, mParams, aQry.Name))
                    mParams = String.Format("{1}{0}ObjectID={2}", vbNewLine, mParams, mPrjID & aLOCID.ToString("0000"))
                Case ElriMexQuery.EnumDesc.MesGType
                    mParams = String.Format("{1}{0}ObjectType={2}{0}ParentNode={3}", vbNewLine, mParams, 2, mParentNode)
                    mParams = String.Format("{1}{0}ObjectID={2}", vbNewLine, mParams, aINVID)
                Case Else
                    mParams = String.Format("{1}{0}ObjectType={2}{0}ParentNode={3}", vbNewLine, mParams, 1, mParentNode)
                    mParams = String.Format("{1}{0}ObjectID={2}", vbNewLine, mParams, mPrjID & aLOCID.ToString("0000"))
            End Select

            mComExcVal = _ComObject.SelectObject(mParams)
            mRetVal = mComExcVal
            If mComExcVal <> 0 Then
                mComExcMsg = _ComObject.ExceptionMsg
                Throw New System.ApplicationException(mComExcMsg)
            End If
        Catch ex As System.Exception
            MsgBox("ElriMex-Error: " & ex.Message, MsgBoxStyle.Critical, gElriMex.GetResTitle(, "COM-Server"))
            gElriMex.Log.Critical("ElriMex-Error: " & ex.Message)
            mRetVal = 999
            Throw ex
        End Try

        Return mRetVal
    End Function

    ''' <summary>
    ''' Builds one named selection from all keys. The name depends on the query kind; a location
    ''' query "Wells" gives "LocGrp_Wells". With aAsObjects, InvIDs are mapped to location object
    ''' IDs through the database and the type is 0. Otherwise the database reports the type for the
    ''' InvIDs. Errors are shown, logged and rethrown.
    ''' </summary>
    Friend Function CreateObjectSelection(ByRef aQry As ElriMexQuery, _
                                          ByRef aKeyList As List(Of FKey), _
                                          Optional ByRef aAsObjects As Boolean = False) As Integer
        Dim mRetVal As Integer
        Dim mSelParentID As Integer
        Dim mSelParentName As String
        Dim mObjIDs As String = ""
        Dim mObjType As Integer = 1
        Dim mSelName As String = ""
        mSelParentID = -1
        mSelParentName = ""
        Dim mStyle As MsgBoxStyle
        Dim mMsg As String
        Dim mArrInvIDs() As String
        Dim mArrObjIDs() As String
        Dim mInvIDs As String = ""
        Dim mFKey As FKey

        Try
            If ComState <> ElriMex.enumProgState.Connected Then
                Throw New System.ApplicationException("ElriMex ist nicht verbunden!")
            End If

            _ComObject.ObjectManagerVisible = True

            Select Case aQry.QryDesc
                Case ElriMexQuery.EnumDesc.LocGType
                    mObjType = 0
                    mSelName = "LocGrp_" & aQry.Name
                Case ElriMexQuery.EnumDesc.MesGType
                    mObjType = 1
                    mSelName = "InvGrp_" & aQry.Name
                Case Else
                    mObjType = 1
                    mSelName = "XtnGrp_" & aQry.Name
            End Select

            For Each mFKey In aKeyList
                ' The list starts empty. The leading comma is trimmed
                ' afterwards. Example: "A", "B" gives ",A,B" and then {"A","B"}. An empty key list
                ' yields one empty ID, and an InvID containing a comma becomes two IDs.
                mInvIDs = String.Format("{0}{1}{2}", mInvIDs, ",", mFKey.InvID)
            Next
            mArrInvIDs = mInvIDs.TrimStart(","c).Split(","c)

            If aAsObjects Then
                mObjType = 0
                mArrObjIDs = aQry.Database.ReadDbLocINVID(mArrInvIDs)
                ' A count mismatch only warns, and the IDs that were found are still sent. An
                ' empty result is shown as critical but is sent as well.
                If mArrInvIDs.Count <> mArrObjIDs.Count Then
                    mMsg = String.Format(gElriMex.GetResTerm("comObj_INVIDsDoNotMatch"), _
                                         vbNewLine, mArrInvIDs.Count, mArrObjIDs.Count)
                    If mArrObjIDs.Count = 0 Then
                        mStyle = MsgBoxStyle.Critical
                    Else
                        mStyle = MsgBoxStyle.Exclamation
                    End If
                    MsgBox(mMsg, mStyle, gElriMex.GetResTitle(, "ElriMex - Client"))
                End If
                ' The server receives the IDs as one string, each on its own CR LF line.
                mObjIDs = String.Join(vbNewLine, mArrObjIDs)
            Else
                mObjType = aQry.Database.ReadDbObjectType(mArrInvIDs)
                mObjIDs = String.Join(vbNewLine, mArrInvIDs)
            End If

            mComExcVal = _ComObject.CreateObjectSelection(aQry.Database.Name, aQry.Database.AppUsr, aQry.Database.AppPwd, _
                                                          mObjIDs, mObjType, mSelName, mSelParentID, mSelParentName)
            mRetVal = mComExcVal
            If mComExcVal <> 0 Then
                mComExcMsg = _ComObject.ExceptionMsg
                Throw New System.ApplicationException(mComExcMsg)
            End If
        Catch ex As System.Exception
            MsgBox("ElriMex-Error: " & ex.Message, MsgBoxStyle.Critical, gElriMex.GetResTitle(, "COM-Server"))
            gElriMex.Log.Critical("ElriMex-Error: " & ex.Message)
            mRetVal = 999
            Throw ex
        End Try

        Return mRetVal
    End Function

    ''' <summary>
    ''' MD5 of the current date as yyyyMMdd, a hyphen and _ComLicDNo, so the value changes each day.
    ''' </summary>
    Friend Function GetArcElriMex() As String
        Dim mDataStr As String = String.Format("{0}-{1}", DateTime.Now.ToString("yyyyMMdd"), _ComLicDNo)
        GetArcElriMex = AGSc.GetMd5Hash(mDataStr)
    End Function

#End Region

#Region "Class ElriMexObject (private readonly functions and subs) ..."

#End Region

#Region "Class ElriMexObject () ..."

#End Region

#Region "Class ElriMexObject New/Dispose/Get Prj, Loc, Mes ..."

    ''' <summary>
    ''' The order matters. The shared field is set first, so tools built later see this instance.
    ''' The COM object must exist before ComObjectReset calls closeProg on it.
    ''' </summary>
    Public Sub New()
        Dim mApp As IApplication = ElriMexExtension.GetApplication
        Dim mSet As ElriMexXtn.ocSettings = ElriMexXtn.ocSettings.GetSelf()

        sElriMexObject = Me

        mExtension = ElriMexExtension.GetElriMexExtension
        mMxDocument = TryCast(mApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
        _Method = enumMethod.Keine

        _ComObject = New ElriMex.ocElriMexApplication()
        ' The new wrapper starts with the program closed; ComObjectInitialize opens it later.
        ComObjectReset()
    End Sub

#End Region

#Region "Class ElriMexObject Properties ..."

    ''' <summary>
    ''' Read from the settings on every access, so a changed timeout applies to the next openProg.
    ''' </summary>
    Public ReadOnly Property ComTimeOut() As Integer
        Get
            Dim mSet As ElriMexXtn.ocSettings = ElriMexXtn.ocSettings.GetSelf()
            Return mSet.ComTimeOut
        End Get
    End Property

    ''' <summary>
    ''' Queried through the COM class rather than through _ComObject, so every wrapper instance
    ''' reads the same state.
    ''' </summary>
    Public ReadOnly Property ComState() As ElriMex.enumProgState
        Get
            ComState = ElriMex.ocElriMexApplication.getProgState()
        End Get
    End Property

    Public ReadOnly Property ComModule() As String
        Get
            ' Module names as text, taken from the current licence info.
            ComModule = ElriMex.ocLicence.extractModulesToString(_ComObject.LicenceInfo)
        End Get
    End Property

    Public ReadOnly Property RegHandle() As Int64
        Get
            RegHandle = ElriMex.Registry.getHandle()
        End Get
    End Property

    Public ReadOnly Property RegBuild() As String
        Get
            RegBuild = ElriMex.Registry.getBuild()
        End Get
    End Property

    Public ReadOnly Property RegRootDir() As String
        Get
            RegRootDir = ElriMex.Registry.getRootDir()
        End Get
    End Property

    Public ReadOnly Property ComLicInf() As ElriMex.ocLicence
        Get
            ' A new ocLicence is built from LicenceInfo on every read.
            ComLicInf = New ElriMex.ocLicence(_ComObject.LicenceInfo)
        End Get
    End Property

    Public Property Method() As enumMethod
        Get
            Method = _Method
        End Get
        Set(ByVal Value As enumMethod)
            _Method = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds a new list of new tools on every read. Descriptors &amp;H11 to &amp;H15 are hotlink
    ''' tools with method IDs 0, 1, 3, 2 and 2, and &amp;H15 also requires a layout file. &amp;H16
    ''' and &amp;H25 are the image tools. &amp;H23 and &amp;H24 are selection tools with methods 0
    ''' and 5. Each tool registers a settings handler when it is constructed.
    ''' </summary>
    Public ReadOnly Property Tools() As List(Of IComTool)
        Get
            Dim mTools As New List(Of IComTool)

            mTools.Add(New ComToolBase(&H11, _
                                       enumComToolType.JumpHotlink, _
                                       0, _
                                       0))
            mTools.Add(New ComToolBase(&H12, _
                                       enumComToolType.JumpHotlink, _
                                       1, _
                                       0))
            mTools.Add(New ComToolBase(&H13, _
                                       enumComToolType.JumpHotlink, _
                                       3, _
                                       0))
            mTools.Add(New ComToolBase(&H14, _
                                       enumComToolType.JumpHotlink, _
                                       2, _
                                       0))
            mTools.Add(New ComToolBase(&H15, _
                                       enumComToolType.JumpHotlink Or enumComToolType.GloRequired, _
                                       2, _
                                       0))
            mTools.Add(New ComToolShowImage(&H16, -1))
            mTools.Add(New ComToolGetImage(&H25, -1))
            mTools.Add(New ComToolBase(&H23, _
                                       enumComToolType.ToolSelection, _
                                       0, _
                                       0))
            mTools.Add(New ComToolBase(&H24, _
                                       enumComToolType.ToolSelection, _
                                       5, _
                                       0))

            Tools = mTools
        End Get
    End Property

#End Region

#Region "Class ElriMexObject (internal findings) Properties/Functions"

    ''' <summary>
    ''' Returns Nothing, not an empty list, when no layer qualifies. A feature layer counts when it
    ''' is selectable and at least one of its extensions has the marker property equal to the
    ''' "{ClassId}" value. Extensions that are not property sets, or that lack the property, throw
    ''' and are skipped.
    ''' </summary>
    Friend ReadOnly Property SelectableElriMexLayers() As List(Of IFeatureLayer)
        Get
            Dim mGLayers As System.Collections.Generic.List(Of IFeatureLayer)

            Dim mLayer As IFeatureLayer
            Dim mLayers As IEnumLayer
            Dim mMap As IMap
            Dim mPrpSet As IPropertySet2
            Dim mLyrXtn As ILayerExtensions
            Dim mUID As UID
            Dim mCnt As Integer
            Dim mIsElriMexLayer As Boolean

            mMap = mMxDocument.FocusMap

            mGLayers = New System.Collections.Generic.List(Of IFeatureLayer)

            mUID = New UID()
            mUID.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}" 'IFeatureLayer

            ' The second argument makes the search recursive, so feature layers inside group
            ' layers are included.
            mLayers = mMap.Layers(mUID, True)

            mLayer = mLayers.Next
            While Not mLayer Is Nothing

                mIsElriMexLayer = False

                mLyrXtn = mLayer
                For mCnt = 0 To mLyrXtn.ExtensionCount - 1
                    Try
                        mPrpSet = mLyrXtn.Extension(mCnt)
                        If UCase(mPrpSet.GetProperty(mElriMexLyrProp)) = mElriMexLyrGUID.ToUpper Then
                            mIsElriMexLayer = True
                        End If
                    Catch ex As Exception
                    End Try
                Next

                ' The marker alone is not enough; a layer that is not selectable is left out.
                If mLayer.Selectable And mIsElriMexLayer Then
                    mGLayers.Add(mLayer)
                End If

                mLayer = mLayers.Next
            End While

            If mGLayers.Count > 0 Then
                Return mGLayers
            Else
                Return Nothing
            End If
        End Get
    End Property


#End Region

#Region "Class ElriMexObject (internal findings) Functions ..."

    ''' <summary>
    ''' Does the same as SelectableElriMexLayers, with the property name and the value supplied by
    ''' the caller.
    ''' </summary>
    Friend Function funcGetSelectableElriMexLayers(ByRef pElriMexProperty As String, ByRef pElriMexIdentificator As String) As System.Collections.Generic.List(Of IFeatureLayer)
        Dim vElriMexLayers As System.Collections.Generic.List(Of IFeatureLayer)

        Dim pEnumLayer As IEnumLayer
        Dim pFeatureLayer As IFeatureLayer
        Dim pLyrXtns As ILayerExtensions
        Dim pPropertySet As IPropertySet2
        Dim pMap As ESRI.ArcGIS.Carto.IMap
        Dim UID As New UID
        Dim cnt As Integer
        Dim ElriMexLayerSelected As Boolean

        pMap = mMxDocument.FocusMap

        vElriMexLayers = New Collections.Generic.List(Of IFeatureLayer)

        UID.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}" 'IFeatureLayer

        pEnumLayer = pMap.Layers(UID, True)

        pFeatureLayer = pEnumLayer.Next
        Do While Not pFeatureLayer Is Nothing

            ElriMexLayerSelected = False

            pLyrXtns = pFeatureLayer
            For cnt = 0 To pLyrXtns.ExtensionCount - 1
                Try
                    pPropertySet = pLyrXtns.Extension(cnt)
                    ' A Nothing identifier throws inside the Try for every extension. No layer
                    ' then matches and the result is Nothing.
                    If UCase(pPropertySet.GetProperty(pElriMexProperty)) = pElriMexIdentificator.ToUpper Then
                        ElriMexLayerSelected = True
                    End If
                Catch ex As Exception
                End Try
            Next

            If pFeatureLayer.Selectable And ElriMexLayerSelected Then
                vElriMexLayers.Add(pFeatureLayer)
            End If

            pFeatureLayer = pEnumLayer.Next
        Loop

        If vElriMexLayers.Count > 0 Then
            Return vElriMexLayers
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Returns the first linked layer, in map order, that has at least one selected feature, or
    ''' Nothing, also when there are no linked layers.
    ''' </summary>
    Friend Function GetTopMostElriMexLayerWithSelection(ByRef pMap As ESRI.ArcGIS.Carto.IMap) As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pSelSet As ESRI.ArcGIS.Geodatabase.ISelectionSet
        Dim cnt As Integer
        Dim pEnumLayer As ESRI.ArcGIS.Carto.IEnumLayer
        Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFeatureLayer1 As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFeatureSelection As ESRI.ArcGIS.Carto.IFeatureSelection
        Dim UID As ESRI.ArcGIS.esriSystem.UID
        Dim vFElriMexLayers As List(Of IFeatureLayer)

        ' Membership comes from the document's focus map, but the walk goes over pMap, so a layer
        ' must appear in both to be found. The layers are compared by object identity.
        vFElriMexLayers = Me.SelectableElriMexLayers
        If vFElriMexLayers Is Nothing Then Return Nothing

        UID = New ESRI.ArcGIS.esriSystem.UID
        UID.Value = "{E156D7E5-22AF-11D3-9F99-00C04F6BC78E}" 'IFeatureLayer

        pEnumLayer = pMap.Layers(UID, True)

        pFeatureLayer = pEnumLayer.Next
        Do While Not pFeatureLayer Is Nothing
            For cnt = 0 To vFElriMexLayers.Count - 1
                pFeatureLayer1 = vFElriMexLayers.Item(cnt)
                If pFeatureLayer Is pFeatureLayer1 Then
                    pFeatureSelection = pFeatureLayer1
                    pSelSet = pFeatureSelection.SelectionSet
                    ' The first listed layer, in pMap order, with a nonempty selection ends the
                    ' search. Reaching the end leaves the function's default value of Nothing.
                    If pSelSet.Count > 0 Then
                        GetTopMostElriMexLayerWithSelection = pFeatureLayer1
                        Exit Function
                    End If
                End If
            Next

            pFeatureLayer = pEnumLayer.Next
        Loop

    End Function

#End Region

End Class
