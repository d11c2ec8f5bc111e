' Shows the mapping-file table of a shared DataMapper in a grid sorted by GroupID, colors its
' header from a branding config file, and saves through that mapper. The constructor must store
' the mapper before InitializeConfig binds the grid to it.
Imports VelvoTix.CommonClasses

Public Class DataMapFiles
    Private p_DataChanged As Boolean
    Private p_DataMap As DataMapper
    Private p_init As Boolean = False

    Public Sub New(ByRef iDataMapper As DataMapper)
        Logger.log.Debug("Enter:" + System.Reflection.MethodBase.GetCurrentMethod().Name)
        InitializeComponent()
        ' Must come before InitializeConfig, which reads p_DataMap to bind the grid.
        p_DataMap = iDataMapper
        InitializeConfig()
        Logger.log.Debug("Exit:" + System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub


    Private Sub InitializeConfig()
        Logger.log.Debug("Enter:" + System.Reflection.MethodBase.GetCurrentMethod().Name)

        Dim tBranding As Configuration.FIBrandingConfig = Configuration.ReadFIBrandingConfigFromFile(My.Application.Info.DirectoryPath)
        ' The config holds colors as packed ARGB integers, which Color.FromArgb converts.
        Pnl_MF.BackColor = Color.FromArgb(tBranding.SectionLblBGColor)
        Lbl_MapFiles.ForeColor = Color.FromArgb(tBranding.SectionLblFontColor)
        DGV_MappingFiles.DataSource = p_DataMap.DataMapFile_TB
        ' The GroupID column comes from the bound table, so this lookup must follow the DataSource
        ' assignment.
        Dim SortCol As DataGridViewColumn = DGV_MappingFiles.Columns("GroupID")
        DGV_MappingFiles.Sort(SortCol, System.ComponentModel.ListSortDirection.Ascending)
        DGV_MappingFiles.Refresh()
        Logger.log.Debug("Exit:" + System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub

    Private Sub SaveBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveBtn.Click
        Logger.log.Debug("Enter:" + System.Reflection.MethodBase.GetCurrentMethod().Name)
        ' Saving is left to the mapper, which owns the table the grid is bound to.
        p_DataMap.SaveDataMapFile()
        Logger.log.Debug("Exit:" + System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub

End Class
