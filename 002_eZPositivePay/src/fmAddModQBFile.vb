' A dialog for adding or editing an entry for an accounting company file: company name,
' description, product version, year and country version. A caller fills it with SetData or
' empties it with ClearData, shows it, and reads the entered values back through GetData. OK runs
' ValidData, which flags every empty required field with the error provider and closes with an OK
' result only when none is empty. Each field's Validating handler runs the same check when focus
' leaves that field. Choosing the online edition as the version disables and clears the year, and
' both year checks then accept an empty year.
Imports System.Windows.Forms
Imports VelvoTix.CommonClasses

Public Class fmAddModQBFile

#Region " Windows Form Designer generated code "

    Private _QBSuccessful As Boolean

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)

        ' ValidData checks all four fields before returning, so every missing field is flagged at
        ' once rather than one per click.
        If ValidData() Then
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Else
            MessageBox.Show("Some required information is missing.  Please complete the form.", "Missing Information")
        End If

        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)

        ' The FormClosing handler blocks any close while DialogResult is Cancel, so Hide is what
        ' removes the dialog from view on this path.
        Me.Hide()
        Me.Close()
        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub

    Private Sub CB_QBVersion_SelectedValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CB_QBVersion.SelectedValueChanged
        Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)

        ' The comparison is exact and case-sensitive, so only this exact item text counts as the
        ' online edition. That edition has no year, so the box is cleared and locked, and the year
        ' checks treat the empty value as valid.
        If CB_QBVersion.Text.Equals("QuickBooks Online Edition") Then
            CB_QBYear.Enabled = False
            CB_QBYear.Text = ""
        Else
            CB_QBYear.Enabled = True
        End If


        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub


    ''' <summary>
    ''' Loads an existing entry into the fields for editing. The filename argument is not placed in
    ''' any control.
    ''' </summary>
    Public Sub SetData(ByVal companyname As String, ByVal description As String, ByVal filename As String, ByVal version As String, ByVal year As String, ByVal country As String)
        Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
        Me.TB_description.Text = description
        Me.TB_CompanyName.Text = companyname

        Me.CB_QBVersion.Text = version
        Me.CB_QBYear.Text = year
        Me.cbCountryVersion.Text = country
        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub

    ''' <summary>
    ''' Blanks every field so the same dialog instance can be reused for a new entry.
    ''' </summary>
    Public Sub ClearData()
        Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
        Me.TB_description.Text = ""
        Me.TB_CompanyName.Text = ""
        Me.CB_QBVersion.Text = ""
        Me.CB_QBYear.Text = ""
        Me.cbCountryVersion.Text = ""
        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub


    ''' <summary>
    ''' Results come back through ByRef parameters. fullfilename is always returned as an empty
    ''' string, and the other values are the raw control text, with no trimming.
    ''' </summary>
    Public Sub GetData(ByRef companyfilename As String, ByRef description As String, ByRef fullfilename As String, ByRef version As String, ByRef year As String, ByRef country As String)
        Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
        description = Me.TB_description.Text
        fullfilename = ""
        version = Me.CB_QBVersion.Text
        year = Me.CB_QBYear.Text
        companyfilename = Me.TB_CompanyName.Text
        country = cbCountryVersion.Text
        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        InitializeConfig()

    End Sub

    ''' <summary>
    ''' The title is the configured service name plus the major and minor application version, so
    ''' version 3.2 gives " v3.2". The colours are ARGB integers read from configuration.
    ''' </summary>
    Private Sub InitializeConfig()
        Me.Text = AppConfig.GPPImpConfig.ServiceName + " v" + My.Application.Info.Version.Major.ToString & "." & My.Application.Info.Version.Minor.ToString

        Me.tsMenu.BackColor = System.Drawing.Color.FromArgb((AppConfig.GFIConfig.FormLblBGColor))
        Me.tsMenu.ForeColor = System.Drawing.Color.FromArgb((AppConfig.GFIConfig.FormLblFontColor))
        Me.lblQBCompany.ForeColor = System.Drawing.Color.FromArgb(AppConfig.GFIConfig.SectionLblFontColor)

    End Sub


#End Region

    ''' <summary>
    ''' Each check either sets or clears its field's marker, so markers left from an earlier failed
    ''' attempt disappear once that field is filled. The result is true only if no check failed.
    ''' </summary>
    Private Function ValidData() As Boolean
        Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
        Dim errorfound As Boolean = False

        If Me.TB_CompanyName.TextLength > 0 Then
            epRequiredData.SetError(Me.TB_CompanyName, "")
        Else
            epRequiredData.SetError(Me.TB_CompanyName, "Company Name Required")
            errorfound = True
        End If

        If Me.CB_QBVersion.Text.Length > 0 Then
            epRequiredData.SetError(Me.CB_QBVersion, "")
        Else
            epRequiredData.SetError(Me.CB_QBVersion, "QuickBooks Version Required")
            errorfound = True
        End If

        ' Example: with the version set to the online edition and the year empty, this branch
        ' passes. If the country is also empty, that check sets errorfound and the method returns
        ' False.
        If Me.CB_QBYear.Text.Length > 0 Or Me.CB_QBVersion.Text.Equals("QuickBooks Online Edition") Then
            epRequiredData.SetError(Me.CB_QBYear, "")
        Else
            epRequiredData.SetError(Me.CB_QBYear, "QuickBooks Year Required")
            errorfound = True
        End If

        If Me.cbCountryVersion.Text.Length > 0 Then
            epRequiredData.SetError(Me.cbCountryVersion, "")
        Else
            epRequiredData.SetError(Me.cbCountryVersion, "QuickBooks Country Version Required")
            errorfound = True
        End If
        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
        Return Not errorfound
    End Function

    Private Sub tsmHowDo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmAddQBHow.Click
        Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
        PPImportUIProcess.ShowHelp("AddQBFile", "HowDoI")
        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)

    End Sub

    Private Sub tsmContext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmAddQBAbout.Click
        Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
        PPImportUIProcess.GotoFISite()
        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub


    Private Sub tsmIndex_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmAddQBHome.Click
        Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
        PPImportUIProcess.ShowHelp("AddQBFile", "Home")
        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub

    Private Sub tsmRegInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmAddQBReg.Click
        Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
        ' fmRegInfo is used through its default instance and opened modelessly, so it stays open
        ' independently of this dialog.
        fmRegInfo.Show()
        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub

    Private Sub tsmAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmAddQBAbout.Click
        Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
        PPImportUIProcess.GotoFISite()
        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub

    Private Sub tsmHelpWindow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmAddQBWindow.Click
        Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
        PPImportUIProcess.ShowHelp("AddQBFile", "Window")
        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub

    ''' <summary>
    ''' The OK path sets DialogResult to OK before calling Close, so that close goes through. A
    ''' close attempted while DialogResult is Cancel is stopped here and the form object stays
    ''' alive.
    ''' </summary>
    Private Sub fmAddModQBFile_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Me.DialogResult = DialogResult.Cancel Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' These Validating handlers repeat the matching ValidData checks for a single field. They only
    ''' set markers and never set e.Cancel, so focus can still leave an empty field.
    ''' </summary>
    Private Sub CB_QBVersion_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles CB_QBVersion.Validating
        If Me.CB_QBVersion.Text.Length > 0 Then
            epRequiredData.SetError(Me.CB_QBVersion, "")
        Else
            epRequiredData.SetError(Me.CB_QBVersion, "QuickBooks Version Required")
        End If
    End Sub

    ''' <summary>
    ''' The year marker is refreshed only when the year box loses focus or ValidData runs. Switching
    ''' the version to the online edition later does not clear it here.
    ''' </summary>
    Private Sub CB_QBYear_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles CB_QBYear.Validating
        If Me.CB_QBYear.Text.Length > 0 Or Me.CB_QBVersion.Text.Equals("QuickBooks Online Edition") Then
            epRequiredData.SetError(Me.CB_QBYear, "")
        Else
            epRequiredData.SetError(Me.CB_QBYear, "QuickBooks Year Required")
        End If
    End Sub

    ''' <summary>
    ''' The country version is required for every product version, with no exception.
    ''' </summary>
    Private Sub cbCountryVersion_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles cbCountryVersion.Validating
        If Me.cbCountryVersion.Text.Length > 0 Then
            epRequiredData.SetError(Me.cbCountryVersion, "")
        Else
            epRequiredData.SetError(Me.cbCountryVersion, "QuickBooks Country Version Required")
        End If
    End Sub

    ''' <summary>
    ''' TextLength counts characters without building a string, so a name made only of spaces still
    ''' passes.
    ''' </summary>
    Private Sub TB_CompanyName_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles TB_CompanyName.Validating
        If Me.TB_CompanyName.TextLength > 0 Then
            epRequiredData.SetError(Me.TB_CompanyName, "")
        Else
            epRequiredData.SetError(Me.TB_CompanyName, "Company Name Required")
        End If
    End Sub

End Class
