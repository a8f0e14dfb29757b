Imports System.Reflection
Imports ArcMapClassElriMex
Imports ArcMapClassElriMex.ElriMex
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework

''' <summary>
''' The ElriMex link (connect through the checks of ComObjectInitialize to the licence refusal: the program stand-in
''' names no licensed module) and the COM tools behind it. The message boxes the code shows are answered by a timer.
''' </summary>
Public Class ElriMexLinkTests
    Implements IDisposable

    Private Const ComServer As String = "Software\ElriMex-System\ComServer"
    ''' <summary>The key the test made (removed at its end); Nothing when ComServer was there.</summary>
    Private ReadOnly mMadeKey As String
    ''' <summary>
    ''' The values of ApplicationFolder, Build and Handle as they were before the test, Nothing for
    ''' each one that was missing.
    ''' </summary>
    Private ReadOnly mSavedReg As New Dictionary(Of String, Object)
    Private ReadOnly mSavedTimeOut As Integer
    Private ReadOnly mSavedFolder As String
    ''' <summary>
    ''' The temporary root folders made by NewRoot, deleted together when the test ends.
    ''' </summary>
    Private Shared ReadOnly sRoots As New List(Of String)

    Public Sub New()
        Assert.NotNull(Host.App)
        If Microsoft.Win32.Registry.CurrentUser.OpenSubKey(ComServer) Is Nothing Then
            ' The topmost key the test creates is kept: the parent when it is missing as well, so
            ' that Dispose removes the whole tree it added.
            mMadeKey = If(Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\ElriMex-System") Is Nothing, "Software\ElriMex-System", ComServer)
        End If
        Using aKey As Microsoft.Win32.RegistryKey = ComKey()
            For Each aName As String In {"ApplicationFolder", "Build", "Handle"}
                mSavedReg(aName) = aKey.GetValue(aName)
                ' The three values are removed so that each test starts with no program
                ' registered.
                aKey.DeleteValue(aName, False)
            Next
        End Using
        mSavedTimeOut = ElriMexXtn.ocSettings.GetSelf.ComTimeOut
        mSavedFolder = ElriMexConfiguration.getElriMexConfiguration.ElriMexAFolder
        ' The licence poll runs for the COM timeout of the settings (seconds): none here.
        ElriMexXtn.ocSettings.GetSelf.ComTimeOut = 0
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mMadeKey Is Nothing Then
            Using aKey As Microsoft.Win32.RegistryKey = ComKey()
                For Each aPair In mSavedReg
                    ' Values that were absent before are deleted again; the others are written
                    ' back.
                    If aPair.Value Is Nothing Then aKey.DeleteValue(aPair.Key, False) Else aKey.SetValue(aPair.Key, aPair.Value)
                Next
            End Using
        Else
            ' When the test created the key, its whole subtree is deleted rather than restoring
            ' single values.
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(mMadeKey, False)
        End If
        ElriMexXtn.ocSettings.GetSelf.ComTimeOut = mSavedTimeOut
        ' A new configuration with a folder makes that folder the root, as NewRoot relies on;
        ' without an ini in the saved folder the root is set to "".
        Dim aConf As New ElriMexConfiguration(If(File.Exists(Path.Combine(mSavedFolder, "elrimex.ini")), mSavedFolder, ""))
        sRoots.ForEach(Sub(d) Directory.Delete(d, True))
        sRoots.Clear()
    End Sub

    Private Shared Function ComKey() As Microsoft.Win32.RegistryKey
        ' CreateSubKey opens the key writable and creates it when it is missing; each caller must
        ' dispose the key it gets.
        Return Microsoft.Win32.Registry.CurrentUser.CreateSubKey(ComServer)
    End Function

    ''' <summary>A folder with an elrimex.ini, made the ElriMex root folder of the extension.</summary>
    Private Shared Function NewRoot() As String
        Dim aDir As String = Path.Combine(Path.GetTempPath(), "emx_link_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(aDir)
        sRoots.Add(aDir)
        ' A minimal ini that only sets ProgramData is enough for the folder to be accepted as a
        ' root.
        File.WriteAllText(Path.Combine(aDir, "elrimex.ini"), "[System]" & vbCrLf & "ProgramData=" & aDir)
        Dim aConf As New ElriMexConfiguration(aDir)
        Return aConf.ElriMexAFolder
    End Function

    ''' <summary>Runs aAction; each message box it shows is answered with aAnswer and kept as "caption: text".</summary>
    Private Shared Function Answering(ByVal aAnswer As System.Windows.Forms.DialogResult, ByVal aAction As Action) As List(Of String)
        Dim aSeen As New List(Of String)
        Dim aDone As New HashSet(Of System.Windows.Forms.Form)
        ' A Windows Forms timer ticks on the UI thread, and a modal message box keeps pumping
        ' messages, so Tick still runs while aAction waits on a box.
        Using aTimer As New System.Windows.Forms.Timer With {.Interval = 50}
            AddHandler aTimer.Tick,
                Sub()
                    ' The forms are copied to a list, since answering a box closes it and changes
                    ' OpenForms during the loop.
                    For Each aBox As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList
                        ' Only message box forms are handled, and each one only once, because
                        ' HashSet.Add returns False for a form already seen.
                        If aBox.GetType.Name <> "MessageBoxForm" OrElse Not aDone.Add(aBox) Then Continue For
                        ' The box's text is read from its non-public msgbox_text field, since the
                        ' form itself only exposes the caption.
                        aSeen.Add(aBox.Text & ": " & CStr(aBox.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(aBox)))
                        ' Setting DialogResult closes the modal box with that answer and returns
                        ' control to the code that showed it.
                        aBox.DialogResult = aAnswer
                    Next
                End Sub
            aTimer.Start()
            aAction()
        End Using
        Return aSeen
    End Function

    ''' <summary>Puts aText, as the program's licence answer, into the plug-in's wrapper of the program; gives the wrapper.</summary>
    Private Shared Function WrapperWithLicence(ByVal aText As String) As ocElriMexApplication
        Dim aCom As Object = GetType(ElriMexObject).GetField("_ComObject", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(gElriMex.App)
        ' The licence text is written into the wrapper's private field; this changes shared state,
        ' so callers set it back to "".
        GetType(ocElriMexApplication).GetField("_LicenceInfo", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(aCom, aText)
        Return CType(aCom, ocElriMexApplication)
    End Function

    Private Shared Function Tool(ByVal aDesc As Integer) As ElriMexObject.ComToolBase
        Return gElriMex.App.Tools.Cast(Of ElriMexObject.ComToolBase).Single(Function(t) t.Desc = aDesc)
    End Function

    <Fact>
    Public Sub ElriMexCommandApp_ConnectRunsEveryCheckToTheLicenceRefusal()
        Dim aCmd As New ElriMexCommandApp
        aCmd.OnCreate(Host.App)
        Dim aItem As ICommandItem = CType(Host.App, IApplication).Document.CommandBars.Find(New UIDClass With {.Value = "ArcMapClassElriMex.ElriMexCommandApp"}, False, False)
        ' Each box is recorded as "caption: text", so the expected entries start with the dialog
        ' title and a colon.
        Dim aTitle As String = gElriMex.GetResTitle("ComOpen_dlgTitel") & ": "
        Assert.True(aCmd.Enabled)
        Assert.Equal(enumProgState.Available, gElriMex.App.ComState)

        ' Root folder not set.
        Dim aConf As New ElriMexConfiguration("")
        ' The resource texts carry placeholders; the expected text is formatted with a line break
        ' and the value that belongs to each case.
        Assert.Equal({aTitle & String.Format(gElriMex.GetResTerm("ComObj_ElriMexRootNotSet"), vbNewLine, "")},
                     Answering(System.Windows.Forms.DialogResult.OK, AddressOf aCmd.OnClick))
        ' elrimex.ini gone from the root folder.
        Dim aRoot As String = NewRoot()
        File.Delete(Path.Combine(aRoot, "elrimex.ini"))
        Assert.Equal({aTitle & String.Format(gElriMex.GetResTerm("ComObj_ElriMexIniNotFound"), vbNewLine, Path.Combine(aRoot, "elrimex.ini"))},
                     Answering(System.Windows.Forms.DialogResult.OK, AddressOf aCmd.OnClick))
        ' A running program registered another root folder.
        aRoot = NewRoot()
        Using aKey As Microsoft.Win32.RegistryKey = ComKey()
            ' A Handle value makes the program count as running, which the Running state asserted
            ' below confirms.
            aKey.SetValue("Handle", 4711)
            aKey.SetValue("ApplicationFolder", Path.GetTempPath())
        End Using
        Assert.Equal({aTitle & String.Format(gElriMex.GetResTerm("ComObj_ElriMexRootDifferent"), vbNewLine, aRoot, Path.GetTempPath())},
                     Answering(System.Windows.Forms.DialogResult.OK, AddressOf aCmd.OnClick))
        Assert.Equal(enumProgState.Running, gElriMex.App.ComState)

        ' No program running: the root folder is registered, the program starts and its licence names no module.
        ComKey().DeleteValue("Handle")
        ' The button face before the connect is kept, to show that the refusal replaces it with
        ' another image.
        Dim aFace As Object = aItem.FaceID
        Assert.Equal({"ElriMex: ElriMex - Module could not be found!" & vbCrLf & vbCrLf},
                     Answering(System.Windows.Forms.DialogResult.Cancel, AddressOf aCmd.OnClick))
        Assert.Equal(aRoot, ComKey().GetValue("ApplicationFolder"))
        Assert.Equal(enumProgState.Available, gElriMex.App.ComState)
        Assert.NotSame(aFace, aItem.FaceID)
        Assert.IsAssignableFrom(Of System.Drawing.Image)(aItem.FaceID)
        ' Retry renews the licence of the program the refusal has closed.
        Assert.Equal({"ElriMex: ElriMex - Module could not be found!" & vbCrLf & vbCrLf, "ElriMex: renewLicence()"},
                     Answering(System.Windows.Forms.DialogResult.Retry, AddressOf aCmd.OnClick))
        Assert.Equal(enumProgState.Available, gElriMex.App.ComState)
        Assert.Equal("", gElriMex.App.ComModule)
    End Sub

    <Fact>
    Public Sub ComTools_WithoutConnectionStayDisabledAndEndNotConnected()
        Dim aBars As ICommandBars = CType(Host.App, IApplication).Document.CommandBars
        ' Without a connection the combo has no tools enabled and no selected tool.
        Dim aCbo As cboComTools = cboComTools.GetCboComTools
        Assert.False(aCbo.ToolsEnabled)
        Assert.False(aCbo.Enabled)
        Assert.Null(aCbo.SelectedTool)
        For Each aName As String In {"cboComTools", "cmdComToolSelection", "cmdComToolHotlink", "cmdComToolLayout"}
            Dim aItem As ArcMap.CommandItem = CType(aBars.Find("ArcMapClassElriMex." & aName, False, False), ArcMap.CommandItem)
            Assert.False(aItem.Command.Enabled, aName)
        Next

        ' What the tools call in the program ends in the "not connected" path.
        Dim aNotConnected As String = gElriMex.GetResTitle(, "COM-Server") & ": ElriMex-Error: ElriMex ist nicht verbunden!"
        ' The call throws with the "not connected" message and shows exactly one box, whose
        ' caption comes from the COM-Server title.
        Assert.Equal({aNotConnected}, Answering(System.Windows.Forms.DialogResult.OK,
            Sub() Assert.Equal("ElriMex ist nicht verbunden!", Assert.Throws(Of ApplicationException)(Function() gElriMex.App.CreateObjectSelection(Nothing, Nothing)).Message)))
        Assert.Equal({aNotConnected}, Answering(System.Windows.Forms.DialogResult.OK,
            Sub() Assert.Throws(Of ApplicationException)(Function() gElriMex.App.SelectObject(Nothing, "P1", 7, ""))))
        ' SelectLocation returns 0 without a box.
        Assert.Empty(Answering(System.Windows.Forms.DialogResult.OK, Sub() Assert.Equal(0, gElriMex.App.SelectLocation(CType(Nothing, ElriMexDatabase), "P1", 7))))
        ' A map without ElriMex layers has no layer for the selection tool.
        Dim aMap As ESRI.ArcGIS.Carto.IMap = CType(CType(Host.App, IApplication).Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap
        Dim aPlain As New ESRI.ArcGIS.Carto.FeatureLayerClass With {.Name = "Plain"}
        aMap.AddLayer(aPlain)
        ' The plain layer is removed even when the assertion fails, so it cannot leak into other
        ' tests.
        Try
            Assert.Null(gElriMex.App.GetTopMostElriMexLayerWithSelection(aMap))
        Finally
            aMap.DeleteLayer(aPlain)
        End Try

        ' The show-image window: its command shows and hides it.
        Dim aPic As New OxFrmComToolPictureCommand
        aPic.OnCreate(Host.App)
        Assert.True(aPic.Enabled)
        ' Each click toggles the picture window, which the Checked state follows.
        aPic.OnClick()
        Assert.True(aPic.Checked)
        aPic.OnClick()
        Assert.False(aPic.Checked)
    End Sub

    <Fact>
    Public Sub GetImageDialog_OkWritesTheParametersBackToTheTool()
        Dim aTool As ElriMexObject.ComToolGetImage = CType(Tool(&H25), ElriMexObject.ComToolGetImage)
        aTool.LyrName = "Pictures"
        ' The dialog finds its tool through Tag, and OK writes the edited values back to that
        ' tool.
        Using aFrm As New frmComToolGetImage With {.Tag = aTool}
            Using aTimer As New System.Windows.Forms.Timer With {.Interval = 50}
                AddHandler aTimer.Tick,
                    Sub()
                        ' The timer waits until ShowDialog has made the form visible, then stops
                        ' so that the fields are filled only once.
                        If Not aFrm.Visible Then Return
                        aTimer.Stop()
                        ' The first text box holds the layer name and the sixth the compression,
                        ' as the asserts below read back.
                        Dim aBoxes = aFrm.Controls(0).Controls.OfType(Of System.Windows.Forms.TextBox).ToList
                        aBoxes(0).Text = "Images"
                        aBoxes(5).Text = "75"
                        CType(aFrm.AcceptButton, System.Windows.Forms.Button).PerformClick()
                    End Sub
                aTimer.Start()
                Assert.Equal(System.Windows.Forms.DialogResult.OK, aFrm.ShowDialog())
            End Using
        End Using
        Assert.Equal("Images", aTool.LyrName)
        Assert.Equal(75, aTool.ParamImgCompression)
        ' The image type was not edited in the dialog and is read back as 21.
        Assert.Equal(21, aTool.ParamImgType)
    End Sub

    <Fact>
    Public Sub ProgState_FollowsTheRegistryWhileNotConnected()
        ' The constructor cleared the registry values, so only the installed state is reported.
        Assert.Equal(enumProgState.Available, ocElriMexApplication.getProgState())
        Assert.Equal("ElriMex (Software is installed)", ocElriMexApplication.getLicenceText())
        Using aKey As Microsoft.Win32.RegistryKey = ComKey()
            aKey.SetValue("Handle", 4711)
            aKey.SetValue("Build", "S0010125")
        End Using
        ' The Handle makes the state Running, and the Build value goes into the licence text.
        Assert.Equal(enumProgState.Running, ocElriMexApplication.getProgState())
        Assert.Equal("ElriMex (Build S0010125)", ocElriMexApplication.getLicenceText())
        ' Without a licence text the build comes from the registry.
        Assert.Equal("S0010125", gElriMex.App.ComLicInf.Build)
        Assert.Equal(enumProgState.Running, gElriMex.App.ComState)
    End Sub

    <Fact>
    Public Sub Licence_ProgramNamesNoModule_ImageToolsGoByBuild()
        Dim aShow As ElriMexObject.ComToolBase = Tool(&H16)
        Dim aGet As ElriMexObject.ComToolBase = Tool(&H25)
        ' No licence (not connected): no module, and no build to compare with.
        Dim aCom As ocElriMexApplication = WrapperWithLicence("")
        ' With no licence an empty module name throws, while "#" only gives False.
        Assert.Throws(Of ArgumentException)(Function() aCom(""))
        Assert.False(aCom("#"))
        ' The image tool's availability depends on a build, and with no licence there is none to
        ' compare, so the call throws.
        Assert.Throws(Of ArgumentException)(Function() aShow.IsAvailable)
        ' Tool &H11 reports available with no licence.
        Assert.True(Tool(&H11).IsAvailable)
        ' The licence is put back to "" in Finally, because the wrapper is shared by every test.
        Try
            ' The program stand-in's licence answer: a build and a dongle, no module.
            WrapperWithLicence(New ElriMexStandIn.ElriMexApplication().LicenceInfo)
            Assert.False(aCom("#"))
            Assert.False(aCom("Image Server"))
            ' IsBuildEG accepts one of the two build strings and rejects the other.
            Assert.True(aCom.IsBuildEG("G2310712"))
            Assert.False(aCom.IsBuildEG("S0020225"))
            ' Both image tools are available by the build alone, even though no module is
            ' licensed.
            Assert.True(aShow.IsAvailable)
            Assert.True(aGet.IsAvailable)
            Assert.Equal("", gElriMex.App.ComModule)
        Finally
            WrapperWithLicence("")
        End Try
    End Sub

    <Fact>
    Public Sub Tools_ListTypeFlagsAndLayoutRules()
        Dim aTools As List(Of ElriMexObject.ComToolBase) = gElriMex.App.Tools.Cast(Of ElriMexObject.ComToolBase).ToList
        ' The tools keep their listed order, not sorted: &H25 comes before &H23 and &H24.
        Assert.Equal({&H11, &H12, &H13, &H14, &H15, &H16, &H25, &H23, &H24}, aTools.Select(Function(t) t.Desc))
        ' aTools(7) is &H23, so the name and the resource key carry "0023" as four hex digits.
        Assert.Equal("comToolName_0023", aTools(7).Name)
        Assert.Equal(gElriMex.GetResTerm("comToolText_0023"), aTools(7).Text)
        ' The tools combo shows each tool's text.
        Dim aCbo As System.Windows.Forms.ComboBox = CType(GetType(cboComTools).GetField("_mCbo", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(cboComTools.GetCboComTools), System.Windows.Forms.ComboBox)
        Assert.Equal(aTools.Select(Function(t) t.Text), aTools.Select(Function(t) aCbo.GetItemText(t)))
        Assert.Equal({"Hotlink Tool", "Hotlink Tool", "Hotlink Tool", "Hotlink Tool", "Hotlink Tool", "Hotlink Tool", "Selection Tool", "Selection Tool", "Selection Tool"},
                     aTools.Select(Function(t) t.Group))
        ' Selection commands take tools with the ToolSelection flag, hotlink commands those with ToolHotlink.
        Assert.Equal({&H25, &H23, &H24}, aTools.Where(Function(t) (t.Type And enumComToolType.ToolSelection) <> 0).Select(Function(t) t.Desc))
        Assert.Equal({&H11, &H12, &H13, &H14, &H15, &H16}, aTools.Where(Function(t) (t.Type And enumComToolType.ToolHotlink) <> 0).Select(Function(t) t.Desc))
        ' Only tools that need a layout (GloRequired) have a layout state: 1 none, 2 missing file, 0 file found.
        Assert.Equal({-1, -1, -1, -1, 1, 1, -1, -1, -1}, aTools.Select(Function(t) CInt(t.GloExclamation)))
        Dim aTool As ElriMexObject.ComToolBase = aTools(4)
        ' A unique path for a layout file that does not exist yet, so the missing-file state 2
        ' comes first.
        Dim aGlo As String = Path.Combine(Path.GetTempPath(), "emx_link_" & Guid.NewGuid.ToString("N") & ".glo")
        Try
            aTool.Layout = aGlo
            Assert.Equal(2, aTool.GloExclamation)
            File.WriteAllText(aGlo, "")
            Assert.Equal(0, aTool.GloExclamation)
            ' The layout is kept in the tool's settings, so the next tool list has it.
            Assert.Equal(aGlo, Tool(&H15).Layout)
            ' The layout is stored under a settings key built from "comToolSettings_" and the
            ' tool's Desc in four hex digits.
            Assert.Equal(aGlo, ElriMexXtn.ocSettings.GetProperty("comToolSettings_0015"))
        Finally
            ' The layout setting is cleared and the file deleted even when an assertion fails, so
            ' later tool lists start without a layout.
            aTool.Layout = ""
            File.Delete(aGlo)
        End Try
    End Sub

End Class
