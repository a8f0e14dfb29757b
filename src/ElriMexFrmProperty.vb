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
        If PGrid.SelectedGridItem IsNot Nothing Then mOldValue = PGrid.SelectedGridItem.Value
        BtnApply.Enabled = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ShowDialog()
    End Sub

    ''' <summary>Mono's grid hands the new value as OldValue: the value an item had when selected is kept here.</summary>
    Private mOldValue As Object

    Private Sub PGrid_SelectedGridItemChanged(ByVal s As Object, ByVal e As SelectedGridItemChangedEventArgs) Handles PGrid.SelectedGridItemChanged
        If e.NewSelection IsNot Nothing Then mOldValue = e.NewSelection.Value
    End Sub

    Private Sub PGrid_PropertyValueChanged(ByVal s As Object, ByVal e As PropertyValueChangedEventArgs) Handles PGrid.PropertyValueChanged
        mPropSet.OnPropertyValueChanged(s, New PropertyValueChangedEventArgs(e.ChangedItem, mOldValue))
        mOldValue = e.ChangedItem.Value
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
        ' The keyword overload: Mono's overload with a HelpNavigator does nothing.
        Help.ShowHelp(Me, String.Format("file://{0}", gElriMex.GetResHelp), mPropSet.HlpKeyword)
    End Sub
End Class
