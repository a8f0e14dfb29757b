' Provides an ArcMap command that sets the active map to the QryMinScale stored in ocSettings and
' redraws it. OnCreate caches the application and the settings object. Enabled demands an enabled
' extension, a stored scale above zero and a map scale that can be read from the activated view.
' OnClick tests the stored scale again before applying it. Every failure in OnClick, including the
' exception thrown for a scale not above zero, ends in the same critical message.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework

<ProgId("ArcMapClassElriMex.cmdQryMinScaleZoom"), _
 ComClass(cmdQryMinScaleZoom.ClassId, cmdQryMinScaleZoom.InterfaceId, cmdQryMinScaleZoom.EventsId)> _
Public NotInheritable Class cmdQryMinScaleZoom
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    ''' <summary>
    ''' ComClass takes the class, interface and events GUIDs from these constants; a new ClassId
    ''' means a new CLSID that must be registered again.
    ''' </summary>
    Public Const ClassId As String = "fcd663ea-0c4d-11e2-892e-0800200c9a66"
    Public Const InterfaceId As String = "fcd663eb-0c4d-11e2-892e-0800200c9a66"
    Public Const EventsId As String = "fcd663ec-0c4d-11e2-892e-0800200c9a66"

    Private m_application As ESRI.ArcGIS.Framework.IApplication
    ''' <summary>
    ''' Fetched only in OnCreate when hook is not Nothing; while Nothing, both Enabled and OnClick
    ''' fall into their exception handlers.
    ''' </summary>
    Private m_settings As ArcMapClassElriMex.ElriMexXtn.ocSettings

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
        m_caption = "Zoom To Query MinScale"
        m_message = "Zoom to the MinScale for Querys with MapView-Extent."
        m_toolTip = "Zoom To Query MinScale."
        ' Resource terms, when the extension exists, replace the literal texts above; otherwise
        ' those literals remain.
        If xtn IsNot Nothing Then
            m_caption = xtn.GetResTerm("cmdQryMinScaleZoom_Caption")
            m_message = xtn.GetResTerm("cmdQryMinScaleZoom_Message")
            m_toolTip = xtn.GetResTerm("cmdQryMinScaleZoom_ToolTip")
        End If
        m_name = "ElriMex_cmdQryMinScaleZoom"

        Try
            ' A failing bitmap resource is only traced; the command still loads, without an icon.
            m_bitmap = My.Resources.QueryMinScaleZoom_16
        Catch ex As System.Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, ESRI.ArcGIS.Framework.IApplication)
            m_settings = ArcMapClassElriMex.ElriMexXtn.ocSettings.GetSelf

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

                If m_settings.QryMinScale > 0 Then
                    ' Reading the scale is only a probe: when the activated view is not a map, the
                    ' cast inside GetMapScale throws and the handler below returns False.
                    Me.GetMapScale()
                    Return True
                End If
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public Overrides Sub OnClick()
        Try
            ' Repeats the Enabled test, since the clear command can set the value to zero; a value
            ' of zero or less becomes an exception so that the shared handler reports it.
            If m_settings.QryMinScale <= 0 Then
                Throw New ApplicationException("Extension MinScale is not yte set!")
            Else
                Dim app As ESRI.ArcGIS.Framework.IApplication = m_application
                Dim doc As ESRI.ArcGIS.ArcMapUI.IMxDocument = app.Document
                ' The implicit cast throws when the activated view is a page layout, and the
                ' handler below is reached with the scale unchanged.
                Dim map As ESRI.ArcGIS.Carto.IMap = doc.ActivatedView

                ' Example: with QryMinScale at 25000, the map is set to 1:25000 whatever its
                ' current scale.
                map.MapScale = m_settings.QryMinScale
                ' Refresh on the activated view repaints it at the scale just set.
                doc.ActivatedView.Refresh()
            End If
        Catch ex As System.Exception
            ' The exception text is not shown; the user sees only this fixed message.
            MsgBox("Zoom To Query MinScale konnte nicht ausgeführt werden!", MsgBoxStyle.Critical, "ElriMexXtn - " & Me.Caption)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Returns the active map's scale denominator. It throws when there is no application or the
    ''' activated view is not a map, and Enabled relies on that.
    ''' </summary>
    Private Function GetMapScale() As Double
        Dim app As ESRI.ArcGIS.Framework.IApplication = m_application
        Dim doc As ESRI.ArcGIS.ArcMapUI.IMxDocument = app.Document
        Dim map As ESRI.ArcGIS.Carto.IMap = doc.ActivatedView
        Return map.MapScale
    End Function
End Class
