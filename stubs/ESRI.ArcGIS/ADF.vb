' Stand-in for the host's ArcObjects library (ESRI.ArcGIS.ADF): base classes of commands, tools, menus and
' toolbars; the component categories (CATIDs) with a registry the host stand-in reads; the picture helper.
Imports System.Drawing
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI

Namespace ESRI.ArcGIS.ADF.BaseClasses

    ''' <summary>A button: holds and returns what the subclass sets in its m_ fields.</summary>
    Public MustInherit Class BaseCommand
        Implements ICommand

        Protected m_category, m_caption, m_message, m_toolTip, m_name, m_helpFile As String
        Protected m_bitmap As Bitmap
        Protected m_enabled As Boolean = True
        Protected m_checked As Boolean
        Protected m_helpID As Integer

        Public Overridable ReadOnly Property Bitmap As Bitmap Implements ICommand.Bitmap
            Get
                Return m_bitmap
            End Get
        End Property
        Public Overridable ReadOnly Property Caption As String Implements ICommand.Caption
            Get
                Return m_caption
            End Get
        End Property
        Public Overridable ReadOnly Property Category As String Implements ICommand.Category
            Get
                Return m_category
            End Get
        End Property
        Public Overridable ReadOnly Property Checked As Boolean Implements ICommand.Checked
            Get
                Return m_checked
            End Get
        End Property
        Public Overridable ReadOnly Property Enabled As Boolean Implements ICommand.Enabled
            Get
                Return m_enabled
            End Get
        End Property
        Public Overridable ReadOnly Property HelpContextID As Integer Implements ICommand.HelpContextID
            Get
                Return m_helpID
            End Get
        End Property
        Public Overridable ReadOnly Property HelpFile As String Implements ICommand.HelpFile
            Get
                Return m_helpFile
            End Get
        End Property
        Public Overridable ReadOnly Property Message As String Implements ICommand.Message
            Get
                Return m_message
            End Get
        End Property
        Public Overridable ReadOnly Property Name As String Implements ICommand.Name
            Get
                Return m_name
            End Get
        End Property
        Public Overridable ReadOnly Property Tooltip As String Implements ICommand.Tooltip
            Get
                Return m_toolTip
            End Get
        End Property

        Public MustOverride Sub OnCreate(ByVal hook As Object) Implements ICommand.OnCreate
        Public Overridable Sub OnClick() Implements ICommand.OnClick
        End Sub
    End Class

    ''' <summary>A command that also takes the map view's mouse.</summary>
    Public MustInherit Class BaseTool
        Inherits BaseCommand
        Implements ITool

        Protected m_cursor As System.Windows.Forms.Cursor

        Public Overridable ReadOnly Property Cursor As Integer Implements ITool.Cursor
            Get
                If m_cursor Is Nothing Then Return 0
                Return m_cursor.Handle.ToInt32()
            End Get
        End Property
        Public Overridable Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements ITool.OnMouseDown
        End Sub
        Public Overridable Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements ITool.OnMouseMove
        End Sub
        Public Overridable Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements ITool.OnMouseUp
        End Sub
    End Class

    ''' <summary>Item list of a command bar: AddItem appends a ProgID, BeginGroup starts a group with the next item.</summary>
    Public MustInherit Class BaseCommandBar
        Protected m_barCaption, m_barID As String
        Protected m_barItems As New List(Of KeyValuePair(Of String, Boolean))
        Private mNextGroup As Boolean

        Public Sub AddItem(ByVal itemID As String)
            m_barItems.Add(New KeyValuePair(Of String, Boolean)(itemID, mNextGroup))
            mNextGroup = False
        End Sub

        Public Sub BeginGroup()
            mNextGroup = True
        End Sub
    End Class

    ''' <summary>A menu (or submenu) whose items the host reads through IMenuDef.</summary>
    Public MustInherit Class BaseMenu
        Inherits BaseCommandBar
        Implements IMenuDef

        Public Overridable ReadOnly Property Caption As String Implements IMenuDef.Caption
            Get
                Return m_barCaption
            End Get
        End Property
        Public Overridable ReadOnly Property Name As String Implements IMenuDef.Name
            Get
                Return m_barID
            End Get
        End Property
        Public ReadOnly Property ItemCount As Integer Implements IMenuDef.ItemCount
            Get
                Return m_barItems.Count
            End Get
        End Property
        Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IMenuDef.GetItemInfo
            itemDef.ID = m_barItems(pos).Key
            itemDef.Group = m_barItems(pos).Value
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.ADF.CATIDs

    ''' <summary>
    ''' The component categories of this process: each Register(regKey) records the class id at the end of
    ''' regKey ("...\CLSID\{guid}") under the category's name (MxCommands, MxCommandBars, MxExtension,
    ''' MxDockableWindows); the host stand-in reads them with Members.
    ''' </summary>
    Public NotInheritable Class CategoryRegistry
        ''' <summary>
        ''' Category membership is kept only in this process's memory, in registration order and
        ''' without duplicates, whereas the ADF category classes write an Implemented Categories
        ''' subkey under the class's key in the Windows registry.
        ''' </summary>
        Private Shared ReadOnly mCategories As New Dictionary(Of String, List(Of Guid))(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Class ids registered in the category, in registration order.</summary>
        Public Shared Function Members(ByVal categoryName As String) As Guid()
            SyncLock mCategories
                If Not mCategories.ContainsKey(categoryName) Then Return New Guid() {}
                Return mCategories(categoryName).ToArray()
            End SyncLock
        End Function

        Friend Shared Sub Add(ByVal categoryName As String, ByVal regKey As String)
            Dim clsid As Guid = ClassID(regKey)
            SyncLock mCategories
                If Not mCategories.ContainsKey(categoryName) Then mCategories(categoryName) = New List(Of Guid)
                If Not mCategories(categoryName).Contains(clsid) Then mCategories(categoryName).Add(clsid)
            End SyncLock
        End Sub

        Friend Shared Sub Remove(ByVal categoryName As String, ByVal regKey As String)
            Dim clsid As Guid = ClassID(regKey)
            SyncLock mCategories
                If mCategories.ContainsKey(categoryName) Then mCategories(categoryName).Remove(clsid)
            End SyncLock
        End Sub

        Private Shared Function ClassID(ByVal regKey As String) As Guid
            Return New Guid(regKey.Substring(regKey.LastIndexOf("\"c) + 1))
        End Function
    End Class

    Public NotInheritable Class MxCommands
        Public Shared Sub Register(ByVal regKey As String)
            CategoryRegistry.Add("MxCommands", regKey)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
            CategoryRegistry.Remove("MxCommands", regKey)
        End Sub
    End Class

    Public NotInheritable Class MxCommandBars
        Public Shared Sub Register(ByVal regKey As String)
            CategoryRegistry.Add("MxCommandBars", regKey)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
            CategoryRegistry.Remove("MxCommandBars", regKey)
        End Sub
    End Class

    Public NotInheritable Class MxExtension
        Public Shared Sub Register(ByVal regKey As String)
            CategoryRegistry.Add("MxExtension", regKey)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
            CategoryRegistry.Remove("MxExtension", regKey)
        End Sub
    End Class

    Public NotInheritable Class MxDockableWindows
        Public Shared Sub Register(ByVal regKey As String)
            CategoryRegistry.Add("MxDockableWindows", regKey)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
            CategoryRegistry.Remove("MxDockableWindows", regKey)
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.ADF.COMSupport

    Public NotInheritable Class OLE
        ''' <summary>The picture for a button face (ICommandItem.FaceID): here a copy of the bitmap itself.</summary>
        Public Shared Function GetIPictureDispFromBitmap(ByVal bitmap As Bitmap) As Object
            ' ADF returns a COM IPictureDisp here, while this stub returns a System.Drawing.Bitmap
            ' copy, so a caller gets no COM picture object.
            Return New Bitmap(bitmap)
        End Function
    End Class

End Namespace
