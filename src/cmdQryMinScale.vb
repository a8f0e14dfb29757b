' Provides an ArcMap command that stores the scale of the active view's map as QryMinScale in the
' ocSettings object returned by GetSelf. Enabled and OnClick both go through GetMapScale, which
' reaches the document through the application cached by OnCreate. Enabled uses that call only as
' a probe. As a result, the command is enabled exactly when the extension is enabled and the
' activated view can be read as a map. The clear and zoom commands read QryMinScale through the
' same GetSelf call.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework

<ComClass(cmdQryMinScale.ClassId, cmdQryMinScale.InterfaceId, cmdQryMinScale.EventsId), _
 ProgId("ArcMapClassElriMex.cmdQryMinScale")> _
Public NotInheritable Class cmdQryMinScale
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    ''' <summary>
    ''' ComClass takes the class, interface and events GUIDs from these constants; a new ClassId
    ''' means a new CLSID that must be registered again.
    ''' </summary>
    Public Const ClassId As String = "fcd663e4-0c4d-11e2-892e-0800200c9a66"
    Public Const InterfaceId As String = "fcd663e5-0c4d-11e2-892e-0800200c9a66"
    Public Const EventsId As String = "fcd663e6-0c4d-11e2-892e-0800200c9a66"

    Private m_application As ESRI.ArcGIS.Framework.IApplication

#Region "COM_Register/Unregister"
    'Methodendeklarationen auch Public (sonst keine Command-Registrierung)
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)

        'Register the class with MxCommands category
        ArcGISCategoryRegistration(registerType)

    End Sub
    <ComVisible(False), ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        'Unregister the class from MxCommands category
        ArcGISCategoryUnregistration(registerType)

    End Sub
    
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The escaped braces produce HKEY_CLASSES_ROOT\CLSID\{guid}, the key MxCommands uses to
        ' add the class to its category.
        Dim regKey As String = _
            String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = _
            String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub
#End Region 'COM_Register/Unregister

#Region "Overrides"
    Public Sub New()
        Dim xtn As ElriMexExtension = ElriMexExtension.GetElriMexExtension

        m_category = "ElriMex"
        ' No literal texts are assigned first, so without the extension at construction the
        ' caption, message and tool tip stay unset.
        If xtn IsNot Nothing Then
            m_caption = xtn.GetResTerm("cmdQryMinScale_Caption")
            m_message = xtn.GetResTerm("cmdQryMinScale_Message")
            m_toolTip = xtn.GetResTerm("cmdQryMinScale_ToolTip")
        End If
        m_name = "ElriMex_cmdQryMinScale"

        Try
            ' A failing bitmap resource is only traced; the command still loads, without an icon.
            m_bitmap = My.Resources.QueryMinScale_16
        Catch ex As System.Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' Kept for GetMapScale; if hook is Nothing, the field stays Nothing, every GetMapScale
            ' call throws, and Enabled turns that into False.
            m_application = CType(hook, ESRI.ArcGIS.Framework.IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If

    End Sub

    Public Overloads Overrides ReadOnly Property Enabled() As Boolean
        Get
            Try
                If ElriMexExtension.IsEnabled = False Then Return False

                ' The scale value is discarded. Any exception, such as the cast failing while the
                ' activated view is a page layout, disables the command.
                Me.GetMapScale()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public Overrides Sub OnClick()
        Dim settings As ArcMapClassElriMex.ElriMexXtn.ocSettings = ArcMapClassElriMex.ElriMexXtn.ocSettings.GetSelf

        Try
            ' Example: with the active map at 1:25000, MapScale is 25000, and that value becomes
            ' QryMinScale.
            settings.QryMinScale = Me.GetMapScale()
        Catch ex As System.Exception
            ' Any failure, whether reading the scale or writing the setting, ends in this message;
            ' if reading failed, the setting is left unchanged.
            MsgBox("Query MinScale konnte nicht gesetzt werde!", MsgBoxStyle.Critical, "ElriMexXtn - " & Me.Caption)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Returns the active map's scale denominator. It throws when there is no application or the
    ''' activated view is not a map, so both callers wrap it in Try.
    ''' </summary>
    Private Function GetMapScale() As Double
        Dim app As ESRI.ArcGIS.Framework.IApplication = m_application
        Dim doc As ESRI.ArcGIS.ArcMapUI.IMxDocument = app.Document
        Dim map As ESRI.ArcGIS.Carto.IMap = doc.ActivatedView
        Return map.MapScale
    End Function
End Class
