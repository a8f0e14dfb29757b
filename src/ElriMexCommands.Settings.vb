' Five ArcMap toolbar commands handle the extension's configuration: one opens the settings
' dialog, and the others load, reset, save and save-as a config file through the shared ocSettings
' instance returned by ocSettings.GetSelf. Each constructor sets the category and name and, when
' GetElriMexExtension returns an extension, captions from its resource terms; most also set
' English fallback captions first and load a bitmap inside a Try. Enabled follows
' ElriMexExtension.IsEnabled, and reset and save also require a non-empty ConfFile. Reset and save
' read ocSettings through a field that OnCreate fills, so their Enabled and Tooltip depend on
' OnCreate having run.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Imports ArcMapClassElriMex.ElriMexXtn

Imports System.IO

''' <summary>
''' Toolbar command that opens the extension's settings dialog.
''' </summary>
<Microsoft.VisualBasic.ComClass(cmdXtnConf.ClassId, cmdXtnConf.InterfaceId, cmdXtnConf.EventsId), _
 ProgId("ArcMapClassElriMex.cmdXtnConf")> _
Public NotInheritable Class cmdXtnConf
    Inherits BaseCommand

    ''' <summary>
    ''' These three GUIDs feed the ComClass attribute above and fix the command's COM identity;
    ''' changing one turns it into a different COM class.
    ''' </summary>
    Public Const ClassId As String = "3bab9216-f0f2-48e1-8fd8-67dbf9a94d25"
    Public Const InterfaceId As String = "fccff043-33e0-4105-9445-7c5e0a75d8a7"
    Public Const EventsId As String = "c8e1db47-c30b-431c-9ae9-a363c74f9452"


    Public Sub New()


        ' The captions come from the extension's resource terms; a command the framework builds
        ' before the extension is there has none.
        Dim gdExtension As ElriMexExtension = ElriMexExtension.GetElriMexExtension()

        MyBase.m_category = "ElriMex"
        If gdExtension IsNot Nothing Then
            MyBase.m_caption = gdExtension.GetResTerm("cmdXtnConf_Caption")
            MyBase.m_message = gdExtension.GetResTerm("cmdXtnConf_Message")
            MyBase.m_toolTip = gdExtension.GetResTerm("cmdXtnConf_ToolTip")
        End If
        MyBase.m_name = "ElriMex_cmdXtnConf"

        ' A missing or unreadable bitmap resource is only traced, so the command is still built,
        ' just without an image.
        Try
            MyBase.m_bitmap = My.Resources.cmdXtnConf_16
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub
#Region "ESRI generated code"

    Public Overrides Sub OnCreate(ByVal hook As Object)

    End Sub

#End Region

    ''' <summary>
    ''' Checked against the static extension state, so it needs no hook and works before OnCreate.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return ElriMexExtension.IsEnabled
        End Get
    End Property

    ''' <summary>
    ''' Each click hands the shared property form a new Settings wrapper built around gElriMex.
    ''' </summary>
    Public Overrides Sub OnClick()
        With gElriMex.FrmProp
            .ShowPropSet(New ElriMexExtension.Settings(gElriMex))
        End With
    End Sub
End Class

#Region "Config Load"

<ProgId("ArcMapClassElriMex.cmdXtnConfOpen")> _
<ComClass(cmdXtnConfOpen.ClassId, cmdXtnConfOpen.InterfaceId, cmdXtnConfOpen.EventsId)> _
Public NotInheritable Class cmdXtnConfOpen
    Inherits BaseCommand

    Public Const ClassId As String = "e233a29f-3af5-4797-8d6a-40661e2d8e24"
    Public Const InterfaceId As String = "315bc7e4-eaf2-448a-8b5e-1399f3c1f264"
    Public Const EventsId As String = "137c5aef-0e9e-4970-ab5c-1ce9a6ab5e52"

    ''' <summary>
    ''' The English captions set first stay in place when the extension is not available yet;
    ''' otherwise the resource terms below overwrite them.
    ''' </summary>
    Public Sub New()

        Dim gdExtension As ElriMexExtension = ElriMexExtension.GetElriMexExtension()
        m_caption = "Config-File load"
        m_message = "to select and load a Config-File"
        m_toolTip = "Config-File load"

        MyBase.m_category = "ElriMex"
        If gdExtension IsNot Nothing Then
            MyBase.m_caption = gdExtension.GetResTerm("cmdXtnConfOpen_Caption")
            MyBase.m_message = gdExtension.GetResTerm("cmdXtnConfOpen_Message")
            MyBase.m_toolTip = gdExtension.GetResTerm("cmdXtnConfOpen_ToolTip")
        End If
        MyBase.m_name = "ElriMex_cmdXtnConfOpen"

        Try
            MyBase.m_bitmap = My.Resources.GenericOpen_16
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

#Region "ESRI generated code"
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return ElriMexExtension.IsEnabled
        End Get
    End Property

    Public Overrides Sub OnCreate(ByVal hook As Object)

    End Sub

#End Region

    ''' <summary>
    ''' Asks the user for a file through the shared GxDialog and loads it into the current user
    ''' properties; cancelling the dialog does nothing.
    ''' </summary>
    Public Overrides Sub OnClick()

        Dim xgSettings As ocSettings = ocSettings.GetSelf()

        With xgSettings.ConfFileGxDialog
            Dim gxFiles As IEnumGxObject = Nothing

            If .DoModalOpen(Nothing, gxFiles) = True Then
                ' Only the first selected object is taken from the enumeration.
                Dim gxFile As IGxObject = gxFiles.Next
                ' FileInfo turns the catalog path into an absolute full path before it is passed
                ' to Load.
                Dim fiFile As New FileInfo(gxFile.FullName)

                xgSettings.Load(fiFile.FullName, xgSettings.UserProperties)
            End If
        End With
    End Sub

End Class

<ProgId("ArcMapClassElriMex.cmdXtnConfReset")> _
<ComClass(cmdXtnConfReset.ClassId, cmdXtnConfReset.InterfaceId, cmdXtnConfReset.EventsId)> _
Public NotInheritable Class cmdXtnConfReset
    Inherits BaseCommand

    Public Const ClassId As String = "3aba364a-73ef-483c-845b-c24a9a216f79"
    Public Const InterfaceId As String = "eb5e7011-9f8a-48e9-b3f2-bf4a8b686baa"
    Public Const EventsId As String = "f1deae63-c2e7-4777-9f43-ded3e77a956f"

    Public Sub New()

        Dim gdExtension As ElriMexExtension = ElriMexExtension.GetElriMexExtension()
        m_caption = "Config-File reset"
        m_message = "to reset the last saved user settings"
        m_toolTip = "Config-File reset"

        MyBase.m_category = "ElriMex"
        If gdExtension IsNot Nothing Then
            MyBase.m_caption = gdExtension.GetResTerm("cmdXtnConfReset_Caption")
            MyBase.m_message = gdExtension.GetResTerm("cmdXtnConfReset_Message")
            MyBase.m_toolTip = gdExtension.GetResTerm("cmdXtnConfReset_ToolTip")
        End If
        MyBase.m_name = "ElriMex_cmdXtnConfReset"
    End Sub

#Region "ESRI generated code"
    ''' <summary>
    ''' Shows the user settings file path instead of the fixed m_toolTip, read through the field
    ''' that OnCreate sets.
    ''' </summary>
    Public Overrides ReadOnly Property Tooltip() As String
        Get
            Return mSettings.UserFile
        End Get
    End Property

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' OrElse skips reading ConfFile when the extension is disabled; reset is only offered
            ' once a config file name is known.
            If ElriMexExtension.IsEnabled = False OrElse String.IsNullOrEmpty(mSettings.ConfFile) Then
                Return False
            End If

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Set in OnCreate and again on each click; Enabled and Tooltip read it without a null check.
    ''' </summary>
    Private mSettings As ElriMexXtn.ocSettings

    Public Overrides Sub OnCreate(ByVal hook As Object)
        mSettings = ocSettings.GetSelf()

    End Sub

#End Region

    Public Overrides Sub OnClick()

        ' Takes the current instance again, so the click does not rely on the one stored in
        ' OnCreate.
        mSettings = ocSettings.GetSelf()

        With mSettings
            ' Reloads from UserFile and passes the single name "usrConfFile" as the name list,
            ' where the open command passes the whole UserProperties list.
            .Load(mSettings.UserFile, New String() {"usrConfFile"})
        End With


    End Sub

End Class

<ProgId("ArcMapClassElriMex.cmdXtnConfSave")> _
<ComClass(cmdXtnConfSave.ClassId, cmdXtnConfSave.InterfaceId, cmdXtnConfSave.EventsId)> _
Public NotInheritable Class cmdXtnConfSave
    Inherits BaseCommand

    Public Const ClassId As String = "d5f82940-128a-4de1-8a03-69f54bf37ac2"
    Public Const InterfaceId As String = "49b0cc07-0383-4036-9c71-bea7263e1786"
    Public Const EventsId As String = "bc793e9c-b8cd-4b5b-9a04-9598087e5145"

    Public Sub New()


        Dim gdExtension As ElriMexExtension = ElriMexExtension.GetElriMexExtension()
        m_caption = "Config-File save"
        m_message = "to save the current Config-File"
        m_toolTip = "Config-File save"

        MyBase.m_category = "ElriMex"
        If gdExtension IsNot Nothing Then
            MyBase.m_caption = gdExtension.GetResTerm("cmdXtnConfSave_Caption")
            MyBase.m_message = gdExtension.GetResTerm("cmdXtnConfSave_Message")
            MyBase.m_toolTip = gdExtension.GetResTerm("cmdXtnConfSave_ToolTip")
        End If
        MyBase.m_name = "ElriMex_cmdXtnConfSave"

        Try
            MyBase.m_bitmap = My.Resources.GenericSave_16
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

#Region "ESRI generated code"


    ''' <summary>
    ''' Filled in OnCreate; Enabled and Tooltip both dereference it.
    ''' </summary>
    Private mSettings As ElriMexXtn.ocSettings

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            If ElriMexExtension.IsEnabled = False OrElse String.IsNullOrEmpty(mSettings.ConfFile) Then
                Return False
            End If

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Gives the loaded config file path, or a fixed notice when no file name is set.
    ''' </summary>
    Public Overrides ReadOnly Property Tooltip() As String
        Get

            If String.IsNullOrEmpty(mSettings.ConfFile) Then
                Return "Keine Config-Datei geladen!"
            End If

            Return mSettings.ConfFile
        End Get
    End Property

    Public Overrides Sub OnCreate(ByVal hook As Object)

        mSettings = ocSettings.GetSelf()
    End Sub

#End Region

    Public Overrides Sub OnClick()
        ' Writes the user properties back over the currently loaded config file; Enabled keeps
        ' this from running while ConfFile is empty.
        mSettings.Save(mSettings.ConfFile, mSettings.UserProperties)
    End Sub

End Class


<ProgId("ArcMapClassElriMex.cmdXtnConfSaveAs")> _
<ComClass(cmdXtnConfSaveAs.ClassId, cmdXtnConfSaveAs.InterfaceId, cmdXtnConfSaveAs.EventsId)> _
Public NotInheritable Class cmdXtnConfSaveAs
    Inherits BaseCommand

    Public Const ClassId As String = "32624924-c920-4c42-aa9b-e12a2eb219e7"
    Public Const InterfaceId As String = "9faad0d1-96e9-4a1e-999c-f17ee115d2a4"
    Public Const EventsId As String = "e5d20ff3-4c37-4996-b2b9-971cde4054a6"

    Public Sub New()


        Dim gdExtension As ElriMexExtension = ElriMexExtension.GetElriMexExtension()
        m_caption = "Config-File save as..."
        m_message = "to save the current configuration as new Config-File"
        m_toolTip = "Config-File save as..."

        MyBase.m_category = "ElriMex"
        If gdExtension IsNot Nothing Then
            MyBase.m_caption = gdExtension.GetResTerm("cmdXtnConfSaveAs_Caption")
            MyBase.m_message = gdExtension.GetResTerm("cmdXtnConfSaveAs_Message")
            MyBase.m_toolTip = gdExtension.GetResTerm("cmdXtnConfSaveAs_ToolTip")
        End If
        MyBase.m_name = "ElriMex_cmdXtnConfSaveAs"
    End Sub

#Region "ESRI generated code"
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return ElriMexExtension.IsEnabled
        End Get
    End Property

    Public Overrides Sub OnCreate(ByVal hook As Object)
     
    End Sub

#End Region

    ''' <summary>
    ''' On confirm, the target path joins the folder picked in the dialog with the typed name, e.g.
    ''' folder C:\cfg and name a.xml give C:\cfg\a.xml, and the user properties are saved there;
    ''' cancelling saves nothing.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim dlgFile As String
        Dim xgSettings As ocSettings = ocSettings.GetSelf()

        With xgSettings.ConfFileGxDialog()
            ' The 0 is passed as the parent window handle.
            If .DoModalSave(0) = True Then
                Dim gxFile As IGxObject = .FinalLocation

                dlgFile = .Name
                ' Path.Combine adds no file extension, so the name is used exactly as typed.
                dlgFile = Path.Combine(gxFile.FullName, dlgFile)
                xgSettings.Save(dlgFile, xgSettings.UserProperties)
            End If
        End With



    End Sub

End Class

#End Region
