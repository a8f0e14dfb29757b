' Stand-in for the host's ArcObjects library (ESRI.ArcGIS.SystemUI): the command and tool interfaces the host
' stand-in calls on the plug-in's buttons.
Namespace ESRI.ArcGIS.SystemUI

    Public Interface ICommand
        ReadOnly Property Bitmap As System.Drawing.Bitmap
        ReadOnly Property Caption As String
        ReadOnly Property Category As String
        ReadOnly Property Checked As Boolean
        ReadOnly Property Enabled As Boolean
        ReadOnly Property HelpContextID As Integer
        ReadOnly Property HelpFile As String
        ReadOnly Property Message As String
        ReadOnly Property Name As String
        ReadOnly Property Tooltip As String
        Sub OnClick()
        Sub OnCreate(ByVal hook As Object)
    End Interface

    ''' <summary>A command that takes the map view's mouse; X, Y are device pixels of the map view.</summary>
    Public Interface ITool
        ''' <summary>Handle of the tool's cursor (0: the host's default).</summary>
        ReadOnly Property Cursor As Integer
        Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Interface

    ''' <summary>A command that shows its own control (a combo box) on a toolbar; hWnd is the control's window handle.</summary>
    Public Interface IToolControl
        ReadOnly Property hWnd As Integer
    End Interface

End Namespace
