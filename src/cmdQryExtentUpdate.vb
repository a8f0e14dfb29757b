' Provides an ArcMap command that runs the database query-extent update against the extension's
' query-extent map and then redraws that map. Both the constructor and Enabled look up the
' ElriMexExtension, because the command may be built before the extension exists; resource
' captions are only set if it exists at construction. Enabled passes False to GetQueryExtentMap
' and also asks gElriMex.Databases whether a current-extent query exists. OnClick passes True and
' hands the returned map to QueryExtentUpdate. A GoQueryUpdateException from the update is held
' until after the refresh and then shown, while any other exception ends the click with a critical
' message.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports System.Runtime.InteropServices

<ProgId("ArcMapClassElriMex.cmdQryExtentUpdate")> _
<ComClass(cmdQryExtentUpdate.ClassId, cmdQryExtentUpdate.InterfaceId, cmdQryExtentUpdate.EventsId)> _
Partial Public NotInheritable Class cmdQryExtentUpdate
    Inherits BaseCommand

#Region "Class constants"
    ''' <summary>
    ''' ComClass takes the class, interface and events GUIDs from these constants; changing ClassId
    ''' gives the command a new CLSID that must be registered again.
    ''' </summary>
    Public Const ClassId As String = "654d0ada-64a8-4149-a269-7a3197518592"
    Public Const InterfaceId As String = "d276e911-8209-43b8-9719-c5316fe5ef3b"
    Public Const EventsId As String = "51e57b26-28c9-43e1-b1c1-ed2b0dfde93f"
#End Region

    Private m_application As IApplication
    ''' <summary>
    ''' May be Nothing after construction; Enabled fills it in later, and OnClick relies on that
    ''' having happened before a click.
    ''' </summary>
    Private m_extension As ElriMexExtension

    <ComRegisterFunction(), ComVisible(False)> _
    Public Overloads Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Add any COM registration code after the ArcGISCategoryRegistration() call
        ArcGISCategoryRegistration(registerType)
    End Sub


    <ComUnregisterFunction(), ComVisible(False)> _
    Public Overloads Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Add any COM unregistration code after the ArcGISCategoryUnregistration() call
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The escaped braces give HKEY_CLASSES_ROOT\CLSID\{guid}, the key MxCommands uses to add
        ' the class to its category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

    ''' <summary>
    ''' Class constructor. 
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_extension = ElriMexExtension.GetElriMexExtension
        MyBase.m_category = "ElriMex"
        ' Without the extension at construction, the caption, message and tool tip are not
        ' assigned here.
        If m_extension IsNot Nothing Then
            MyBase.m_caption = m_extension.GetResTerm("cmdQryExtentUpdate_Caption")
            MyBase.m_message = m_extension.GetResTerm("cmdQryExtentUpdate_Message")
            MyBase.m_toolTip = m_extension.GetResTerm("cmdQryExtentUpdate_ToolTip")
        End If
        MyBase.m_name = "ElriMex_cmdQryExtentUpdate"
        Try
            ' A failing bitmap resource is only traced; the command still loads, without an icon.
            MyBase.m_bitmap = My.Resources.QueryExtentCurrent_16
        Catch ex As System.Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    ''' <summary>
    ''' Is the command enabled?
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Try
                ' The command may have been built before the extension was there.
                If m_extension Is Nothing Then m_extension = ElriMexExtension.GetElriMexExtension
                ' The shared IsEnabled check comes first, so a disabled extension returns False
                ' without touching the map or the databases.
                If ElriMexExtension.IsEnabled Then
                    ' Enabled only when a query-extent map is available and
                    ' ExistsQryWithCurrentExtent is true; any failure disables the command.
                    Return Not m_extension.GetQueryExtentMap(False) Is Nothing _
                        AndAlso gElriMex.Databases.ExistsQryWithCurrentExtent
                Else
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Operate on the command.
    ''' </summary>
    Public Overrides Sub OnClick()
        ' Exceptions other than GoQueryUpdateException end the click with a message, without a
        ' refresh.
        Try
            ' If this returns Nothing, the click ends silently, with no refresh and no message.
            Dim pMap As IMap = m_extension.GetQueryExtentMap(True)

            If (Not pMap Is Nothing) Then
                Dim Prozess As Object = AGS.agsCommon.SetMouseCursor(Nothing)
                Dim ex As GoQueryUpdateException = Nothing

                ' Only GoQueryUpdateException is caught and stored here, so the map is still
                ' refreshed when the update reports it; other exceptions skip the refresh and
                ' reach the outer handler.
                Try
                    gElriMex.Databases.QueryExtentUpdate(pMap)
                Catch QUE As GoQueryUpdateException
                    ex = QUE
                End Try

                ' The map object also implements IActiveView, so the implicit cast lets the map be
                ' redrawn after the update.
                Dim av As IActiveView = pMap
                av.Refresh()

                If Not ex Is Nothing Then
                    ' The title comes from the resource key for query geometry errors, and
                    ' MsgBoxHelp adds a Help button to the box.
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation Or MsgBoxStyle.MsgBoxHelp, gElriMex.GetResTitle("dlgTitel_Qry_GeomError", ""))
                End If
            End If
        Catch ex As Exception
            ' Here the title is built from an empty resource key together with the command's
            ' caption.
            MsgBox(ex.Message, MsgBoxStyle.Critical, gElriMex.GetResTitle("", Me.Caption))
        End Try
    End Sub
End Class
