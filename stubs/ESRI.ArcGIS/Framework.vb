' Stand-in for the host's ArcObjects library (ESRI.ArcGIS.Framework): application, document, extension,
' dockable-window and command-bar interfaces the plug-in and the host stand-in share, and the mouse cursor.
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Framework

    ''' <summary>The running host application (implemented by the host stand-in).</summary>
    Public Interface IApplication
        ReadOnly Property Document As IDocument
        Property Caption As String
        ReadOnly Property hWnd As Integer
        ReadOnly Property StatusBar As IStatusBar
        Property CurrentTool As ICommandItem
        Function FindExtensionByName(ByVal extensionName As String) As IExtension
        Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As IExtension
    End Interface

    Public Interface IStatusBar
        Property Message(ByVal pane As Integer) As String
    End Interface

    Public Interface IDocument
        ReadOnly Property CommandBars As ICommandBars
        Property Title As String
    End Interface

    ''' <summary>Marks the document as changed, so the host asks to save it.</summary>
    Public Interface IDocumentDirty
        Sub SetDirty()
    End Interface

    ''' <summary>Document events; the host raises them, the extension listens.</summary>
    Public Delegate Sub IDocumentEvents_NewDocumentEventHandler()
    Public Delegate Sub IDocumentEvents_OpenDocumentEventHandler()
    Public Delegate Sub IDocumentEvents_CloseDocumentEventHandler()
    Public Delegate Sub IDocumentEvents_BeforeCloseDocumentEventHandler()
    Public Interface IDocumentEvents_Event
        Event NewDocument As IDocumentEvents_NewDocumentEventHandler
        Event OpenDocument As IDocumentEvents_OpenDocumentEventHandler
        Event CloseDocument As IDocumentEvents_CloseDocumentEventHandler
        Event BeforeCloseDocument As IDocumentEvents_BeforeCloseDocumentEventHandler
    End Interface

    Public Interface IExtension
        ReadOnly Property Name As String
        Sub Startup(ByRef initializationData As Object)
        Sub Shutdown()
    End Interface

    Public Interface IExtensionConfig
        ReadOnly Property ProductName As String
        ReadOnly Property Description As String
        Property State As esriExtensionState
    End Interface

    ''' <summary>A dockable window's content, defined by the plug-in and hosted by the host.</summary>
    Public Interface IDockableWindowDef
        ReadOnly Property Caption As String
        ReadOnly Property ChildHWND As Integer
        ReadOnly Property Name As String
        Sub OnCreate(ByVal hook As Object)
        Sub OnDestroy()
        ReadOnly Property UserData As Object
    End Interface

    Public Interface IDockableWindowManager
        Function GetDockableWindow(ByVal guid As UID) As IDockableWindow
    End Interface

    Public Interface IDockableWindow
        Sub Show(ByVal Show As Boolean)
        Function IsVisible() As Boolean
        Property Caption As String
        ReadOnly Property Name As String
        ReadOnly Property ID As UID
        ReadOnly Property UserData As Object
    End Interface

    ''' <summary>One entry of a toolbar or menu: the item's ProgID (or "{guid}"), whether a group starts with it.</summary>
    Public Interface IItemDef
        Property ID As String
        Property Group As Boolean
        Property SubType As Integer
    End Interface

    Public Interface IToolBarDef
        ReadOnly Property Caption As String
        ReadOnly Property Name As String
        ReadOnly Property ItemCount As Integer
        Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef)
    End Interface

    Public Interface IMenuDef
        ReadOnly Property Caption As String
        ReadOnly Property Name As String
        ReadOnly Property ItemCount As Integer
        Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef)
    End Interface

    ''' <summary>Marks a menu the host may show on its main menu bar.</summary>
    Public Interface IRootLevelMenu
    End Interface

    Public Interface ICommandBars
        ''' <summary>The item whose command has the ProgID or "{guid}" in the UID (or string) given; Nothing if none.</summary>
        Function Find(ByVal identifier As Object, ByVal noRecurse As Boolean, ByVal noCreate As Boolean) As ICommandItem
    End Interface

    Public Interface ICommandItem
        ReadOnly Property Caption As String
        ReadOnly Property Name As String
        ''' <summary>The button's face (a System.Drawing.Image, see ADF.COMSupport.OLE).</summary>
        Property FaceID As Object
    End Interface

    Public Interface IMouseCursor
        Sub SetCursor(ByVal cursor As Object)
    End Interface

    ''' <summary>Sets the mouse cursor until the next message is processed: a WinForms Cursor, or 2 for the wait cursor.</summary>
    Public Class MouseCursorClass
        Implements IMouseCursor
        Public Sub SetCursor(ByVal cursor As Object) Implements IMouseCursor.SetCursor
            If TypeOf cursor Is System.Windows.Forms.Cursor Then
                System.Windows.Forms.Cursor.Current = CType(cursor, System.Windows.Forms.Cursor)
            ElseIf IsNumeric(cursor) AndAlso CInt(cursor) = 2 Then
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            Else
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            End If
        End Sub
    End Class

    Public Class MouseCursor
        Inherits MouseCursorClass
    End Class

End Namespace
