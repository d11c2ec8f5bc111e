''' <summary>
''' Shows processing-status rows in a grid bound through AcctSource, with Close disabled until the
''' caller calls EnableCloseBtn. After changing the list it passed in, the caller calls RefreshGrid.
''' Close sets OK and hides the form instead of disposing it.
''' </summary>
Public Class dlgProcessingAccounts
    ''' <summary>
    ''' Skips InitializeConfig, so the caption and label colors keep their designer defaults on this
    ''' path.
    ''' </summary>
    Public Sub New(processList As List(Of ProcessingStatus), newTitle As String)
        InitializeComponent()
        title.Text = newTitle
        AcctSource.DataSource = processList
        ugAccounts.DataSource = AcctSource
        btnClose.Enabled = False
    End Sub

    Public Sub New()
        InitializeComponent()
        InitializeConfig()
    End Sub


    Private Sub InitializeConfig()
        Dim config = New AppConfig
        Me.Text = AppConfig.GPPImpConfig.ServiceName
        Me.title.BackColor = Color.FromArgb(AppConfig.GFIConfig.FormLblBGColor)
        Me.title.ForeColor = Color.FromArgb(AppConfig.GFIConfig.FormLblFontColor)
        ' Replaces the caption set above and appends the four-part assembly version.
        Me.Text = AppConfig.GPPImpConfig.ServiceName & " - " & My.Application.Info.Version.Major.ToString & "." & My.Application.Info.Version.Minor.ToString & "." & My.Application.Info.Version.Build.ToString & "." & My.Application.Info.Version.Revision.ToString
    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        DialogResult = DialogResult.OK
        Hide()
    End Sub

    Public Sub EnableCloseBtn(ByVal newTitle As String)
        Me.title.Text = newTitle
        btnClose.Enabled = True
    End Sub

    Public Sub RefreshGrid()
        ' A plain List raises no change notifications, so the grid only shows updated statuses
        ' after this repaint.
        ugAccounts.Refresh()
    End Sub
End Class
