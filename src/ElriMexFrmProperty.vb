''' <summary>
''' Property form of the extension, a database, a project or a query: a property grid on an
''' ICPropertySet with OK, Cancel, Apply and Help. Apply and OK write the grid through
''' ICPropertySet.Apply; Apply is enabled only while the set reports a change.
''' </summary>
Public Class ElriMexFrmProperty
    Inherits Form

    Friend WithEvents PGrid As New PropertyGrid
    Friend WithEvents BtnOk As New Button
    Friend WithEvents BtnCancel As New Button
    Friend WithEvents BtnApply As New Button
    Friend WithEvents BtnHelp As New Button
    Private mPropSet As AGS.CPropertyUI.ICPropertySet

    Public Sub New()
        Dim aPanel As New FlowLayoutPanel
        aPanel.Dock = DockStyle.Bottom
        aPanel.FlowDirection = FlowDirection.RightToLeft
        aPanel.Height = 34
        BtnOk.Text = "OK"
        BtnCancel.Text = "Cancel"
        BtnApply.Text = "Apply"
        BtnHelp.Text = "Help"
        BtnCancel.DialogResult = DialogResult.Cancel
        aPanel.Controls.AddRange(New Control() {BtnHelp, BtnApply, BtnCancel, BtnOk})
        PGrid.Dock = DockStyle.Fill
        Me.CancelButton = BtnCancel
        Me.ShowInTaskbar = False
        Me.ClientSize = New Size(420, 460)
        Me.Controls.Add(PGrid)
        Me.Controls.Add(aPanel)
    End Sub

    ''' <summary>Shows the set in the grid; the form is shown modal.</summary>
    Friend Sub ShowPropSet(ByVal aPropSet As AGS.CPropertyUI.ICPropertySet)
        mPropSet = aPropSet
        Me.Text = aPropSet.ObjTitle
        PGrid.SelectedObject = aPropSet
        BtnApply.Enabled = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ShowDialog()
    End Sub

    Private Sub PGrid_PropertyValueChanged(ByVal s As Object, ByVal e As PropertyValueChangedEventArgs) Handles PGrid.PropertyValueChanged
        mPropSet.OnPropertyValueChanged(s, e)
        BtnApply.Enabled = mPropSet.IsChanged
    End Sub

    Private Sub BtnApply_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnApply.Click
        mPropSet.Apply()
        PGrid.Refresh()
        BtnApply.Enabled = mPropSet.IsChanged
    End Sub

    Private Sub BtnOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnOk.Click
        If mPropSet.IsChanged Then mPropSet.Apply()
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub BtnHelp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnHelp.Click
        Help.ShowHelp(Me, String.Format("file://{0}", gElriMex.GetResHelp), HelpNavigator.KeywordIndex, mPropSet.HlpKeyword)
    End Sub
End Class
