Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses

Imports ESRI.ArcGIS.ArcMapUI

''' <summary>
''' Command that opens the extension's help file at its table of contents.
''' </summary>
<ProgId("ArcMapClassElriMex.cmdXtnHelp"), _
    ComClass(cmdXtnHelp.ClassId, cmdXtnHelp.InterfaceId, cmdXtnHelp.EventsId)> _
Public NotInheritable Class cmdXtnHelp
    Inherits BaseCommand

    ' update COM Registration 
#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs during COM registration and adds the class to the ArcMap command category so that
    ''' ArcMap can list it.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category registration - 
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces produce literal braces around the GUID, for example
        ' "HKEY_CLASSES_ROOT\CLSID\{88b056ed-...}".
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration - 
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Must build the same key as the registration, or the category entry is left behind.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region

    Public Const ClassId As String = "88b056ed-d557-4409-b0b1-d9e67874070c"
    Public Const InterfaceId As String = "24222324-85a0-4486-a2f9-e2504d605a0a"
    Public Const EventsId As String = "8d9387be-8df8-47f1-853b-3a55640cd61f"

    Dim mGdExtension As ElriMexExtension
    Private mApplication As IApplication

    Public Sub New()
        mGdExtension = ElriMexExtension.GetElriMexExtension()

        MyBase.m_category = "ElriMex"
        If mGdExtension IsNot Nothing Then
            MyBase.m_caption = mGdExtension.GetResTerm("cmdXtnHelp_Caption")
            MyBase.m_message = mGdExtension.GetResTerm("cmdXtnHelp_Message")
            MyBase.m_toolTip = mGdExtension.GetResTerm("cmdXtnHelp_ToolTip")
        End If
        MyBase.m_name = "ElriMex_cmdXtnHelp"

        Try
            ' The bitmap is read from an embedded resource named after the class, here
            ' "cmdXtnHelp.bmp", in the namespace of the type.
            Dim resourceName As String = Me.GetType().Name & ".bmp"
            MyBase.m_bitmap = New Bitmap(Me.GetType(), resourceName)
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

#Region "Overridden Class Methods"
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' With a Nothing hook, mApplication stays Nothing and m_enabled keeps its default value.
        If Not hook Is Nothing Then
            ' CType throws if the hook does not implement IApplication.
            mApplication = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                ' The command is enabled only when it is hosted in ArcMap.
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If

        End If
    End Sub

    Public Overrides Sub OnClick()
        ' The plain overload: Mono's overload with a HelpNavigator does nothing; this one starts the help viewer.
        Help.ShowHelp(Nothing, String.Format("file://{0}", gElriMex.GetResHelp))
    End Sub

#End Region
End Class

''' <summary>
''' Command that shows the extension's about box.
''' </summary>
<ComClass(cmdXtnInfo.ClassId, cmdXtnInfo.InterfaceId, cmdXtnInfo.EventsId), _
    ProgId("ArcMapClassElriMex.cmdXtnInfo")> _
Public NotInheritable Class cmdXtnInfo
    Inherits BaseCommand

    ' update COM Registration 
#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category registration - 
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration - 
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region


    Public Const ClassId As String = "3048bfc2-8c27-4582-b26b-0e1fafa7f5e1"
    Public Const InterfaceId As String = "d76cb651-c13d-4bbc-a1da-9067c8faa0f4"
    Public Const EventsId As String = "71494f1a-15d4-46f1-abcd-914ef7bb9f4d"

    Dim mGdExtension As ElriMexExtension
    Private mApplication As IApplication

    Public Sub New()
        mGdExtension = ElriMexExtension.GetElriMexExtension()

        MyBase.m_category = "ElriMex"
        If mGdExtension IsNot Nothing Then
            MyBase.m_caption = mGdExtension.GetResTerm("cmdXtnInfo_Caption")
            MyBase.m_message = mGdExtension.GetResTerm("cmdXtnInfo_Message")
            MyBase.m_toolTip = mGdExtension.GetResTerm("cmdXtnInfo_ToolTip")
        End If
        MyBase.m_name = "ElriMex_cmdXtnInfo"

        Try
            Dim resourceName As String = Me.GetType().Name & ".bmp"
            ' The bitmap is read from an embedded resource named after the class,
            ' "cmdXtnInfo.bmp". A missing resource is only traced.
            MyBase.m_bitmap = New Bitmap(Me.GetType(), resourceName)
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

#Region "Overridden Class Methods"
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' With a Nothing hook, the command keeps its default enabled state.
        If Not hook Is Nothing Then
            mApplication = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                ' The command is enabled only when it is hosted in ArcMap.
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If

        End If
    End Sub

    Public Overrides Sub OnClick()
        ' A new form is created on each click, shown modally and disposed when closed.
        Using frmGDInfo As New frmXtnInfo

            With frmGDInfo
                ' Trim removes leading and trailing dots from the caption, so "About..." becomes
                ' "About".
                .Text = Me.Caption.Trim("."c)
                .StartPosition = FormStartPosition.CenterParent
                .ShowDialog()
            End With
        End Using

    End Sub

#End Region
End Class

''' <summary>
''' Command that puts a support message (extension name and version, ElriMex state and licence,
''' settings file) on the clipboard and shows it, so the user can paste it into a support request.
''' </summary>
<ComClass(cmdXtnSupport.ClassId, cmdXtnSupport.InterfaceId, cmdXtnSupport.EventsId), _
    ProgId("ArcMapClassElriMex.cmdXtnSupport")> _
Public NotInheritable Class cmdXtnSupport
    Inherits BaseCommand

    Public Const ClassId As String = "6d2a41c0-7b3e-4f8a-9c55-1e0b7d3f2a21"
    Public Const InterfaceId As String = "6d2a41c0-7b3e-4f8a-9c55-1e0b7d3f2a22"
    Public Const EventsId As String = "6d2a41c0-7b3e-4f8a-9c55-1e0b7d3f2a23"

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub
#End Region

    Public Sub New()
        Dim xtn As ElriMexExtension = ElriMexExtension.GetElriMexExtension()
        MyBase.m_category = "ElriMex"
        If xtn IsNot Nothing Then
            MyBase.m_caption = xtn.GetResTerm("cmdXtnSupport_Caption")
            MyBase.m_message = xtn.GetResTerm("cmdXtnSupport_Message")
            MyBase.m_toolTip = xtn.GetResTerm("cmdXtnSupport_ToolTip")
        End If
        MyBase.m_name = "ElriMex_cmdXtnSupport"
        Try
            MyBase.m_bitmap = My.Resources.cmdXtnSupport_16
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then MyBase.m_enabled = TypeOf hook Is IMxApplication
    End Sub

    ''' <summary>The text of the support message.</summary>
    Friend Shared Function SupportText() As String
        Return String.Format("{0} {1}{2}{3}{2}{4}", ElriMexXtn.ocSettings.AppName, ElriMexXtn.ocSettings.AppVersion, vbCrLf, _
                             ElriMex.ocElriMexApplication.getLicenceText, ElriMexXtn.ocSettings.getUserPath)
    End Function

    Public Overrides Sub OnClick()
        Dim aText As String = SupportText()
        Clipboard.SetText(aText)
        MsgBox(aText, MsgBoxStyle.Information, gElriMex.GetResTitle("", Me.Caption.Trim("."c)))
    End Sub
End Class
