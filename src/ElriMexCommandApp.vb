' Provides an ArcMap toolbar command that connects or disconnects the ElriMex application's COM
' object and shows the connection state on its button face. OnCreate stores the host application
' and looks up the ElriMex extension. Enabled is true only inside ArcMap while that extension
' reports itself enabled. Each click switches the connection, swaps the button image between the
' connected and broken bitmaps, and disables the command once the COM state becomes NotAvailable.
' The registration functions add the class to, and remove it from, the ArcMap command category.
Imports System
Imports System.Drawing
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.COMSupport
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework


''' <summary>
''' ChangeCmdBitmap looks up this command on the toolbars by the same ProgID string, so the two must
''' stay identical.
''' </summary>
<ComClass(ElriMexCommandApp.ClassId, ElriMexCommandApp.InterfaceId, ElriMexCommandApp.EventsId), _
 ProgId("ArcMapClassElriMex.ElriMexCommandApp")> _
Public NotInheritable Class ElriMexCommandApp
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' ClassId is the CLSID under which the registration functions record the command; changing any
    ''' of these GUIDs makes COM see a different class.
    ''' </summary>
    Public Const ClassId As String = "2bcba4ef-245e-4ee7-b857-d050627ee8da"
    Public Const InterfaceId As String = "56ffa3ba-971b-4051-a579-d5cf526eba03"
    Public Const EventsId As String = "06ba67ba-1ea8-4107-a75b-5b352b081880"
#End Region

#Region "COM Registration Function(s)"
    <ComVisible(False), ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComVisible(False), ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces produce literal braces around the GUID, giving a key such as
        ' HKEY_CLASSES_ROOT\CLSID\{2bcba4ef-245e-4ee7-b857-d050627ee8da}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#Region "Class Members"
    Private mApplication As IApplication
    Private mGdExtension As ElriMexExtension
    ''' <summary>
    ''' Both face images are loaded from the resources once per instance and reused on every click.
    ''' </summary>
    Private m_ImgAppOn As Bitmap = My.Resources.ElriMexXtnStandardConnection
    Private m_ImgAppOff As Bitmap = My.Resources.ElriMexXtnStandardConnectionBroken

#Region "Public Members"

#End Region

#End Region
#Region "Class Methods"


    Public Sub New()

        m_category = "ElriMex"   'localizable text
        m_caption = "ElriMex Application"    'localizable text
        m_message = "Opens ElriMex"  'localizable text
        m_toolTip = "ElriMex Application"  'localizable text
        m_name = "cmdElriMexApp"   'unique id, non-localizable (e.g. "MyCategory_MyCommand")
        Try
            ' The command starts with the broken-connection image, since no connection has been
            ' made when it is created.
            m_bitmap = m_ImgAppOff
        Catch ex As Exception
            Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try

    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' The extension lookup is repeated here while the field is still Nothing, so a lookup
            ' that failed in OnCreate is retried on each poll.
            If mGdExtension Is Nothing Then mGdExtension = ElriMexExtension.GetElriMexExtension()
            If m_enabled AndAlso Not mGdExtension Is Nothing AndAlso mGdExtension.State = esriExtensionState.esriESEnabled Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then Exit Sub

        ' The hook is cast before the ArcMap check; ChangeCmdBitmap later reads the command bars
        ' through mApplication.Document.
        mApplication = CType(hook, IApplication)

        mGdExtension = ElriMexExtension.GetElriMexExtension()

        'Disable if it is not ArcMap
        If TypeOf hook Is IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If
    End Sub


    Public Overrides ReadOnly Property HelpContextID() As Integer
        Get
            Return 1003
        End Get
    End Property
    Public Overrides ReadOnly Property HelpFile() As String
        Get
            Return "ArcMapClassElriMex.de.chm"
        End Get
    End Property

    ''' <summary>
    ''' A connected state leads to a reset and any other state to an initialize. The image is
    ''' swapped afterwards so it reflects the resulting state. The command stays clickable after a
    ''' failed connect unless the state has become NotAvailable.
    ''' </summary>
    Public Overrides Sub OnClick()
        If gElriMex.App.ComState = ElriMex.enumProgState.Connected Then
            Call gElriMex.App.ComObjectReset(True)
        Else
            Call gElriMex.App.ComObjectInitialize()
        End If
        ChangeCmdBitmap()
        m_enabled = (gElriMex.App.ComState <> ElriMex.enumProgState.NotAvailable)
    End Sub
#End Region

    Private Sub ChangeCmdBitmap()
        ' setting the correct FaceId
        Dim cmdBars As ICommandBars = mApplication.Document.CommandBars
        Dim uidCmd As UID = New UIDClass()
        uidCmd.Value = "ArcMapClassElriMex.ElriMexCommandApp"
        ' The command's own toolbar item is located by its ProgID so that its face can be
        ' replaced.
        Dim commandItem As ICommandItem = cmdBars.Find(uidCmd, False, False)
        Dim newImg As Bitmap
        If gElriMex.App.ComState = ElriMex.enumProgState.Connected Then
            newImg = m_ImgAppOn
        Else
            newImg = m_ImgAppOff
        End If
        ' FaceID takes an OLE picture, so the .NET bitmap is converted first.
        commandItem.FaceID = OLE.GetIPictureDispFromBitmap(newImg)
    End Sub

End Class
