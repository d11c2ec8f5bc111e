' Shows the active entries of a groups table in a picker and returns the chosen GroupID to the
' caller. The constructor fills the picker before display, OK stores the selected value and closes
' with DialogResult.OK, and Cancel stores -1 and closes with DialogResult.Cancel.
Imports VelvoTix.CommonClasses.Configuration
Imports System.Reflection
Imports VelvoTix.CommonClasses

Public Class Dlg_CompanySel
    Private _GroupID As Integer
    ''' <summary>
    ''' The property is a String over an Integer field, so a set value must convert to a number, and
    ''' it reads back as digits.
    ''' </summary>
    Public Property GroupID() As String
        Get
            Return _GroupID
        End Get
        Set(ByVal value As String)
            _GroupID = value
        End Set
    End Property

    Public Sub New(ByVal tb_datamaps As DataMap.DMGroupsDataTable)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        InitializeConfig(tb_datamaps)


    End Sub


#Region " Specific Subs and Functions "

    Private Sub InitializeConfig(ByVal tb_datamaps As DataMap.DMGroupsDataTable)
        log.Debug("Enter:" & MethodInfo.GetCurrentMethod().Name)

        'Manage Branding 
        Dim myProductConfig As FIBrandingConfig = ReadFIBrandingConfigFromFile(My.Application.Info.DirectoryPath)
        Me.FormLbl.BackColor = Color.FromArgb(myProductConfig.FormLblBGColor)
        Me.FormLbl.ForeColor = Color.FromArgb(myProductConfig.FormLblFontColor)

        'Add view only active data maps 
        Dim mDataView As New DataView(tb_datamaps)
        ' Only rows whose Active column is True appear, and the table passed in is left
        ' unfiltered.
        mDataView.RowFilter = "Active = True"

        Me.lblAliasPnl.BackColor = Color.FromArgb(myProductConfig.SectionLblBGColor)
        Me.lblAliasPnl.ForeColor = Color.FromArgb(myProductConfig.SectionLblFontColor)

        Me.ucAliasFile.DataSource = mDataView
        Me.ucAliasFile.DisplayMember = "DisplayName"
        ' Because GroupID is the value member, the picker's Value is the selected row's GroupID.
        Me.ucAliasFile.ValueMember = "GroupID"

        log.Debug("Exit:" & MethodInfo.GetCurrentMethod().Name)
    End Sub
#End Region

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ' With no selection, the dialog warns and stays open, leaving GroupID unchanged.
        If ucAliasFile.Value Is Nothing Then
            MsgBox("Please select a company file.", MsgBoxStyle.Exclamation, "Require Data Missing")
            Exit Sub
        End If

        GroupID = ucAliasFile.Value
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        ' After a cancel, the -1 is stored as an integer, so GroupID reads "-1".
        GroupID = -1
        Me.Close()
    End Sub
End Class
