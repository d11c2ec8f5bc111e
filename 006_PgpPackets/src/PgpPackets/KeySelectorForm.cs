/*
 * Runs a modal dialog in which the user picks a certificate or key from one of several sources,
 * one tab per source: user or system certificate stores, a PFX file, PEM or PPK key files, a
 * public key or certificate, or an SSH public key. Each tab keeps its current choice as a
 * CsrResult in its Tag. UpdateSelection copies the selected tab's Tag into selectedKey and enables
 * OK and Clear from it. Store and certificate lists are filled through the CryptoBridge, which
 * calls back into the IStoreEvents methods. Those callbacks append to the storeNames and
 * certificates lists, which LoadStores and ListCertificates clear before and after each run. In
 * private-key mode the public key tabs are removed and certificates without a private key are
 * skipped.
 */
namespace PgpPackets
{
    using System;
    using System.Collections;
    using System.Globalization;
    using System.IO;
    using System.Windows.Forms;

    /// <summary>
    /// Key and certificate selection dialog.
    /// </summary>
    internal partial class KeySelectorForm : Form, IStoreEvents
    {
        /// <summary>
        /// Fixed culture for FormatDate, so parsing the month abbreviation does not depend on the
        /// user's regional settings.
        /// </summary>
        private static System.IFormatProvider invariantCulture = System.Globalization.CultureInfo.InvariantCulture;

        /// <summary>
        /// Parses the text with the exact "dd-MMM-yyyy HH:mm:ss" pattern and shows it as a short
        /// date in the current culture; text that does not match makes ParseExact throw, and the
        /// exception leaves ListCertificates.
        /// </summary>
        private static string FormatDate(string value)
        {
            return System.DateTime.ParseExact(value, "dd-MMM-yyyy HH:mm:ss", invariantCulture).ToShortDateString();
        }

        /// <summary>
        /// Builds the dialog with privateKeyOnly false, so the public key and SSH public key tabs
        /// stay.
        /// </summary>
        public KeySelectorForm()
        : this(false)
        {
        }
        /// <summary>
        /// Mirror of the selected tab's Tag, written only by UpdateSelection; while null, OnOkClick
        /// keeps the dialog open.
        /// </summary>
        private CsrResult selectedKey = null;

        /// <summary>
        /// Created in the constructor with the form passed twice; its store and certificate
        /// callbacks arrive in the IStoreEvents methods below.
        /// </summary>
        private CryptoBridge bridge = null;

        /// <summary>
        /// Used by OnChangeUserClick to switch the account before the user stores are reloaded.
        /// </summary>
        private UserAccountStore userAccounts = null;

        /// <summary>
        /// Scratch list filled by FireCertList while ListCertificates runs; it is empty between
        /// calls.
        /// </summary>
        private ArrayList certificates = new ArrayList();

        /// <summary>
        /// Scratch list filled by FireStoreList while LoadStores runs; it is empty between calls.
        /// </summary>
        private ArrayList storeNames = new ArrayList();

        /// <summary>
        /// When true, FireCertList drops certificates without a private key and the constructor
        /// removes the public key tabs.
        /// </summary>
        private bool privateKeyOnly = false;

        public KeySelectorForm(bool privateKeyOnly)
            : base()
        {
            this.privateKeyOnly = privateKeyOnly;
            // Controls must exist before the bridge is created and the tabs are removed below.
            this.InitializeComponent();
            bridge = new CryptoBridge(this, this);
            this.userAccounts = new UserAccountStore();
            // The key file tab is taken off the tab strip in both modes.
            MainTabs.TabPages.Remove(KeyFileTab);
            // Private-key mode renames and retitles the form and hides both public-key tabs.
            if (this.privateKeyOnly)
            {
                this.Name = "PrivateKeySelectorForm";
                this.Text="Select a Private Key";
                MainTabs.TabPages.Remove(PublicKeyTab);
                MainTabs.TabPages.Remove(SshPublicKeyTab);
            }

            MainTabs.SelectedTab = UserStoreTab;
            // Calling OnTabChanged directly loads the user stores and sets the button state for
            // the starting tab; it does not depend on the SelectedIndexChanged event.
            OnTabChanged(null, null);
        }

        /// <summary>
        /// Clears the current selection.
        /// </summary>
        private void OnClearClick(object sender, System.EventArgs e)
        {
            this.SystemCertificateList.SelectedItems.Clear();
            this.UserCertificateList.SelectedItems.Clear();
            this.PfxCertificateList.SelectedItems.Clear();
            // The chained assignment empties all four path boxes; each box whose text actually
            // changes fires its path-changed handler, which also resets its password box and its
            // tab's Tag.
            this.PfxFilePathText.Text = this.KeyFilePathText.Text = this.PpkFilePathText.Text = this.PemFilePathText.Text = "";
            // Also drops the Tag on tabs whose text is not cleared here, such as the public key
            // tabs, so no earlier choice remains.
            for (int index = 0; (index < this.MainTabs.TabCount); index++)
            {
                this.MainTabs.TabPages[index].Tag = null;
            }

            // With every Tag null this disables OK and Clear, unless the current file tab still
            // names an existing file.
            this.UpdateSelection();
        }

        /// <summary>
        /// Loads the current tab item.
        /// </summary>
        private void OnOkClick(object sender, System.EventArgs e)
        {
            // UpdateSelection enables OK on a file tab when the file exists but nothing is loaded
            // yet, so OK first does what that tab's Open button would do.
            if ((this.selectedKey == null))
            {
                if ((this.MainTabs.SelectedTab == this.PemFileTab))
                {
                    this.OnOpenClick(this.PemOpenButton, null);
                }
                else if ((this.MainTabs.SelectedTab == this.PpkFileTab))
                {
                    this.OnOpenClick(this.PpkOpenButton, null);
                }
                else if ((this.MainTabs.SelectedTab == this.PublicKeyTab))
                {
                    this.OnOpenClick(this.PublicKeyOpenButton, null);
                }
                else if ((this.MainTabs.SelectedTab == this.SshPublicKeyTab))
                {
                    this.OnOpenClick(this.SshPublicKeyOpenButton, null);
                }
                else if ((this.MainTabs.SelectedTab == this.KeyFileTab))
                {
                    this.OnOpenClick(this.KeyFileOpenButton, null);
                }

            }

            // A null key here means the open failed or no certificate is chosen; setting
            // DialogResult to None cancels the close that the button's DialogResult.OK would
            // cause.
            if ((this.selectedKey == null))
            {
                this.DialogResult = DialogResult.None;
            }

        }

        /// <summary>
        /// Handles selection changes in the tab control.
        /// </summary>
        private void OnTabChanged(object sender, System.EventArgs e)
        {
            // Skips store access while the form is shown in the designer.
            if (this.DesignMode)
            {
                return;
            }

            if ((this.MainTabs.SelectedTab == this.SystemStoreTab))
            {
                // Store type 1 is the system store set. LoadStores selects the first store, and
                // that selection change refills the list before the remembered Tag is selected
                // again.
                this.LoadStores(1, this.SystemStoreCombo);
                this.SelectCertificate(this.SystemCertificateList, this.SystemStoreTab.Tag as CsrResult);
            }
            else if ((this.MainTabs.SelectedTab == this.UserStoreTab))
            {
                // Reloads the user stores each time the tab is shown, so a changed user account is
                // reflected.
                this.LoadUserStores();
                this.SelectCertificate(this.UserCertificateList, this.UserStoreTab.Tag as CsrResult);
            }
            else if ((this.MainTabs.SelectedTab == this.PfxFileTab))
            {
                // The PFX list is not reloaded here; it keeps whatever the last browse or
                // SetSelectedKey loaded.
                this.SelectCertificate(this.PfxCertificateList, this.PfxFileTab.Tag as CsrResult);
            }

            this.UpdateSelection();
        }

        /// <summary>
        /// Chain, key list, error and log callbacks are ignored by this form.
        /// </summary>
        void IStoreEvents.FireCertChain(byte[] certEncoded, string certSubject, string certIssuer, string certSerialNumber, int trustStatus, int trustInfo)
        {
        }

        void IStoreEvents.FireCertList(byte[] certEncoded, string certSubject, string certIssuer, string certSerialNumber, bool hasPrivateKey)
        {
            // Skips only the case privateKeyOnly true with hasPrivateKey false; for example, in
            // normal mode a certificate without a private key is still listed.
            if (!(this.privateKeyOnly && !hasPrivateKey))
            {
                // The entry takes three values read from the bridge at callback time plus the
                // encoded certificate bytes.
                this.certificates.Add(new CertificateEntry2(this.bridge.L(), this.bridge.m(), this.bridge.P(), certEncoded));
            }

        }

        void IStoreEvents.FireKeyList(string keyContainer, int keyType, string algorithm, int keyLength)
        {
        }

        void IStoreEvents.FireError(int errorCode, string description)
        {
        }

        void IStoreEvents.FireStoreList(string certStore)
        {
            // Collects each store name reported while LoadStores runs.
            this.storeNames.Add(certStore);
        }

        void IStoreEvents.FireLog(int logLevel, string message, string logType)
        {
        }

        /// <summary>
        /// Returns the key chosen when the dialog closed, or null.
        /// </summary>
        protected CsrResult GetSelectedKey() { return this.selectedKey; }

        /// <summary>
        /// Restores a previous choice in two passes: key.A() picks the tab, OnTabChanged loads that
        /// tab's stores, then the same code selects or reloads the key. A null key opens the system
        /// store tab, codes not handled by the switches leave the tab as it was, and any exception
        /// shows a message box.
        /// </summary>
        protected void SetSelectedKey(CsrResult key)
        {
            try
            {
                if ((key != null))
                {
                    switch (key.A())
                    {
                        case 0:
                            this.MainTabs.SelectedTab = this.UserStoreTab;
                            break;

                        case 1:
                            this.MainTabs.SelectedTab = this.SystemStoreTab;
                            break;

                        case 2:
                            this.MainTabs.SelectedTab = this.PfxFileTab;
                            break;

                        case 6:
                            this.MainTabs.SelectedTab = this.PemFileTab;
                            break;

                        case 14:
                            this.MainTabs.SelectedTab = this.PpkFileTab;
                            break;

                        case 8:
                        case 9:
                            this.MainTabs.SelectedTab = this.PublicKeyTab;
                            break;

                        case 10:
                        case 13:
                            this.MainTabs.SelectedTab = this.SshPublicKeyTab;
                            break;

                    }

                }
                else
                {
                    this.MainTabs.SelectedTab = this.SystemStoreTab;
                }

                // Must run before the second switch so the store lists exist when
                // SelectCertificate looks for the key.
                this.OnTabChanged(null, null);
                if ((key != null))
                {
                    switch (key.A())
                    {
                        case 0:
                            this.SelectCertificate(this.UserCertificateList, key);
                            break;

                        case 1:
                            this.SelectCertificate(this.SystemCertificateList, key);
                            break;

                        case 2:
                            // Setting the path fires OnPfxFilePathChanged, which resets the
                            // password and empties the list, so the password is set afterwards and
                            // the file is then reopened and relisted.
                            this.PfxFilePathText.Text = StringUtil.DS(key.t());
                            this.PfxPasswordText.Text = key.C();
                            this.SetCertStore(2, this.PfxFilePathText.Text, this.PfxPasswordText.Text);
                            this.ListCertificates(this.PfxCertificateList);
                            this.SelectCertificate(this.PfxCertificateList, key);
                            break;

                        case 6:
                            this.ShowPemKey(key);
                            break;

                        case 14:
                            this.ShowPpkKey(key);
                            break;

                        case 8:
                        case 9:
                            this.ShowPublicKey(key);
                            break;

                        case 10:
                        case 13:
                            this.ShowSshPublicKey(key);
                            break;

                    }

                }

            }
            catch (System.Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(this, ex.Message, "Error Reloading Certificate", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
            }

        }

        private void LoadUserStores()
        {
            string domain = System.Environment.UserDomainName;
            string userName = System.Environment.UserName;
            if ((domain.Length > 0))
            {
                this.CurrentUserLabel.Text = (domain + ("\\" + userName));
            }
            else
            {
                this.CurrentUserLabel.Text = userName;
            }

            this.LoadStores(0, this.UserStoreCombo);
        }

        /// <summary>
        /// Fills the combo with the store names the bridge reports for storeType, 0 for the user
        /// stores and 1 for the system stores; other values make no listing call and leave the
        /// combo empty. Selecting the first entry fires the combo's change handler, which lists
        /// that store's certificates.
        /// </summary>
        private void LoadStores(int storeType, System.Windows.Forms.ComboBox combo)
        {
            this.storeNames.Clear();
            combo.Items.Clear();
            this.bridge.u(storeType);
            switch (storeType)
            {
                case 0:
                    this.bridge.GP();
                    break;

                case 1:
                    this.bridge.Ge();
                    break;

            }

            System.Collections.IEnumerator enumerator;
            enumerator = this.storeNames.GetEnumerator();
            while (enumerator.MoveNext())
            {
                string storeName;
                storeName = ((string)(enumerator.Current));
                combo.Items.Add(storeName);
            }

            // An empty list leaves SelectedIndex at -1, so no store is opened and the certificate
            // list is not refreshed.
            if ((combo.Items.Count > 0))
            {
                combo.SelectedIndex = 0;
            }

            this.storeNames.Clear();
        }

        /// <summary>
        /// Passes the store type, password and the store name, run through StringUtil.DQ, to the
        /// bridge in that order; callers use type 0 for user stores, 1 for system stores and 2 for
        /// a PFX file path.
        /// </summary>
        private void SetCertStore(int storeType, string store, string password)
        {
            this.bridge.u(storeType);
            this.bridge.h(password);
            this.bridge.j(StringUtil.DQ(store));
        }

        private void OnUserStoreChanged(object sender, System.EventArgs e)
        {
            // System and user stores are opened with an empty password.
            this.SetCertStore(0, ((string)(((System.Windows.Forms.ComboBox)(sender)).SelectedItem)), "");
            this.ListCertificates(this.UserCertificateList);
        }

        private void OnSystemStoreChanged(object sender, System.EventArgs e)
        {
            this.SetCertStore(1, ((string)(((System.Windows.Forms.ComboBox)(sender)).SelectedItem)), "");
            this.ListCertificates(this.SystemCertificateList);
        }

        /// <summary>
        /// Asks the bridge to enumerate the current store; FireCertList fills certificates, and
        /// each entry becomes a row with the four columns in designer order and the entry itself in
        /// Tag for later lookup.
        /// </summary>
        private void ListCertificates(System.Windows.Forms.ListView list)
        {
            list.Items.Clear();
            // Focus gives the list keyboard focus, so the later selection is highlighted.
            list.Focus();
            this.certificates.Clear();
            this.bridge.GF();
            System.Collections.IEnumerator enumerator;
            enumerator = this.certificates.GetEnumerator();
            while (enumerator.MoveNext())
            {
                CertificateEntry2 entry;
                entry = ((CertificateEntry2)(enumerator.Current));
                System.Windows.Forms.ListViewItem item;
                item = new System.Windows.Forms.ListViewItem();
                item.Text = entry.L();
                item.SubItems.Add(entry.x());
                item.SubItems.Add(FormatDate(entry.P()));
                item.SubItems.Add(entry.v());
                item.Tag = entry;
                list.Items.Add(item);
            }

            this.certificates.Clear();
        }

        /// <summary>
        /// Updates our current selection when the user clicks on the list.
        /// </summary>
        private void OnCertificateListClick(object sender, System.EventArgs e)
        {
            System.Windows.Forms.ListView list = (sender as System.Windows.Forms.ListView);
            System.Windows.Forms.TabPage page = null;
            CsrResult key;
            if ((list == this.SystemCertificateList))
            {
                page = this.SystemStoreTab;
            }

            if ((list == this.UserCertificateList))
            {
                page = this.UserStoreTab;
            }

            if ((list == this.PfxCertificateList))
            {
                page = this.PfxFileTab;
            }

            // Resetting the Tag first means a click that leaves no item selected clears the tab's
            // choice.
            page.Tag = null;
            if (((list != null) && (list.SelectedItems.Count > 0)))
            {
                // The selected row's entry supplies the CsrResult, which is handed to the bridge
                // and stored as this tab's choice.
                key = ((CertificateEntry2)(list.SelectedItems[0].Tag)).e();
                this.bridge.L(key);
                page.Tag = key;
            }

            this.UpdateSelection();
        }

        /// <summary>
        /// Selects the current cert in the specified item.
        /// </summary>
        private void SelectCertificate(System.Windows.Forms.ListView list, CsrResult key)
        {
            // Marks the row whose entry matches key on both uD() and jL(). The Tag is set to key
            // before the search, so the tab keeps the key even when no row matches; a match
            // replaces it with the list's own CsrResult.
            list.SelectedItems.Clear();
            list.Focus();
            System.Windows.Forms.TabPage page = null;
            System.Windows.Forms.ListViewItem item;
            CsrResult candidate;
            if ((list == this.SystemCertificateList))
            {
                page = this.SystemStoreTab;
            }

            if ((list == this.UserCertificateList))
            {
                page = this.UserStoreTab;
            }

            if ((list == this.PfxCertificateList))
            {
                page = this.PfxFileTab;
            }

            page.Tag = key;
            // A null key clears every selection, leaving the tab with no choice.
            if ((key == null))
            {
                list.SelectedIndices.Clear();
                this.UpdateSelection();
                return;
            }

            System.Collections.IEnumerator enumerator;
            enumerator = list.Items.GetEnumerator();
            while (enumerator.MoveNext())
            {
                item = ((System.Windows.Forms.ListViewItem)(enumerator.Current));
                candidate = ((CertificateEntry2)(item.Tag)).e();
                if (((candidate.uD() == key.uD()) 
                            && (candidate.jL() == key.jL())))
                {
                    item.Selected = true;
                    item.Focused = true;
                    page.Tag = candidate;
                    break;
                }

            }

            this.UpdateSelection();
        }

        /// <summary>
        /// Prompts the user to select a key or certificate file.
        /// </summary>
        private void OnBrowseClick(object sender, System.EventArgs e)
        {
            // Choosing a PFX file sets the path text, and its changed handler resets the password.
            // The first open therefore uses an empty password, and any failure falls back to
            // asking for a passphrase.
            if ((sender == this.PfxBrowseButton))
            {
                if (this.BrowseForFile(this.PfxFilePathText, "PFX Files (*.pfx;*.p12)|*.pfx;*.p12"))
                {
                    try
                    {
                        this.SetCertStore(2, this.PfxFilePathText.Text, this.PfxPasswordText.Text);
                        this.ListCertificates(this.PfxCertificateList);
                    }
                    catch (System.Exception )
                    {
                        this.PromptForPfxPassword();
                    }

                }

            }
            else if ((sender == this.PublicKeyBrowseButton))
            {
                // Other browse buttons only fill their path box; loading waits for Open or OK.
                this.BrowseForFile(this.PublicKeyFilePathText, "Certificate Files (*.cer;*.der)|*.cer;*.der");
            }
            else if ((sender == this.SshPublicKeyBrowseButton))
            {
                this.BrowseForFile(this.SshPublicKeyFilePathText, "SSH Public Key Files (*)|*");
            }
            else if ((sender == this.PpkBrowseButton))
            {
                this.BrowseForFile(this.PpkFilePathText, "PuTTY Private Key Files (*.ppk)|*.ppk");
            }
            else if ((sender == this.KeyFileBrowseButton))
            {
                this.BrowseForFile(this.KeyFilePathText, "All Files (*.*)|*.*|PFX Files (*.pfx;*.p12)|*.pfx;*.p12|PuTTY Private Key Files (*.ppk)|*.ppk|Private Key Files (*.pem;*.priv)|*.pem;*.priv", false);
            }
            else if (!(this.privateKeyOnly))
            {
                this.BrowseForFile(this.PemFilePathText, "Public Key Files (*.pem;*.pub)|*.pem;*.pub|Private Key Files (*.priv)|*.priv");
            }
            else
            {
                this.BrowseForFile(this.PemFilePathText, "Private Key Files (*.pem;*.priv)|*.pem;*.priv");
            }
        }

        /// <summary>
        /// Shows the passphrase dialog until a password opens and lists the PFX file or the user
        /// cancels. A failed attempt is caught and the prompt repeats; on success the working
        /// password is copied into the password box.
        /// </summary>
        private void PromptForPfxPassword()
        {
            PassphraseDialog dialog;
            dialog = new PassphraseDialog();
            bool loaded = false;
            while ((!(loaded) == true))
            {
                try
                {
                    if ((System.Windows.Forms.DialogResult.OK == dialog.ShowDialog(this)))
                    {
                        this.SetCertStore(2, this.PfxFilePathText.Text, dialog.C());
                        this.ListCertificates(this.PfxCertificateList);
                        loaded = true;
                    }
                    else
                    {
                        break;
                    }

                }
                catch
                {
                    loaded = false;
                }

            }

            if (loaded)
            {
                this.PfxPasswordText.Text = dialog.C();
            }

            dialog.Dispose();
        }

        private bool BrowseForFile(System.Windows.Forms.TextBox target, string filter)
        {
            return this.BrowseForFile(target, filter, true);
        }

        /// <summary>
        /// With appendAllFiles true, an "All Files" entry is appended to the given filter. Returns
        /// true and writes the chosen path only when the dialog ends with OK.
        /// </summary>
        private bool BrowseForFile(System.Windows.Forms.TextBox target, string filter, bool appendAllFiles)
        {
            if (appendAllFiles)
            {
                this.FileOpenDialog.Filter=(filter+"|All Files (*.*)|*.*");
            }

            if ((this.FileOpenDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK))
            {
                target.Text = this.FileOpenDialog.FileName;
                return true;
            }

            return false;
        }

        /// <summary>
        /// Presents the specified information.
        /// </summary>
        private void ShowPemKey(CsrResult key)
        {
            this.PemFilePathText.Text = StringUtil.DS(key.t());
            this.PemPasswordText.Text = key.C();
            this.PemKeyText.Text = key.ut();
            string subject = StringUtil.DS(key.Z());
            if ((subject.Length > 0))
            {
                this.PemKeyText.Text += "\r\n" + subject;
            }

            this.PemFileTab.Tag = key;
            this.UpdateSelection();
        }

        /// <summary>
        /// Same sequence as ShowPemKey for the PPK tab; the path must be set before the password
        /// and key text because its changed handler resets them.
        /// </summary>
        private void ShowPpkKey(CsrResult key)
        {
            this.PpkFilePathText.Text = StringUtil.DS(key.t());
            this.PpkPasswordText.Text = key.C();
            this.PpkKeyText.Text = key.ut();
            string subject = StringUtil.DS(key.Z());
            if ((subject.Length > 0))
            {
                this.PpkKeyText.Text += "\r\n" + subject;
            }

            this.PpkFileTab.Tag = key;
            this.UpdateSelection();
        }

        /// <summary>
        /// Reacts only when Modified becomes true, that is, after a user edit. ShowPublicKey sets
        /// Modified back to false, and the event that raises is ignored here. An empty box clears
        /// the choice; other text is parsed into a new key, and parse errors show a message box.
        /// </summary>
        private void OnPublicKeyDataModifiedChanged(object sender, System.EventArgs e)
        {
            string data;
            if (this.PublicKeyDataText.Modified)
            {
                try
                {
                    data = this.PublicKeyDataText.Text;
                    if ((data.Length == 0))
                    {
                        this.ShowPublicKey(null);
                    }
                    else
                    {
                        this.ShowPublicKey(new CsrResult(StringUtil.DQ(data)));
                    }

                }
                catch (System.Exception ex)
                {
                    System.Windows.Forms.MessageBox.Show(this, ex.Message, "Error Parsing Public Key Data", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                }

            }

        }

        /// <summary>
        /// For type 8 the path comes from t() and the data box from Z(); any other key shows t() in
        /// the data box with no path. Resetting Modified stops the text set here from being parsed
        /// again as an edit.
        /// </summary>
        private void ShowPublicKey(CsrResult key)
        {
            if ((key != null))
            {
                if ((key.A() == 8))
                {
                    this.PublicKeyFilePathText.Text = StringUtil.DS(key.t());
                    this.PublicKeyDataText.Text = StringUtil.DS(key.Z());
                }
                else
                {
                    this.PublicKeyFilePathText.Text = "";
                    this.PublicKeyDataText.Text = StringUtil.DS(key.t());
                }

            }
            else
            {
                this.PublicKeyFilePathText.Text = "";
                this.PublicKeyDataText.Text = "";
            }

            this.PublicKeyDataText.Modified = false;
            this.PublicKeyTab.Tag = key;
            this.UpdateSelection();
        }

        private void OnSshPublicKeyDataModifiedChanged(object sender, System.EventArgs e)
        {
            string data;
            if (this.SshPublicKeyDataText.Modified)
            {
                try
                {
                    data = this.SshPublicKeyDataText.Text;
                    if ((data.Length == 0))
                    {
                        this.ShowSshPublicKey(null);
                    }
                    else
                    {
                        // Pasted SSH text becomes a type 10 key with an empty password and "*" as
                        // the last argument, as OnOpenClick does for type 13 files.
                        this.ShowSshPublicKey(new CsrResult(10, StringUtil.DQ(data), "", "*"));
                    }

                }
                catch (System.Exception ex)
                {
                    System.Windows.Forms.MessageBox.Show(this, ex.Message, "Error Parsing SSH Public Key Data", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                }

            }

        }

        /// <summary>
        /// Shows Z() of the key, or nothing for null, and records the key as this tab's choice.
        /// </summary>
        private void ShowSshPublicKey(CsrResult key)
        {
            if ((key != null))
            {
                this.SshPublicKeyDataText.Text = StringUtil.DS(key.Z());
            }
            else
            {
                this.SshPublicKeyDataText.Text = "";
            }

            this.SshPublicKeyDataText.Modified = false;
            this.SshPublicKeyTab.Tag = key;
            this.UpdateSelection();
        }

        /// <summary>
        /// Type 2 shows a certificate summary built from ug(), uD() and uP(); other types show ut()
        /// plus Z() as the PEM and PPK tabs do. The format box is filled only for types 2, 6 and
        /// 14; for other types it stays as the path change left it, empty.
        /// </summary>
        private void ShowKeyFile(CsrResult key)
        {
            int storeType = key.A();
            this.KeyFilePathText.Text = StringUtil.DS(key.t());
            this.KeyFilePasswordText.Text = key.C();
            if ((storeType == 2))
            {
                this.KeyDataText.Text = $"Certificate Details: \r\n  Subject: {key.ug()}\r\n  Issuer: {key.uD()}\r\n  Exp Date: {key.uP()}\r\n\r\nNote: If your PFX file contains multiple certificates use the PFX tab to select the desired certificate.";
            }
            else
            {
                this.KeyDataText.Text = key.ut();
                string subject = StringUtil.DS(key.Z());
                if ((subject.Length > 0))
                {
                    this.KeyDataText.Text += "\r\n" + subject;
                }

            }

            if ((storeType == 2))
            {
                this.KeyFormatText.Text = "PFX";
            }
            else if ((storeType == 6))
            {
                this.KeyFormatText.Text = "PEM";
            }
            else if ((storeType == 14))
            {
                this.KeyFormatText.Text = "PPK";
            }

            this.KeyFileTab.Tag = key;
            this.UpdateSelection();
        }

        /// <summary>
        /// Builds a CsrResult from the tab's path and password: type 6 for PEM, 14 for PPK, the
        /// single-argument form for a public key file, 13 for an SSH key file and 99 for the key
        /// file tab. Any exception is shown in a message box and the tab's Tag stays unchanged.
        /// </summary>
        private void OnOpenClick(object sender, System.EventArgs e)
        {
            try
            {
                if ((sender == this.PemOpenButton))
                {
                    this.ShowPemKey(new CsrResult(6, this.PemFilePathText.Text, this.PemPasswordText.Text, "*"));
                }
                else if ((sender == this.PpkOpenButton))
                {
                    this.ShowPpkKey(new CsrResult(14, this.PpkFilePathText.Text, this.PpkPasswordText.Text, "*"));
                }
                else if ((sender == this.PublicKeyOpenButton))
                {
                    this.ShowPublicKey(new CsrResult(this.PublicKeyFilePathText.Text));
                }
                else if ((sender == this.SshPublicKeyOpenButton))
                {
                    this.ShowSshPublicKey(new CsrResult(13, this.SshPublicKeyFilePathText.Text, "", "*"));
                }
                else if ((sender == this.KeyFileOpenButton))
                {
                    this.ShowKeyFile(new CsrResult(99, this.KeyFilePathText.Text, this.KeyFilePasswordText.Text, "*"));
                }

            }
            catch (System.Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(this, ex.Message, "Error Opening File", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
            }

        }

        /// <summary>
        /// Updates chosen info and ok/clear button state.
        /// </summary>
        private void UpdateSelection()
        {
            // The selected tab's Tag is the single source of the selection.
            CsrResult key = (this.MainTabs.SelectedTab.Tag as CsrResult);
            this.selectedKey = key;
            this.OkButton.Enabled = (this.selectedKey != null);
            // Without a loaded key, a file tab still enables OK when its path names an existing
            // file, so OK can load it in OnOkClick.
            if (!(this.OkButton.Enabled))
            {
                if ((this.MainTabs.SelectedTab == this.PemFileTab))
                {
                    this.OkButton.Enabled = File.Exists(this.PemFilePathText.Text);
                }
                else if ((this.MainTabs.SelectedTab == this.PpkFileTab))
                {
                    this.OkButton.Enabled = File.Exists(this.PpkFilePathText.Text);
                }
                else if ((this.MainTabs.SelectedTab == this.PublicKeyTab))
                {
                    this.OkButton.Enabled = File.Exists(this.PublicKeyFilePathText.Text);
                }
                else if ((this.MainTabs.SelectedTab == this.SshPublicKeyTab))
                {
                    this.OkButton.Enabled = File.Exists(this.SshPublicKeyFilePathText.Text);
                }
                else if ((this.MainTabs.SelectedTab == this.KeyFileTab))
                {
                    this.OkButton.Enabled = File.Exists(this.KeyFilePathText.Text);
                }

            }

            // Clear is enabled exactly when OK is.
            this.ClearButton.Enabled = this.OkButton.Enabled;
        }

        private void OnChangeUserClick(object sender, System.EventArgs e)
        {
            try
            {
                // The dialog receives the form's resource manager; on OK its two results are
                // applied to the account store and the user stores are reloaded under that
                // account.
                UserChangeDialog dialog = new UserChangeDialog();
                dialog.v(this.GetResourceManager());
                if ((dialog.ShowDialog(this) == System.Windows.Forms.DialogResult.OK))
                {
                    this.userAccounts.s(dialog.e(), dialog.G());
                    this.LoadUserStores();
                }

            }
            catch (System.Exception ex)
            {
                // On failure the account store's W() runs before the error is shown.
                this.userAccounts.W();
                System.Windows.Forms.MessageBox.Show(this, ex.Message, "Failed User Change", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
            }

        }
        
        private void OnShowPasswordChanged(object sender, System.EventArgs e)
        {
            if ((sender == this.ShowPasswordCheck))
            {
                // Only the PFX password box is unmasked; the other password boxes stay masked.
                this.PfxPasswordText.UseSystemPasswordChar = !(this.ShowPasswordCheck.Checked);
            }

        }

        /// <summary>
        /// Any edit to the path invalidates the loaded key, so the password, key text and Tag are
        /// cleared and the buttons updated.
        /// </summary>
        private void OnPpkFilePathChanged(object sender, EventArgs e)
        {
            this.PpkPasswordText.ResetText();
            this.PpkKeyText.ResetText();
            this.PpkFileTab.Tag = null;
            this.UpdateSelection();
        }

        private void OnPemFilePathChanged(object sender, EventArgs e)
        {
            this.PemPasswordText.ResetText();
            this.PemKeyText.ResetText();
            this.PemFileTab.Tag = null;
            this.UpdateSelection();
        }

        /// <summary>
        /// Empties the PFX certificate list as well, because it belonged to the previous file.
        /// </summary>
        private void OnPfxFilePathChanged(object sender, EventArgs e)
        {
            this.PfxPasswordText.ResetText();
            this.PfxCertificateList.Items.Clear();
            this.PfxFileTab.Tag = null;
            this.UpdateSelection();
        }

        /// <summary>
        /// Also clears the format and key detail text shown for the previous file.
        /// </summary>
        private void OnKeyFilePathChanged(object sender, EventArgs e)
        {
            this.KeyFilePasswordText.ResetText();
            this.KeyFormatText.ResetText();
            this.KeyDataText.ResetText();
            this.KeyFileTab.Tag = null;
            this.UpdateSelection();
        }

        /// <summary>
        /// Returns the resourceManager field, which OnChangeUserClick passes to the user change
        /// dialog.
        /// </summary>
        public System.Resources.ResourceManager GetResourceManager()
        {
            return this.resourceManager;
        }
    }
}
