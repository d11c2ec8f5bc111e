<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fmRegistration
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(fmRegistration))
        Me.RegistrationEP = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.RegisterLbl = New System.Windows.Forms.Label()
        Me.RegisterBtn = New System.Windows.Forms.Button()
        Me.ExitBtn = New System.Windows.Forms.Button()
        Me.CityTB = New System.Windows.Forms.TextBox()
        Me.Address1TB = New System.Windows.Forms.TextBox()
        Me.ZIPTB = New System.Windows.Forms.TextBox()
        Me.StateCB = New System.Windows.Forms.ComboBox()
        Me.BusinessNameTB = New System.Windows.Forms.TextBox()
        Me.FirstNameTB = New System.Windows.Forms.TextBox()
        Me.PhoneNbrTB = New System.Windows.Forms.TextBox()
        Me.PhoneExtTB = New System.Windows.Forms.TextBox()
        Me.LastNameTB = New System.Windows.Forms.TextBox()
        Me.TitleCB = New System.Windows.Forms.ComboBox()
        Me.CompanyTypeCB = New System.Windows.Forms.ComboBox()
        Me.VerifyEmailTB = New System.Windows.Forms.TextBox()
        Me.EmailTB = New System.Windows.Forms.TextBox()
        Me.spMain = New System.Windows.Forms.SplitContainer()
        Me.UltraPanel1 = New Infragistics.Win.Misc.UltraPanel()
        Me.lblBusinessAddr = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.StateLbl = New System.Windows.Forms.Label()
        Me.CityLbl = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.ZipLbl = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Address2TB = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblBusinessInfo = New System.Windows.Forms.Label()
        Me.llPrivacy = New System.Windows.Forms.LinkLabel()
        Me.tsMenu = New System.Windows.Forms.ToolStrip()
        Me.ToolStripLabel2 = New System.Windows.Forms.ToolStripLabel()
        Me.ToolStripDropDownButton1 = New System.Windows.Forms.ToolStripDropDownButton()
        Me.tsmRegHome = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmRegWindow = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmRegHow = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsmRegInfo = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsmRegAudit = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsmRegAbout = New System.Windows.Forms.ToolStripMenuItem()
        CType(Me.RegistrationEP, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.spMain.Panel1.SuspendLayout()
        Me.spMain.Panel2.SuspendLayout()
        Me.spMain.SuspendLayout()
        Me.UltraPanel1.ClientArea.SuspendLayout()
        Me.UltraPanel1.SuspendLayout()
        Me.tsMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'RegistrationEP
        '
        Me.RegistrationEP.ContainerControl = Me
        '
        'RegisterLbl
        '
        Me.RegisterLbl.BackColor = System.Drawing.Color.Transparent
        Me.RegisterLbl.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RegisterLbl.Location = New System.Drawing.Point(0, 1)
        Me.RegisterLbl.Name = "RegisterLbl"
        Me.RegisterLbl.Size = New System.Drawing.Size(600, 57)
        Me.RegisterLbl.TabIndex = 20
        '
        'RegisterBtn
        '
        Me.RegisterBtn.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.RegisterBtn.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RegisterBtn.Location = New System.Drawing.Point(141, 9)
        Me.RegisterBtn.Name = "RegisterBtn"
        Me.RegisterBtn.Size = New System.Drawing.Size(75, 23)
        Me.RegisterBtn.TabIndex = 31
        Me.RegisterBtn.Text = "Continue"
        '
        'ExitBtn
        '
        Me.ExitBtn.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.ExitBtn.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ExitBtn.Location = New System.Drawing.Point(386, 13)
        Me.ExitBtn.Name = "ExitBtn"
        Me.ExitBtn.Size = New System.Drawing.Size(75, 23)
        Me.ExitBtn.TabIndex = 32
        Me.ExitBtn.Text = "Exit"
        Me.ExitBtn.UseVisualStyleBackColor = True
        '
        'CityTB
        '
        Me.CityTB.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CityTB.BackColor = System.Drawing.SystemColors.Window
        Me.CityTB.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CityTB.Location = New System.Drawing.Point(113, 379)
        Me.CityTB.MaxLength = 32
        Me.CityTB.Name = "CityTB"
        Me.CityTB.Size = New System.Drawing.Size(106, 21)
        Me.CityTB.TabIndex = 17
        '
        'Address1TB
        '
        Me.Address1TB.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Address1TB.BackColor = System.Drawing.SystemColors.Window
        Me.Address1TB.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Address1TB.Location = New System.Drawing.Point(113, 315)
        Me.Address1TB.MaxLength = 38
        Me.Address1TB.Name = "Address1TB"
        Me.Address1TB.Size = New System.Drawing.Size(450, 21)
        Me.Address1TB.TabIndex = 15
        '
        'ZIPTB
        '
        Me.ZIPTB.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ZIPTB.BackColor = System.Drawing.SystemColors.Window
        Me.ZIPTB.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ZIPTB.Location = New System.Drawing.Point(499, 379)
        Me.ZIPTB.MaxLength = 32
        Me.ZIPTB.Name = "ZIPTB"
        Me.ZIPTB.Size = New System.Drawing.Size(64, 21)
        Me.ZIPTB.TabIndex = 19
        '
        'StateCB
        '
        Me.StateCB.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.StateCB.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.StateCB.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.StateCB.BackColor = System.Drawing.SystemColors.Window
        Me.StateCB.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StateCB.Items.AddRange(New Object() {"AL", "AK", "AZ", "AR", "CA", "CO", "CT", "DE", "DC", "FL", "GA", "GU", "HI", "ID", "IL", "IN", "IA", "KS", "KY", "LA", "ME", "MD", "MA", "MI", "MN", "MS", "MO", "MT", "NE", "NV", "NH", "NJ", "NM", "NY", "NC", "ND", "NI", "OH", "OK", "OR", "PA", "PR", "RI", "SC", "SD", "TN", "TX", "UT", "VI", "VA", "VT", "WA", "WV", "WI", "WY"})
        Me.StateCB.Location = New System.Drawing.Point(346, 379)
        Me.StateCB.MaxLength = 32
        Me.StateCB.Name = "StateCB"
        Me.StateCB.Size = New System.Drawing.Size(50, 21)
        Me.StateCB.TabIndex = 18
        '
        'BusinessNameTB
        '
        Me.BusinessNameTB.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BusinessNameTB.BackColor = System.Drawing.SystemColors.Window
        Me.BusinessNameTB.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BusinessNameTB.Location = New System.Drawing.Point(117, 86)
        Me.BusinessNameTB.MaxLength = 64
        Me.BusinessNameTB.Name = "BusinessNameTB"
        Me.BusinessNameTB.Size = New System.Drawing.Size(446, 21)
        Me.BusinessNameTB.TabIndex = 1
        '
        'FirstNameTB
        '
        Me.FirstNameTB.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FirstNameTB.BackColor = System.Drawing.SystemColors.Window
        Me.FirstNameTB.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FirstNameTB.Location = New System.Drawing.Point(117, 156)
        Me.FirstNameTB.MaxLength = 32
        Me.FirstNameTB.Name = "FirstNameTB"
        Me.FirstNameTB.Size = New System.Drawing.Size(136, 21)
        Me.FirstNameTB.TabIndex = 3
        '
        'PhoneNbrTB
        '
        Me.PhoneNbrTB.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PhoneNbrTB.BackColor = System.Drawing.SystemColors.Window
        Me.PhoneNbrTB.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PhoneNbrTB.Location = New System.Drawing.Point(117, 188)
        Me.PhoneNbrTB.MaxLength = 14
        Me.PhoneNbrTB.Name = "PhoneNbrTB"
        Me.PhoneNbrTB.Size = New System.Drawing.Size(88, 21)
        Me.PhoneNbrTB.TabIndex = 5
        '
        'PhoneExtTB
        '
        Me.PhoneExtTB.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PhoneExtTB.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PhoneExtTB.Location = New System.Drawing.Point(300, 189)
        Me.PhoneExtTB.MaxLength = 14
        Me.PhoneExtTB.Name = "PhoneExtTB"
        Me.PhoneExtTB.Size = New System.Drawing.Size(42, 21)
        Me.PhoneExtTB.TabIndex = 6
        '
        'LastNameTB
        '
        Me.LastNameTB.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LastNameTB.BackColor = System.Drawing.SystemColors.Window
        Me.LastNameTB.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LastNameTB.Location = New System.Drawing.Point(367, 154)
        Me.LastNameTB.MaxLength = 32
        Me.LastNameTB.Name = "LastNameTB"
        Me.LastNameTB.Size = New System.Drawing.Size(196, 21)
        Me.LastNameTB.TabIndex = 4
        '
        'TitleCB
        '
        Me.TitleCB.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TitleCB.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.TitleCB.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.TitleCB.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TitleCB.FormattingEnabled = True
        Me.TitleCB.Items.AddRange(New Object() {"Accountant", "Bookkeeper", "CEO", "CFO", "COO", "Owner", "President", "Other"})
        Me.TitleCB.Location = New System.Drawing.Point(452, 188)
        Me.TitleCB.Name = "TitleCB"
        Me.TitleCB.Size = New System.Drawing.Size(111, 21)
        Me.TitleCB.TabIndex = 7
        '
        'CompanyTypeCB
        '
        Me.CompanyTypeCB.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CompanyTypeCB.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.CompanyTypeCB.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.CompanyTypeCB.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CompanyTypeCB.FormattingEnabled = True
        Me.CompanyTypeCB.Items.AddRange(New Object() {"Accounting", "Agriculture", "Automotive", "Advertising/Marketing", "Bookkeeping", "Business Services", "Computer/High Tech", "Communications/Telcomm", "Construction/Development", "Consulting", "Education", "Entertainment/Recreation", "Fashion", "Finance/Banking/Real Estate", "Internet/Ecommerce", "ISP/Service Provider", "Insurance", "Legal", "Manufacturing", "Medical/Health Care", "Natural Resources", "Non-Profit", "Publishing/Media", "Public Service/Government", "Real Estate", "Restaurant/Food", "Retail", "Transportation", "Travel/Hospitality", "Utilities", "Other"})
        Me.CompanyTypeCB.Location = New System.Drawing.Point(117, 119)
        Me.CompanyTypeCB.Name = "CompanyTypeCB"
        Me.CompanyTypeCB.Size = New System.Drawing.Size(156, 21)
        Me.CompanyTypeCB.TabIndex = 2
        '
        'VerifyEmailTB
        '
        Me.VerifyEmailTB.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.VerifyEmailTB.BackColor = System.Drawing.SystemColors.Window
        Me.VerifyEmailTB.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.VerifyEmailTB.Location = New System.Drawing.Point(117, 257)
        Me.VerifyEmailTB.MaxLength = 64
        Me.VerifyEmailTB.Name = "VerifyEmailTB"
        Me.VerifyEmailTB.Size = New System.Drawing.Size(446, 21)
        Me.VerifyEmailTB.TabIndex = 9
        '
        'EmailTB
        '
        Me.EmailTB.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.EmailTB.BackColor = System.Drawing.SystemColors.Window
        Me.EmailTB.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.EmailTB.Location = New System.Drawing.Point(117, 223)
        Me.EmailTB.MaxLength = 64
        Me.EmailTB.Name = "EmailTB"
        Me.EmailTB.Size = New System.Drawing.Size(446, 21)
        Me.EmailTB.TabIndex = 8
        '
        'spMain
        '
        Me.spMain.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.spMain.IsSplitterFixed = True
        Me.spMain.Location = New System.Drawing.Point(0, 35)
        Me.spMain.Name = "spMain"
        Me.spMain.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'spMain.Panel1
        '
        Me.spMain.Panel1.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.spMain.Panel1.Controls.Add(Me.UltraPanel1)
        Me.spMain.Panel1.Padding = New System.Windows.Forms.Padding(10)
        Me.spMain.Panel1MinSize = 45
        '
        'spMain.Panel2
        '
        Me.spMain.Panel2.Controls.Add(Me.ExitBtn)
        Me.spMain.Panel2.Controls.Add(Me.RegisterBtn)
        Me.spMain.Size = New System.Drawing.Size(625, 487)
        Me.spMain.SplitterDistance = 444
        Me.spMain.SplitterWidth = 1
        Me.spMain.TabIndex = 31
        Me.spMain.TabStop = False
        '
        'UltraPanel1
        '
        Appearance1.BackColor = System.Drawing.SystemColors.ControlLightLight
        Appearance1.BackColor2 = System.Drawing.SystemColors.ControlLight
        Appearance1.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Me.UltraPanel1.Appearance = Appearance1
        Me.UltraPanel1.BorderStyle = Infragistics.Win.UIElementBorderStyle.WindowsVista
        '
        'UltraPanel1.ClientArea
        '
        Me.UltraPanel1.ClientArea.Controls.Add(Me.lblBusinessAddr)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.VerifyEmailTB)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.StateCB)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.RegisterLbl)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.Label15)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.Address1TB)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.ZIPTB)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.EmailTB)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.Label11)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.Label5)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.StateLbl)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.CompanyTypeCB)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.CityLbl)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.Label14)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.CityTB)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.TitleCB)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.ZipLbl)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.Label13)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.Address2TB)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.LastNameTB)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.Label10)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.PhoneExtTB)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.Label6)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.PhoneNbrTB)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.FirstNameTB)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.BusinessNameTB)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.Label3)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.Label2)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.Label1)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.lblBusinessInfo)
        Me.UltraPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UltraPanel1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.UltraPanel1.Location = New System.Drawing.Point(10, 10)
        Me.UltraPanel1.Name = "UltraPanel1"
        Me.UltraPanel1.Size = New System.Drawing.Size(605, 424)
        Me.UltraPanel1.TabIndex = 28
        Me.UltraPanel1.TabStop = False
        '
        'lblBusinessAddr
        '
        Me.lblBusinessAddr.BackColor = System.Drawing.Color.Transparent
        Me.lblBusinessAddr.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBusinessAddr.Location = New System.Drawing.Point(0, 290)
        Me.lblBusinessAddr.Name = "lblBusinessAddr"
        Me.lblBusinessAddr.Padding = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.lblBusinessAddr.Size = New System.Drawing.Size(608, 23)
        Me.lblBusinessAddr.TabIndex = 100
        Me.lblBusinessAddr.Text = "Business Address"
        '
        'Label15
        '
        Me.Label15.BackColor = System.Drawing.Color.Transparent
        Me.Label15.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.Location = New System.Drawing.Point(-1, 250)
        Me.Label15.Name = "Label15"
        Me.Label15.Padding = New System.Windows.Forms.Padding(20, 0, 0, 0)
        Me.Label15.Size = New System.Drawing.Size(100, 32)
        Me.Label15.TabIndex = 55
        Me.Label15.Text = "Verify Email Address:"
        Me.Label15.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label11
        '
        Me.Label11.BackColor = System.Drawing.Color.Transparent
        Me.Label11.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(-1, 315)
        Me.Label11.Name = "Label11"
        Me.Label11.Padding = New System.Windows.Forms.Padding(20, 0, 0, 0)
        Me.Label11.Size = New System.Drawing.Size(100, 23)
        Me.Label11.TabIndex = 24
        Me.Label11.Text = "Street Address:"
        Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.Color.Transparent
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(-1, 221)
        Me.Label5.Name = "Label5"
        Me.Label5.Padding = New System.Windows.Forms.Padding(20, 0, 0, 0)
        Me.Label5.Size = New System.Drawing.Size(100, 23)
        Me.Label5.TabIndex = 54
        Me.Label5.Text = "Email Address:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'StateLbl
        '
        Me.StateLbl.BackColor = System.Drawing.Color.Transparent
        Me.StateLbl.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StateLbl.Location = New System.Drawing.Point(277, 371)
        Me.StateLbl.Name = "StateLbl"
        Me.StateLbl.Size = New System.Drawing.Size(73, 35)
        Me.StateLbl.TabIndex = 31
        Me.StateLbl.Text = "State /" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Providence:"
        Me.StateLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'CityLbl
        '
        Me.CityLbl.BackColor = System.Drawing.Color.Transparent
        Me.CityLbl.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CityLbl.Location = New System.Drawing.Point(1, 378)
        Me.CityLbl.Name = "CityLbl"
        Me.CityLbl.Padding = New System.Windows.Forms.Padding(20, 0, 0, 0)
        Me.CityLbl.Size = New System.Drawing.Size(100, 23)
        Me.CityLbl.TabIndex = 26
        Me.CityLbl.Text = "City:"
        Me.CityLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label14
        '
        Me.Label14.BackColor = System.Drawing.Color.Transparent
        Me.Label14.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.Location = New System.Drawing.Point(-1, 119)
        Me.Label14.Name = "Label14"
        Me.Label14.Padding = New System.Windows.Forms.Padding(20, 0, 0, 0)
        Me.Label14.Size = New System.Drawing.Size(136, 23)
        Me.Label14.TabIndex = 51
        Me.Label14.Text = "Type of Company:"
        '
        'ZipLbl
        '
        Me.ZipLbl.BackColor = System.Drawing.Color.Transparent
        Me.ZipLbl.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ZipLbl.Location = New System.Drawing.Point(433, 368)
        Me.ZipLbl.Name = "ZipLbl"
        Me.ZipLbl.Size = New System.Drawing.Size(91, 42)
        Me.ZipLbl.TabIndex = 27
        Me.ZipLbl.Text = "ZIP / " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Postal Code:"
        Me.ZipLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label13
        '
        Me.Label13.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label13.BackColor = System.Drawing.Color.Transparent
        Me.Label13.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.Location = New System.Drawing.Point(356, 183)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(72, 29)
        Me.Label13.TabIndex = 50
        Me.Label13.Text = "Job Function:"
        Me.Label13.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Address2TB
        '
        Me.Address2TB.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Address2TB.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Address2TB.Location = New System.Drawing.Point(113, 346)
        Me.Address2TB.MaxLength = 38
        Me.Address2TB.Name = "Address2TB"
        Me.Address2TB.Size = New System.Drawing.Size(450, 21)
        Me.Address2TB.TabIndex = 16
        '
        'Label10
        '
        Me.Label10.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label10.BackColor = System.Drawing.Color.Transparent
        Me.Label10.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(287, 152)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(72, 23)
        Me.Label10.TabIndex = 49
        Me.Label10.Text = "Last Name:"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label6
        '
        Me.Label6.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label6.BackColor = System.Drawing.Color.Transparent
        Me.Label6.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(232, 187)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(72, 23)
        Me.Label6.TabIndex = 48
        Me.Label6.Text = "Extension:"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(-1, 186)
        Me.Label3.Name = "Label3"
        Me.Label3.Padding = New System.Windows.Forms.Padding(20, 0, 0, 0)
        Me.Label3.Size = New System.Drawing.Size(114, 25)
        Me.Label3.TabIndex = 47
        Me.Label3.Text = "Phone Number:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(-1, 149)
        Me.Label2.Name = "Label2"
        Me.Label2.Padding = New System.Windows.Forms.Padding(20, 0, 0, 0)
        Me.Label2.Size = New System.Drawing.Size(136, 32)
        Me.Label2.TabIndex = 46
        Me.Label2.Text = "Contact " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "First Name:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(-1, 84)
        Me.Label1.Name = "Label1"
        Me.Label1.Padding = New System.Windows.Forms.Padding(20, 0, 0, 0)
        Me.Label1.Size = New System.Drawing.Size(114, 23)
        Me.Label1.TabIndex = 45
        Me.Label1.Text = "Company Name:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblBusinessInfo
        '
        Me.lblBusinessInfo.BackColor = System.Drawing.Color.Transparent
        Me.lblBusinessInfo.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold)
        Me.lblBusinessInfo.Location = New System.Drawing.Point(-1, 60)
        Me.lblBusinessInfo.Name = "lblBusinessInfo"
        Me.lblBusinessInfo.Padding = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.lblBusinessInfo.Size = New System.Drawing.Size(609, 23)
        Me.lblBusinessInfo.TabIndex = 99
        Me.lblBusinessInfo.Text = "Business Information"
        '
        'llPrivacy
        '
        Me.llPrivacy.ActiveLinkColor = System.Drawing.Color.White
        Me.llPrivacy.AutoSize = True
        Me.llPrivacy.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.llPrivacy.CausesValidation = False
        Me.llPrivacy.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.llPrivacy.LinkColor = System.Drawing.Color.White
        Me.llPrivacy.Location = New System.Drawing.Point(489, 9)
        Me.llPrivacy.Name = "llPrivacy"
        Me.llPrivacy.Size = New System.Drawing.Size(72, 13)
        Me.llPrivacy.TabIndex = 99999
        Me.llPrivacy.TabStop = True
        Me.llPrivacy.Text = "Privacy Policy"
        '
        'tsMenu
        '
        Me.tsMenu.AutoSize = False
        Me.tsMenu.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripLabel2, Me.ToolStripDropDownButton1})
        Me.tsMenu.Location = New System.Drawing.Point(0, 0)
        Me.tsMenu.Name = "tsMenu"
        Me.tsMenu.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.tsMenu.Size = New System.Drawing.Size(625, 32)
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
        Me.ToolStripLabel2.Text = "Register Business"
        Me.ToolStripLabel2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ToolStripDropDownButton1
        '
        Me.ToolStripDropDownButton1.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ToolStripDropDownButton1.AutoSize = False
        Me.ToolStripDropDownButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolStripDropDownButton1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmRegHome, Me.tsmRegWindow, Me.tsmRegHow, Me.ToolStripSeparator4, Me.tsmRegInfo, Me.ToolStripSeparator5, Me.tsmRegAudit, Me.ToolStripSeparator6, Me.tsmRegAbout})
        Me.ToolStripDropDownButton1.Image = CType(resources.GetObject("ToolStripDropDownButton1.Image"), System.Drawing.Image)
        Me.ToolStripDropDownButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripDropDownButton1.Name = "ToolStripDropDownButton1"
        Me.ToolStripDropDownButton1.Size = New System.Drawing.Size(50, 29)
        Me.ToolStripDropDownButton1.Text = "Help"
        Me.ToolStripDropDownButton1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'tsmRegHome
        '
        Me.tsmRegHome.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsmRegHome.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tsmRegHome.Name = "tsmRegHome"
        Me.tsmRegHome.Size = New System.Drawing.Size(210, 22)
        Me.tsmRegHome.Text = "Help Home"
        '
        'tsmRegWindow
        '
        Me.tsmRegWindow.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsmRegWindow.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tsmRegWindow.Name = "tsmRegWindow"
        Me.tsmRegWindow.Size = New System.Drawing.Size(210, 22)
        Me.tsmRegWindow.Text = "About this Window"
        '
        'tsmRegHow
        '
        Me.tsmRegHow.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsmRegHow.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tsmRegHow.Name = "tsmRegHow"
        Me.tsmRegHow.Size = New System.Drawing.Size(210, 22)
        Me.tsmRegHow.Text = "How Do I"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(207, 6)
        '
        'tsmRegInfo
        '
        Me.tsmRegInfo.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsmRegInfo.Enabled = False
        Me.tsmRegInfo.Name = "tsmRegInfo"
        Me.tsmRegInfo.Size = New System.Drawing.Size(210, 22)
        Me.tsmRegInfo.Text = "Regisgration Info"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(207, 6)
        '
        'tsmRegAudit
        '
        Me.tsmRegAudit.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsmRegAudit.Enabled = False
        Me.tsmRegAudit.Name = "tsmRegAudit"
        Me.tsmRegAudit.Size = New System.Drawing.Size(210, 22)
        Me.tsmRegAudit.Text = "Audit Log"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(207, 6)
        '
        'tsmRegAbout
        '
        Me.tsmRegAbout.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsmRegAbout.Name = "tsmRegAbout"
        Me.tsmRegAbout.Size = New System.Drawing.Size(210, 22)
        Me.tsmRegAbout.Text = "About " & AppConfig.GPPImpConfig.ServiceName
        '
        'fmRegistration
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.ClientSize = New System.Drawing.Size(625, 522)
        Me.Controls.Add(Me.tsMenu)
        Me.Controls.Add(Me.llPrivacy)
        Me.Controls.Add(Me.spMain)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "fmRegistration"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Register"
        CType(Me.RegistrationEP, System.ComponentModel.ISupportInitialize).EndInit()
        Me.spMain.Panel1.ResumeLayout(False)
        Me.spMain.Panel2.ResumeLayout(False)
        Me.spMain.ResumeLayout(False)
        Me.UltraPanel1.ClientArea.ResumeLayout(False)
        Me.UltraPanel1.ClientArea.PerformLayout()
        Me.UltraPanel1.ResumeLayout(False)
        Me.tsMenu.ResumeLayout(False)
        Me.tsMenu.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents RegistrationEP As ErrorProvider
    Friend WithEvents RegisterLbl As Label
    Friend WithEvents spMain As SplitContainer
    Friend WithEvents ExitBtn As Button
    Friend WithEvents RegisterBtn As Button
    Friend WithEvents llPrivacy As LinkLabel
    Friend WithEvents lblBusinessAddr As Label
    Friend WithEvents StateCB As ComboBox
    Friend WithEvents Address1TB As TextBox
    Friend WithEvents ZIPTB As TextBox
    Friend WithEvents Label11 As Label
    Friend WithEvents StateLbl As Label
    Friend WithEvents CityLbl As Label
    Friend WithEvents CityTB As TextBox
    Friend WithEvents ZipLbl As Label
    Friend WithEvents UltraPanel1 As Infragistics.Win.Misc.UltraPanel
    Friend WithEvents VerifyEmailTB As TextBox
    Friend WithEvents Label15 As Label
    Friend WithEvents EmailTB As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents CompanyTypeCB As ComboBox
    Friend WithEvents Label14 As Label
    Friend WithEvents TitleCB As ComboBox
    Friend WithEvents Label13 As Label
    Friend WithEvents LastNameTB As TextBox
    Friend WithEvents Label10 As Label
    Friend WithEvents PhoneExtTB As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents PhoneNbrTB As TextBox
    Friend WithEvents FirstNameTB As TextBox
    Friend WithEvents BusinessNameTB As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents lblBusinessInfo As Label
    Friend WithEvents tsMenu As ToolStrip
    Friend WithEvents ToolStripLabel2 As ToolStripLabel
    Friend WithEvents ToolStripDropDownButton1 As ToolStripDropDownButton
    Friend WithEvents tsmRegHome As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmRegWindow As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmRegHow As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsmRegInfo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsmRegAudit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsmRegAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Address2TB As TextBox
End Class
