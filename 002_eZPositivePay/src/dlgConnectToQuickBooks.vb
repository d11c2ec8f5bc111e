' Modal dialog that takes its title and header label colors from application configuration after
' designer setup, and closes with a Cancel result for whoever showed it.
Imports VelvoTix.CommonClasses.Logger

Public Class dlgConnectToQuickBooks

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        InitializeConfig()
    End Sub

    ''' <summary>
    ''' Must run after InitializeComponent, since lblForm exists only once the designer code has
    ''' built it.
    ''' </summary>
    Public Sub InitializeConfig()
        log.Debug(My.Application.Info.ProductName & "Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
        Me.Text = AppConfig.GPPImpConfig.ServiceName & "- QuickBooks Connect"
        ' Each configured color is one packed ARGB integer, which Color.FromArgb unpacks.
        lblForm.BackColor = Color.FromArgb(AppConfig.GFIConfig.FormLblBGColor)
        lblForm.ForeColor = Color.FromArgb(AppConfig.GFIConfig.FormLblFontColor)
        log.Debug(My.Application.Info.ProductName & My.Application.Info.ProductName & "Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, _
                                            ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Setting the result before closing lets a ShowDialog caller read Cancel.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnConnect_Click(ByVal sender As System.Object, _
                                              ByVal e As System.EventArgs) Handles btnConnect.Click
    End Sub

End Class
