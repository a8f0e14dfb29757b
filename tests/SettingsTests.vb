Imports ArcMapClassElriMex
Imports ArcMapClassElriMex.ElriMexXtn
Imports ESRI.ArcGIS.esriSystem
Imports Microsoft.Win32

''' <summary>
''' Settings, configuration files, help and about box. user.config is the user's own
''' file: each test puts its bytes back and reloads it.
''' </summary>
Public Class SettingsTests

    ''' <summary>
    ''' Each call makes a new directory under the system temp path, named with a hyphen-free GUID,
    ''' so repeated runs do not share a root; the caller deletes it.
    ''' </summary>
    Private Shared Function TempDir() As String
        Dim aDir As String = Path.Combine(Path.GetTempPath(), "emx_set_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(aDir)
        Return aDir
    End Function

    ''' <summary>
    ''' The bytes are written back first and Reload follows, so the singleton's in-memory values
    ''' match the file again and later tests do not see this test's values.
    ''' </summary>
    Private Shared Sub RestoreUserConfig(ByVal aBytes As Byte())
        File.WriteAllBytes(ocSettings.GetSelf.UserFile, aBytes)
        ocSettings.GetSelf.Reload()
    End Sub

    ''' <summary>Sets the old root again as the settings form does, puts user.config back and deletes the test's root.</summary>
    Private Shared Sub RestoreRoot(ByVal aOldRoot As String, ByVal aSaved As Byte(), ByVal aRoot As String)
        ' A new Settings object has only its root changed back before Apply. Apply writes
        ' user.config, so the saved bytes must be restored after it; otherwise Apply's write would
        ' stay.
        Dim aBack As New ElriMexExtension.Settings(gElriMex)
        aBack.ElriMexRoot = aOldRoot
        aBack.Apply()
        RestoreUserConfig(aSaved)
        ' The recursive delete also removes the elrimex.ini the test wrote into the root.
        Directory.Delete(aRoot, True)
    End Sub

    <Fact>
    Public Sub Settings_ApplyWritesUserConfigAndAReloadReadsItBack()
        ' Reading Host.App starts the host on first use, so gElriMex and the settings exist before
        ' they are touched.
        Dim aApp As ArcMap.MxApplication = Host.App
        Dim aSet As ocSettings = ocSettings.GetSelf
        ' The user file's bytes are kept before anything is applied, so the Finally block can put
        ' them back.
        Dim aSaved As Byte() = File.ReadAllBytes(aSet.UserFile)
        Dim aOldRoot As String = ElriMexConfiguration.getElriMexConfiguration.ElriMexAFolder
        Dim aConfFile As String = aSet.ConfFile
        Dim aRoot As String = TempDir()
        ' The temp root gets an elrimex.ini whose System section points ProgramData at the root
        ' itself, with ADO databases switched off.
        File.WriteAllText(Path.Combine(aRoot, "elrimex.ini"), "[System]" & vbCrLf & "ProgramData=" & aRoot & vbCrLf & "[Database]" & vbCrLf & "UserADODataBases=false")
        Try
            ' What the property form's Apply/OK does with the grid's values.
            Dim aProps As New ElriMexExtension.Settings(gElriMex)
            aProps.ElriMexRoot = aRoot
            aProps.ComTimeOut = 45
            aProps.QryMinScale = 2500
            aProps.QryExtent = elrimexQueryExtentType4Xtn.CurrentExtent
            ' Apply runs twice with the same values, so the asserts below also cover a repeated
            ' Apply on a root that is already set.
            aProps.Apply()
            aProps.Apply()
            ' The stored folder gains a trailing separator: a root /tmp/emx_set_x is expected back
            ' as /tmp/emx_set_x/.
            Assert.Equal(aRoot & Path.DirectorySeparatorChar, ElriMexConfiguration.getElriMexConfiguration.ElriMexAFolder)
            ' Writing user.config leaves the loaded config file as it was.
            Assert.Equal(aConfFile, aSet.ConfFile)

            ' Unsaved changes are gone after the reload; the applied values come from user.config.
            aSet.ComTimeOut = 1
            ' Both values change only in memory. Reload then reads user.config again, so the
            ' asserts show whether Apply had written 45 and 2500 there.
            aSet.QryMinScale = 1
            aSet.Reload()
            Assert.Equal(45, aSet.ComTimeOut)
            ' The scale is compared as a Double, 2500.0, while the timeout is compared as an
            ' integer.
            Assert.Equal(2500.0, aSet.QryMinScale)
            Assert.Equal(elrimexQueryExtentType4Xtn.CurrentExtent, aSet.QryExtentType)
            Assert.Equal(aRoot & Path.DirectorySeparatorChar, aSet.XtnElriMexAF)
            ' A Settings object built after the reload also reports the applied timeout.
            Assert.Equal(45, New ElriMexExtension.Settings(gElriMex).ComTimeOut)
        Finally
            ' This also runs when an assert fails, so the root, user.config and the temp directory
            ' come back for the next test.
            RestoreRoot(aOldRoot, aSaved, aRoot)
        End Try
    End Sub

    <Fact>
    Public Sub SettingsForm_RootTypedIntoTheGridIsStoredByOk()
        Dim aApp As ArcMap.MxApplication = Host.App
        Dim aSaved As Byte() = File.ReadAllBytes(ocSettings.GetSelf.UserFile)
        Dim aOldRoot As String = ElriMexConfiguration.getElriMexConfiguration.ElriMexAFolder
        Dim aRoot As String = TempDir()
        ' Unlike the first test's file, this ini has only the Database section and no ProgramData
        ' entry.
        File.WriteAllText(Path.Combine(aRoot, "elrimex.ini"), "[Database]" & vbCrLf & "UserADODataBases=false")
        Dim aFrm As ElriMexFrmProperty = gElriMex.FrmProp
        Dim aApplyEnabled As Boolean
        Try
            ' The form is driven from a WinForms timer while ShowPropSet runs, polling every 50 ms
            ' on the UI thread.
            Using aTimer As New System.Windows.Forms.Timer With {.Interval = 50}
                AddHandler aTimer.Tick,
                    Sub()
                        ' Ticks before the form is visible do nothing. The first visible tick
                        ' stops the timer, so the steps below run once.
                        If Not aFrm.Visible Then Return
                        aTimer.Stop()
                        ' The cell selected and typed without the trailing separator; the grid's own entry sets it as Enter does.
                        Dim aItem As System.Windows.Forms.GridItem = aFrm.PGrid.SelectedGridItem
                        ' The walk climbs from whatever row is selected up to the grid's root
                        ' item.
                        Do While aItem.Parent IsNot Nothing : aItem = aItem.Parent : Loop
                        ' Categories are the root's children and properties are their children.
                        ' Single throws unless exactly one property is labelled ElriMex Root.
                        aItem = aItem.GridItems.Cast(Of System.Windows.Forms.GridItem).SelectMany(Function(c) c.GridItems.Cast(Of System.Windows.Forms.GridItem)).Single(Function(i) i.Label = "ElriMex Root")
                        aItem.Select()
                        ' The method is looked up by reflection on the item's runtime type. It
                        ' takes the value as Object and a ByRef String, for which Nothing is
                        ' passed.
                        aItem.GetType.GetMethod("SetValue", {GetType(Object), GetType(String).MakeByRefType}).Invoke(aItem, {aRoot, Nothing})
                        ' Apply's state is read before OK closes the form, so the assert below can
                        ' show that the edit enabled it.
                        aApplyEnabled = aFrm.BtnApply.Enabled
                        aFrm.BtnOk.PerformClick()
                    End Sub
                aTimer.Start()
                aFrm.ShowPropSet(New ElriMexExtension.Settings(gElriMex))
            End Using
            Assert.True(aApplyEnabled)
            ' The root typed without a separator is stored with one, as in the first test.
            Assert.Equal(aRoot & Path.DirectorySeparatorChar, ElriMexConfiguration.getElriMexConfiguration.ElriMexAFolder)
            ' The reload makes XtnElriMexAF come from user.config rather than from memory.
            ocSettings.GetSelf.Reload()
            Assert.Equal(aRoot & Path.DirectorySeparatorChar, ocSettings.GetSelf.XtnElriMexAF)
        Finally
            RestoreRoot(aOldRoot, aSaved, aRoot)
        End Try
    End Sub

    <Fact>
    Public Sub ConfigFile_SavedLoadedSavedAndResetKeepTheSharedSettings()
        Dim aApp As ArcMap.MxApplication = Host.App
        Dim aSet As ocSettings = ocSettings.GetSelf
        Dim aSaved As Byte() = File.ReadAllBytes(aSet.UserFile)
        Dim aDir As String = TempDir()
        Dim aFile As String = Path.Combine(aDir, "team.config")
        ' Both commands get the host through OnCreate before their Enabled, Tooltip or OnClick are
        ' used.
        Dim aSave As New cmdXtnConfSave, aReset As New cmdXtnConfReset
        aSave.OnCreate(aApp)
        aReset.OnCreate(aApp)
        Try
            aSet.QryMinScale = 5000
            aSet.ComTimeOut = 30
            ' What cmdXtnConfSaveAs does with the file chosen in its dialog.
            aSet.Save(aFile, aSet.UserProperties)
            ' Once a file is named, the save command is enabled and its tooltip shows that file's
            ' path.
            Assert.True(aSave.Enabled)
            Assert.Equal(aFile, aSave.Tooltip)
            ' FixedExtent is set only after the first save, so the load below returns it only if
            ' OnClick wrote it into the same file.
            aSet.QryExtentType = elrimexQueryExtentType4Xtn.FixedExtent
            aSave.OnClick()

            ' All three values change, so the load shows which of them come from the file and
            ' which stay as they are.
            aSet.QryMinScale = 7
            aSet.QryExtentType = elrimexQueryExtentType4Xtn.FullExtent
            aSet.ComTimeOut = 77
            ' What cmdXtnConfOpen does with the file chosen in its dialog.
            aSet.Load(aFile, aSet.UserProperties)
            Assert.Equal(5000.0, aSet.QryMinScale)
            Assert.Equal(elrimexQueryExtentType4Xtn.FixedExtent, aSet.QryExtentType)
            ' The user's own settings are not taken from a config file.
            Assert.Equal(77, aSet.ComTimeOut)
            ' After the load, ConfFile names the loaded file, which is what the save command's
            ' tooltip shows.
            Assert.Equal(aFile, aSet.ConfFile)

            ' Reset: the settings of user.config again, without a config file.
            aReset.OnClick()
            ' Reset empties ConfFile, and with no file named the save command turns disabled.
            Assert.Equal("", aSet.ConfFile)
            Assert.False(aSave.Enabled)
        Finally
            ' Only user.config is restored, and its reload also puts back the in-memory values
            ' this test changed.
            RestoreUserConfig(aSaved)
            Directory.Delete(aDir, True)
        End Try
    End Sub

    <Fact>
    Public Sub ConfigFile_NotWrittenByThisExtensionIsRefused()
        Dim aApp As ArcMap.MxApplication = Host.App
        Dim aSet As ocSettings = ocSettings.GetSelf
        Dim aProps As IPropertySet2 = New PropertySetClass
        ' The checks go in order. An empty set fails first, a set with entries but no savGUID
        ' fails second, and a random braced GUID fails third. Each message tells which step
        ' failed.
        Assert.Equal("Wrong Config-File (No entries found)", Assert.Throws(Of ArgumentException)(Sub() aSet.OnAfterLoad(aProps)).Message)
        aProps.SetProperty("qryMinScale", 100.0)
        Assert.Equal("Wrong Config-File (GUID was not found)", Assert.Throws(Of ArgumentException)(Sub() aSet.OnAfterLoad(aProps)).Message)
        aProps.SetProperty("savGUID", Guid.NewGuid.ToString("B"))
        Assert.Equal("Wrong Config-File (GUID is wrong)", Assert.Throws(Of ArgumentException)(Sub() aSet.OnAfterLoad(aProps)).Message)
    End Sub

    <Fact>
    Public Sub Help_IsTheHelpFileOfTheLanguageBesideTheExtension()
        Dim aApp As ArcMap.MxApplication = Host.App
        Dim aSet As ocSettings = ocSettings.GetSelf
        Dim aLanguage As String = aSet.XtnLanguage
        Try
            aSet.XtnLanguage = "de"
            ' The expected help file lies beside the extension's assembly, with the language
            ' placed between the assembly name and .chm.
            Dim aDll As String = GetType(ElriMexExtension).Assembly.Location
            Assert.Equal(Path.Combine(Path.GetDirectoryName(aDll), "ArcMapClassElriMex.de.chm"), gElriMex.GetResHelp)
        Finally
            ' The language is set back even when the assert fails, because the settings are shared
            ' by all tests.
            aSet.XtnLanguage = aLanguage
        End Try
    End Sub

    <Fact>
    Public Sub Terms_OfALanguageThatIsNoCultureComeInTheDefaultLanguage()
        Dim aApp As ArcMap.MxApplication = Host.App
        Dim aSet As ocSettings = ocSettings.GetSelf
        Dim aLanguage As String = aSet.XtnLanguage
        Try
            ' The word english is not a culture name, so the term is expected in the default
            ' language.
            aSet.XtnLanguage = "english"
            Assert.Equal("ElriMex Extension Settings", gElriMex.GetResTerm("xtnPropTitle"))
        Finally
            aSet.XtnLanguage = aLanguage
        End Try
    End Sub

    <Fact>
    Public Sub About_GivesExtensionVersionAndElriMexStateFromTheRegistry()
        Dim aApp As ArcMap.MxApplication = Host.App
        Const cKey As String = "Software\ElriMex-System\ComServer"
        ' The key this test creates, if any, goes again at the end; else the old values come back.
        Dim aCreated As String = If(Registry.CurrentUser.OpenSubKey("Software\ElriMex-System") Is Nothing, "Software\ElriMex-System", _
                                    If(Registry.CurrentUser.OpenSubKey(cKey) Is Nothing, cKey, Nothing))
        Dim aKey As RegistryKey = Registry.CurrentUser.CreateSubKey(cKey)
        ' The old values are kept, with Nothing where a value did not exist.
        Dim aOld As Object() = {aKey.GetValue("Handle"), aKey.GetValue("Build")}
        Try
            ' The text starts with the assembly name, the version and a line break.
            Assert.StartsWith("ArcMapClassElriMex " & ocSettings.AppVersion & vbCrLf, frmXtnInfo.InfoText)
            ' Installed: the program's class is found, and no window handle is registered.
            aKey.DeleteValue("Handle", False)
            Assert.EndsWith("ElriMex (Software is installed)", frmXtnInfo.InfoText)
            ' Running: the program registered its window handle and build.
            aKey.SetValue("Handle", 4711L, RegistryValueKind.QWord)
            aKey.SetValue("Build", "A1230524")
            Assert.EndsWith("ElriMex (Build A1230524)", frmXtnInfo.InfoText)
        Finally
            For i As Integer = 0 To 1
                Dim aName As String = {"Handle", "Build"}(i)
                ' Each value is deleted if it did not exist before; otherwise its old value is
                ' written back.
                If aOld(i) Is Nothing Then aKey.DeleteValue(aName, False) Else aKey.SetValue(aName, aOld(i))
            Next
            aKey.Close()
            ' The key is closed before its tree is deleted, and the tree goes with the values
            ' written into it.
            If aCreated IsNot Nothing Then Registry.CurrentUser.DeleteSubKeyTree(aCreated)
        End Try
    End Sub

End Class
