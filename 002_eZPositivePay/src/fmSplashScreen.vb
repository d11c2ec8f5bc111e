Public NotInheritable Class fmSplashScreen

  Private Sub SplashScreen_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
    ' Set up the dialog text at runtime according to the application's assembly information.  
    Dim iConfig As New AppConfig()
    iConfig.GetConfiguration()

    ' Format the version information using the text set into the lblVersion label at design time as the format string.
    lblVersion.Text = System.String.Format(lblVersion.Text, My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build, My.Application.Info.Version.Revision)

    ' Copyright info
    lblCopyright.Text = System.String.Format(lblCopyright.Text, DateTime.Now.Year)
  End Sub

End Class
