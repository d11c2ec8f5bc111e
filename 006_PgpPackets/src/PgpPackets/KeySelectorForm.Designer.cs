namespace PgpPackets
{
    internal partial class KeySelectorForm
    {
        /// <summary>
        ///  Required method for Designer support - do not modify
        ///  the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(KeySelectorForm));
            CancelBtn = new System.Windows.Forms.Button();
            this.OkButton = new System.Windows.Forms.Button();
            ClearButton = new System.Windows.Forms.Button();
            FileOpenDialog = new System.Windows.Forms.OpenFileDialog();
            MainTabs = new System.Windows.Forms.TabControl();
            SystemStoreTab = new System.Windows.Forms.TabPage();
            SystemCertificatesGroup = new System.Windows.Forms.GroupBox();
            SystemCertificateList = new System.Windows.Forms.ListView();
            SystemIssuedToColumn = new System.Windows.Forms.ColumnHeader();
            SystemIssuedByColumn = new System.Windows.Forms.ColumnHeader();
            SystemExpirationColumn = new System.Windows.Forms.ColumnHeader();
            SystemThumbprintColumn = new System.Windows.Forms.ColumnHeader();
            SystemStoreGroup = new System.Windows.Forms.GroupBox();
            SystemStoreCombo = new System.Windows.Forms.ComboBox();
            UserStoreTab = new System.Windows.Forms.TabPage();
            UserAccountGroup = new System.Windows.Forms.GroupBox();
            CurrentUserLabel = new System.Windows.Forms.Label();
            ChangeUserButton = new System.Windows.Forms.Button();
            UserCertificatesGroup = new System.Windows.Forms.GroupBox();
            UserCertificateList = new System.Windows.Forms.ListView();
            UserIssuedToColumn = new System.Windows.Forms.ColumnHeader();
            UserIssuedByColumn = new System.Windows.Forms.ColumnHeader();
            UserExpirationColumn = new System.Windows.Forms.ColumnHeader();
            UserThumbprintColumn = new System.Windows.Forms.ColumnHeader();
            UserStoreGroup = new System.Windows.Forms.GroupBox();
            UserStoreCombo = new System.Windows.Forms.ComboBox();
            PfxFileTab = new System.Windows.Forms.TabPage();
            PfxCertificatesGroup = new System.Windows.Forms.GroupBox();
            PfxCertificateList = new System.Windows.Forms.ListView();
            PfxIssuedToColumn = new System.Windows.Forms.ColumnHeader();
            PfxIssuedByColumn = new System.Windows.Forms.ColumnHeader();
            PfxExpirationColumn = new System.Windows.Forms.ColumnHeader();
            PfxThumbprintColumn = new System.Windows.Forms.ColumnHeader();
            PfxFileGroup = new System.Windows.Forms.GroupBox();
            ShowPasswordCheck = new System.Windows.Forms.CheckBox();
            PfxPasswordLabel = new System.Windows.Forms.Label();
            PfxFilePathText = new System.Windows.Forms.TextBox();
            PfxPasswordText = new System.Windows.Forms.TextBox();
            PfxBrowseButton = new System.Windows.Forms.Button();
            PfxLocationLabel = new System.Windows.Forms.Label();
            PemFileTab = new System.Windows.Forms.TabPage();
            PemFileGroup = new System.Windows.Forms.GroupBox();
            PemPasswordLabel = new System.Windows.Forms.Label();
            PemPasswordText = new System.Windows.Forms.TextBox();
            PemLocationLabel = new System.Windows.Forms.Label();
            PemOpenButton = new System.Windows.Forms.Button();
            PemFilePathText = new System.Windows.Forms.TextBox();
            PemBrowseButton = new System.Windows.Forms.Button();
            PemKeyGroup = new System.Windows.Forms.GroupBox();
            PemKeyText = new System.Windows.Forms.TextBox();
            PpkFileTab = new System.Windows.Forms.TabPage();
            PpkFileGroup = new System.Windows.Forms.GroupBox();
            PpkPasswordLabel = new System.Windows.Forms.Label();
            PpkPasswordText = new System.Windows.Forms.TextBox();
            PpkLocationLabel = new System.Windows.Forms.Label();
            PpkOpenButton = new System.Windows.Forms.Button();
            PpkFilePathText = new System.Windows.Forms.TextBox();
            PpkBrowseButton = new System.Windows.Forms.Button();
            PpkKeyGroup = new System.Windows.Forms.GroupBox();
            PpkKeyText = new System.Windows.Forms.TextBox();
            PublicKeyTab = new System.Windows.Forms.TabPage();
            PublicKeyDataGroup = new System.Windows.Forms.GroupBox();
            PublicKeyDataText = new System.Windows.Forms.TextBox();
            PublicKeyGroup = new System.Windows.Forms.GroupBox();
            PublicKeyOpenButton = new System.Windows.Forms.Button();
            PublicKeyFilePathText = new System.Windows.Forms.TextBox();
            PublicKeyBrowseButton = new System.Windows.Forms.Button();
            SshPublicKeyTab = new System.Windows.Forms.TabPage();
            SshPublicKeyGroup = new System.Windows.Forms.GroupBox();
            SshPublicKeyOpenButton = new System.Windows.Forms.Button();
            SshPublicKeyFilePathText = new System.Windows.Forms.TextBox();
            SshPublicKeyBrowseButton = new System.Windows.Forms.Button();
            SshPublicKeyDataGroup = new System.Windows.Forms.GroupBox();
            SshPublicKeyDataText = new System.Windows.Forms.TextBox();
            KeyFileTab = new System.Windows.Forms.TabPage();
            KeyFileGroup = new System.Windows.Forms.GroupBox();
            KeyFilePasswordLabel = new System.Windows.Forms.Label();
            KeyFilePasswordText = new System.Windows.Forms.TextBox();
            KeyFileLocationLabel = new System.Windows.Forms.Label();
            KeyFileOpenButton = new System.Windows.Forms.Button();
            KeyFilePathText = new System.Windows.Forms.TextBox();
            KeyFileBrowseButton = new System.Windows.Forms.Button();
            KeyDataGroup = new System.Windows.Forms.GroupBox();
            KeyFormatLabel = new System.Windows.Forms.Label();
            KeyFormatText = new System.Windows.Forms.TextBox();
            KeyDataText = new System.Windows.Forms.TextBox();
            InstructionsLabel = new System.Windows.Forms.Label();
            MainTabs.SuspendLayout();
            SystemStoreTab.SuspendLayout();
            SystemCertificatesGroup.SuspendLayout();
            SystemStoreGroup.SuspendLayout();
            UserStoreTab.SuspendLayout();
            UserAccountGroup.SuspendLayout();
            UserCertificatesGroup.SuspendLayout();
            UserStoreGroup.SuspendLayout();
            PfxFileTab.SuspendLayout();
            PfxCertificatesGroup.SuspendLayout();
            PfxFileGroup.SuspendLayout();
            PemFileTab.SuspendLayout();
            PemFileGroup.SuspendLayout();
            PemKeyGroup.SuspendLayout();
            PpkFileTab.SuspendLayout();
            PpkFileGroup.SuspendLayout();
            PpkKeyGroup.SuspendLayout();
            PublicKeyTab.SuspendLayout();
            PublicKeyDataGroup.SuspendLayout();
            PublicKeyGroup.SuspendLayout();
            SshPublicKeyTab.SuspendLayout();
            SshPublicKeyGroup.SuspendLayout();
            SshPublicKeyDataGroup.SuspendLayout();
            KeyFileTab.SuspendLayout();
            KeyFileGroup.SuspendLayout();
            KeyDataGroup.SuspendLayout();
            SuspendLayout();
            // 
            // CancelBtn
            // 
            CancelBtn.Anchor = System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right;
            CancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            CancelBtn.Location = new System.Drawing.Point(525, 334);
            CancelBtn.Name = "CancelBtn";
            CancelBtn.Size = new System.Drawing.Size(75, 23);
            CancelBtn.TabIndex = 6;
            CancelBtn.Text = "&Cancel";
            // 
            // OkButton
            // 
            this.OkButton.Anchor = System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right;
            this.OkButton.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.OkButton.Enabled = false;
            this.OkButton.Location = new System.Drawing.Point(444, 334);
            this.OkButton.Name = "OkButton";
            this.OkButton.Size = new System.Drawing.Size(75, 23);
            this.OkButton.TabIndex = 5;
            this.OkButton.Text = "&OK";
            this.OkButton.Click += new System.EventHandler(OnOkClick);
            // 
            // ClearButton
            // 
            ClearButton.Anchor = System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right;
            ClearButton.Enabled = false;
            ClearButton.Location = new System.Drawing.Point(12, 334);
            ClearButton.Name = "ClearButton";
            ClearButton.Size = new System.Drawing.Size(75, 23);
            ClearButton.TabIndex = 6;
            ClearButton.Text = "Clea&r";
            ClearButton.Click += new System.EventHandler(OnClearClick);
            // 
            // MainTabs
            // 
            MainTabs.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            MainTabs.Controls.Add(SystemStoreTab);
            MainTabs.Controls.Add(UserStoreTab);
            MainTabs.Controls.Add(PfxFileTab);
            MainTabs.Controls.Add(PemFileTab);
            MainTabs.Controls.Add(PpkFileTab);
            MainTabs.Controls.Add(PublicKeyTab);
            MainTabs.Controls.Add(SshPublicKeyTab);
            MainTabs.Controls.Add(KeyFileTab);
            MainTabs.Location = new System.Drawing.Point(12, 12);
            MainTabs.Name = "MainTabs";
            MainTabs.SelectedIndex = 0;
            MainTabs.Size = new System.Drawing.Size(588, 316);
            MainTabs.TabIndex = 7;
            MainTabs.SelectedIndexChanged += new System.EventHandler(OnTabChanged);
            // 
            // SystemStoreTab
            // 
            SystemStoreTab.Controls.Add(SystemCertificatesGroup);
            SystemStoreTab.Controls.Add(SystemStoreGroup);
            SystemStoreTab.Location = new System.Drawing.Point(4, 22);
            SystemStoreTab.Name = "SystemStoreTab";
            SystemStoreTab.Size = new System.Drawing.Size(580, 290);
            SystemStoreTab.TabIndex = 0;
            SystemStoreTab.Text = "System Store";
            // 
            // SystemCertificatesGroup
            // 
            SystemCertificatesGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            SystemCertificatesGroup.Controls.Add(SystemCertificateList);
            SystemCertificatesGroup.Location = new System.Drawing.Point(3, 55);
            SystemCertificatesGroup.Name = "SystemCertificatesGroup";
            SystemCertificatesGroup.Size = new System.Drawing.Size(574, 232);
            SystemCertificatesGroup.TabIndex = 1;
            SystemCertificatesGroup.TabStop = false;
            SystemCertificatesGroup.Text = "Certificates";
            // 
            // SystemCertificateList
            // 
            SystemCertificateList.AllowColumnReorder = true;
            SystemCertificateList.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            SystemCertificateList.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] { SystemIssuedToColumn, SystemIssuedByColumn, SystemExpirationColumn, SystemThumbprintColumn });
            SystemCertificateList.FullRowSelect = true;
            SystemCertificateList.HideSelection = false;
            SystemCertificateList.Location = new System.Drawing.Point(6, 19);
            SystemCertificateList.MultiSelect = false;
            SystemCertificateList.Name = "SystemCertificateList";
            SystemCertificateList.Size = new System.Drawing.Size(562, 207);
            SystemCertificateList.TabIndex = 0;
            SystemCertificateList.UseCompatibleStateImageBehavior = false;
            SystemCertificateList.View = System.Windows.Forms.View.Details;
            SystemCertificateList.Click += new System.EventHandler(OnCertificateListClick);
            // 
            // SystemIssuedToColumn
            // 
            SystemIssuedToColumn.Text = "Issued To";
            SystemIssuedToColumn.Width = 178;
            // 
            // SystemIssuedByColumn
            // 
            SystemIssuedByColumn.Text = "Issued By";
            SystemIssuedByColumn.Width = 178;
            // 
            // SystemExpirationColumn
            // 
            SystemExpirationColumn.Text = "Expiration Date";
            SystemExpirationColumn.Width = 85;
            // 
            // SystemThumbprintColumn
            // 
            SystemThumbprintColumn.Text = "Thumbprint";
            SystemThumbprintColumn.Width = 120;
            // 
            // SystemStoreGroup
            // 
            SystemStoreGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            SystemStoreGroup.Controls.Add(SystemStoreCombo);
            SystemStoreGroup.Location = new System.Drawing.Point(3, 3);
            SystemStoreGroup.Name = "SystemStoreGroup";
            SystemStoreGroup.Size = new System.Drawing.Size(574, 46);
            SystemStoreGroup.TabIndex = 0;
            SystemStoreGroup.TabStop = false;
            SystemStoreGroup.Text = "Store";
            // 
            // SystemStoreCombo
            // 
            SystemStoreCombo.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            SystemStoreCombo.Location = new System.Drawing.Point(6, 19);
            SystemStoreCombo.Name = "SystemStoreCombo";
            SystemStoreCombo.Size = new System.Drawing.Size(562, 21);
            SystemStoreCombo.TabIndex = 0;
            SystemStoreCombo.SelectedIndexChanged += new System.EventHandler(OnSystemStoreChanged);
            // 
            // UserStoreTab
            // 
            UserStoreTab.Controls.Add(UserAccountGroup);
            UserStoreTab.Controls.Add(UserCertificatesGroup);
            UserStoreTab.Controls.Add(UserStoreGroup);
            UserStoreTab.Location = new System.Drawing.Point(4, 22);
            UserStoreTab.Name = "UserStoreTab";
            UserStoreTab.Size = new System.Drawing.Size(580, 290);
            UserStoreTab.TabIndex = 1;
            UserStoreTab.Text = "User Store";
            // 
            // UserAccountGroup
            // 
            UserAccountGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            UserAccountGroup.Controls.Add(CurrentUserLabel);
            UserAccountGroup.Controls.Add(ChangeUserButton);
            UserAccountGroup.Location = new System.Drawing.Point(329, 3);
            UserAccountGroup.Name = "UserAccountGroup";
            UserAccountGroup.Size = new System.Drawing.Size(248, 46);
            UserAccountGroup.TabIndex = 1;
            UserAccountGroup.TabStop = false;
            UserAccountGroup.Text = "User Account";
            // 
            // CurrentUserLabel
            // 
            CurrentUserLabel.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            CurrentUserLabel.Location = new System.Drawing.Point(6, 22);
            CurrentUserLabel.Name = "CurrentUserLabel";
            CurrentUserLabel.Size = new System.Drawing.Size(155, 18);
            CurrentUserLabel.TabIndex = 0;
            CurrentUserLabel.Text = "Current User";
            // 
            // ChangeUserButton
            // 
            ChangeUserButton.Location = new System.Drawing.Point(167, 17);
            ChangeUserButton.Name = "ChangeUserButton";
            ChangeUserButton.Size = new System.Drawing.Size(75, 23);
            ChangeUserButton.TabIndex = 1;
            ChangeUserButton.Text = "Change...";
            ChangeUserButton.Click += new System.EventHandler(OnChangeUserClick);
            // 
            // UserCertificatesGroup
            // 
            UserCertificatesGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            UserCertificatesGroup.Controls.Add(UserCertificateList);
            UserCertificatesGroup.Location = new System.Drawing.Point(3, 55);
            UserCertificatesGroup.Name = "UserCertificatesGroup";
            UserCertificatesGroup.Size = new System.Drawing.Size(574, 232);
            UserCertificatesGroup.TabIndex = 2;
            UserCertificatesGroup.TabStop = false;
            UserCertificatesGroup.Text = "Certificates";
            // 
            // UserCertificateList
            // 
            UserCertificateList.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            UserCertificateList.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] { UserIssuedToColumn, UserIssuedByColumn, UserExpirationColumn, UserThumbprintColumn });
            UserCertificateList.FullRowSelect = true;
            UserCertificateList.HideSelection = false;
            UserCertificateList.Location = new System.Drawing.Point(6, 19);
            UserCertificateList.MultiSelect = false;
            UserCertificateList.Name = "UserCertificateList";
            UserCertificateList.Size = new System.Drawing.Size(562, 207);
            UserCertificateList.TabIndex = 0;
            UserCertificateList.UseCompatibleStateImageBehavior = false;
            UserCertificateList.View = System.Windows.Forms.View.Details;
            UserCertificateList.Click += new System.EventHandler(OnCertificateListClick);
            // 
            // UserIssuedToColumn
            // 
            UserIssuedToColumn.Text = "Issued To";
            UserIssuedToColumn.Width = 178;
            // 
            // UserIssuedByColumn
            // 
            UserIssuedByColumn.Text = "Issued By";
            UserIssuedByColumn.Width = 178;
            // 
            // UserExpirationColumn
            // 
            UserExpirationColumn.Text = "Expiration Date";
            UserExpirationColumn.Width = 85;
            // 
            // UserThumbprintColumn
            // 
            UserThumbprintColumn.Text = "Thumbprint";
            UserThumbprintColumn.Width = 120;
            // 
            // UserStoreGroup
            // 
            UserStoreGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            UserStoreGroup.Controls.Add(UserStoreCombo);
            UserStoreGroup.Location = new System.Drawing.Point(3, 3);
            UserStoreGroup.Name = "UserStoreGroup";
            UserStoreGroup.Size = new System.Drawing.Size(320, 46);
            UserStoreGroup.TabIndex = 0;
            UserStoreGroup.TabStop = false;
            UserStoreGroup.Text = "Store";
            // 
            // UserStoreCombo
            // 
            UserStoreCombo.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            UserStoreCombo.Location = new System.Drawing.Point(6, 19);
            UserStoreCombo.Name = "UserStoreCombo";
            UserStoreCombo.Size = new System.Drawing.Size(308, 21);
            UserStoreCombo.TabIndex = 0;
            UserStoreCombo.SelectedIndexChanged += new System.EventHandler(OnUserStoreChanged);
            // 
            // PfxFileTab
            // 
            PfxFileTab.Controls.Add(PfxCertificatesGroup);
            PfxFileTab.Controls.Add(PfxFileGroup);
            PfxFileTab.Location = new System.Drawing.Point(4, 22);
            PfxFileTab.Name = "PfxFileTab";
            PfxFileTab.Size = new System.Drawing.Size(580, 290);
            PfxFileTab.TabIndex = 2;
            PfxFileTab.Text = "PFX File";
            // 
            // PfxCertificatesGroup
            // 
            PfxCertificatesGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            PfxCertificatesGroup.Controls.Add(PfxCertificateList);
            PfxCertificatesGroup.Location = new System.Drawing.Point(3, 83);
            PfxCertificatesGroup.Name = "PfxCertificatesGroup";
            PfxCertificatesGroup.Size = new System.Drawing.Size(574, 204);
            PfxCertificatesGroup.TabIndex = 1;
            PfxCertificatesGroup.TabStop = false;
            PfxCertificatesGroup.Text = "Certificates";
            // 
            // PfxCertificateList
            // 
            PfxCertificateList.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            PfxCertificateList.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] { PfxIssuedToColumn, PfxIssuedByColumn, PfxExpirationColumn, PfxThumbprintColumn });
            PfxCertificateList.FullRowSelect = true;
            PfxCertificateList.HideSelection = false;
            PfxCertificateList.Location = new System.Drawing.Point(6, 19);
            PfxCertificateList.MultiSelect = false;
            PfxCertificateList.Name = "PfxCertificateList";
            PfxCertificateList.Size = new System.Drawing.Size(562, 179);
            PfxCertificateList.TabIndex = 0;
            PfxCertificateList.UseCompatibleStateImageBehavior = false;
            PfxCertificateList.View = System.Windows.Forms.View.Details;
            PfxCertificateList.Click += new System.EventHandler(OnCertificateListClick);
            // 
            // PfxIssuedToColumn
            // 
            PfxIssuedToColumn.Text = "Issued To";
            PfxIssuedToColumn.Width = 178;
            // 
            // PfxIssuedByColumn
            // 
            PfxIssuedByColumn.Text = "Issued By";
            PfxIssuedByColumn.Width = 178;
            // 
            // PfxExpirationColumn
            // 
            PfxExpirationColumn.Text = "Expiration Date";
            PfxExpirationColumn.Width = 85;
            // 
            // PfxThumbprintColumn
            // 
            PfxThumbprintColumn.Text = "Thumbprint";
            PfxThumbprintColumn.Width = 120;
            // 
            // PfxFileGroup
            // 
            PfxFileGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            PfxFileGroup.Controls.Add(ShowPasswordCheck);
            PfxFileGroup.Controls.Add(PfxPasswordLabel);
            PfxFileGroup.Controls.Add(PfxFilePathText);
            PfxFileGroup.Controls.Add(PfxPasswordText);
            PfxFileGroup.Controls.Add(PfxBrowseButton);
            PfxFileGroup.Controls.Add(PfxLocationLabel);
            PfxFileGroup.Location = new System.Drawing.Point(3, 3);
            PfxFileGroup.Name = "PfxFileGroup";
            PfxFileGroup.Size = new System.Drawing.Size(574, 74);
            PfxFileGroup.TabIndex = 0;
            PfxFileGroup.TabStop = false;
            PfxFileGroup.Text = "PFX File";
            // 
            // ShowPasswordCheck
            // 
            ShowPasswordCheck.AutoSize = true;
            ShowPasswordCheck.Location = new System.Drawing.Point(466, 49);
            ShowPasswordCheck.Name = "ShowPasswordCheck";
            ShowPasswordCheck.Size = new System.Drawing.Size(102, 17);
            ShowPasswordCheck.TabIndex = 5;
            ShowPasswordCheck.Text = "S&how Password";
            ShowPasswordCheck.UseVisualStyleBackColor = true;
            ShowPasswordCheck.CheckedChanged += new System.EventHandler(OnShowPasswordChanged);
            // 
            // PfxPasswordLabel
            // 
            PfxPasswordLabel.Location = new System.Drawing.Point(6, 50);
            PfxPasswordLabel.Name = "PfxPasswordLabel";
            PfxPasswordLabel.Size = new System.Drawing.Size(120, 13);
            PfxPasswordLabel.TabIndex = 3;
            PfxPasswordLabel.Text = "&Password (Optional):";
            // 
            // PfxFilePathText
            // 
            PfxFilePathText.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            PfxFilePathText.Location = new System.Drawing.Point(132, 18);
            PfxFilePathText.Name = "PfxFilePathText";
            PfxFilePathText.Size = new System.Drawing.Size(328, 20);
            PfxFilePathText.TabIndex = 1;
            PfxFilePathText.TextChanged += new System.EventHandler(OnPfxFilePathChanged);
            // 
            // PfxPasswordText
            // 
            PfxPasswordText.Location = new System.Drawing.Point(132, 47);
            PfxPasswordText.Name = "PfxPasswordText";
            PfxPasswordText.Size = new System.Drawing.Size(328, 20);
            PfxPasswordText.TabIndex = 4;
            PfxPasswordText.UseSystemPasswordChar = true;
            // 
            // PfxBrowseButton
            // 
            PfxBrowseButton.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            PfxBrowseButton.Location = new System.Drawing.Point(466, 16);
            PfxBrowseButton.Name = "PfxBrowseButton";
            PfxBrowseButton.Size = new System.Drawing.Size(75, 23);
            PfxBrowseButton.TabIndex = 2;
            PfxBrowseButton.Text = "&Browse...";
            PfxBrowseButton.Click += new System.EventHandler(OnBrowseClick);
            // 
            // PfxLocationLabel
            // 
            PfxLocationLabel.Location = new System.Drawing.Point(6, 21);
            PfxLocationLabel.Name = "PfxLocationLabel";
            PfxLocationLabel.Size = new System.Drawing.Size(120, 13);
            PfxLocationLabel.TabIndex = 0;
            PfxLocationLabel.Text = "PFX &File Location:";
            // 
            // PemFileTab
            // 
            PemFileTab.Controls.Add(PemFileGroup);
            PemFileTab.Controls.Add(PemKeyGroup);
            PemFileTab.Location = new System.Drawing.Point(4, 22);
            PemFileTab.Name = "PemFileTab";
            PemFileTab.Size = new System.Drawing.Size(580, 290);
            PemFileTab.TabIndex = 3;
            PemFileTab.Text = "PEM";
            // 
            // PemFileGroup
            // 
            PemFileGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            PemFileGroup.Controls.Add(PemPasswordLabel);
            PemFileGroup.Controls.Add(PemPasswordText);
            PemFileGroup.Controls.Add(PemLocationLabel);
            PemFileGroup.Controls.Add(PemOpenButton);
            PemFileGroup.Controls.Add(PemFilePathText);
            PemFileGroup.Controls.Add(PemBrowseButton);
            PemFileGroup.Location = new System.Drawing.Point(3, 3);
            PemFileGroup.Name = "PemFileGroup";
            PemFileGroup.Size = new System.Drawing.Size(574, 74);
            PemFileGroup.TabIndex = 0;
            PemFileGroup.TabStop = false;
            PemFileGroup.Text = "PEM File";
            // 
            // PemPasswordLabel
            // 
            PemPasswordLabel.Location = new System.Drawing.Point(6, 50);
            PemPasswordLabel.Name = "PemPasswordLabel";
            PemPasswordLabel.Size = new System.Drawing.Size(120, 13);
            PemPasswordLabel.TabIndex = 3;
            PemPasswordLabel.Text = "&Password (Optional):";
            // 
            // PemPasswordText
            // 
            PemPasswordText.Location = new System.Drawing.Point(132, 47);
            PemPasswordText.Name = "PemPasswordText";
            PemPasswordText.Size = new System.Drawing.Size(200, 20);
            PemPasswordText.TabIndex = 4;
            PemPasswordText.UseSystemPasswordChar = true;
            // 
            // PemLocationLabel
            // 
            PemLocationLabel.Location = new System.Drawing.Point(6, 21);
            PemLocationLabel.Name = "PemLocationLabel";
            PemLocationLabel.Size = new System.Drawing.Size(120, 13);
            PemLocationLabel.TabIndex = 0;
            PemLocationLabel.Text = "PEM &File Location:";
            // 
            // PemOpenButton
            // 
            PemOpenButton.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            PemOpenButton.Location = new System.Drawing.Point(493, 45);
            PemOpenButton.Name = "PemOpenButton";
            PemOpenButton.Size = new System.Drawing.Size(75, 23);
            PemOpenButton.TabIndex = 5;
            PemOpenButton.Text = "Op&en";
            PemOpenButton.Click += new System.EventHandler(OnOpenClick);
            // 
            // PemFilePathText
            // 
            PemFilePathText.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            PemFilePathText.Location = new System.Drawing.Point(132, 18);
            PemFilePathText.Name = "PemFilePathText";
            PemFilePathText.Size = new System.Drawing.Size(355, 20);
            PemFilePathText.TabIndex = 1;
            PemFilePathText.TextChanged += new System.EventHandler(OnPemFilePathChanged);
            // 
            // PemBrowseButton
            // 
            PemBrowseButton.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            PemBrowseButton.Location = new System.Drawing.Point(493, 16);
            PemBrowseButton.Name = "PemBrowseButton";
            PemBrowseButton.Size = new System.Drawing.Size(75, 23);
            PemBrowseButton.TabIndex = 2;
            PemBrowseButton.Text = "&Browse...";
            PemBrowseButton.Click += new System.EventHandler(OnBrowseClick);
            // 
            // PemKeyGroup
            // 
            PemKeyGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            PemKeyGroup.Controls.Add(PemKeyText);
            PemKeyGroup.Location = new System.Drawing.Point(3, 83);
            PemKeyGroup.Name = "PemKeyGroup";
            PemKeyGroup.Size = new System.Drawing.Size(574, 204);
            PemKeyGroup.TabIndex = 1;
            PemKeyGroup.TabStop = false;
            PemKeyGroup.Text = "PEM-Encoded Key";
            // 
            // PemKeyText
            // 
            PemKeyText.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            PemKeyText.Font = new System.Drawing.Font("Courier New", 8.25F);
            PemKeyText.Location = new System.Drawing.Point(6, 19);
            PemKeyText.Multiline = true;
            PemKeyText.Name = "PemKeyText";
            PemKeyText.ScrollBars = System.Windows.Forms.ScrollBars.Both;
            PemKeyText.Size = new System.Drawing.Size(562, 179);
            PemKeyText.TabIndex = 0;
            // 
            // PpkFileTab
            // 
            PpkFileTab.Controls.Add(PpkFileGroup);
            PpkFileTab.Controls.Add(PpkKeyGroup);
            PpkFileTab.Location = new System.Drawing.Point(4, 22);
            PpkFileTab.Name = "PpkFileTab";
            PpkFileTab.Size = new System.Drawing.Size(580, 290);
            PpkFileTab.TabIndex = 3;
            PpkFileTab.Text = "PPK";
            // 
            // PpkFileGroup
            // 
            PpkFileGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            PpkFileGroup.Controls.Add(PpkPasswordLabel);
            PpkFileGroup.Controls.Add(PpkPasswordText);
            PpkFileGroup.Controls.Add(PpkLocationLabel);
            PpkFileGroup.Controls.Add(PpkOpenButton);
            PpkFileGroup.Controls.Add(PpkFilePathText);
            PpkFileGroup.Controls.Add(PpkBrowseButton);
            PpkFileGroup.Location = new System.Drawing.Point(3, 3);
            PpkFileGroup.Name = "PpkFileGroup";
            PpkFileGroup.Size = new System.Drawing.Size(574, 74);
            PpkFileGroup.TabIndex = 0;
            PpkFileGroup.TabStop = false;
            PpkFileGroup.Text = "PPK File";
            // 
            // PpkPasswordLabel
            // 
            PpkPasswordLabel.Location = new System.Drawing.Point(6, 50);
            PpkPasswordLabel.Name = "PpkPasswordLabel";
            PpkPasswordLabel.Size = new System.Drawing.Size(120, 13);
            PpkPasswordLabel.TabIndex = 3;
            PpkPasswordLabel.Text = "&Password (Optional):";
            // 
            // PpkPasswordText
            // 
            PpkPasswordText.Location = new System.Drawing.Point(132, 47);
            PpkPasswordText.Name = "PpkPasswordText";
            PpkPasswordText.Size = new System.Drawing.Size(200, 20);
            PpkPasswordText.TabIndex = 4;
            PpkPasswordText.UseSystemPasswordChar = true;
            // 
            // PpkLocationLabel
            // 
            PpkLocationLabel.Location = new System.Drawing.Point(6, 21);
            PpkLocationLabel.Name = "PpkLocationLabel";
            PpkLocationLabel.Size = new System.Drawing.Size(120, 13);
            PpkLocationLabel.TabIndex = 0;
            PpkLocationLabel.Text = "PPK &File Location:";
            // 
            // PpkOpenButton
            // 
            PpkOpenButton.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            PpkOpenButton.Location = new System.Drawing.Point(493, 45);
            PpkOpenButton.Name = "PpkOpenButton";
            PpkOpenButton.Size = new System.Drawing.Size(75, 23);
            PpkOpenButton.TabIndex = 5;
            PpkOpenButton.Text = "Op&en";
            PpkOpenButton.Click += new System.EventHandler(OnOpenClick);
            // 
            // PpkFilePathText
            // 
            PpkFilePathText.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            PpkFilePathText.Location = new System.Drawing.Point(132, 18);
            PpkFilePathText.Name = "PpkFilePathText";
            PpkFilePathText.Size = new System.Drawing.Size(355, 20);
            PpkFilePathText.TabIndex = 1;
            PpkFilePathText.TextChanged += new System.EventHandler(OnPpkFilePathChanged);
            // 
            // PpkBrowseButton
            // 
            PpkBrowseButton.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            PpkBrowseButton.Location = new System.Drawing.Point(493, 16);
            PpkBrowseButton.Name = "PpkBrowseButton";
            PpkBrowseButton.Size = new System.Drawing.Size(75, 23);
            PpkBrowseButton.TabIndex = 2;
            PpkBrowseButton.Text = "&Browse...";
            PpkBrowseButton.Click += new System.EventHandler(OnBrowseClick);
            // 
            // PpkKeyGroup
            // 
            PpkKeyGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            PpkKeyGroup.Controls.Add(PpkKeyText);
            PpkKeyGroup.Location = new System.Drawing.Point(3, 83);
            PpkKeyGroup.Name = "PpkKeyGroup";
            PpkKeyGroup.Size = new System.Drawing.Size(574, 204);
            PpkKeyGroup.TabIndex = 1;
            PpkKeyGroup.TabStop = false;
            PpkKeyGroup.Text = "PEM-Encoded Key";
            // 
            // PpkKeyText
            // 
            PpkKeyText.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            PpkKeyText.Font = new System.Drawing.Font("Courier New", 8.25F);
            PpkKeyText.Location = new System.Drawing.Point(6, 19);
            PpkKeyText.Multiline = true;
            PpkKeyText.Name = "PpkKeyText";
            PpkKeyText.ScrollBars = System.Windows.Forms.ScrollBars.Both;
            PpkKeyText.Size = new System.Drawing.Size(562, 179);
            PpkKeyText.TabIndex = 0;
            // 
            // PublicKeyTab
            // 
            PublicKeyTab.Controls.Add(PublicKeyDataGroup);
            PublicKeyTab.Controls.Add(PublicKeyGroup);
            PublicKeyTab.Location = new System.Drawing.Point(4, 22);
            PublicKeyTab.Name = "PublicKeyTab";
            PublicKeyTab.Size = new System.Drawing.Size(580, 290);
            PublicKeyTab.TabIndex = 4;
            PublicKeyTab.Text = "Public Key / Certificate";
            // 
            // PublicKeyDataGroup
            // 
            PublicKeyDataGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            PublicKeyDataGroup.Controls.Add(PublicKeyDataText);
            PublicKeyDataGroup.Location = new System.Drawing.Point(3, 55);
            PublicKeyDataGroup.Name = "PublicKeyDataGroup";
            PublicKeyDataGroup.Size = new System.Drawing.Size(574, 232);
            PublicKeyDataGroup.TabIndex = 1;
            PublicKeyDataGroup.TabStop = false;
            PublicKeyDataGroup.Text = "Public Key Data";
            // 
            // PublicKeyDataText
            // 
            PublicKeyDataText.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            PublicKeyDataText.Font = new System.Drawing.Font("Courier New", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            PublicKeyDataText.Location = new System.Drawing.Point(6, 19);
            PublicKeyDataText.Multiline = true;
            PublicKeyDataText.Name = "PublicKeyDataText";
            PublicKeyDataText.ScrollBars = System.Windows.Forms.ScrollBars.Both;
            PublicKeyDataText.Size = new System.Drawing.Size(562, 207);
            PublicKeyDataText.TabIndex = 0;
            PublicKeyDataText.ModifiedChanged += new System.EventHandler(OnPublicKeyDataModifiedChanged);
            // 
            // PublicKeyGroup
            // 
            PublicKeyGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            PublicKeyGroup.Controls.Add(PublicKeyOpenButton);
            PublicKeyGroup.Controls.Add(PublicKeyFilePathText);
            PublicKeyGroup.Controls.Add(PublicKeyBrowseButton);
            PublicKeyGroup.Location = new System.Drawing.Point(3, 3);
            PublicKeyGroup.Name = "PublicKeyGroup";
            PublicKeyGroup.Size = new System.Drawing.Size(574, 46);
            PublicKeyGroup.TabIndex = 0;
            PublicKeyGroup.TabStop = false;
            PublicKeyGroup.Text = "Public Key";
            // 
            // PublicKeyOpenButton
            // 
            PublicKeyOpenButton.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            PublicKeyOpenButton.Location = new System.Drawing.Point(493, 17);
            PublicKeyOpenButton.Name = "PublicKeyOpenButton";
            PublicKeyOpenButton.Size = new System.Drawing.Size(75, 23);
            PublicKeyOpenButton.TabIndex = 2;
            PublicKeyOpenButton.Text = "Op&en";
            PublicKeyOpenButton.Click += new System.EventHandler(OnOpenClick);
            // 
            // PublicKeyFilePathText
            // 
            PublicKeyFilePathText.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            PublicKeyFilePathText.Location = new System.Drawing.Point(6, 19);
            PublicKeyFilePathText.Name = "PublicKeyFilePathText";
            PublicKeyFilePathText.Size = new System.Drawing.Size(400, 20);
            PublicKeyFilePathText.TabIndex = 0;
            // 
            // PublicKeyBrowseButton
            // 
            PublicKeyBrowseButton.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            PublicKeyBrowseButton.Location = new System.Drawing.Point(412, 17);
            PublicKeyBrowseButton.Name = "PublicKeyBrowseButton";
            PublicKeyBrowseButton.Size = new System.Drawing.Size(75, 23);
            PublicKeyBrowseButton.TabIndex = 1;
            PublicKeyBrowseButton.Text = "&Browse...";
            PublicKeyBrowseButton.Click += new System.EventHandler(OnBrowseClick);
            // 
            // SshPublicKeyTab
            // 
            SshPublicKeyTab.Controls.Add(SshPublicKeyGroup);
            SshPublicKeyTab.Controls.Add(SshPublicKeyDataGroup);
            SshPublicKeyTab.Location = new System.Drawing.Point(4, 22);
            SshPublicKeyTab.Name = "SshPublicKeyTab";
            SshPublicKeyTab.Size = new System.Drawing.Size(580, 290);
            SshPublicKeyTab.TabIndex = 5;
            SshPublicKeyTab.Text = "SSH Public Key";
            // 
            // SshPublicKeyGroup
            // 
            SshPublicKeyGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            SshPublicKeyGroup.Controls.Add(SshPublicKeyOpenButton);
            SshPublicKeyGroup.Controls.Add(SshPublicKeyFilePathText);
            SshPublicKeyGroup.Controls.Add(SshPublicKeyBrowseButton);
            SshPublicKeyGroup.Location = new System.Drawing.Point(3, 3);
            SshPublicKeyGroup.Name = "SshPublicKeyGroup";
            SshPublicKeyGroup.Size = new System.Drawing.Size(574, 46);
            SshPublicKeyGroup.TabIndex = 0;
            SshPublicKeyGroup.TabStop = false;
            SshPublicKeyGroup.Text = "SSH Public Key";
            // 
            // SshPublicKeyOpenButton
            // 
            SshPublicKeyOpenButton.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            SshPublicKeyOpenButton.Location = new System.Drawing.Point(493, 17);
            SshPublicKeyOpenButton.Name = "SshPublicKeyOpenButton";
            SshPublicKeyOpenButton.Size = new System.Drawing.Size(75, 23);
            SshPublicKeyOpenButton.TabIndex = 2;
            SshPublicKeyOpenButton.Text = "Op&en";
            SshPublicKeyOpenButton.Click += new System.EventHandler(OnOpenClick);
            // 
            // SshPublicKeyFilePathText
            // 
            SshPublicKeyFilePathText.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            SshPublicKeyFilePathText.Location = new System.Drawing.Point(6, 19);
            SshPublicKeyFilePathText.Name = "SshPublicKeyFilePathText";
            SshPublicKeyFilePathText.Size = new System.Drawing.Size(400, 20);
            SshPublicKeyFilePathText.TabIndex = 0;
            // 
            // SshPublicKeyBrowseButton
            // 
            SshPublicKeyBrowseButton.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            SshPublicKeyBrowseButton.Location = new System.Drawing.Point(412, 17);
            SshPublicKeyBrowseButton.Name = "SshPublicKeyBrowseButton";
            SshPublicKeyBrowseButton.Size = new System.Drawing.Size(75, 23);
            SshPublicKeyBrowseButton.TabIndex = 1;
            SshPublicKeyBrowseButton.Text = "&Browse...";
            SshPublicKeyBrowseButton.Click += new System.EventHandler(OnBrowseClick);
            // 
            // SshPublicKeyDataGroup
            // 
            SshPublicKeyDataGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            SshPublicKeyDataGroup.Controls.Add(SshPublicKeyDataText);
            SshPublicKeyDataGroup.Location = new System.Drawing.Point(3, 55);
            SshPublicKeyDataGroup.Name = "SshPublicKeyDataGroup";
            SshPublicKeyDataGroup.Size = new System.Drawing.Size(574, 232);
            SshPublicKeyDataGroup.TabIndex = 1;
            SshPublicKeyDataGroup.TabStop = false;
            SshPublicKeyDataGroup.Text = "SSH Public Key Data";
            // 
            // SshPublicKeyDataText
            // 
            SshPublicKeyDataText.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            SshPublicKeyDataText.Font = new System.Drawing.Font("Courier New", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            SshPublicKeyDataText.Location = new System.Drawing.Point(6, 19);
            SshPublicKeyDataText.Multiline = true;
            SshPublicKeyDataText.Name = "SshPublicKeyDataText";
            SshPublicKeyDataText.ScrollBars = System.Windows.Forms.ScrollBars.Both;
            SshPublicKeyDataText.Size = new System.Drawing.Size(562, 207);
            SshPublicKeyDataText.TabIndex = 0;
            SshPublicKeyDataText.ModifiedChanged += new System.EventHandler(OnSshPublicKeyDataModifiedChanged);
            // 
            // KeyFileTab
            // 
            KeyFileTab.Controls.Add(KeyFileGroup);
            KeyFileTab.Controls.Add(KeyDataGroup);
            KeyFileTab.Location = new System.Drawing.Point(4, 22);
            KeyFileTab.Name = "KeyFileTab";
            KeyFileTab.Size = new System.Drawing.Size(580, 290);
            KeyFileTab.TabIndex = 6;
            KeyFileTab.Text = "Key File";
            // 
            // KeyFileGroup
            // 
            KeyFileGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            KeyFileGroup.Controls.Add(InstructionsLabel);
            KeyFileGroup.Controls.Add(KeyFilePasswordLabel);
            KeyFileGroup.Controls.Add(KeyFilePasswordText);
            KeyFileGroup.Controls.Add(KeyFileLocationLabel);
            KeyFileGroup.Controls.Add(KeyFileOpenButton);
            KeyFileGroup.Controls.Add(KeyFilePathText);
            KeyFileGroup.Controls.Add(KeyFileBrowseButton);
            KeyFileGroup.Location = new System.Drawing.Point(3, 3);
            KeyFileGroup.Name = "KeyFileGroup";
            KeyFileGroup.Size = new System.Drawing.Size(574, 105);
            KeyFileGroup.TabIndex = 0;
            KeyFileGroup.TabStop = false;
            KeyFileGroup.Text = "Key File";
            // 
            // InstructionsLabel
            // 
            InstructionsLabel.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            InstructionsLabel.ForeColor = System.Drawing.SystemColors.ControlText;
            InstructionsLabel.Location = new System.Drawing.Point(6, 16);
            InstructionsLabel.Name = "InstructionsLabel";
            InstructionsLabel.Size = new System.Drawing.Size(562, 26);
            InstructionsLabel.TabIndex = 6;
            InstructionsLabel.Text = "Use the Browse button below to select a private key file. Key files of all standard formats are supported including: PFX, PPK, OpenSSH, PEM, etc. After selecting a file enter the password (if any) and press Open to load the key.";
            // 
            // KeyFilePasswordLabel
            // 
            KeyFilePasswordLabel.Location = new System.Drawing.Point(6, 80);
            KeyFilePasswordLabel.Name = "KeyFilePasswordLabel";
            KeyFilePasswordLabel.Size = new System.Drawing.Size(120, 13);
            KeyFilePasswordLabel.TabIndex = 3;
            KeyFilePasswordLabel.Text = "&Password (Optional):";
            // 
            // KeyFilePasswordText
            // 
            KeyFilePasswordText.Location = new System.Drawing.Point(132, 77);
            KeyFilePasswordText.Name = "KeyFilePasswordText";
            KeyFilePasswordText.Size = new System.Drawing.Size(200, 20);
            KeyFilePasswordText.TabIndex = 2;
            KeyFilePasswordText.UseSystemPasswordChar = true;
            // 
            // KeyFileLocationLabel
            // 
            KeyFileLocationLabel.Location = new System.Drawing.Point(6, 51);
            KeyFileLocationLabel.Name = "KeyFileLocationLabel";
            KeyFileLocationLabel.Size = new System.Drawing.Size(120, 13);
            KeyFileLocationLabel.TabIndex = 0;
            KeyFileLocationLabel.Text = "&File Location:";
            // 
            // KeyFileOpenButton
            // 
            KeyFileOpenButton.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            KeyFileOpenButton.Location = new System.Drawing.Point(493, 75);
            KeyFileOpenButton.Name = "KeyFileOpenButton";
            KeyFileOpenButton.Size = new System.Drawing.Size(75, 23);
            KeyFileOpenButton.TabIndex = 3;
            KeyFileOpenButton.Text = "Op&en";
            KeyFileOpenButton.Click += new System.EventHandler(OnOpenClick);
            // 
            // KeyFilePathText
            // 
            KeyFilePathText.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            KeyFilePathText.Location = new System.Drawing.Point(132, 48);
            KeyFilePathText.Name = "KeyFilePathText";
            KeyFilePathText.Size = new System.Drawing.Size(355, 20);
            KeyFilePathText.TabIndex = 0;
            KeyFilePathText.TextChanged += new System.EventHandler(OnKeyFilePathChanged);
            // 
            // KeyFileBrowseButton
            // 
            KeyFileBrowseButton.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            KeyFileBrowseButton.Location = new System.Drawing.Point(493, 46);
            KeyFileBrowseButton.Name = "KeyFileBrowseButton";
            KeyFileBrowseButton.Size = new System.Drawing.Size(75, 23);
            KeyFileBrowseButton.TabIndex = 1;
            KeyFileBrowseButton.Text = "&Browse...";
            KeyFileBrowseButton.Click += new System.EventHandler(OnBrowseClick);
            // 
            // KeyDataGroup
            // 
            KeyDataGroup.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            KeyDataGroup.Controls.Add(KeyFormatLabel);
            KeyDataGroup.Controls.Add(KeyFormatText);
            KeyDataGroup.Controls.Add(KeyDataText);
            KeyDataGroup.Location = new System.Drawing.Point(3, 114);
            KeyDataGroup.Name = "KeyDataGroup";
            KeyDataGroup.Size = new System.Drawing.Size(574, 173);
            KeyDataGroup.TabIndex = 1;
            KeyDataGroup.TabStop = false;
            KeyDataGroup.Text = "Key Data";
            // 
            // KeyFormatLabel
            // 
            KeyFormatLabel.Location = new System.Drawing.Point(6, 16);
            KeyFormatLabel.Name = "KeyFormatLabel";
            KeyFormatLabel.Size = new System.Drawing.Size(120, 13);
            KeyFormatLabel.TabIndex = 1;
            KeyFormatLabel.Text = "Key Format :";
            // 
            // KeyFormatText
            // 
            KeyFormatText.Location = new System.Drawing.Point(132, 13);
            KeyFormatText.Name = "KeyFormatText";
            KeyFormatText.ReadOnly = true;
            KeyFormatText.Size = new System.Drawing.Size(200, 20);
            KeyFormatText.TabIndex = 2;
            // 
            // KeyDataText
            // 
            KeyDataText.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            KeyDataText.Font = new System.Drawing.Font("Courier New", 8.25F);
            KeyDataText.Location = new System.Drawing.Point(6, 39);
            KeyDataText.Multiline = true;
            KeyDataText.Name = "KeyDataText";
            KeyDataText.ScrollBars = System.Windows.Forms.ScrollBars.Both;
            KeyDataText.Size = new System.Drawing.Size(562, 128);
            KeyDataText.TabIndex = 4;
            // 
            // KeySelectorForm
            // 
            AcceptButton = this.OkButton;
            CancelButton = CancelBtn;
            ClientSize = new System.Drawing.Size(612, 369);
            Controls.Add(MainTabs);
            Controls.Add(this.OkButton);
            Controls.Add(ClearButton);
            Controls.Add(CancelBtn);
            FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            Name = "KeySelectorForm";
            StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            Text = "Select a Public Key or Certificate";
            MainTabs.ResumeLayout(false);
            SystemStoreTab.ResumeLayout(false);
            SystemCertificatesGroup.ResumeLayout(false);
            SystemStoreGroup.ResumeLayout(false);
            UserStoreTab.ResumeLayout(false);
            UserAccountGroup.ResumeLayout(false);
            UserCertificatesGroup.ResumeLayout(false);
            UserStoreGroup.ResumeLayout(false);
            PfxFileTab.ResumeLayout(false);
            PfxCertificatesGroup.ResumeLayout(false);
            PfxFileGroup.ResumeLayout(false);
            PfxFileGroup.PerformLayout();
            PemFileTab.ResumeLayout(false);
            PemFileGroup.ResumeLayout(false);
            PemFileGroup.PerformLayout();
            PemKeyGroup.ResumeLayout(false);
            PemKeyGroup.PerformLayout();
            PpkFileTab.ResumeLayout(false);
            PpkFileGroup.ResumeLayout(false);
            PpkFileGroup.PerformLayout();
            PpkKeyGroup.ResumeLayout(false);
            PpkKeyGroup.PerformLayout();
            PublicKeyTab.ResumeLayout(false);
            PublicKeyDataGroup.ResumeLayout(false);
            PublicKeyDataGroup.PerformLayout();
            PublicKeyGroup.ResumeLayout(false);
            PublicKeyGroup.PerformLayout();
            SshPublicKeyTab.ResumeLayout(false);
            SshPublicKeyGroup.ResumeLayout(false);
            SshPublicKeyGroup.PerformLayout();
            SshPublicKeyDataGroup.ResumeLayout(false);
            SshPublicKeyDataGroup.PerformLayout();
            KeyFileTab.ResumeLayout(false);
            KeyFileGroup.ResumeLayout(false);
            KeyFileGroup.PerformLayout();
            KeyDataGroup.ResumeLayout(false);
            KeyDataGroup.PerformLayout();
            ResumeLayout(false);
        }

        protected System.Windows.Forms.CheckBox ShowPasswordCheck;
        protected System.Windows.Forms.Label InstructionsLabel;
        protected System.Windows.Forms.Button CancelBtn;
        protected System.Windows.Forms.Button OkButton;
        protected System.Windows.Forms.Button ClearButton;
        protected System.Windows.Forms.TabControl MainTabs;
        protected System.Windows.Forms.TabPage SystemStoreTab;
        protected System.Windows.Forms.TabPage UserStoreTab;
        protected System.Windows.Forms.TabPage PfxFileTab;
        protected System.Windows.Forms.TabPage PemFileTab;
        protected System.Windows.Forms.TabPage PpkFileTab;
        protected System.Windows.Forms.TabPage PublicKeyTab;
        protected System.Windows.Forms.TabPage SshPublicKeyTab;
        protected System.Windows.Forms.TabPage KeyFileTab;
        protected System.Windows.Forms.GroupBox SystemStoreGroup;
        protected System.Windows.Forms.GroupBox SystemCertificatesGroup;
        protected System.Windows.Forms.ComboBox SystemStoreCombo;
        protected System.Windows.Forms.ListView SystemCertificateList;
        protected System.Windows.Forms.ColumnHeader SystemIssuedToColumn;
        protected System.Windows.Forms.ColumnHeader SystemIssuedByColumn;
        protected System.Windows.Forms.ColumnHeader SystemExpirationColumn;
        protected System.Windows.Forms.ColumnHeader SystemThumbprintColumn;
        protected System.Windows.Forms.GroupBox UserCertificatesGroup;
        protected System.Windows.Forms.ListView UserCertificateList;
        protected System.Windows.Forms.ColumnHeader UserIssuedToColumn;
        protected System.Windows.Forms.ColumnHeader UserIssuedByColumn;
        protected System.Windows.Forms.ColumnHeader UserExpirationColumn;
        protected System.Windows.Forms.ColumnHeader UserThumbprintColumn;
        protected System.Windows.Forms.GroupBox UserStoreGroup;
        protected System.Windows.Forms.ComboBox UserStoreCombo;
        protected System.Windows.Forms.GroupBox UserAccountGroup;
        protected System.Windows.Forms.GroupBox PfxCertificatesGroup;
        protected System.Windows.Forms.ListView PfxCertificateList;
        protected System.Windows.Forms.ColumnHeader PfxIssuedToColumn;
        protected System.Windows.Forms.ColumnHeader PfxIssuedByColumn;
        protected System.Windows.Forms.ColumnHeader PfxExpirationColumn;
        protected System.Windows.Forms.ColumnHeader PfxThumbprintColumn;
        protected System.Windows.Forms.GroupBox PfxFileGroup;
        protected System.Windows.Forms.Button PfxBrowseButton;
        protected System.Windows.Forms.GroupBox PemKeyGroup;
        protected System.Windows.Forms.TextBox PemKeyText;
        protected System.Windows.Forms.GroupBox PpkKeyGroup;
        protected System.Windows.Forms.TextBox PpkKeyText;
        protected System.Windows.Forms.TextBox PfxFilePathText;
        protected System.Windows.Forms.GroupBox PublicKeyDataGroup;
        protected System.Windows.Forms.TextBox PublicKeyDataText;
        protected System.Windows.Forms.GroupBox PublicKeyGroup;
        protected System.Windows.Forms.Button PublicKeyOpenButton;
        protected System.Windows.Forms.Button PublicKeyBrowseButton;
        protected System.Windows.Forms.TextBox PublicKeyFilePathText;
        protected System.Windows.Forms.OpenFileDialog FileOpenDialog;
        protected System.Windows.Forms.Label CurrentUserLabel;
        protected System.Windows.Forms.Button ChangeUserButton;
        protected System.Windows.Forms.Label PfxPasswordLabel;
        protected System.Windows.Forms.TextBox PfxPasswordText;
        protected System.Windows.Forms.Label PfxLocationLabel;
        protected System.Windows.Forms.GroupBox PemFileGroup;
        protected System.Windows.Forms.Label PemPasswordLabel;
        protected System.Windows.Forms.TextBox PemPasswordText;
        protected System.Windows.Forms.Label PemLocationLabel;
        protected System.Windows.Forms.Button PemOpenButton;
        protected System.Windows.Forms.TextBox PemFilePathText;
        protected System.Windows.Forms.Button PemBrowseButton;
        protected System.Windows.Forms.GroupBox PpkFileGroup;
        protected System.Windows.Forms.Label PpkPasswordLabel;
        protected System.Windows.Forms.TextBox PpkPasswordText;
        protected System.Windows.Forms.Label PpkLocationLabel;
        protected System.Windows.Forms.Button PpkOpenButton;
        protected System.Windows.Forms.TextBox PpkFilePathText;
        protected System.Windows.Forms.Button PpkBrowseButton;
        protected System.Windows.Forms.GroupBox SshPublicKeyDataGroup;
        protected System.Windows.Forms.TextBox SshPublicKeyDataText;
        protected System.Windows.Forms.GroupBox SshPublicKeyGroup;
        protected System.Windows.Forms.Button SshPublicKeyOpenButton;
        protected System.Windows.Forms.Button SshPublicKeyBrowseButton;
        protected System.Windows.Forms.TextBox SshPublicKeyFilePathText;
        protected System.Windows.Forms.GroupBox KeyFileGroup;
        protected System.Windows.Forms.Label KeyFilePasswordLabel;
        protected System.Windows.Forms.TextBox KeyFilePasswordText;
        protected System.Windows.Forms.Label KeyFileLocationLabel;
        protected System.Windows.Forms.Button KeyFileOpenButton;
        protected System.Windows.Forms.TextBox KeyFilePathText;
        protected System.Windows.Forms.Button KeyFileBrowseButton;
        protected System.Windows.Forms.GroupBox KeyDataGroup;
        protected System.Windows.Forms.Label KeyFormatLabel;
        protected System.Windows.Forms.TextBox KeyFormatText;
        protected System.Windows.Forms.TextBox KeyDataText;
        private System.Resources.ResourceManager resourceManager;
    }
}
