' Shows the mapper's mapping-file table in a grid sorted by GroupID, with colors taken from a
' branding configuration read at construction. Cancel confirms before discarding pending edits in
' either of the mapper's tables. Save persists the file table through the mapper. Both buttons
' hide the form rather than closing it.
Imports System.Reflection
Imports VelvoTix.CommonClasses
Public Class DataFilesForm
    Dim p_DataChanged As Boolean
    Private p_DataMap As DataMapper
    Dim p_init As Boolean = False


    ''' <summary>
    ''' InitializeConfig must run after InitializeComponent and after p_DataMap is set, because it
    ''' colors designer controls and binds the grid to the mapper's table.
    ''' </summary>
    Public Sub New(ByRef iDataMapper As DataMapper)
        Logger.log.Debug("Enter:" + MethodBase.GetCurrentMethod.Name)
        ' This call is required by the designer.
        InitializeComponent()
        p_DataMap = iDataMapper
        InitializeConfig()
        Logger.log.Debug("Exit:" + MethodBase.GetCurrentMethod.Name)
    End Sub

    Private Sub InitializeConfig()
        Logger.log.Debug("Enter:" + MethodBase.GetCurrentMethod.Name)
        ' Read configuration file to get brand color scheme
        Dim cfgBranding As Configuration.FIBrandingConfig = Configuration.ReadFIBrandingConfigFromFile(My.Application.Info.DirectoryPath)
        FormLbl.BackColor = Color.FromArgb(cfgBranding.FormLblBGColor)
        FormLbl.ForeColor = Color.FromArgb(cfgBranding.FormLblFontColor)
        HelpPanel.BackColor = Color.FromArgb(cfgBranding.FormLblBGColor)
        Pnl_MF.BackColor = Color.FromArgb(cfgBranding.SectionLblBGColor)
        Lbl_MapFiles.ForeColor = Color.FromArgb(cfgBranding.SectionLblFontColor)
        ' The grid is bound to the mapper's own table, so grid edits stay in it as pending row
        ' changes until they are saved or rejected.
        DGV_MappingFiles.DataSource = p_DataMap.DataMapFile_TB
        Dim Sort_Col As DataGridViewColumn = DGV_MappingFiles.Columns("GroupID")
        DGV_MappingFiles.Sort(Sort_Col, System.ComponentModel.ListSortDirection.Ascending)
        DGV_MappingFiles.Refresh()
        Logger.log.Debug("Exit:" + MethodBase.GetCurrentMethod.Name)
    End Sub

    Private Sub CancelBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelBtn.Click
        Logger.log.Debug("Enter:" + MethodBase.GetCurrentMethod.Name)
        ' Or evaluates both GetChanges calls, and each returns Nothing when its table has no
        ' pending changes.
        If p_DataMap.DataMap_TB.GetChanges IsNot Nothing Or p_DataMap.DataMapFile_TB.GetChanges IsNot Nothing Then
            ' Choosing Cancel in the message box keeps every edit and leaves the form open.
            If MsgBox("Mappings have changed.  Your changes will be lost.  Do you want to continue?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                p_DataMap.DataMap_TB.RejectChanges()
                p_DataMap.DataMapFile_TB.RejectChanges()
                Me.Hide()
            End If
        Else
            p_DataMap.DataMap_TB.RejectChanges()
            Me.Hide()
        End If
        Logger.log.Debug("Exit:" + MethodBase.GetCurrentMethod.Name)
    End Sub

    Private Sub SaveBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveBtn.Click
        Logger.log.Debug("Enter:" + MethodBase.GetCurrentMethod.Name)
        ' If SaveDataMapFile throws, Hide is skipped and the form stays visible.
        p_DataMap.SaveDataMapFile()
        Me.Hide()
        Logger.log.Debug("Exit:" + MethodBase.GetCurrentMethod.Name)
    End Sub
End Class
