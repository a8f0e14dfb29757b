''' <summary>
''' Login dialog of a database (handed in through Tag): user and password, prefilled from the
''' database; OK writes them back to DbUsr and DbPwd for the retry of the connection.
''' </summary>
Public Class ElriMexDatabaseLogin
    Inherits Form

    Friend WithEvents TxtUser As New TextBox
    Friend WithEvents TxtPassword As New TextBox
    Friend WithEvents BtnOk As New Button
    Friend WithEvents BtnCancel As New Button

    ''' <summary>
    ''' The table has labels in column 0 and text boxes in column 1, with the buttons in row 2.
    ''' BtnOk gets no DialogResult here, so the form closes only once its click handler has written
    ''' the values back.
    ''' </summary>
    Public Sub New()
        Dim aTable As New TableLayoutPanel
        aTable.Dock = DockStyle.Fill
        aTable.ColumnCount = 2
        aTable.Controls.Add(New Label With {.Text = "User", .AutoSize = True}, 0, 0)
        aTable.Controls.Add(TxtUser, 1, 0)
        aTable.Controls.Add(New Label With {.Text = "Password", .AutoSize = True}, 0, 1)
        aTable.Controls.Add(TxtPassword, 1, 1)
        aTable.Controls.Add(BtnOk, 0, 2)
        aTable.Controls.Add(BtnCancel, 1, 2)
        TxtUser.Width = 200
        TxtPassword.Width = 200
        TxtPassword.UseSystemPasswordChar = True
        BtnOk.Text = "OK"
        BtnCancel.Text = "Cancel"
        BtnCancel.DialogResult = DialogResult.Cancel
        Me.AcceptButton = BtnOk
        Me.CancelButton = BtnCancel
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ShowInTaskbar = False
        Me.ClientSize = New Size(300, 100)
        Me.Controls.Add(aTable)
    End Sub

    ''' <summary>
    ''' Tag must already hold an ElriMexDatabase when the form loads. The title names that database,
    ''' and both boxes start with its stored user and password.
    ''' </summary>
    Private Sub ElriMexDatabaseLogin_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim aDatabase As ElriMexDatabase = CType(Me.Tag, ElriMexDatabase)
        Me.Text = gElriMex.GetResTitle("dlgTitel_DbCnn_Open", aDatabase.Name)
        TxtUser.Text = aDatabase.DbUsr
        TxtPassword.Text = aDatabase.DbPwd
    End Sub

    ''' <summary>
    ''' The values are copied into the database before DialogResult becomes OK, so the caller reads
    ''' them after ShowDialog returns. Cancel closes the form without touching DbUsr or DbPwd.
    ''' </summary>
    Private Sub BtnOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnOk.Click
        Dim aDatabase As ElriMexDatabase = CType(Me.Tag, ElriMexDatabase)
        aDatabase.DbUsr = TxtUser.Text
        aDatabase.DbPwd = TxtPassword.Text
        Me.DialogResult = DialogResult.OK
    End Sub
End Class
