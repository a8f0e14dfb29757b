' Stand-in for the host program (ArcMap): loads the plug-in ArcMapClassElriMex.dll and runs its ComRegisterFunctions
' as registration would (they fill the category registry of the ArcObjects stand-in), starts the registered
' extensions, builds the registered toolbars and menus and a menu "Commands" of the registered commands no bar holds,
' hosts the registered dockable windows, shows the focus map as a layer list with a plain map view for tools, and
' keeps the layers and the extensions' streams in a document file.
' Start: mono ArcMap.exe [document] [--exit-after-start]   (under xvfb-run -a where no display exists)
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

Namespace ArcMap

    Module Program
        ''' <summary>
        ''' Arguments: a document to open (else a new one); --exit-after-start prints the extensions, dockable windows
        ''' and command bar items and exits, with 1 when an item or a start step failed.
        ''' </summary>
        <STAThread>
        Function Main(ByVal args As String()) As Integer
            Application.EnableVisualStyles()
            Dim app As New MxApplication
            app.Start(args.FirstOrDefault(Function(a) Not a.StartsWith("--")))
            If args.Contains("--exit-after-start") Then
                app.PrintCommandBars()
                app.ShutdownExtensions()
                Return If(app.Errors = 0, 0, 1)
            End If
            AddHandler Application.ThreadException, Sub(s, e) app.ReportError(e.Exception)
            Application.Run(app)
            Return 0
        End Function
    End Module

    ''' <summary>The application window: the plug-in's hook (IApplication), dockable window manager and status bar.</summary>
    Public Class MxApplication
        Inherits Form
        Implements IApplication, IMxApplication, IDockableWindowManager, IStatusBar, ICommandBars

        Public Errors As Integer
        Private mPlugIn As Assembly
        Private mDoc As MxDocument
        Private mDocPath As String
        Private mTool As CommandItem
        Private mMapSig As String
        Private ReadOnly mExtensions As New List(Of IExtension)
        Private ReadOnly mCommands As New Dictionary(Of Type, CommandItem)
        Private ReadOnly mDockWins As New List(Of DockableWindow)
        Private ReadOnly mBars As New List(Of ToolStripMenuItem)
        Private ReadOnly mMenu As New MenuStrip
        Private ReadOnly mStatus As New ToolStripStatusLabel
        Private ReadOnly mLayers As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HideSelection = False, .MultiSelect = False}
        Private ReadOnly mOIDs As New TextBox With {.Width = 120}, mScale As New TextBox With {.Width = 120}, mExtent As New TextBox With {.Width = 240}
        Private WithEvents mMapView As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White, .BorderStyle = BorderStyle.Fixed3D}
        Private WithEvents mTimer As New Timer With {.Interval = 300}

        Public Sub New()
            Text = "ArcMap" : Width = 1100 : Height = 700
            mDoc = New MxDocument(Me)
            mLayers.Columns.Add("Layer", 150) : mLayers.Columns.Add("Features", 60) : mLayers.Columns.Add("Selected", 60)
            Dim tools As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 200}
            tools.Controls.AddRange(New Control() {
                NewButton("Select all", AddressOf SelectAll), NewButton("Clear selection", Sub() mDoc.FocusMap.ClearSelection()),
                New Label With {.Text = "OIDs (1,2,..):", .AutoSize = True}, mOIDs, NewButton("Select OIDs", AddressOf SelectOIDs),
                New Label With {.Text = "Scale 1:", .AutoSize = True}, mScale, NewButton("Set scale", Sub() mDoc.FocusMap.MapScale = Number(mScale.Text)),
                New Label With {.Text = "Extent xmin ymin xmax ymax:", .AutoSize = True}, mExtent, NewButton("Set extent", AddressOf SetExtent)})
            Dim left As New Panel With {.Dock = DockStyle.Left, .Width = 290}
            left.Controls.Add(mLayers) : left.Controls.Add(tools)
            Dim file As New ToolStripMenuItem("&File")
            file.DropDownItems.Add("&New", Nothing, Sub() NewDocument())
            file.DropDownItems.Add("&Open...", Nothing, Sub() OpenDocument(Nothing))
            file.DropDownItems.Add("&Save", Nothing, Sub() SaveDocument())
            mMenu.Items.Add(file)
            Dim status As New StatusStrip
            status.Items.Add(mStatus)
            Controls.AddRange(New Control() {mMapView, left, status})
        End Sub

#Region "Start"
        ''' <summary>Registration, extensions, dockable windows, command bars, then the document.</summary>
        Public Sub Start(ByVal docPath As String)
            Dim dir As String = Path.GetDirectoryName(GetType(MxApplication).Assembly.Location)
            mPlugIn = Assembly.LoadFrom(Path.Combine(dir, "ArcMapClassElriMex.dll"))
            For Each t As Type In mPlugIn.GetTypes()
                For Each m As MethodInfo In t.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.DeclaredOnly)
                    If m.IsDefined(GetType(ComRegisterFunctionAttribute), False) Then m.Invoke(Nothing, New Object() {t})
                Next
            Next
            CreateHandle()
            For Each ext As IExtension In Registered("MxExtension")
                ext.Startup(Me)
                mExtensions.Add(ext)
            Next
            For Each def As IDockableWindowDef In Registered("MxDockableWindows")
                def.OnCreate(Me)
                Dim dw As New DockableWindow(def)
                mDockWins.Add(dw)
                Controls.Add(dw.Panel)
            Next
            For Each bar As Object In Registered("MxCommandBars").OrderBy(Function(b) Not TypeOf b Is IRootLevelMenu)
                If TypeOf bar Is IToolBarDef Then
                    Dim tb As IToolBarDef = CType(bar, IToolBarDef)
                    Dim strip As New ToolStrip With {.Text = tb.Caption, .LayoutStyle = ToolStripLayoutStyle.Flow}
                    AddItems(strip.Items, tb.ItemCount, AddressOf tb.GetItemInfo, True)
                    mBars.Add(New ToolStripMenuItem(tb.Caption) With {.Tag = strip})
                    Controls.Add(strip)
                ElseIf TypeOf bar Is IMenuDef Then
                    Dim md As IMenuDef = CType(bar, IMenuDef)
                    Dim mnu As New ToolStripMenuItem(md.Caption)
                    AddItems(mnu.DropDownItems, md.ItemCount, AddressOf md.GetItemInfo, False)
                    mBars.Add(mnu)
                    mMenu.Items.Add(mnu)
                End If
            Next
            ' The registered commands that no bar holds, as the user would place them through Customize.
            Dim loose As Guid() = CategoryRegistry.Members("MxCommands").Where(Function(g) Not mCommands.Keys.Any(Function(t) t.GUID = g)).ToArray()
            If loose.Length > 0 Then
                Dim mnu As New ToolStripMenuItem("Commands")
                AddItems(mnu.DropDownItems, loose.Length, Sub(pos, def) def.ID = loose(pos).ToString("B"), False)
                mBars.Add(mnu)
                mMenu.Items.Add(mnu)
            End If
            Controls.Add(mMenu)
            MainMenuStrip = mMenu
            If docPath Is Nothing Then NewDocument() Else OpenDocument(docPath)
            RefreshAll()
            mTimer.Start()
        End Sub

        ''' <summary>A new instance of each class registered in the category.</summary>
        Private Function Registered(ByVal category As String) As IEnumerable(Of Object)
            Return CategoryRegistry.Members(category).Select(Function(g) Activator.CreateInstance(mPlugIn.GetTypes().First(Function(t) t.GUID = g))).ToList()
        End Function

        ''' <summary>The plug-in's class with the ProgID or "{guid}" given; Nothing if none.</summary>
        Private Function FindClass(ByVal id As String) As Type
            Return mPlugIn.GetTypes().FirstOrDefault(Function(t) String.Equals(id, t.GetCustomAttribute(Of ProgIdAttribute)()?.Value, StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(id, t.GUID.ToString("B"), StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Adds a bar's items: separators before groups, submenus, combos (IToolControl), tools and buttons.</summary>
        Private Sub AddItems(ByVal items As ToolStripItemCollection, ByVal count As Integer, ByVal getInfo As Action(Of Integer, IItemDef), ByVal onToolbar As Boolean)
            For pos As Integer = 0 To count - 1
                Dim def As New ItemDef
                getInfo(pos, def)
                If def.Group AndAlso items.Count > 0 Then items.Add(New ToolStripSeparator)
                Try
                    items.Add(NewItem(def.ID, onToolbar))
                Catch ex As Exception
                    ReportError(ex)
                    items.Add(New ToolStripLabel("[failed " & def.ID & "]") With {.Enabled = False})
                End Try
            Next
        End Sub

        Private Function NewItem(ByVal id As String, ByVal onToolbar As Boolean) As ToolStripItem
            Dim t As Type = FindClass(id)
            If t Is Nothing Then Throw New TypeLoadException("No class has the ProgID " & id)
            If GetType(IMenuDef).IsAssignableFrom(t) Then
                Dim md As IMenuDef = CType(Activator.CreateInstance(t), IMenuDef)
                Dim dd As ToolStripDropDownItem = If(onToolbar, CType(New ToolStripDropDownButton(md.Caption), ToolStripDropDownItem), New ToolStripMenuItem(md.Caption))
                AddItems(dd.DropDownItems, md.ItemCount, AddressOf md.GetItemInfo, False)
                Return dd
            End If
            Dim ci As CommandItem = Nothing
            If Not mCommands.TryGetValue(t, ci) Then
                ci = New CommandItem(CType(Activator.CreateInstance(t), ICommand))
                ci.Command.OnCreate(Me)
                mCommands(t) = ci
            End If
            Dim ctl As IToolControl = TryCast(ci.Command, IToolControl)
            If ctl IsNot Nothing Then Return ci.Add(New ToolStripControlHost(Control.FromHandle(New IntPtr(ctl.hWnd))))
            Dim btn As ToolStripItem = If(onToolbar, CType(New ToolStripButton With {.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText}, ToolStripItem), New ToolStripMenuItem)
            AddHandler btn.Click, Sub() ClickCommand(ci)
            Return ci.Add(btn)
        End Function

        ''' <summary>A tool becomes the current tool (it gets the map view's mouse), then every command gets OnClick.</summary>
        Private Sub ClickCommand(ByVal ci As CommandItem)
            If TypeOf ci.Command Is ITool Then mTool = ci
            ci.Command.OnClick()
            RefreshAll()
        End Sub

        Public Sub ReportError(ByVal ex As Exception)
            Errors += 1
            Console.Error.WriteLine(ex.ToString())
            mStatus.Text = ex.Message
        End Sub

        Public Sub ShutdownExtensions()
            For Each dw As DockableWindow In mDockWins : dw.Def.OnDestroy() : Next
            For Each ext As IExtension In mExtensions : ext.Shutdown() : Next
        End Sub

        Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
            ShutdownExtensions()
            MyBase.OnFormClosed(e)
        End Sub

        ''' <summary>Prints what the start made: extensions, dockable windows, then each bar's items (indented).</summary>
        Public Sub PrintCommandBars()
            For Each ext As IExtension In mExtensions : Console.WriteLine("Extension: " & ext.Name) : Next
            For Each dw As DockableWindow In mDockWins : Console.WriteLine("Dockable window: " & dw.Caption) : Next
            For Each bar As ToolStripMenuItem In mBars
                Dim strip As ToolStrip = TryCast(bar.Tag, ToolStrip)
                Console.WriteLine(If(strip Is Nothing, "Menu: ", "Toolbar: ") & bar.Text)
                PrintItems(If(strip Is Nothing, bar.DropDownItems, strip.Items), "  ")
            Next
        End Sub

        Private Sub PrintItems(ByVal items As ToolStripItemCollection, ByVal indent As String)
            For Each item As ToolStripItem In items
                Dim ci As CommandItem = TryCast(item.Tag, CommandItem)
                If TypeOf item Is ToolStripSeparator Then
                    Console.WriteLine(indent & "----")
                ElseIf TypeOf item Is ToolStripControlHost Then
                    Console.WriteLine(indent & "[" & CType(item, ToolStripControlHost).Control.GetType().Name & "] " & ci.Command.Caption & If(ci.Enabled, "", " (disabled)"))
                Else
                    Console.WriteLine(indent & item.Text & If(ci Is Nothing OrElse ci.Enabled, "", " (disabled)") & If(ci IsNot Nothing AndAlso ci.Checked, " (checked)", ""))
                End If
                If TypeOf item Is ToolStripDropDownItem Then PrintItems(CType(item, ToolStripDropDownItem).DropDownItems, indent & "  ")
            Next
        End Sub
#End Region

#Region "Refresh, map view and layer list"
        Private Sub mTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles mTimer.Tick
            RefreshAll()
        End Sub

        ''' <summary>Command states; the layer list and the map view when layers, counts, scale or extent changed.</summary>
        Private Sub RefreshAll()
            For Each ci As CommandItem In mCommands.Values : ci.Refresh(ci Is mTool) : Next
            Dim title As String = "ArcMap - " & mDoc.Title & If(mDoc.Dirty, " *", "")
            If Text <> title Then Text = title
            Dim map As IMap = mDoc.FocusMap
            Dim rows As New List(Of String())
            For i As Integer = 0 To map.LayerCount - 1
                Dim fl As IFeatureLayer = TryCast(map.Layer(i), IFeatureLayer)
                Dim fs As IFeatureSelection = TryCast(map.Layer(i), IFeatureSelection)
                rows.Add(New String() {map.Layer(i).Name, If(fl?.FeatureClass Is Nothing, "", CStr(fl.FeatureClass.FeatureCount(Nothing))), If(fs Is Nothing, "", CStr(fs.SelectionSet.Count))})
            Next
            Dim env As IEnvelope = CType(map, IActiveView).Extent
            Dim ext As String = If(env.IsEmpty, "", String.Format(CultureInfo.InvariantCulture, "{0} {1} {2} {3}", env.XMin, env.YMin, env.XMax, env.YMax))
            Dim sig As String = String.Join("|", rows.Select(Function(r) String.Join(";", r))) & "|" & ext
            If sig = mMapSig Then Exit Sub
            mMapSig = sig
            Dim sel As Integer = If(mLayers.SelectedIndices.Count = 0, 0, mLayers.SelectedIndices(0))
            mLayers.Items.Clear()
            For i As Integer = 0 To rows.Count - 1
                mLayers.Items.Add(New ListViewItem(rows(i)) With {.Tag = map.Layer(i)})
            Next
            If sel < mLayers.Items.Count Then mLayers.Items(sel).Selected = True
            mScale.Text = map.MapScale.ToString("0", CultureInfo.InvariantCulture)
            mExtent.Text = ext
            mMapView.Invalidate()
        End Sub

        ''' <summary>Draws the points of the visible feature layers; selected ones in red.</summary>
        Private Sub mMapView_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles mMapView.Paint
            Dim map As IMap = mDoc.FocusMap
            Dim trans As IDisplayTransformation = CType(map, IActiveView).ScreenDisplay.DisplayTransformation
            For i As Integer = map.LayerCount - 1 To 0 Step -1
                Dim fl As IFeatureLayer = TryCast(map.Layer(i), IFeatureLayer)
                If fl Is Nothing OrElse fl.FeatureClass Is Nothing OrElse Not fl.Visible Then Continue For
                Dim selected As New HashSet(Of Integer), cur As ICursor = Nothing
                CType(fl, IFeatureSelection).SelectionSet.Search(Nothing, False, cur)
                Dim r As IRow = cur.NextRow()
                Do While r IsNot Nothing : selected.Add(r.OID) : r = cur.NextRow() : Loop
                Dim fc As IFeatureCursor = fl.FeatureClass.Search(Nothing, False)
                Dim f As IFeature = fc.NextFeature()
                Do While f IsNot Nothing
                    Dim p As IPoint = TryCast(f.Shape, IPoint), x, y As Integer
                    If p IsNot Nothing AndAlso Not p.IsEmpty Then
                        trans.FromMapPoint(p, x, y)
                        e.Graphics.FillEllipse(If(selected.Contains(f.OID), Brushes.Red, Brushes.Blue), x - 3, y - 3, 7, 7)
                    End If
                    f = fc.NextFeature()
                Loop
            Next
        End Sub

        Private Sub mMapView_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles mMapView.Resize
            SetViewFrame()
        End Sub

        Private Sub SetViewFrame()
            Dim sd As IScreenDisplay = CType(mDoc.FocusMap, IActiveView).ScreenDisplay
            sd.hWnd = mMapView.Handle.ToInt32()
            sd.DisplayTransformation.DeviceFrame = New tagRECT With {.right = Math.Max(1, mMapView.ClientSize.Width), .bottom = Math.Max(1, mMapView.ClientSize.Height)}
            mMapSig = Nothing
        End Sub

        Private Function CurrentTool() As ITool
            Return If(mTool Is Nothing, Nothing, TryCast(mTool.Command, ITool))
        End Function

        Private Shared Function ShiftState() As Integer
            Return If((ModifierKeys And Keys.Shift) <> 0, 1, 0) Or If((ModifierKeys And Keys.Control) <> 0, 2, 0) Or If((ModifierKeys And Keys.Alt) <> 0, 4, 0)
        End Function

        Private Shared Function MouseButton(ByVal e As MouseEventArgs) As Integer
            Return If(e.Button = MouseButtons.Left, 1, If(e.Button = MouseButtons.Right, 2, If(e.Button = MouseButtons.Middle, 4, 0)))
        End Function

        Private Sub mMapView_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles mMapView.MouseDown
            If CurrentTool() IsNot Nothing Then CurrentTool.OnMouseDown(MouseButton(e), ShiftState(), e.X, e.Y)
        End Sub

        Private Sub mMapView_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles mMapView.MouseMove
            If CurrentTool() IsNot Nothing Then CurrentTool.OnMouseMove(MouseButton(e), ShiftState(), e.X, e.Y)
        End Sub

        Private Sub mMapView_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles mMapView.MouseUp
            If CurrentTool() IsNot Nothing Then CurrentTool.OnMouseUp(MouseButton(e), ShiftState(), e.X, e.Y)
        End Sub

        Private Function NewButton(ByVal caption As String, ByVal onClick As Action) As Button
            Dim b As New Button With {.Text = caption, .AutoSize = True}
            AddHandler b.Click, Sub()
                                    onClick()
                                    CType(mDoc.FocusMap, IActiveView).PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
                                    RefreshAll()
                                End Sub
            Return b
        End Function

        Private Function SelectedLayer() As IFeatureSelection
            If mLayers.SelectedItems.Count = 0 Then Throw New InvalidOperationException("Select a layer in the list first")
            Return CType(mLayers.SelectedItems(0).Tag, IFeatureSelection)
        End Function

        Private Sub SelectAll()
            SelectedLayer().SelectFeatures(Nothing, esriSelectionResultEnum.esriSelectionResultNew, False)
        End Sub

        Private Sub SelectOIDs()
            Dim fs As IFeatureSelection = SelectedLayer()
            fs.Clear()
            For Each s As String In mOIDs.Text.Split(New Char() {","c, " "c}, StringSplitOptions.RemoveEmptyEntries)
                fs.SelectionSet.Add(CInt(s))
            Next
        End Sub

        Private Sub SetExtent()
            Dim v As Double() = mExtent.Text.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries).Select(AddressOf Number).ToArray()
            Dim env As IEnvelope = New EnvelopeClass
            env.PutCoords(v(0), v(1), v(2), v(3))
            CType(mDoc.FocusMap, IActiveView).Extent = env
        End Sub

        Private Shared Function Number(ByVal s As String) As Double
            Return Double.Parse(s, CultureInfo.InvariantCulture)
        End Function
#End Region

#Region "Document file"
        ''' <summary>A new, empty map; the extensions hear NewDocument.</summary>
        Private Sub NewDocument()
            mDoc.SetMap(New MapClass, "Untitled")
            mDocPath = Nothing
            SetViewFrame()
            mDoc.RaiseNew()
        End Sub

        ''' <summary>
        ''' Reads a file SaveDocument wrote: the layers, then each extension's stream (IPersistStream.Load); the
        ''' extensions then hear OpenDocument. Without a path the user picks the file.
        ''' </summary>
        Private Sub OpenDocument(ByVal docPath As String)
            If docPath Is Nothing Then
                Using dlg As New OpenFileDialog With {.Filter = "Map documents (*.mxd)|*.mxd|All files (*.*)|*.*"}
                    If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                    docPath = dlg.FileName
                End Using
            End If
            Dim strm As New MemoryBlobStreamClass
            strm.LoadFromFile(docPath)
            mDoc.SetMap(New MapClass, Path.GetFileName(docPath))
            mDocPath = docPath
            SetViewFrame()
            Dim head As IPropertySet = ReadHeader(strm)
            For i As Integer = 1 To CInt(head.GetProperty("Layers"))
                Dim lyr As IPersistStream = CType(Activator.CreateInstance(Type.GetType(CStr(ReadHeader(strm).GetProperty("Type")), True)), IPersistStream)
                lyr.Load(strm)
                mDoc.FocusMap.AddLayer(CType(lyr, ILayer))
            Next
            For i As Integer = 1 To CInt(head.GetProperty("Extensions"))
                Dim clsid As String = CStr(ReadHeader(strm).GetProperty("CLSID"))
                CType(mExtensions.First(Function(x) x.GetType().GUID.ToString("B") = clsid), IPersistStream).Load(strm)
            Next
            mDoc.RaiseOpen()
        End Sub

        ''' <summary>Writes the layers (bottom first) and the stream of each extension that has IPersistStream.</summary>
        Private Sub SaveDocument()
            If mDocPath Is Nothing Then
                Using dlg As New SaveFileDialog With {.Filter = "Map documents (*.mxd)|*.mxd", .DefaultExt = "mxd"}
                    If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                    mDocPath = dlg.FileName
                End Using
            End If
            Dim map As IMap = mDoc.FocusMap
            Dim layers As List(Of ILayer) = Enumerable.Range(0, map.LayerCount).Reverse().Select(Function(i) map.Layer(i)).Where(Function(l) TypeOf l Is IPersistStream).ToList()
            Dim exts As List(Of IPersistStream) = mExtensions.OfType(Of IPersistStream)().ToList()
            Dim strm As New MemoryBlobStreamClass
            WriteHeader(strm, "Layers", layers.Count, "Extensions", exts.Count)
            For Each l As ILayer In layers
                WriteHeader(strm, "Type", l.GetType().AssemblyQualifiedName)
                CType(l, IPersistStream).Save(strm, 1)
            Next
            For Each ext As IPersistStream In exts
                WriteHeader(strm, "CLSID", ext.GetType().GUID.ToString("B"))
                ext.Save(strm, 1)
            Next
            strm.SaveToFile(mDocPath)
            mDoc.Dirty = False
            mDoc.Title = Path.GetFileName(mDocPath)
        End Sub

        Private Shared Sub WriteHeader(ByVal strm As IStream, ByVal ParamArray nameValues As Object())
            Dim ps As IPropertySet = New PropertySetClass
            For i As Integer = 0 To nameValues.Length - 1 Step 2 : ps.SetProperty(CStr(nameValues(i)), nameValues(i + 1)) : Next
            CType(ps, IPersistStream).Save(strm, 1)
        End Sub

        Private Shared Function ReadHeader(ByVal strm As IStream) As IPropertySet
            Dim ps As IPropertySet = New PropertySetClass
            CType(ps, IPersistStream).Load(strm)
            Return ps
        End Function
#End Region

#Region "IApplication, IDockableWindowManager, IStatusBar, ICommandBars"
        Private ReadOnly Property AppDocument As IDocument Implements IApplication.Document
            Get
                Return mDoc
            End Get
        End Property
        Private Property AppCaption As String Implements IApplication.Caption
            Get
                Return Text
            End Get
            Set(ByVal value As String)
                Text = value
            End Set
        End Property
        Private ReadOnly Property AppHWnd As Integer Implements IApplication.hWnd
            Get
                Return Handle.ToInt32()
            End Get
        End Property
        Private ReadOnly Property AppStatusBar As IStatusBar Implements IApplication.StatusBar
            Get
                Return Me
            End Get
        End Property
        Private Property AppCurrentTool As ICommandItem Implements IApplication.CurrentTool
            Get
                Return mTool
            End Get
            Set(ByVal value As ICommandItem)
                mTool = TryCast(value, CommandItem)
            End Set
        End Property
        Private Function FindExtensionByName(ByVal extensionName As String) As IExtension Implements IApplication.FindExtensionByName
            Return mExtensions.FirstOrDefault(Function(x) x.Name = extensionName)
        End Function
        Private Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As IExtension Implements IApplication.FindExtensionByCLSID
            Dim t As Type = FindClass(CStr(extensionCLSID.Value))
            Return mExtensions.FirstOrDefault(Function(x) x.GetType() Is t)
        End Function

        ''' <summary>The window whose definition has the ProgID or "{guid}" of the UID; Nothing if none.</summary>
        Private Function GetDockableWindow(ByVal guid As UID) As IDockableWindow Implements IDockableWindowManager.GetDockableWindow
            Dim t As Type = FindClass(CStr(guid.Value))
            Return mDockWins.FirstOrDefault(Function(d) d.Def.GetType() Is t)
        End Function

        ''' <summary>
        ''' The pane index is ignored, and every pane writes to the one status label, whereas
        ''' ArcMap's status bar keeps a separate message for each pane.
        ''' </summary>
        Private Property StatusMessage(ByVal pane As Integer) As String Implements IStatusBar.Message
            Get
                Return mStatus.Text
            End Get
            Set(ByVal value As String)
                mStatus.Text = value
            End Set
        End Property

        ''' <summary>
        ''' noRecurse and noCreate are ignored, and only commands the stub has already placed on a
        ''' bar or in the Commands menu are found. ArcMap creates the command item when noCreate is
        ''' False.
        ''' </summary>
        Private Function Find(ByVal identifier As Object, ByVal noRecurse As Boolean, ByVal noCreate As Boolean) As ICommandItem Implements ICommandBars.Find
            Dim t As Type = FindClass(CStr(If(TypeOf identifier Is IUID, CType(identifier, IUID).Value, identifier)))
            Return If(t IsNot Nothing AndAlso mCommands.ContainsKey(t), mCommands(t), Nothing)
        End Function
#End Region
    End Class

    ''' <summary>One entry of a bar definition, filled by GetItemInfo.</summary>
    Public Class ItemDef
        Implements IItemDef
        Public Property ID As String Implements IItemDef.ID
        Public Property Group As Boolean Implements IItemDef.Group
        Public Property SubType As Integer Implements IItemDef.SubType
    End Class

    ''' <summary>A command, created once for all its buttons; Enabled, Checked and Caption are read on each refresh.</summary>
    Public Class CommandItem
        Implements ICommandItem
        Public ReadOnly Command As ICommand
        Public Enabled, Checked As Boolean
        Private ReadOnly mItems As New List(Of ToolStripItem)
        Private mFace As Object
        Private mFailed As Boolean

        Public Sub New(ByVal cmd As ICommand)
            Command = cmd
            mFace = cmd.Bitmap
        End Sub

        Public Function Add(ByVal item As ToolStripItem) As ToolStripItem
            item.Tag = Me
            If Not TypeOf item Is ToolStripControlHost Then item.Image = CType(mFace, Image) : item.Text = Command.Caption : item.ToolTipText = Command.Tooltip
            mItems.Add(item)
            Return item
        End Function

        Public Sub Refresh(ByVal isCurrentTool As Boolean)
            Try
                Enabled = Command.Enabled
                Checked = Command.Checked OrElse isCurrentTool
                For Each item As ToolStripItem In mItems
                    item.Enabled = Enabled
                    If Not TypeOf item Is ToolStripControlHost Then item.ToolTipText = Command.Tooltip
                    If TypeOf item Is ToolStripButton Then CType(item, ToolStripButton).Checked = Checked : item.Text = Command.Caption
                    If TypeOf item Is ToolStripMenuItem Then CType(item, ToolStripMenuItem).Checked = Checked : item.Text = Command.Caption
                Next
            Catch ex As Exception
                Enabled = False
                If Not mFailed Then Console.Error.WriteLine(ex.ToString())
                mFailed = True
            End Try
        End Sub

        Public ReadOnly Property Caption As String Implements ICommandItem.Caption
            Get
                Return Command.Caption
            End Get
        End Property
        Public ReadOnly Property Name As String Implements ICommandItem.Name
            Get
                Return Command.Name
            End Get
        End Property
        ''' <summary>The face of all the command's buttons (an Image).</summary>
        Public Property FaceID As Object Implements ICommandItem.FaceID
            Get
                Return mFace
            End Get
            Set(ByVal value As Object)
                mFace = value
                For Each item As ToolStripItem In mItems.Where(Function(i) Not TypeOf i Is ToolStripControlHost) : item.Image = CType(value, Image) : Next
            End Set
        End Property
    End Class

    ''' <summary>A dockable window: the definition's child control in a panel docked right, hidden until shown.</summary>
    Public Class DockableWindow
        Implements IDockableWindow
        Public ReadOnly Def As IDockableWindowDef
        Public ReadOnly Panel As New Panel With {.Dock = DockStyle.Right, .Width = 320, .Visible = False}
        Private ReadOnly mTitle As New Label With {.Dock = DockStyle.Top, .Height = 20, .BackColor = SystemColors.ActiveCaption}
        Private mShown As Boolean

        Public Sub New(ByVal def As IDockableWindowDef)
            Me.Def = def
            mTitle.Text = def.Caption
            Dim child As Control = Control.FromHandle(New IntPtr(def.ChildHWND))
            child.Dock = DockStyle.Fill
            Panel.Controls.Add(child)
            Panel.Controls.Add(mTitle)
        End Sub

        Public Sub Show(ByVal Show As Boolean) Implements IDockableWindow.Show
            mShown = Show
            Panel.Visible = Show
        End Sub
        Public Function IsVisible() As Boolean Implements IDockableWindow.IsVisible
            Return mShown
        End Function
        Public Property Caption As String Implements IDockableWindow.Caption
            Get
                Return mTitle.Text
            End Get
            Set(ByVal value As String)
                mTitle.Text = value
            End Set
        End Property
        Public ReadOnly Property Name As String Implements IDockableWindow.Name
            Get
                Return Def.Name
            End Get
        End Property
        Public ReadOnly Property ID As UID Implements IDockableWindow.ID
            Get
                Return New UIDClass With {.Value = Def.GetType().GUID.ToString("B")}
            End Get
        End Property
        Public ReadOnly Property UserData As Object Implements IDockableWindow.UserData
            Get
                Return Def.UserData
            End Get
        End Property
    End Class

    ''' <summary>The map document: one focus map, the document events, the dirty flag.</summary>
    Public Class MxDocument
        Implements IDocument, IMxDocument, IMapDocument, IDocumentDirty, IDocumentEvents_Event, IContentsView
        Private ReadOnly mApp As MxApplication
        Private mMap As MapClass
        Private mMaps As MapsClass
        Public Dirty As Boolean
        Public Event NewDocument As IDocumentEvents_NewDocumentEventHandler Implements IDocumentEvents_Event.NewDocument
        Public Event OpenDocument As IDocumentEvents_OpenDocumentEventHandler Implements IDocumentEvents_Event.OpenDocument
        ''' <summary>
        ''' Neither BeforeCloseDocument nor CloseDocument is raised here, not on New, Open or exit,
        ''' while ArcMap raises both when a document closes.
        ''' </summary>
        Public Event CloseDocument As IDocumentEvents_CloseDocumentEventHandler Implements IDocumentEvents_Event.CloseDocument
        Public Event BeforeCloseDocument As IDocumentEvents_BeforeCloseDocumentEventHandler Implements IDocumentEvents_Event.BeforeCloseDocument

        Public Sub New(ByVal app As MxApplication)
            mApp = app
            SetMap(New MapClass, "Untitled")
        End Sub

        Public Sub SetMap(ByVal map As MapClass, ByVal aTitle As String)
            mMap = map
            mMaps = New MapsClass
            mMaps.Add(map)
            Title = aTitle
            Dirty = False
        End Sub

        Public Sub RaiseNew()
            RaiseEvent NewDocument()
        End Sub

        Public Sub RaiseOpen()
            RaiseEvent OpenDocument()
        End Sub

        Public ReadOnly Property CommandBars As ICommandBars Implements IDocument.CommandBars
            Get
                Return mApp
            End Get
        End Property
        Public Property Title As String Implements IDocument.Title
        ''' <summary>
        ''' A plain property: choosing a row in the layer list does not set it, whereas ArcMap's
        ''' table of contents sets it to the selected item.
        ''' </summary>
        Public Property SelectedItem As Object Implements IContentsView.SelectedItem
        Public ReadOnly Property FocusMap As IMap Implements IMxDocument.FocusMap
            Get
                Return mMap
            End Get
        End Property
        ''' <summary>
        ''' Always the focus map, as the stub has no layout view; ArcMap returns the page layout
        ''' while layout view is active.
        ''' </summary>
        Public ReadOnly Property ActiveView As IActiveView Implements IMxDocument.ActiveView, IMxDocument.ActivatedView, IMapDocument.ActiveView
            Get
                Return mMap
            End Get
        End Property
        Public ReadOnly Property Maps As IMaps Implements IMxDocument.Maps
            Get
                Return mMaps
            End Get
        End Property
        Public ReadOnly Property CurrentContentsView As IContentsView Implements IMxDocument.CurrentContentsView
            Get
                Return Me
            End Get
        End Property
        Public Sub AddLayer(ByVal inLayer As ILayer) Implements IMxDocument.AddLayer
            mMap.AddLayer(inLayer)
        End Sub
        ''' <summary>The layer list follows the map on the next refresh.</summary>
        Public Sub UpdateContents() Implements IMxDocument.UpdateContents
        End Sub
        Public Sub SetDirty() Implements IDocumentDirty.SetDirty
            Dirty = True
        End Sub
    End Class

End Namespace
