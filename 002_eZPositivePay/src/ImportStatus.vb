Public Class ImportStatus

    Sub New(attCnt As Integer, impCnt As Integer, errCnt As Integer)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        InitializeConfig()

        ErrLbl.Text = errCnt.ToString()
        AttemptLbl.Text = attCnt.ToString()
        ImportLbl.Text = impCnt.ToString()

    End Sub

    Private Sub InitializeConfig()
        Dim _appConfig As New AppConfig

        'Set text of form to service name from configurations
        Me.Text = AppConfig.GPPImpConfig.ServiceName

        'Repaint settings
        FormLbl.BackColor = Color.FromArgb(AppConfig.GFIConfig.FormLblBGColor)
        ' FromArgb reads the setting as a packed ARGB integer, so a zero alpha byte draws
        ' transparent.
        FormLbl.ForeColor = Color.FromArgb(AppConfig.GFIConfig.FormLblFontColor)
        ' Only the successful-imports row takes the section colour.
        Label3.ForeColor = Color.FromArgb(AppConfig.GFIConfig.SectionLblFontColor)
        ImportLbl.ForeColor = Color.FromArgb(AppConfig.GFIConfig.SectionLblFontColor)
    End Sub

    Private Sub CloseBtn_Click(sender As Object, e As EventArgs) Handles CloseBtn.Click

        'Close window
        If CloseBtn.Text = "Cancel" Then
            ' Setting DialogResult on a modal dialog hides it and returns Cancel to ShowDialog.
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Else
            Me.Close()
        End If
    End Sub


End Class
