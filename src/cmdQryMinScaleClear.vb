' Provides an ArcMap command that resets QryMinScale in the ocSettings object to zero. OnCreate
' caches both the application and the settings object. Enabled then requires the extension to be
' enabled, a stored scale above zero and an activated view that is a map; OnClick writes zero.
' Because zero fails the greater-than test, a successful click disables this command until some
' other code stores a positive scale again.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework

<ComClass(cmdQryMinScaleClear.ClassId, cmdQryMinScaleClear.InterfaceId, cmdQryMinScaleClear.EventsId), _
 ProgId("ArcMapClassElriMex.cmdQryMinScaleClear")> _
Public NotInheritable Class cmdQryMinScaleClear
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    ''' <summary>
    ''' ComClass takes the class, interface and events GUIDs from these constants; a new ClassId
    ''' means a new CLSID that must be registered again.
    ''' </summary>
    Public Const ClassId As String = "fcd663e7-0c4d-11e2-892e-0800200c9a66"
    Public Const InterfaceId As String = "fcd663e8-0c4d-11e2-892e-0800200c9a66"
    Public Const EventsId As String = "fcd663e9-0c4d-11e2-892e-0800200c9a66"

    Private m_application As ESRI.ArcGIS.Framework.IApplication
    ''' <summary>
    ''' Fetched only in OnCreate and only when hook is not Nothing; while it is Nothing, Enabled
    ''' catches the resulting exception and returns False.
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
        ' Can be Nothing if the extension is not yet loaded; the literal texts below then stay in
        ' place.
        Dim xtn As ElriMexExtension = ElriMexExtension.GetElriMexExtension

        m_category = "ElriMex"
        m_caption = "Clear Query MinScale"
        m_message = "Clear the MinScale for Querys with MapView-Extent."
        m_toolTip = "Clear Query MinScale"
        ' Resource terms replace the literal texts set just above, once the extension is there.
        If xtn IsNot Nothing Then
            m_caption = xtn.GetResTerm("cmdQryMinScaleClear_Caption")
            m_message = xtn.GetResTerm("cmdQryMinScaleClear_Message")
            m_toolTip = xtn.GetResTerm("cmdQryMinScaleClear_ToolTip")
        End If
        m_name = "ElriMex_cmdQryMinScaleClear"

        Try
            ' A failing bitmap resource is only traced; the command still loads, without an icon.
            m_bitmap = My.Resources.QueryMinScaleClear_16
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

                ' Example: a QryMinScale of 0 or -5 returns False without reading the document,
                ' while 25000 goes on to the view check.
                If m_settings.QryMinScale > 0 Then
                    Dim doc As ESRI.ArcGIS.ArcMapUI.IMxDocument = m_application.Document

                    ' A type test rather than a cast, so a page layout view yields False without
                    ' raising an exception.
                    Return (TypeOf doc.ActivatedView Is ESRI.ArcGIS.Carto.IMap)
                End If

                Return False
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public Overrides Sub OnClick()
        Try
            ' Zero is the value that the Enabled checks here and in the zoom command treat as no
            ' scale stored.
            m_settings.QryMinScale = 0
        Catch ex As System.Exception
            ' The exception text is dropped; the user sees only this fixed message, and the
            ' setting keeps its old value.
            MsgBox("Clear Query MinScale konnte nicht ausgeführt werden!", MsgBoxStyle.Critical, "ElriMexXtn - " & Me.Caption)
        End Try
    End Sub

#End Region

End Class
