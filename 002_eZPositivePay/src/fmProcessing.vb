Public Class fmProcessing

  Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    Me.Text = AppConfig.GPPImpConfig.ServiceName
    ' The configured colours are read as packed 32-bit ARGB integers, so the top byte sets alpha.
    FormLbl.BackColor = Color.FromArgb(AppConfig.GFIConfig.FormLblBGColor)
        FormLbl.ForeColor = Color.FromArgb(AppConfig.GFIConfig.FormLblFontColor)
    End Sub

  Public Sub SetText(iTitle As String, iText As String)
    Me.Text = iTitle
    Me.ProcessingLbl.Text = iText
  End Sub


End Class
