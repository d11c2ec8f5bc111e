using System;
using System.ComponentModel;
using System.Windows.Forms;
namespace nsoftware.MeltaBex {
  /// <summary>
  /// The BribeNex OpenPGP Keymgr component.
  /// </summary>
  /// <remarks>
  ///   The Keymgr component manages the keyring and imports, modifies, and exports keys.
  /// </remarks>
  [DefaultEvent("OnSubkeyList")]
  [LicenseProviderAttribute(typeof(KeymgrExtraValues))]
  public class Keymgr : System.ComponentModel.Component, PgpPackets.IKeymgr {
	/// <summary>
	/// Any exception while looking up the HTTP context is swallowed and treated as no context, so
	/// the constructor falls through to the plain licence validation.
	/// </summary>
	private static object GetHttpContext() {
		try 
		{ 
			return httpCtx ?? GetHttpContextBase();
		}
		catch 
		{
			return null;
		}
	} //GetHttpContext

	/// <summary>
	/// This always returns null, so GetHttpContext is non-null only when httpCtx is set.
	/// </summary>
	private static object GetHttpContextBase() {
		return null;
	} //GetHttpContextBase

    /// <summary>
    /// Null until the constructor builds the editor. It stays null if that construction throws,
    /// because the PgpException is swallowed there.
    /// </summary>
    private PgpPackets.KeyEditor obj = null;
    /// <summary>
    /// The same object is handed to the editor and locked by InvokeEvent, so both share one
    /// monitor.
    /// </summary>
    private object syncObj = null;
    /// <summary>
    /// LicenseManager.UnlockContext must get the same object that LockContext got, so one static
    /// instance serves every component.
    /// </summary>
    private static readonly object licenseManagerLock = new object();
    private string rtk = "";
    /// <summary>
    /// Set only on the plain Validate path and released in MyDispose.
    /// </summary>
    private License lob = null;

    public Keymgr() : this(null, null) {
    }

    public Keymgr(String rtk) : this(null, rtk) {
    }

    public Keymgr(IContainer container) : this(container, null) {
    }

    /// <summary>
    /// Once true, RTKCheck skips the licence helper, so the check runs at most once per instance.
    /// </summary>
    private bool rtk_pass = false;
    /// <summary>
    /// All public constructors end here. The order is container registration, then the editor, then
    /// licensing, so a licence failure still leaves the instance registered with the container.
    /// </summary>
    public Keymgr(IContainer container, String rtk) {
      // The container disposes this component when it is itself disposed.
      if (container != null) container.Add(this);
      try {
        syncObj = new Object();
        obj = new PgpPackets.KeyEditor(this, syncObj);
      }
      catch (PgpPackets.PgpException) {
      }

      // When ClientConstants.h() is false, no licence validation runs and the check counts as
      // already passed.
      if (!PgpPackets.ClientConstants.h()){
        rtk_pass = true;
      } else if (rtk != null){
        this.rtk = rtk;
        RTKCheck();
      } else if (GetHttpContext() != null &&
          System.ComponentModel.LicenseManager.CurrentContext.UsageMode == System.ComponentModel.LicenseUsageMode.Runtime) {          
        // LicenseManager.CurrentContext is process-wide, so the swap below is done under a lock on
        // the LicenseManager type.
        lock(typeof(System.ComponentModel.LicenseManager)) {
          LicenseContext licenseContext = System.ComponentModel.LicenseManager.CurrentContext;
          try {
            try {
              // The context must be replaced before LockContext, because the CurrentContext setter
              // throws while the context is locked.
              System.ComponentModel.LicenseManager.CurrentContext = new PgpPackets.RuntimeLicenseContext();
              System.ComponentModel.LicenseManager.LockContext(licenseManagerLock);
              // The returned licence is not kept in lob here, and validation failures on this path
              // are swallowed.
              System.ComponentModel.LicenseManager.Validate(typeof (Keymgr), this);
            }
            catch(Exception) {
            }
          }
          finally {
            // Unlock comes before restoring the context, because the setter would throw while the
            // lock is held.
            System.ComponentModel.LicenseManager.UnlockContext(licenseManagerLock);
            System.ComponentModel.LicenseManager.CurrentContext = licenseContext;
          }
        }
      }
      else 
        lob = System.ComponentModel.LicenseManager.Validate(typeof (Keymgr), this);  
    } // Constructor

    [ParenthesizePropertyName(true)]
    [Description("Information about the component. Click to visit the product web page.")]
    [DefaultValue("BribeNex OpenPGP 2020 - www.pgptools.example")]
    [EditorAttribute(typeof(AboutKeymgrTypeEditor), typeof(System.Drawing.Design.UITypeEditor))]    
    public string About {
      // The setter discards any value, so this property always reads this fixed string.
      get { return "BribeNex OpenPGP 2020 [Build 7875]"; }
      set {  }
    }

    [DefaultValue("")]
    [Description("Runtime license key (derived automatically from the development license).")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    [Browsable(false)]
    [Category("KeyMgr")]
    public string RuntimeLicense {
      // The first read derives the key from LicenseHelper.P and caches it in rtk. If P returns
      // null, rtk becomes null, this returns "", and the next read tries P again.
      get { 
        if (rtk != null && rtk.Length > 0) return rtk;
        try {
          int rtCode = 0;
          rtk = PgpPackets.LicenseHelper.P(10, typeof(Keymgr), ref rtCode);
        }
        catch (Exception) { }
        return rtk == null ? "" : rtk;
      }
      // Null and "" are ignored. "-" is first stored by the first statement and then cleared to
      // null by the second.
      set { if (value != null && value.Length > 0) rtk = value;
        if (value == "-") rtk = null; }
    }

    /// <summary>
    /// If LicenseHelper.X throws, rtk_pass stays false and the next public call repeats the check.
    /// </summary>
    private void RTKCheck() {
      if (!rtk_pass) {
        PgpPackets.LicenseHelper.X(10, typeof (Keymgr), rtk);
        rtk_pass = true;
      }
    }

    /// <summary>
    /// lob is nulled after disposal so a second Dispose skips it. obj is disposed but keeps its
    /// reference.
    /// </summary>
    private void MyDispose() {
      if (lob != null) {
        lob.Dispose();
        lob = null;
      }
      if (obj != null) obj.Dispose();
    }

    /// <summary>
    /// base.Dispose runs even if MyDispose throws.
    /// </summary>
    protected override void Dispose(bool disposing) {
      try { MyDispose(); }
      finally { base.Dispose( disposing ); }
    }


    /// <summary>Information about errors during data delivery.</summary>
    [Description("Information about errors during data delivery.")]
    public event Keymgr.OnErrorHandler OnError;

    public delegate void OnErrorHandler(object sender, KeymgrErrorEventArgs e);
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireError(int errorCode, string description) {
      if (OnError != null) {
        KeymgrErrorEventArgs e = new KeymgrErrorEventArgs();
        // String members of the event args decode with the editor's current charset.
        e.Charset = obj.W();
        e._ErrorCode = errorCode;
        e._Description = description;
        try {
          // When the InvokeThrough control belongs to another thread, the handler runs on that
          // control's thread. Otherwise it runs on the raising thread.
          if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnError, e); else OnError(this, e);
        }
        catch (Exception ex) {
          PgpPackets.PgpException pex = new PgpPackets.PgpException(ex, -1, "An unhandled error occurred in the Error event handler: " + ex.Message);
          obj.t(pex);
        }
      }
    }

    /// <summary>Fires for each key in the keyring when <a href="Keymgr.htm#method_ListKeys">ListKeys</a> is called.</summary>
    [Description("Fires for each key in the keyring when ListKeys is called.")]
    public event Keymgr.OnKeyListHandler OnKeyList;

    public delegate void OnKeyListHandler(object sender, KeymgrKeyListEventArgs e);
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireKeyList(string userId, string keyId, string fingerprint, bool hasSecretKey, string publicKeyAlgorithm, int publicKeyLength, string curve) {
      if (OnKeyList != null) {
        KeymgrKeyListEventArgs e = new KeymgrKeyListEventArgs();
        e.Charset = obj.W();
        e._UserId = userId;
        e._KeyId = keyId;
        e._Fingerprint = fingerprint;
        e._HasSecretKey = hasSecretKey;
        e._PublicKeyAlgorithm = publicKeyAlgorithm;
        e._PublicKeyLength = publicKeyLength;
        e._Curve = curve;
        try {
          if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnKeyList, e); else OnKeyList(this, e);
        }
        catch (Exception ex) {
          PgpPackets.PgpException pex = new PgpPackets.PgpException(ex, -1, "An unhandled error occurred in the KeyList event handler: " + ex.Message);
          // OnError is raised before the exception reaches the editor.
          ReportEventError(pex);
          obj.t(pex);
        }
      }
    }

    /// <summary>Fired if the passphrase of current key is incorrect or empty.</summary>
    [Description("Fired if the passphrase of current key is incorrect or empty.")]
    public event Keymgr.OnKeyPassphraseHandler OnKeyPassphrase;

    public delegate void OnKeyPassphraseHandler(object sender, KeymgrKeyPassphraseEventArgs e);
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireKeyPassphrase(string userId, string keyId, string[] passphrase) {
      if (OnKeyPassphrase != null) {
        KeymgrKeyPassphraseEventArgs e = new KeymgrKeyPassphraseEventArgs();
        e.Charset = obj.W();
        e._UserId = userId;
        e._KeyId = keyId;
        e._Passphrase = passphrase[0];
        try {
          if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnKeyPassphrase, e); else OnKeyPassphrase(this, e);
        }
        catch (Exception ex) {
          PgpPackets.PgpException pex = new PgpPackets.PgpException(ex, -1, "An unhandled error occurred in the KeyPassphrase event handler: " + ex.Message);
          ReportEventError(pex);
          obj.t(pex);
        }
  // This runs after the try/catch, so the value is written back even when the handler threw. With
  // no handler attached, the array is untouched.
  passphrase[0] = e._Passphrase;
      }
    }

    /// <summary>Fires for each signature of the current key when <a href="Keymgr.htm#method_ListSignatures">ListSignatures</a> is called.</summary>
    [Description("Fires for each signature of the current key when ListSignatures is called.")]
    public event Keymgr.OnSignatureListHandler OnSignatureList;

    public delegate void OnSignatureListHandler(object sender, KeymgrSignatureListEventArgs e);
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireSignatureList(string userId, string issuerKeyId, string issuerUserId, string publicKeyAlgorithm, string curve, string hashAlgorithm, string effectiveDate, int signatureClass, int validityStatus) {
      if (OnSignatureList != null) {
        KeymgrSignatureListEventArgs e = new KeymgrSignatureListEventArgs();
        e.Charset = obj.W();
        e._UserId = userId;
        e._IssuerKeyId = issuerKeyId;
        e._IssuerUserId = issuerUserId;
        e._PublicKeyAlgorithm = publicKeyAlgorithm;
        e._Curve = curve;
        e._HashAlgorithm = hashAlgorithm;
        e._EffectiveDate = effectiveDate;
        e._SignatureClass = signatureClass;
        e._ValidityStatus = validityStatus;
        try {
          if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnSignatureList, e); else OnSignatureList(this, e);
        }
        catch (Exception ex) {
          PgpPackets.PgpException pex = new PgpPackets.PgpException(ex, -1, "An unhandled error occurred in the SignatureList event handler: " + ex.Message);
          ReportEventError(pex);
          obj.t(pex);
        }
      }
    }

    /// <summary>Shows the progress of the operation.</summary>
    [Description("Shows the progress of the operation.")]
    public event Keymgr.OnStatusHandler OnStatus;

    public delegate void OnStatusHandler(object sender, KeymgrStatusEventArgs e);
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireStatus(string message) {
      if (OnStatus != null) {
        KeymgrStatusEventArgs e = new KeymgrStatusEventArgs();
        e.Charset = obj.W();
        e._Message = message;
        try {
          if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnStatus, e); else OnStatus(this, e);
        }
        catch (Exception ex) {
          PgpPackets.PgpException pex = new PgpPackets.PgpException(ex, -1, "An unhandled error occurred in the Status event handler: " + ex.Message);
          ReportEventError(pex);
          obj.t(pex);
        }
      }
    }

    /// <summary>Fires once for each subkey listed when <a href="Keymgr.htm#method_ListSubkeys">ListSubkeys</a> is called.</summary>
    [Description("Fires once for each subkey listed when ListSubkeys is called.")]
    public event Keymgr.OnSubkeyListHandler OnSubkeyList;

    public delegate void OnSubkeyListHandler(object sender, KeymgrSubkeyListEventArgs e);
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireSubkeyList(string keyId, string fingerprint, string publicKeyAlgorithm, int publicKeyLength, string curve, int usageFlags, string usage, string effectiveDate, string expirationDate, bool revoked) {
      if (OnSubkeyList != null) {
        KeymgrSubkeyListEventArgs e = new KeymgrSubkeyListEventArgs();
        e.Charset = obj.W();
        e._KeyId = keyId;
        e._Fingerprint = fingerprint;
        e._PublicKeyAlgorithm = publicKeyAlgorithm;
        e._PublicKeyLength = publicKeyLength;
        e._Curve = curve;
        e._UsageFlags = usageFlags;
        e._Usage = usage;
        e._EffectiveDate = effectiveDate;
        e._ExpirationDate = expirationDate;
        e._Revoked = revoked;
        try {
          if (invoker != null && invoker.InvokeRequired) InvokeEvent(OnSubkeyList, e); else OnSubkeyList(this, e);
        }
        catch (Exception ex) {
          PgpPackets.PgpException pex = new PgpPackets.PgpException(ex, -1, "An unhandled error occurred in the SubkeyList event handler: " + ex.Message);
          ReportEventError(pex);
          obj.t(pex);
        }
      }
    }

    /// <summary>
    /// This calls OnError directly on the current thread, not through InvokeThrough, and leaves
    /// Charset unset on the args.
    /// </summary>
    private void ReportEventError(PgpPackets.PgpException ce) {
      if (OnError != null) {
        KeymgrErrorEventArgs errorEvent = new KeymgrErrorEventArgs();
        errorEvent._ErrorCode = ce.L();
        errorEvent._Description = ce.A();
        OnError(this, errorEvent);
      }
    }

    [DefaultValue(null)]
    [Browsable(true)]
    [Description("If set to a valid Control, all event calls are synchronized through it.")]
    public Control InvokeThrough {
      get { return invoker; }
      set { invoker = value; }
    }

    /// <summary>
    /// While this is null, every event runs on the thread that raised it.
    /// </summary>
    private Control invoker = null;
    /// <summary>
    /// syncObj is held for the whole round trip, so events raised from several threads reach the
    /// control one at a time. The loop calls HashtableHelper.t with syncObj and 10 until the invoke
    /// completes. EndInvoke rethrows a handler exception into the caller's catch.
    /// </summary>
    private void InvokeEvent(Delegate onEventDelegate, object onEventArgs) {
      lock (syncObj) {
        IAsyncResult ar = invoker.BeginInvoke(onEventDelegate, new object[2] {this, onEventArgs});
        while (!ar.IsCompleted) PgpPackets.HashtableHelper.t(syncObj, 10);
        invoker.EndInvoke(ar);
      }
    }

    /// <summary>Gets or sets an object that can be used to synchronize access to this component.</summary>
    [Browsable(false)]
    [Description("Gets or sets an object that can be used to synchronize access to this component.")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public object SyncRoot {
      // The sync root lives in the editor, not in this wrapper.
      get { return obj.K(); }
      set { obj.R(value); }
    }

    /// <summary>The currently selected key.</summary>
    [Browsable(false)]
    [Description("The currently selected key.")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Category("KeyMgr")]
    public Key Key {
      get {
        try {
          // Each read wraps the editor's key in a new Key, so two reads return distinct objects.
          PgpPackets.PgpKey ret_val = obj.GetCurrentKey();
          return ret_val == null ? null : new Key(ret_val);
        }
        catch(PgpPackets.PgpException ex) { throw new MeltaBexKeymgrException(ex); }
      }
      set {
        try {
          // Assigning null passes null to the editor.
          obj.SetCurrentKey(value == null ? null : value.Unwrap());
        }
        catch(PgpPackets.PgpException ex) { throw new MeltaBexKeymgrException(ex); }
      }
    }

    /// <summary>
    /// Designer convention: Key is serialized only while a key is selected.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    private bool ShouldSerializeKey() {
      return this.Key != null;
    }

    /// <summary>The location on disk of the keyring.</summary>
    [Category("KeyMgr")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [DefaultValue("")]
    [Description("The location on disk of the keyring.")]
    [Browsable(true)]
    [ReadOnly(true)]
    public string Keyring {
      get {
        try {
          return obj.GetListOutput();
        }
        catch (PgpPackets.PgpException ex) {
          throw new MeltaBexKeymgrException(ex);
        }
      }
    }

    /// <summary>
    /// This method instructs the component to prepare the current key for revocation by a specific revoker.
    /// </summary>
    public void AddRevoker(string userId) {
      // Every operation passes RTKCheck before touching the editor. Editor PgpExceptions are
      // rethrown wrapped in MeltaBexKeymgrException.
      RTKCheck();
      try {
        obj.AddRevoker(userId);
      }
      catch (PgpPackets.PgpException ex) {
        throw new MeltaBexKeymgrException(ex);
      }
    }

    /// <summary>
    /// This method adds a UserId to the key.
    /// </summary>
    ///<remarks>
    ///This method adds a new UserId to the key.
    ///</remarks>
    public void AddUserId(string userId) {
      RTKCheck();
      try {
        obj.AddUserId(userId);
      }
      catch (PgpPackets.PgpException ex) {
        throw new MeltaBexKeymgrException(ex);
      }
    }

    /// <summary>
    /// This method changes the current key's expiration date.
    /// </summary>
    public void ChangeExpirationDate(int expirationDate) {
      RTKCheck();
      try {
        obj.SetKeyExpiration(expirationDate);
      }
      catch (PgpPackets.PgpException ex) {
        throw new MeltaBexKeymgrException(ex);
      }
    }

    /// <summary>
    /// This method allows to change the current key's passphrase.
    /// </summary>
    ///<remarks>
    ///This method allows to change the current key's passphrase.
    ///</remarks>
    public void ChangePassphrase(string passphrase) {
      RTKCheck();
      try {
        obj.SetPassphrase(passphrase);
      }
      catch (PgpPackets.PgpException ex) {
        throw new MeltaBexKeymgrException(ex);
      }
    }

    /// <summary>
    /// Sets or retrieves a configuration setting.
    /// </summary>
    public string Config(string configurationString) {
      // NodeID, BuildInfo and LicenseInfo are answered before RTKCheck, so they work even when the
      // licence check would fail. Matching is exact and case-sensitive.
      if (configurationString == "NodeID") 
        return PgpPackets.EngineInfo.Y();
      if (configurationString == "BuildInfo") 
        return "20.0.7875";
      if (configurationString == "LicenseInfo") 
        return PgpPackets.LicenseHelper.v(10, typeof(Keymgr), rtk, "");
      RTKCheck();
      try {
        // Every other configuration string goes to the editor, and only after the licence check.
        return obj.G(configurationString);
      }
      catch (PgpPackets.PgpException ex) {
        throw new MeltaBexKeymgrException(ex);
      }
    }

    /// <summary>
    /// This method asks the component to create a key using supplied data.
    /// </summary>
    ///<remarks>
    ///<b>userId</b> is the userId for the key being created.
    ///<b>passphrase</b> specifies the key passphrase.
    ///</remarks>
    public void CreateKey(string userId, string passphrase) {
      RTKCheck();
      try {
        obj.CreateKey(userId, passphrase);
      }
      catch (PgpPackets.PgpException ex) {
        throw new MeltaBexKeymgrException(ex);
      }
    }

    /// <summary>
    /// This method creates a subkey for the current key.
    /// </summary>
    public void CreateSubKey() {
      RTKCheck();
      try {
        obj.AddSubkey();
      }
      catch (PgpPackets.PgpException ex) {
        throw new MeltaBexKeymgrException(ex);
      }
    }

    /// <summary>
    /// This method removes a key from the keyring.
    /// </summary>
    public void DeleteKey(string userId) {
      RTKCheck();
      try {
        obj.DeleteKey(userId);
      }
      catch (PgpPackets.PgpException ex) {
        throw new MeltaBexKeymgrException(ex);
      }
    }

    /// <summary>
    /// This method exports the current key's public key to a file.
    /// </summary>
    ///<remarks>
    ///This method exports the current key's public key to a file.
    ///</remarks>
    public void ExportPublicKey(string fileName, bool useAsciiArmor) {
      RTKCheck();
      try {
        obj.ExportPublicKey(fileName, useAsciiArmor);
      }
      catch (PgpPackets.PgpException ex) {
        throw new MeltaBexKeymgrException(ex);
      }
    }

    /// <summary>
    /// This method exports the current key's secret key to a file.
    /// </summary>
    ///<remarks>
    ///This method exports the current key's secret key to a file.
    ///</remarks>
    public void ExportSecretKey(string fileName, bool useAsciiArmor) {
      RTKCheck();
      try {
        obj.ExportSecretKey(fileName, useAsciiArmor);
      }
      catch (PgpPackets.PgpException ex) {
        throw new MeltaBexKeymgrException(ex);
      }
    }

    /// <summary>
    /// This method imports a key from a file.
    /// </summary>
    public void ImportKey(string fileName, string userId) {
      RTKCheck();
      try {
        obj.ImportKeys(fileName, userId);
      }
      catch (PgpPackets.PgpException ex) {
        throw new MeltaBexKeymgrException(ex);
      }
    }

    /// <summary>
    /// This method imports a key from a byte array.
    /// </summary>
    public void ImportKeyB(byte[] data, string userId) {
      RTKCheck();
      try {
        obj.ImportBinaryKey(data, userId);
      }
      catch (PgpPackets.PgpException ex) {
        throw new MeltaBexKeymgrException(ex);
      }
    }

    /// <summary>
    /// This method lists the keys of the keyring.
    /// </summary>
    public string ListKeys() {
      RTKCheck();
      try {
        return obj.ListKeys();
      }
      catch (PgpPackets.PgpException ex) {
        throw new MeltaBexKeymgrException(ex);
      }
    }

    /// <summary>
    /// This method lists the signatures of the current key.
    /// </summary>
    public string ListSignatures() {
      RTKCheck();
      try {
        return obj.ListSignatures();
      }
      catch (PgpPackets.PgpException ex) {
        throw new MeltaBexKeymgrException(ex);
      }
    }

    /// <summary>
    /// This method lists all of the subkeys of the current key.
    /// </summary>
    public string ListSubkeys() {
      RTKCheck();
      try {
        return obj.ListSubkeys();
      }
      catch (PgpPackets.PgpException ex) {
        throw new MeltaBexKeymgrException(ex);
      }
    }

    /// <summary>
    /// This method loads an OpenPGP keyring from disk.
    /// </summary>
    public void LoadKeyring(string keyringPath) {
      RTKCheck();
      try {
        obj.OpenKeyring(keyringPath);
      }
      catch (PgpPackets.PgpException ex) {
        throw new MeltaBexKeymgrException(ex);
      }
    }

    /// <summary>
    /// This method resets the component.
    /// </summary>
    public void Reset() {
      RTKCheck();
      try {
        obj.ResetEditor();
      }
      catch (PgpPackets.PgpException ex) {
        throw new MeltaBexKeymgrException(ex);
      }
    }

    /// <summary>
    /// This method revokes a key.
    /// </summary>
    public string RevokeKey(string keyId) {
      RTKCheck();
      try {
        return obj.RevokeKey(keyId);
      }
      catch (PgpPackets.PgpException ex) {
        throw new MeltaBexKeymgrException(ex);
      }
    }

    /// <summary>
    /// This method saves the keyring to disk.
    /// </summary>
    public void SaveKeyring(string keyringPath) {
      RTKCheck();
      try {
        obj.ReadKeyring(keyringPath);
      }
      catch (PgpPackets.PgpException ex) {
        throw new MeltaBexKeymgrException(ex);
      }
    }

    /// <summary>
    /// This method signs UserId using this component's key.
    /// </summary>
    public void SignUserId(string userId, string issuerUserId) {
      RTKCheck();
      try {
        obj.SignUserId(userId, issuerUserId);
      }
      catch (PgpPackets.PgpException ex) {
        throw new MeltaBexKeymgrException(ex);
      }
    }

    /// <summary>
    /// This method verifies a passphrase.
    /// </summary>
    ///<remarks>
    ///This method verifies whether the given passphrase is valid.
    ///</remarks>
    public bool VerifyPassphrase(string passphrase) {
      RTKCheck();
      try {
        return obj.VerifyPassphrase(passphrase);
      }
      catch (PgpPackets.PgpException ex) {
        throw new MeltaBexKeymgrException(ex);
      }
    }


    static object httpCtx;

  } // class Keymgr

	/// <exclude/>
	sealed class KeymgrExtraValues : LicenseProvider {
		/// <summary>
		/// With a null context this returns null, so LicenseManager.Validate throws
		/// LicenseException. In every other case it returns a KeyLicense.
		/// </summary>
		public override License GetLicense(LicenseContext context, Type type, object instance, bool allowExceptions) {
			PgpPackets.KeyLicense runtimeLicense = null;
			string runtimeLicenseString;
			if (null == context) return null;
			if (context.UsageMode == LicenseUsageMode.Runtime) {
				runtimeLicenseString = null;
				try { 
					// A SecurityException is treated the same as having no saved key.
					runtimeLicenseString = context.GetSavedLicenseKey(type, null);
				}
				catch (System.Security.SecurityException) { }
				if (runtimeLicenseString != null) {  
					// The bytes come from the system ANSI code page plus a trailing NUL, so
					// non-ASCII keys vary with machine locale. instance must be a Keymgr or the
					// cast throws.
					runtimeLicense = new PgpPackets.KeyLicense(System.Text.Encoding.Default.GetBytes(runtimeLicenseString + "\0"));
					Keymgr ctl = (Keymgr)instance; 
					ctl.RuntimeLicense = runtimeLicenseString;
				}
				// A saved runtime key ends the lookup here.
				if (runtimeLicense != null) return runtimeLicense;
			}
			if (runtimeLicense == null) {
				runtimeLicenseString = null;
				int rtCode = 0;
				try { 
					// At design time, or at runtime when no key was saved, a key is derived and
					// recorded in the context so it can be saved for later runtime use.
					runtimeLicenseString = PgpPackets.LicenseHelper.P(10, type, ref rtCode);
				}
				catch (Exception) { }
				if (runtimeLicenseString != null) context.SetSavedLicenseKey(type, runtimeLicenseString);
			}
			// This is always non-null, so a non-null context never makes Validate fail through
			// this provider.
			return new PgpPackets.KeyLicense(null);
		}
	} // KeymgrExtraValues

	/// <exclude/>
	[System.Runtime.InteropServices.ComVisible(false)]
	public class AboutKeymgrTypeEditor : PgpPackets.TypeEditorBase {
		public override object EditValue(System.ComponentModel.ITypeDescriptorContext context, IServiceProvider provider, object value) {
			// This uses the same 10 that this file passes to LicenseHelper.
			return r(10, context, provider, value);
		}
	}
} // namespace nsoftware.MeltaBex
