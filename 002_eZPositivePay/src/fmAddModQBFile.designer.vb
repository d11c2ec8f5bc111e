<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fmAddModQBFile
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim Appearance1 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(fmAddModQBFile))
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TB_description = New System.Windows.Forms.TextBox()
        Me.CB_QBYear = New System.Windows.Forms.ComboBox()
        Me.CB_QBVersion = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TB_CompanyName = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.spMain = New System.Windows.Forms.SplitContainer()
        Me.upKey = New Infragistics.Win.Misc.UltraPanel()
        Me.lblQBCompany = New System.Windows.Forms.Label()
        Me.cbCountryVersion = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.AccessLbl = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.tsMenu = New System.Windows.Forms.ToolStrip()
        Me.ToolStripLabel2 = New System.Windows.Forms.ToolStripLabel()
        Me.ToolStripDropDownButton1 = New System.Windows.Forms.ToolStripDropDownButton()
        Me.tsmAddQBHome = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmAddQBWindow = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmAddQBHow = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsmAddQBReg = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsmAddQBAudit = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsmAddQBAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.epRequiredData = New System.Windows.Forms.ErrorProvider(Me.components)
        CType(Me.spMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.spMain.Panel1.SuspendLayout()
        Me.spMain.Panel2.SuspendLayout()
        Me.spMain.SuspendLayout()
        Me.upKey.ClientArea.SuspendLayout()
        Me.upKey.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.tsMenu.SuspendLayout()
        CType(Me.epRequiredData, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.OK_Button.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OK_Button.Location = New System.Drawing.Point(145, 10)
        Me.OK_Button.Margin = New System.Windows.Forms.Padding(50, 3, 50, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(75, 23)
        Me.OK_Button.TabIndex = 6
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Cancel_Button.CausesValidation = False
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Cancel_Button.Location = New System.Drawing.Point(320, 10)
        Me.Cancel_Button.Margin = New System.Windows.Forms.Padding(50, 3, 3, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(75, 23)
        Me.Cancel_Button.TabIndex = 7
        Me.Cancel_Button.Text = "Cancel"
        '
        'Label2
        '
        Me.Label2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(4, 228)
        Me.Label2.Margin = New System.Windows.Forms.Padding(12, 0, 3, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Padding = New System.Windows.Forms.Padding(22, 0, 0, 0)
        Me.Label2.Size = New System.Drawing.Size(86, 13)
        Me.Label2.TabIndex = 9999
        Me.Label2.Text = "Description:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TB_description
        '
        Me.TB_description.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.TB_description.BackColor = System.Drawing.SystemColors.Window
        Me.TB_description.CausesValidation = False
        Me.TB_description.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TB_description.Location = New System.Drawing.Point(134, 224)
        Me.TB_description.Name = "TB_description"
        Me.TB_description.Size = New System.Drawing.Size(272, 21)
        Me.TB_description.TabIndex = 2
        '
        'CB_QBYear
        '
        Me.CB_QBYear.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CB_QBYear.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.CB_QBYear.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.CB_QBYear.BackColor = System.Drawing.SystemColors.Window
        Me.CB_QBYear.CausesValidation = False
        Me.CB_QBYear.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CB_QBYear.FormattingEnabled = True
        Me.CB_QBYear.Items.AddRange(New Object() {"2024", "2023", "2022", "2021", "2020"})
        Me.CB_QBYear.Location = New System.Drawing.Point(134, 287)
        Me.CB_QBYear.Name = "CB_QBYear"
        Me.CB_QBYear.Size = New System.Drawing.Size(104, 21)
        Me.CB_QBYear.TabIndex = 4
        '
        'CB_QBVersion
        '
        Me.CB_QBVersion.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CB_QBVersion.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.CB_QBVersion.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.CB_QBVersion.BackColor = System.Drawing.SystemColors.Window
        Me.CB_QBVersion.CausesValidation = False
        Me.CB_QBVersion.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CB_QBVersion.FormattingEnabled = True
        Me.CB_QBVersion.Items.AddRange(New Object() {"QuickBooks Pro", "QuickBooks Premier", "QuickBooks Online Edition", "QuickBooks Enterprise"})
        Me.CB_QBVersion.Location = New System.Drawing.Point(134, 255)
        Me.CB_QBVersion.Name = "CB_QBVersion"
        Me.CB_QBVersion.Size = New System.Drawing.Size(272, 21)
        Me.CB_QBVersion.TabIndex = 3
        '
        'Label4
        '
        Me.Label4.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label4.AutoSize = True
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(4, 290)
        Me.Label4.Name = "Label4"
        Me.Label4.Padding = New System.Windows.Forms.Padding(22, 0, 0, 0)
        Me.Label4.Size = New System.Drawing.Size(112, 13)
        Me.Label4.TabIndex = 9999
        Me.Label4.Text = "QuickBooks Year:"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(4, 258)
        Me.Label3.Name = "Label3"
        Me.Label3.Padding = New System.Windows.Forms.Padding(22, 0, 0, 0)
        Me.Label3.Size = New System.Drawing.Size(125, 13)
        Me.Label3.TabIndex = 9999
        Me.Label3.Text = "QuickBooks Version:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TB_CompanyName
        '
        Me.TB_CompanyName.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.TB_CompanyName.BackColor = System.Drawing.SystemColors.Window
        Me.TB_CompanyName.CausesValidation = False
        Me.TB_CompanyName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TB_CompanyName.Location = New System.Drawing.Point(134, 195)
        Me.TB_CompanyName.Name = "TB_CompanyName"
        Me.TB_CompanyName.Size = New System.Drawing.Size(273, 21)
        Me.TB_CompanyName.TabIndex = 1
        '
        'Label6
        '
        Me.Label6.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label6.AutoSize = True
        Me.Label6.BackColor = System.Drawing.Color.Transparent
        Me.Label6.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(4, 198)
        Me.Label6.Margin = New System.Windows.Forms.Padding(12, 0, 3, 0)
        Me.Label6.Name = "Label6"
        Me.Label6.Padding = New System.Windows.Forms.Padding(22, 0, 0, 0)
        Me.Label6.Size = New System.Drawing.Size(108, 13)
        Me.Label6.TabIndex = 9999
        Me.Label6.Text = "Company Name:"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'spMain
        '
        Me.spMain.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.spMain.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.spMain.IsSplitterFixed = True
        Me.spMain.Location = New System.Drawing.Point(0, 32)
        Me.spMain.Name = "spMain"
        Me.spMain.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'spMain.Panel1
        '
        Me.spMain.Panel1.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.spMain.Panel1.Controls.Add(Me.upKey)
        Me.spMain.Panel1.Padding = New System.Windows.Forms.Padding(10)
        '
        'spMain.Panel2
        '
        Me.spMain.Panel2.Controls.Add(Me.TableLayoutPanel1)
        Me.spMain.Panel2MinSize = 44
        Me.spMain.Size = New System.Drawing.Size(541, 433)
        Me.spMain.SplitterDistance = 388
        Me.spMain.SplitterWidth = 1
        Me.spMain.TabIndex = 100
        '
        'upKey
        '
        Appearance1.BackColor = System.Drawing.Color.White
        Appearance1.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Appearance1.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Me.upKey.Appearance = Appearance1
        Me.upKey.BorderStyle = Infragistics.Win.UIElementBorderStyle.WindowsVista
        '
        'upKey.ClientArea
        '
        Me.upKey.ClientArea.Controls.Add(Me.lblQBCompany)
        Me.upKey.ClientArea.Controls.Add(Me.cbCountryVersion)
        Me.upKey.ClientArea.Controls.Add(Me.Label1)
        Me.upKey.ClientArea.Controls.Add(Me.AccessLbl)
        Me.upKey.ClientArea.Controls.Add(Me.Label6)
        Me.upKey.ClientArea.Controls.Add(Me.TB_description)
        Me.upKey.ClientArea.Controls.Add(Me.Label4)
        Me.upKey.ClientArea.Controls.Add(Me.TB_CompanyName)
        Me.upKey.ClientArea.Controls.Add(Me.CB_QBYear)
        Me.upKey.ClientArea.Controls.Add(Me.CB_QBVersion)
        Me.upKey.ClientArea.Controls.Add(Me.Label3)
        Me.upKey.ClientArea.Controls.Add(Me.Label2)
        Me.upKey.Dock = System.Windows.Forms.DockStyle.Fill
        Me.upKey.Location = New System.Drawing.Point(10, 10)
        Me.upKey.Name = "upKey"
        Me.upKey.Size = New System.Drawing.Size(521, 368)
        Me.upKey.TabIndex = 102
        '
        'lblQBCompany
        '
        Me.lblQBCompany.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblQBCompany.BackColor = System.Drawing.Color.Transparent
        Me.lblQBCompany.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblQBCompany.Location = New System.Drawing.Point(2, 172)
        Me.lblQBCompany.Name = "lblQBCompany"
        Me.lblQBCompany.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.lblQBCompany.Size = New System.Drawing.Size(458, 18)
        Me.lblQBCompany.TabIndex = 9999
        Me.lblQBCompany.Text = "QuickBooks File Information"
        Me.lblQBCompany.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cbCountryVersion
        '
        Me.cbCountryVersion.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cbCountryVersion.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.cbCountryVersion.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.cbCountryVersion.BackColor = System.Drawing.SystemColors.Window
        Me.cbCountryVersion.CausesValidation = False
        Me.cbCountryVersion.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbCountryVersion.FormattingEnabled = True
        Me.cbCountryVersion.Items.AddRange(New Object() {"US", "CA", "UK", "SA"})
        Me.cbCountryVersion.Location = New System.Drawing.Point(134, 317)
        Me.cbCountryVersion.Name = "cbCountryVersion"
        Me.cbCountryVersion.Size = New System.Drawing.Size(104, 21)
        Me.cbCountryVersion.TabIndex = 10002
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(4, 320)
        Me.Label1.Name = "Label1"
        Me.Label1.Padding = New System.Windows.Forms.Padding(22, 0, 0, 0)
        Me.Label1.Size = New System.Drawing.Size(110, 13)
        Me.Label1.TabIndex = 10001
        Me.Label1.Text = "Country Version:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'AccessLbl
        '
        Me.AccessLbl.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AccessLbl.BackColor = System.Drawing.Color.Transparent
        Me.AccessLbl.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AccessLbl.Location = New System.Drawing.Point(0, 2)
        Me.AccessLbl.Name = "AccessLbl"
        Me.AccessLbl.Padding = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.AccessLbl.Size = New System.Drawing.Size(491, 171)
        Me.AccessLbl.TabIndex = 10000
        Me.AccessLbl.Text = resources.GetString("AccessLbl.Text")
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(541, 44)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'tsMenu
        '
        Me.tsMenu.AutoSize = False
        Me.tsMenu.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsMenu.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.tsMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripLabel2, Me.ToolStripDropDownButton1})
        Me.tsMenu.Location = New System.Drawing.Point(0, 0)
        Me.tsMenu.Name = "tsMenu"
        Me.tsMenu.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.tsMenu.Size = New System.Drawing.Size(541, 32)
        Me.tsMenu.TabIndex = 1001
        Me.tsMenu.Text = "ToolStrip1"
        '
        'ToolStripLabel2
        '
        Me.ToolStripLabel2.AutoSize = False
        Me.ToolStripLabel2.BackColor = System.Drawing.Color.Transparent
        Me.ToolStripLabel2.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolStripLabel2.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ToolStripLabel2.Name = "ToolStripLabel2"
        Me.ToolStripLabel2.Padding = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.ToolStripLabel2.Size = New System.Drawing.Size(300, 44)
        Me.ToolStripLabel2.Text = "Setup QuickBooks Access"
        Me.ToolStripLabel2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ToolStripDropDownButton1
        '
        Me.ToolStripDropDownButton1.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ToolStripDropDownButton1.AutoSize = False
        Me.ToolStripDropDownButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolStripDropDownButton1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmAddQBHome, Me.tsmAddQBWindow, Me.tsmAddQBHow, Me.ToolStripSeparator4, Me.tsmAddQBReg, Me.ToolStripSeparator5, Me.tsmAddQBAudit, Me.ToolStripSeparator6, Me.tsmAddQBAbout})
        Me.ToolStripDropDownButton1.Image = CType(resources.GetObject("ToolStripDropDownButton1.Image"), System.Drawing.Image)
        Me.ToolStripDropDownButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripDropDownButton1.Name = "ToolStripDropDownButton1"
        Me.ToolStripDropDownButton1.Size = New System.Drawing.Size(50, 29)
        Me.ToolStripDropDownButton1.Text = "Help"
        Me.ToolStripDropDownButton1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'tsmAddQBHome
        '
        Me.tsmAddQBHome.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsmAddQBHome.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tsmAddQBHome.Name = "tsmAddQBHome"
        Me.tsmAddQBHome.Size = New System.Drawing.Size(164, 22)
        Me.tsmAddQBHome.Text = "Help Home"
        '
        'tsmAddQBWindow
        '
        Me.tsmAddQBWindow.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsmAddQBWindow.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tsmAddQBWindow.Name = "tsmAddQBWindow"
        Me.tsmAddQBWindow.Size = New System.Drawing.Size(164, 22)
        Me.tsmAddQBWindow.Text = "About this Window"
        '
        'tsmAddQBHow
        '
        Me.tsmAddQBHow.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsmAddQBHow.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tsmAddQBHow.Name = "tsmAddQBHow"
        Me.tsmAddQBHow.Size = New System.Drawing.Size(164, 22)
        Me.tsmAddQBHow.Text = "How Do I"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(161, 6)
        '
        'tsmAddQBReg
        '
        Me.tsmAddQBReg.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsmAddQBReg.Name = "tsmAddQBReg"
        Me.tsmAddQBReg.Size = New System.Drawing.Size(164, 22)
        Me.tsmAddQBReg.Text = "Regisgration Info"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(161, 6)
        '
        'tsmAddQBAudit
        '
        Me.tsmAddQBAudit.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsmAddQBAudit.Name = "tsmAddQBAudit"
        Me.tsmAddQBAudit.Size = New System.Drawing.Size(164, 22)
        Me.tsmAddQBAudit.Text = "Audit Log"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(161, 6)
        '
        'tsmAddQBAbout
        '
        Me.tsmAddQBAbout.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsmAddQBAbout.Name = "tsmAddQBAbout"
        Me.tsmAddQBAbout.Size = New System.Drawing.Size(164, 22)
        '
        'epRequiredData
        '
        Me.epRequiredData.ContainerControl = Me
        '
        'fmAddModQBFile
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.CancelButton = Me.Cancel_Button
        Me.CausesValidation = False
        Me.ClientSize = New System.Drawing.Size(541, 465)
        Me.Controls.Add(Me.tsMenu)
        Me.Controls.Add(Me.spMain)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "fmAddModQBFile"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Add / Modify"
        Me.spMain.Panel1.ResumeLayout(False)
        Me.spMain.Panel2.ResumeLayout(False)
        CType(Me.spMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.spMain.ResumeLayout(False)
        Me.upKey.ClientArea.ResumeLayout(False)
        Me.upKey.ClientArea.PerformLayout()
        Me.upKey.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.tsMenu.ResumeLayout(False)
        Me.tsMenu.PerformLayout()
        CType(Me.epRequiredData, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents OK_Button As Button
    Friend WithEvents Cancel_Button As Button
    Friend WithEvents Label2 As Label
    Friend WithEvents TB_description As TextBox
    Friend WithEvents CB_QBYear As ComboBox
    Friend WithEvents CB_QBVersion As ComboBox
    Friend WithEvents Label4 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents TB_CompanyName As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents spMain As SplitContainer
    Friend WithEvents upKey As Infragistics.Win.Misc.UltraPanel
    Friend WithEvents lblQBCompany As Label
    Friend WithEvents AccessLbl As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents cbCountryVersion As ComboBox
    Friend WithEvents tsMenu As ToolStrip
    Friend WithEvents ToolStripLabel2 As ToolStripLabel
    Friend WithEvents ToolStripDropDownButton1 As ToolStripDropDownButton
    Friend WithEvents tsmAddQBHome As ToolStripMenuItem
    Friend WithEvents tsmAddQBWindow As ToolStripMenuItem
    Friend WithEvents tsmAddQBHow As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As ToolStripSeparator
    Friend WithEvents tsmAddQBReg As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As ToolStripSeparator
    Friend WithEvents tsmAddQBAudit As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As ToolStripSeparator
    Friend WithEvents tsmAddQBAbout As ToolStripMenuItem
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents epRequiredData As ErrorProvider
End Class
