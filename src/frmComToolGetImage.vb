''' <summary>
''' Dialog of the get-image tool (handed in through Tag): name of the graphics layer, the layout
''' parameters (scale, page), image type, resolution and compression, and size, anchor and offset
''' of the pictures. OK writes them back to the tool.
''' </summary>
Public Class frmComToolGetImage
    Inherits Form

    Friend Help As New HelpProvider
    ''' <summary>
    ''' Text boxes keyed by the tool's property names. The same keys label the rows and are looked
    ''' up in Load and in OK, so a renamed key must change in all three places.
    ''' </summary>
    Private ReadOnly mBoxes As New Dictionary(Of String, TextBox)
    Private WithEvents CboAnchor As New ComboBox
    Private WithEvents BtnOk As New Button
    Private ReadOnly BtnCancel As New Button
    Private ReadOnly mTable As New TableLayoutPanel

    Public Sub New()
        mTable.Dock = DockStyle.Fill
        mTable.ColumnCount = 2
        mTable.AutoScroll = True
        ' Rows appear in this order, each labelled with its raw key.
        For Each aName As String In {"LyrName", "ParamGlxScale", "ParamGlxPageNo", "ParamImgType", "ParamImgResolution", "ParamImgCompression", "ParamGraSize", "ParamGraXOffset", "ParamGraYOffset"}
            mBoxes(aName) = New TextBox With {.Width = 200}
            AddRow(aName, mBoxes(aName))
        Next
        CboAnchor.DropDownStyle = ComboBoxStyle.DropDownList
        ' Binding the enum's values makes SelectedItem an esriAnchorPointEnum value, which Load
        ' sets and OK casts back.
        CboAnchor.DataSource = [Enum].GetValues(GetType(ESRI.ArcGIS.Carto.esriAnchorPointEnum))
        AddRow("ParamGraAnchorPnt", CboAnchor)
        ' OK has no DialogResult of its own, so the form closes only when BtnOk_Click sets one,
        ' and a failed conversion keeps the dialog open. Through AcceptButton and CancelButton,
        ' Enter triggers OK and Esc cancels.
        BtnOk.Text = "OK"
        BtnCancel.Text = "Cancel"
        BtnCancel.DialogResult = DialogResult.Cancel
        AddRow("", BtnOk)
        mTable.Controls.Add(BtnCancel, 1, mTable.RowCount - 1)
        BtnOk.Dock = DockStyle.Left
        Me.AcceptButton = BtnOk
        Me.CancelButton = BtnCancel
        Me.ClientSize = New Size(360, 360)
        Me.Controls.Add(mTable)
    End Sub

    Private Sub AddRow(ByVal aLabel As String, ByVal aControl As Control)
        ' Grows the table by one row, then puts the label in column 0 and the control in column 1
        ' of that new row.
        mTable.RowCount += 1
        mTable.Controls.Add(New Label With {.Text = aLabel, .AutoSize = True}, 0, mTable.RowCount - 1)
        mTable.Controls.Add(aControl, 1, mTable.RowCount - 1)
    End Sub

    Private Sub frmComToolGetImage_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' The caller must put a ComToolGetImage in Tag before the form loads; any other object
        ' makes CType throw.
        Dim aTool As ElriMexObject.ComToolGetImage = CType(Me.Tag, ElriMexObject.ComToolGetImage)
        ' Falls back to the tool's query name only when LyrName is Nothing.
        mBoxes("LyrName").Text = If(aTool.LyrName, CStr(aTool.QryName))
        ' The numeric properties become text through implicit conversion in the current culture.
        mBoxes("ParamGlxScale").Text = aTool.ParamGlxScale
        mBoxes("ParamGlxPageNo").Text = aTool.ParamGlxPageNo
        mBoxes("ParamImgType").Text = aTool.ParamImgType
        mBoxes("ParamImgResolution").Text = aTool.ParamImgResolution
        mBoxes("ParamImgCompression").Text = aTool.ParamImgCompression
        mBoxes("ParamGraSize").Text = aTool.ParamGraSize
        mBoxes("ParamGraXOffset").Text = aTool.ParamGraXOffset
        mBoxes("ParamGraYOffset").Text = aTool.ParamGraYOffset
        CboAnchor.SelectedItem = aTool.ParamGraAnchorPnt
    End Sub

    Private Sub BtnOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnOk.Click
        Dim aTool As ElriMexObject.ComToolGetImage = CType(Me.Tag, ElriMexObject.ComToolGetImage)
        Try
            aTool.LyrName = mBoxes("LyrName").Text
            aTool.ParamGlxScale = mBoxes("ParamGlxScale").Text
            ' CInt throws InvalidCastException on text that is not a number and rounds decimals to
            ' even, so "2.5" gives 2. Properties assigned before a failing box stay changed: a bad
            ' resolution still leaves the new layer name, scale, page and type on the tool.
            aTool.ParamGlxPageNo = CInt(mBoxes("ParamGlxPageNo").Text)
            aTool.ParamImgType = CInt(mBoxes("ParamImgType").Text)
            aTool.ParamImgResolution = CInt(mBoxes("ParamImgResolution").Text)
            aTool.ParamImgCompression = CInt(mBoxes("ParamImgCompression").Text)
            ' CDbl reads the text with the current culture's separators.
            aTool.ParamGraSize = CDbl(mBoxes("ParamGraSize").Text)
            aTool.ParamGraXOffset = CDbl(mBoxes("ParamGraXOffset").Text)
            aTool.ParamGraYOffset = CDbl(mBoxes("ParamGraYOffset").Text)
            aTool.ParamGraAnchorPnt = CType(CboAnchor.SelectedItem, ESRI.ArcGIS.Carto.esriAnchorPointEnum)
            Me.DialogResult = DialogResult.OK
        Catch ex As InvalidCastException
            ' Shows the conversion message and leaves the dialog open for correction.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, Me.Text)
        End Try
    End Sub
End Class
