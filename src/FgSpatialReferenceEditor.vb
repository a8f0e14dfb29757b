Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' Property editor for an ESRI spatial reference: a small dialog takes an EPSG code or the path of
''' a .prj file (WKT), chosen with "...". The value changes only on OK with a valid entry.
''' </summary>
Public Class FgSpatialReferenceEditor
    Inherits UITypeEditor

    ''' <summary>
    ''' Modal makes the grid show a "..." button for the property that calls EditValue when clicked.
    ''' </summary>
    Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Return UITypeEditorEditStyle.Modal
    End Function

    ''' <summary>
    ''' Returns the given value unless the dialog is closed with OK and its text converts, so Cancel
    ''' or an entry that fails leaves the property as it was.
    ''' </summary>
    Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
        ' Without a provider or editor service the dialog cannot be shown over the grid, so the
        ' value is handed back untouched.
        If provider Is Nothing Then Return value
        Dim service As IWindowsFormsEditorService = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
        If service Is Nothing Then Return value

        Using aForm As New Form, aLabel As New Label, aText As New TextBox, aBrowse As New Button, aOk As New Button, aCancel As New Button
            aForm.Text = "Spatial Reference"
            aForm.FormBorderStyle = FormBorderStyle.FixedDialog
            aForm.MinimizeBox = False : aForm.MaximizeBox = False
            aForm.ClientSize = New Size(400, 90)
            aLabel.SetBounds(8, 8, 384, 16) : aLabel.Text = "EPSG code or .prj file:"
            aText.SetBounds(8, 28, 350, 20)
            ' Only a reference with a positive factory code fills the box; one without, such as
            ' one read from a .prj file, starts empty, and OK on an empty box fails the EPSG
            ' pattern and ends in the message below.
            If TypeOf value Is ISpatialReference AndAlso CType(value, ISpatialReference).FactoryCode > 0 Then aText.Text = CStr(CType(value, ISpatialReference).FactoryCode)
            aBrowse.SetBounds(362, 27, 30, 22) : aBrowse.Text = "..."
            aOk.SetBounds(236, 58, 75, 24) : aOk.Text = "OK" : aOk.DialogResult = DialogResult.OK
            aCancel.SetBounds(317, 58, 75, 24) : aCancel.Text = "Cancel" : aCancel.DialogResult = DialogResult.Cancel
            aForm.Controls.AddRange(New Control() {aLabel, aText, aBrowse, aOk, aCancel})
            aForm.AcceptButton = aOk : aForm.CancelButton = aCancel
            ' The chosen path goes into the text box; because that file exists,
            ' CreateSpatialReference reads it as a .prj file.
            AddHandler aBrowse.Click, Sub()
                                          Using aDlg As New OpenFileDialog
                                              aDlg.Filter = "Projection file (*.prj)|*.prj"
                                              If aDlg.ShowDialog(aForm) = DialogResult.OK Then aText.Text = aDlg.FileName
                                          End Using
                                      End Sub

            If service.ShowDialog(aForm) = DialogResult.OK Then
                Try
                    value = FgSpatialReferenceConverter.CreateSpatialReference(aText.Text)
                Catch ex As Exception
                    ' The dialog is already closed here, so after the message the old value is
                    ' returned and the editor must be opened again.
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation, aForm.Text)
                End Try
            End If
        End Using
        Return value
    End Function
End Class
