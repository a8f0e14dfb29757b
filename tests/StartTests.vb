Imports ArcMapClassElriMex
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI

''' <summary>The start: the host loads the plug-in, the extension starts, the toolbar's items are commands.</summary>
Public Class StartTests

    <Fact>
    Public Sub Start_ExtensionRunsAndToolbarItemsAreCommandsWithResourceCaptions()
        Dim aApp As ArcMap.MxApplication = Host.App
        ' The host counts errors during start, and loading the plug-in must leave that count at
        ' zero.
        Assert.Equal(0, aApp.Errors)
        Assert.NotNull(gElriMex)
        Assert.Equal(esriExtensionState.esriESEnabled, gElriMex.State)
        Dim aBar As New ElriMexToolbar
        Dim aIDs As New List(Of String)
        ' GetItemInfo fills an ItemDef for each index, and its ID is the full type name of the
        ' item.
        For i As Integer = 0 To aBar.ItemCount - 1
            Dim aDef As New ArcMap.ItemDef
            aBar.GetItemInfo(i, aDef)
            aIDs.Add(aDef.ID)
        Next
        Assert.Contains("ArcMapClassElriMex.ElriMexCommand", aIDs)
        Assert.Contains("ArcMapClassElriMex.cmdComToolHotlink", aIDs)
        ' Only IDs that look like commands are checked: those containing .cmd or ending in
        ' ElriMexCommand or cboComTools.
        For Each aID As String In aIDs.Where(Function(id) id.Contains(".cmd") OrElse id.EndsWith("ElriMexCommand") OrElse id.EndsWith("cboComTools"))
            ' Single throws unless exactly one type in the assembly has that full name.
            Dim aType As Type = GetType(ElriMexExtension).Assembly.GetTypes().Single(Function(t) t.FullName = aID)
            Dim aCmd As ICommand = CType(Activator.CreateInstance(aType), ICommand)
            Dim aTerm As String = gElriMex.GetResTerm(aType.Name & "_Caption")
            ' GetResTerm gives the key back where the resource has no term.
            If aTerm <> aType.Name & "_Caption" Then Assert.Equal(aTerm, aCmd.Caption)
        Next
    End Sub

    <Fact>
    Public Sub ElriMexCommand_ShowsAndHidesTheDatabaseWindow()
        Dim aApp As ArcMap.MxApplication = Host.App
        Dim aCmd As New ElriMexCommand
        aCmd.OnCreate(aApp)
        ' The first click shows the dock window and checks the command. The second click hides it
        ' again.
        Assert.False(aCmd.Checked)
        aCmd.OnClick()
        Assert.True(aCmd.Checked)
        Assert.NotNull(gElriMex.DockWin)
        aCmd.OnClick()
        Assert.False(aCmd.Checked)
    End Sub

    <Fact>
    Public Sub Commands_AreCreatedWhileTheExtensionIsNotThere()
        Dim aApp As ArcMap.MxApplication = Host.App
        Dim aXtn As ElriMexExtension = gElriMex
        ' With the global cleared, the constructors run as they would before the extension exists.
        ' The Finally block puts it back for the other tests.
        ElriMexModule.gElriMex = Nothing
        Try
            ' Every public type that implements ICommand must construct without the extension.
            For Each aType As Type In GetType(ElriMexExtension).Assembly.GetTypes().Where(Function(t) t.IsPublic AndAlso GetType(ICommand).IsAssignableFrom(t))
                Assert.NotNull(Activator.CreateInstance(aType))
            Next
        Finally
            ElriMexModule.gElriMex = aXtn
        End Try
    End Sub

End Class
