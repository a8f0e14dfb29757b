''' <summary>
''' About box of the extension: name, version, copyright and the state and licence of ElriMex.
''' </summary>
Public Class frmXtnInfo
    Inherits Form

    Friend WithEvents LblInfo As New Label
    Friend WithEvents BtnOk As New Button

    Public Sub New()
        LblInfo.Dock = DockStyle.Fill
        LblInfo.Padding = New Padding(10)
        LblInfo.Text = InfoText()
        BtnOk.Text = "OK"
        BtnOk.DialogResult = DialogResult.OK
        BtnOk.Dock = DockStyle.Bottom
        Me.AcceptButton = BtnOk
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.ClientSize = New Size(380, 160)
        Me.Controls.Add(LblInfo)
        Me.Controls.Add(BtnOk)
    End Sub

    ''' <summary>Extension name and version, copyright, then the ElriMex licence text.</summary>
    Friend Shared Function InfoText() As String
        Return String.Format("{0} {1}{2}{3}{2}{2}{4}", ElriMexXtn.ocSettings.AppName, ElriMexXtn.ocSettings.AppVersion, vbCrLf, _
                             ElriMexXtn.ocSettings.Info.Copyright, ElriMex.ocElriMexApplication.getLicenceText)
    End Function
End Class
