''' <summary>
''' Displays the exported checks held in PPImportUIProcess.ExportedChecks in a grid, with the window
''' title taken from the configured service name and label colours taken from configuration. Closing
''' the form hides it rather than disposing it.
''' </summary>
Public Class fmExportedTransactions
    Public Sub New()
        Me.InitializeComponent()
        ' InitializeConfig uses FormLbl and ugCheckData, so it has to run after
        ' InitializeComponent has created those controls.
        Me.InitializeConfig()
    End Sub
    Sub InitializeConfig()
        Me.Text = AppConfig.GPPImpConfig.ServiceName & " - Exported Transactions"
        'setting colors 
        Me.FormLbl.BackColor = Color.FromArgb(AppConfig.GFIConfig.FormLblBGColor)
        Me.FormLbl.ForeColor = Color.FromArgb(AppConfig.GFIConfig.FormLblFontColor)
        ' The grid is bound before the column settings below because band 0's columns come from
        ' this data source. Each column name used below must match a field of that source.
        Me.ugCheckData.DataSource = PPImportUIProcess.ExportedChecks
        Me.ugCheckData.DisplayLayout.Bands(0).Columns("ID").Hidden = True
        Me.ugCheckData.DisplayLayout.Bands(0).Columns("RoutingNumber").Hidden = True


        ' VisiblePosition values 0 to 6 set the left-to-right order: export date and file first,
        ' then account, check date, reference, payee and amount.
        Me.ugCheckData.DisplayLayout.Bands(0).Columns("ExportDate").Header.VisiblePosition = 0
        Me.ugCheckData.DisplayLayout.Bands(0).Columns("ExportDate").Header.Caption = "Export Date"
        Me.ugCheckData.DisplayLayout.Bands(0).Columns("ExportDate").Width = 100

        Me.ugCheckData.DisplayLayout.Bands(0).Columns("ExportFileName").Header.VisiblePosition = 1
        Me.ugCheckData.DisplayLayout.Bands(0).Columns("ExportFileName").Header.Caption = "Export Filename"
        Me.ugCheckData.DisplayLayout.Bands(0).Columns("ExportFileName").Width = 150

        Me.ugCheckData.DisplayLayout.Bands(0).Columns("BankAccount").Header.VisiblePosition = 2
        Me.ugCheckData.DisplayLayout.Bands(0).Columns("BankAccount").Header.Caption = "Account"
        Me.ugCheckData.DisplayLayout.Bands(0).Columns("BankAccount").Width = 75

        Me.ugCheckData.DisplayLayout.Bands(0).Columns("CheckDate").Header.VisiblePosition = 3
        Me.ugCheckData.DisplayLayout.Bands(0).Columns("CheckDate").Header.Caption = "Check Date"
        Me.ugCheckData.DisplayLayout.Bands(0).Columns("CheckDate").Width = 100

        Me.ugCheckData.DisplayLayout.Bands(0).Columns("CheckNumber").Header.VisiblePosition = 4
        Me.ugCheckData.DisplayLayout.Bands(0).Columns("CheckNumber").Header.Caption = "Ref"
        Me.ugCheckData.DisplayLayout.Bands(0).Columns("CheckNumber").Width = 75

        Me.ugCheckData.DisplayLayout.Bands(0).Columns("Payee").Header.VisiblePosition = 5
        Me.ugCheckData.DisplayLayout.Bands(0).Columns("Payee").Width = 150

        Me.ugCheckData.DisplayLayout.Bands(0).Columns("Amount").Header.VisiblePosition = 6
        Me.ugCheckData.DisplayLayout.Bands(0).Columns("Amount").Width = 100
        ' "c" is the .NET currency format string, so amounts use the current culture's currency
        ' symbol and decimals.
        Me.ugCheckData.DisplayLayout.Bands(0).Columns("Amount").Format = "c"

    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        ' Hiding keeps the instance and its configured grid, so the same form can be shown again.
        Me.Hide()
    End Sub
End Class
