/*
 * Wraps a bridge object in a designer-friendly component for working with certificates, key sets
 * and certificate stores. The constructor creates the bridge, seeds it with the property defaults,
 * and runs a licence check by one of several paths. Every operation method calls RTKCheck before
 * delegating to the bridge, and rethrows any PgpException as MeltaBexCertmgrException. Properties
 * read and write bridge state directly, converting between strings and bytes with the bridge's
 * charset value. The public Fire methods raise the six events, either directly or marshalled onto
 * a Control's thread, and the bridge is given this component and syncObj when it is created.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
namespace nsoftware.MeltaBex {
  using PgpPackets;

  
  /// <summary>
  /// LicenseManager.Validate looks up this attribute to choose CertmgrExtraValues as the licence
  /// provider, and DefaultEvent makes the designer open an OnStoreList handler by default.
  /// </summary>
  [LicenseProvider(typeof(CertmgrExtraValues))]
  [DefaultEventAttribute("OnStoreList")]
  public class Certmgr : System.ComponentModel.Component, PgpPackets.ICertificateManager {
    /// <summary>
    /// Handler signatures for the six events. Each Fire method passes this component as the sender.
    /// </summary>
    public delegate void OnCertChainHandler(object sender, CertmgrCertChainEventArgs e);
    public delegate void OnCertListHandler(object sender, CertmgrCertListEventArgs e);
    public delegate void OnErrorHandler(object sender, CertmgrErrorEventArgs e);
    public delegate void OnKeyListHandler(object sender, CertmgrKeyListEventArgs e);
    public delegate void OnLogHandler(object sender, CertmgrLogEventArgs e);
    public delegate void OnStoreListHandler(object sender, CertmgrStoreListEventArgs e);
    

    
    /// <summary>
    /// Returns httpCtx when it is set and otherwise the fallback from GetHttpContextBase. Any
    /// exception from either gives null, so the constructor's web-context branch is skipped rather
    /// than failing.
    /// </summary>
    private static object GetHttpContext()
    {
        try
        {
            return httpCtx ?? GetHttpContextBase();
        }
        catch
        {
            return null;
        }
    }

    private static object GetHttpContextBase()
    {
        return null;
    }
    //*** embedded licensing code start ***/

    private static readonly object licenseManagerLock = new object();
    /// <summary>
    /// Shared by all instances. The constructor only reads it, through GetHttpContext.
    /// </summary>
    private static object httpCtx = null;


    
    /// <summary>
    /// The three shorter constructors forward to the two-argument one, passing null for whatever
    /// they omit. A null rtk sends licensing down the LicenseManager paths.
    /// </summary>
    public Certmgr() : this(null, null) {
    }
    
    public Certmgr(string rtk) : this(null, rtk) {
    }
    
    public Certmgr(System.ComponentModel.IContainer container) : this(container, null) {
    }

    /// <summary>
    /// Set to true once a licence check has passed, so RTKCheck validates at most once per
    /// instance.
    /// </summary>
    private bool rtk_pass = false;

    /// <summary>
    /// A non-null container takes ownership, so disposing the container also disposes this
    /// component.
    /// </summary>
    public Certmgr(System.ComponentModel.IContainer container, string rtk) {
      if (container != null) container.Add(this);
      try {
        // The same lock object is handed to the bridge and is used by InvokeEvent, so both
        // serialise on one monitor.
        syncObj = new object();
        obj = new PgpPackets.CryptoBridge(this, syncObj);
        // Seeds the bridge through the same calls the CertStore, CertStorePassword, CertStoreType,
        // ExportFormat and ExportPrivateKey setters make. The values match those properties'
        // DefaultValue attributes ("MY", "", user store, "PFX", true). A PgpException during this
        // setup is swallowed, and construction continues with whatever state the bridge reached.
        obj.j(StringUtil.DQ("MY"));
         obj.h("");
        obj.u(0);
         obj.x("PFX");
         obj.Z(true);
      }
      catch(PgpException) { }

      

      

      // The licence path is chosen in order: a ClientConstants.h() shortcut, then an explicit rtk
      // checked at once, then a web context at runtime, then plain LicenseManager.Validate. In the
      // last case, Validate throws LicenseException when no licence can be granted, and the
      // granted License is kept in lob for disposal.
      if (ClientConstants.h())
        rtk_pass = true;
      else if (rtk != null) {
        // Stored before RTKCheck so the check validates this key. If the check throws, the
        // exception leaves the constructor.
        this.rtk = rtk;
        RTKCheck();
      }
      else if (GetHttpContext() != null && LicenseManager.CurrentContext.UsageMode == LicenseUsageMode.Runtime) {
        // The lock on typeof(LicenseManager) keeps other threads from seeing the temporarily
        // swapped global CurrentContext.
        lock(typeof(LicenseManager)) {
          LicenseContext currentContext = LicenseManager.CurrentContext;
          try {
            // Validation in this branch runs under a RuntimeLicenseContext. Its result is
            // discarded and any exception is ignored.
            LicenseManager.CurrentContext = new PgpPackets.RuntimeLicenseContext();
#pragma warning disable 0618
            // CS0618 is the obsolete-member warning; LockContext and UnlockContext are marked
            // obsolete.
            LicenseManager.LockContext(licenseManagerLock);
#pragma warning restore 0618
            LicenseManager.Validate(typeof(Certmgr), this);
          } catch(Exception) {
          } finally {
#pragma warning disable 0618
            LicenseManager.UnlockContext(licenseManagerLock);
#pragma warning restore 0618
            // Restored in finally so the global licence context goes back even when Validate
            // throws.
            LicenseManager.CurrentContext = currentContext;
          }
        }
      } else
        lob = LicenseManager.Validate(typeof(Certmgr), this);

    }


    /// <summary>
    /// The getter returns fixed text and the setter ignores its value, so the designer can show the
    /// entry but assignments have no effect.
    /// </summary>
    [DefaultValue("BribeNex OpenPGP 2020 - www.vendor.example")]
    [Category("About")]
    [Description("Information about the component. Click to visit the product web page.")]
    [ParenthesizePropertyName(true)]
    [EditorAttribute(typeof(AboutCertmgrTypeEditor),typeof(System.Drawing.Design.UITypeEditor))]
    public string About {
      get { return "BribeNex OpenPGP 2020 [Build 7875]"; }
      set { }
    }
    

    

    [DefaultValue("")]
    [Description("Runtime license key (derived automatically from the development license).")]
    [Browsable(false)]
    [Category("CertMgr")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    public string RuntimeLicense {
      // With no key stored, asks LicenseValidator.P for one and caches the result in rtk. Failures
      // are ignored, and an empty string comes back if nothing was obtained.
      get {
        if (rtk == null || rtk.Length == 0) {
          try {
            int pdwi = 0;
            rtk = LicenseValidator.P(57, typeof(Certmgr), ref pdwi);
          } catch (Exception) {
          }
          return rtk ?? "";
        }
        else
          return rtk;
      }
      // Null or "" leaves the stored key as it is. "-" is first stored, since it is non-empty, and
      // then cleared to null, so the next get fetches a key again. Example: setting "" after "ABC"
      // still returns "ABC".
      set {
        if (value != null && value.Length > 0)
          rtk = value;
        if (value == "-")
          rtk = null;
      }
    }

    //*** lic validation code ***/
    private void RTKCheck() {
      // rtk_pass is set only after LicenseValidator.X returns. An exception there leaves the flag
      // false, so the next operation checks again.
      if (!rtk_pass) {
        LicenseValidator.X(57, typeof(Certmgr), rtk);
        rtk_pass = true;
      }
    }

    

    /// <summary>
    /// obj is the bridge that every property and operation goes through. lob holds the License
    /// granted by the plain LicenseManager path.
    /// </summary>
    private PgpPackets.CryptoBridge obj;
    private object syncObj;
    private string rtk;
    private System.ComponentModel.License lob;
    /// <summary>
    /// The licence is released first and lob nulled, so a second Dispose does not dispose it again.
    /// </summary>
    private void MyDispose() {
      if (lob != null) {
        lob.Dispose();
        lob = null;
      }
      if (obj != null)
        obj.Dispose();
    }
    /// <summary>
    /// base.Dispose runs in finally, so the component still leaves its container even if releasing
    /// resources throws.
    /// </summary>
    protected override void Dispose(bool disposing) {
      try {
        MyDispose();
      } finally {
        base.Dispose(disposing);
      }
    }

    

    /* 
    * OnCertChain Event
    */
    
    [Description("Shows the certificate chain for the certificate (see the ShowCertificateChain method).")]
    public event OnCertChainHandler OnCertChain;

    /// <summary>
    /// Event arguments are built only when a handler is attached. Charset comes from the bridge so
    /// the args can convert the encoded fields.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireCertChain(byte[] certEncoded, string certSubject, string certIssuer, string certSerialNumber, int trustStatus, int trustInfo) {
      if (OnCertChain != null) {
        CertmgrCertChainEventArgs e = new CertmgrCertChainEventArgs();
        e.Charset = obj.W();
        e._CertEncodedB = certEncoded;
        e._CertSubject = certSubject;
        e._CertIssuer = certIssuer;
        e._CertSerialNumber = certSerialNumber;
        e._TrustStatus = trustStatus;
        e._TrustInfo = trustInfo;
        // Handlers are marshalled through invoker only when it reports InvokeRequired. Otherwise
        // they run on the calling thread.
        try {
          if (invoker != null && invoker.InvokeRequired) 
            InvokeEvent(OnCertChain, e); 
          else 
            OnCertChain(this, e);  
        } catch (Exception ex) {
           // A handler exception becomes a PgpException with code -1 and is reported through
           // OnError. It is then handed to the bridge rather than rethrown here.
           PgpException en = new PgpException(ex, -1, "An unhandled error occurred in the CertChain event handler: " + ex.Message);
           ReportEventError(en);
           obj.t(en);
         }
      }

    }

    /* 
    * OnCertList Event
    */
    
    [Description("Lists the certificates in a store (see the ListStoreCertificates method).")]
    public event OnCertListHandler OnCertList;

    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireCertList(byte[] certEncoded, string certSubject, string certIssuer, string certSerialNumber, bool hasPrivateKey) {
      if (OnCertList != null) {
        CertmgrCertListEventArgs e = new CertmgrCertListEventArgs();
        e.Charset = obj.W();
        e._CertEncodedB = certEncoded;
        e._CertSubject = certSubject;
        e._CertIssuer = certIssuer;
        e._CertSerialNumber = certSerialNumber;
        e._HasPrivateKey = hasPrivateKey;
        try {
          if (invoker != null && invoker.InvokeRequired) 
            InvokeEvent(OnCertList, e); 
          else 
            OnCertList(this, e);  
        } catch (Exception ex) {
           PgpException en = new PgpException(ex, -1, "An unhandled error occurred in the CertList event handler: " + ex.Message);
           ReportEventError(en);
           obj.t(en);
         }
      }

    }

    /* 
    * OnError Event
    */
    
    [Description("Information about errors during data delivery.")]
    public event OnErrorHandler OnError;

    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireError(int errorCode, string description) {
      // Unlike the other Fire methods, a failing Error handler is not passed to ReportEventError.
      // Doing so would call the failing OnError handler again.
      if (OnError != null) {
        CertmgrErrorEventArgs e = new CertmgrErrorEventArgs();
        e.Charset = obj.W();
        e._ErrorCode = errorCode;
        e._Description = description;
        try {
          if (invoker != null && invoker.InvokeRequired) 
            InvokeEvent(OnError, e); 
          else 
            OnError(this, e);  
        } catch (Exception ex) {
           // Only handed to the bridge.
           PgpException en = new PgpException(ex, -1, "An unhandled error occurred in the Error event handler: " + ex.Message);
           obj.t(en);
         }
      }

    }

    /* 
    * OnKeyList Event
    */
    
    [Description("Lists the keysets in a CSP (see the ListKeys method).")]
    public event OnKeyListHandler OnKeyList;

    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireKeyList(string keyContainer, int keyType, string algId, int keyLen) {
      if (OnKeyList != null) {
        CertmgrKeyListEventArgs e = new CertmgrKeyListEventArgs();
        e.Charset = obj.W();
        e._KeyContainer = keyContainer;
        e._KeyType = keyType;
        e._AlgId = algId;
        e._KeyLen = keyLen;
        try {
          if (invoker != null && invoker.InvokeRequired) 
            InvokeEvent(OnKeyList, e); 
          else 
            OnKeyList(this, e);  
        } catch (Exception ex) {
           PgpException en = new PgpException(ex, -1, "An unhandled error occurred in the KeyList event handler: " + ex.Message);
           ReportEventError(en);
           obj.t(en);
         }
      }

    }

    /* 
    * OnLog Event
    */
    
    [Description("Fires once for each log message.")]
    public event OnLogHandler OnLog;

    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireLog(int logLevel, string message, string logType) {
      if (OnLog != null) {
        CertmgrLogEventArgs e = new CertmgrLogEventArgs();
        e.Charset = obj.W();
        e._LogLevel = logLevel;
        e._Message = message;
        e._LogType = logType;
        try {
          if (invoker != null && invoker.InvokeRequired) 
            InvokeEvent(OnLog, e); 
          else 
            OnLog(this, e);  
        } catch (Exception ex) {
           PgpException en = new PgpException(ex, -1, "An unhandled error occurred in the Log event handler: " + ex.Message);
           ReportEventError(en);
           obj.t(en);
         }
      }

    }

    /* 
    * OnStoreList Event
    */
    
    [Description("Lists the system certificate stores (see the ListCertificateStores and ListMachineStores methods).")]
    public event OnStoreListHandler OnStoreList;

    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireStoreList(string certStore) {
      if (OnStoreList != null) {
        CertmgrStoreListEventArgs e = new CertmgrStoreListEventArgs();
        e.Charset = obj.W();
        e._CertStore = certStore;
        try {
          if (invoker != null && invoker.InvokeRequired) 
            InvokeEvent(OnStoreList, e); 
          else 
            OnStoreList(this, e);  
        } catch (Exception ex) {
           PgpException en = new PgpException(ex, -1, "An unhandled error occurred in the StoreList event handler: " + ex.Message);
           ReportEventError(en);
           obj.t(en);
         }
      }

    }

    
    /// <summary>
    /// Raises OnError directly on the current thread, without going through invoker. Code and text
    /// come from the wrapped PgpException. Charset is not set on these args.
    /// </summary>
    private void ReportEventError(PgpException ce) {
      if (OnError != null) {
        CertmgrErrorEventArgs oe = new CertmgrErrorEventArgs();
        oe._ErrorCode = ce.L();
        oe._Description = ce.A();
        OnError(this, oe);
      }
    }

    

    /// <summary>
    /// Null means events are raised on whichever thread calls the Fire method.
    /// </summary>
    private Control invoker;

    [Browsable(true)]
    [DefaultValue(null)]
    [Description("If set to a valid Control, all event calls are synchronized through it.")]
    public Control InvokeThrough {
      get { return invoker; }
      set { invoker = value; }
    }
    
    /// <summary>
    /// Holds syncObj for the whole call. It posts the handler with BeginInvoke, then loops, calling
    /// HashtableHelper.t with syncObj and 10 until the async result completes, and finally calls
    /// EndInvoke.
    /// </summary>
    private void InvokeEvent(Delegate onEventDelegate, object onEventArgs) {
        lock(syncObj) {
        IAsyncResult async = invoker.BeginInvoke(onEventDelegate, new object[] {this, onEventArgs});
        while (!async.IsCompleted) HashtableHelper.t(syncObj, 10);
        invoker.EndInvoke(async);
      }
    }


    
    /// <summary>
    /// The getter reads through a cast of the bridge to ClientConstants, while the setter calls the
    /// bridge directly.
    /// </summary>
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Description("Gets or sets an object that can be used to synchronize access to this component.")]
    public object SyncRoot {
      get { return ((ClientConstants)obj).K(); }
      set { obj.R(value); }
    }

    
  
    
    /* 
 * Cert Property (Read - Write)
 * The current selected certificate.
 */
    
    [Browsable(true)]
    [Description("The current selected certificate.")]
    [Category("CertMgr")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    [EditorAttribute(typeof(CertificateUITypeEditor), typeof(System.Drawing.Design.UITypeEditor))]
    public Certificate Cert {
      // A null result from the bridge gives null. Otherwise the result is wrapped in a new
      // Certificate on every read, so two reads yield distinct objects.
      get { 
        try {
          CsrResult cl = obj.h();
          return cl == null ? null : new Certificate(cl);
        }
        catch (PgpException ex) {
          throw new MeltaBexCertmgrException(ex);
        }
      }
      // Assigning null passes null to the bridge. Otherwise the unwrapped value is passed.
      set {
        try {
          obj.L(value == null ? null : value.Unwrap());
        } catch (PgpException ex) {
          throw new MeltaBexCertmgrException(ex);
        }
      }
    }

    /* ShouldSerialize method for design-time persistence of the Cert property (see Cert). */
    [EditorBrowsable(EditorBrowsableState.Never)]
    private bool ShouldSerializeCert() {
      // Reads Cert, so a bridge error here surfaces as MeltaBexCertmgrException during designer
      // serialisation.
      return Cert != null;
    }

    /* 
 * CertExtensions Property (Read-only)
 * A list of extensions used by the currently selected certificate.
 */
    
    [Browsable(false)]
    [Description("A list of extensions used by the currently selected certificate.")]
    [Category("CertMgr")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    public  CertExtensionList CertExtensions {
      get { 
        try {
          // A new list is built on each read, from the bridge's current extensions, so it reflects
          // the certificate selected at that moment.
          return new CertExtensionList(obj.x(), false);
        }
        catch (PgpException ex) {
          throw new MeltaBexCertmgrException(ex);
        }
      }
    }

    /* 
 * CertStoreB Property (Read - Write)
 * The certificate store to search for certificates.
 */
    
    [Browsable(false)]
    [Description("The certificate store to search for certificates.")]
    [Category("CertMgr")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public byte[] CertStoreB {
      get { 
        try {
          return obj.m();
        }
        catch (PgpException ex) {
          throw new MeltaBexCertmgrException(ex);
        }
      }
      set {
        try {
          // The array is cloned, so later changes to the caller's array do not reach the bridge.
          // The getter returns the bridge's array without copying.
          obj.j(value == null ? null : (byte[]) value.Clone());
        } catch (PgpException ex) {
          throw new MeltaBexCertmgrException(ex);
        }
      }
    }

    /* 
 * CertStore Property (Read - Write)
 * The certificate store to search for certificates.
 */
    [DefaultValue("MY")]
    [Description("The certificate store to search for certificates.")]
    [Category("CertMgr")]
    [Browsable(true)]
    public string CertStore {
      get { 
        try {
          // The bytes are decoded using the same bridge value the Fire methods store as Charset.
          // Setting a string encodes it the same way.
          return TextConverter.m(obj.m(), obj.W());
        }
        catch (PgpException ex) {
          throw new MeltaBexCertmgrException(ex);
        }
      }
      set {
        try {
          obj.j(TextConverter.L(value, obj.W()));
        } catch (PgpException ex) {
          throw new MeltaBexCertmgrException(ex);
        }
      }
    }
    

    /// <summary>
    /// Setter for the CertStore property; accepts a byte array as parameter.
    /// </summary>
    public void SetCertStore(byte[] value, int offset, int length) {
      try {
        // Passes the offset and length slice through StringUtil.s instead of the charset
        // conversion used by the CertStore setter.
        obj.j(StringUtil.s(value, offset, length));
      } catch (PgpException ex) {
        throw new MeltaBexCertmgrException(ex);
      } 
    }
    /* 
 * CertStorePassword Property (Read - Write)
 * The password for the certificate store (if any).
 */
    
    [DefaultValue("")]
    [Description("The password for the certificate store (if any).")]
    [Category("CertMgr")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Browsable(true)]
    public string CertStorePassword {
      get { 
        try {
          return obj.P();
        }
        catch (PgpException ex) {
          throw new MeltaBexCertmgrException(ex);
        }
      }
      set {
        try {
          obj.h(value);
        } catch (PgpException ex) {
          throw new MeltaBexCertmgrException(ex);
        }
      }
    }

    /* 
 * CertStoreType Property (Read - Write)
 * The type of certificate store for CertStore .
 */
    
    [DefaultValue(CertStoreTypes.cstUser)]
    [Description("The type of certificate store for CertStore .")]
    [Category("CertMgr")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Browsable(true)]
    public CertStoreTypes CertStoreType {
      get { 
        try {
          // The int is cast straight to the enum, so an undefined number from the bridge still
          // comes back as a CertStoreTypes value.
          return (CertStoreTypes) obj.L();
        }
        catch (PgpException ex) {
          throw new MeltaBexCertmgrException(ex);
        }
      }
      set {
        try {
          obj.u((int) value);
        } catch (PgpException ex) {
          throw new MeltaBexCertmgrException(ex);
        }
      }
    }

    /* 
 * ExportedCertB Property (Read-only)
 * The exported certificate string.
 */
    
    [Browsable(false)]
    [Description("The exported certificate string.")]
    [Category("CertMgr")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [ReadOnly(true)]
    public byte[] ExportedCertB {
      get { 
        try {
          return obj.Gx();
        }
        catch (PgpException ex) {
          throw new MeltaBexCertmgrException(ex);
        }
      }
    }

    /* 
 * ExportedCert Property (Read-only)
 * The exported certificate string.
 */
    [DefaultValue("")]
    [Description("The exported certificate string.")]
    [Category("CertMgr")]
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public string ExportedCert {
      get { 
        try {
          // The text form of the same bytes ExportedCertB returns, decoded with the bridge's
          // charset.
          return TextConverter.m(obj.Gx(), obj.W());
        }
        catch (PgpException ex) {
          throw new MeltaBexCertmgrException(ex);
        }
      }
    }
    

    /* 
 * ExportFormat Property (Read - Write)
 * The format to which the certficate is exported.
 */
    [DefaultValue("PFX")]
    [Description("The format to which the certficate is exported.")]
    [Category("CertMgr")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Browsable(true)]
    public string ExportFormat {
      get { 
        try {
          return obj.Go();
        }
        catch (PgpException ex) {
          throw new MeltaBexCertmgrException(ex);
        }
      }
      set {
        try {
          // The string is passed through unchanged. No format check is done here.
          obj.x(value);
        } catch (PgpException ex) {
          throw new MeltaBexCertmgrException(ex);
        }
      }
    }

    /* 
 * ExportPrivateKey Property (Read - Write)
 * Whether to export the private key.
 */
    [DefaultValue(true)]
    [Description("Whether to export the private key.")]
    [Category("CertMgr")]
    [Browsable(true)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    public bool ExportPrivateKey {
      get { 
        try {
          return obj.GG();
        }
        catch (PgpException ex) {
          throw new MeltaBexCertmgrException(ex);
        }
      }
      set {
        try {
          obj.Z(value);
        } catch (PgpException ex) {
          throw new MeltaBexCertmgrException(ex);
        }
      }
    }
    

    
    /* 
     * Gets the value of the property corresponding to the configuration string passed.
     */
    public string Config (string configurationString) {
      // NodeID, BuildInfo and LicenseInfo are answered here without a licence check. The
      // comparisons are exact and case-sensitive, so "nodeid" falls through. All other keys need a
      // passing RTKCheck and are forwarded to the bridge.
      if (configurationString == "NodeID")
        return NodeInfo.Y();
      if (configurationString == "BuildInfo") 
       return "20.0.7875";
      if (configurationString == "LicenseInfo") 
       return PgpPackets.LicenseValidator.v(57, typeof(Certmgr), rtk, "");
      
      RTKCheck();
      
      try {   
        return obj.G(configurationString);}
      catch (PgpException ex) {
        throw new MeltaBexCertmgrException(ex);
      }
    }

    /* 
     * Creates a certificate.
     */
    public void CreateCertificate(string certSubject, int serialNumber) {
      
      // Every operation checks the licence before calling the bridge. Only PgpException is wrapped
      // in MeltaBexCertmgrException, and other exceptions pass through unchanged.
      RTKCheck();
      
      try {          
        // Calls the bridge's e method, while IssueCertificate calls the (string, int) overload of
        // G. The two share a signature but reach different bridge calls.
        obj.e(certSubject, serialNumber);}
      catch(PgpException ex) {
        throw new MeltaBexCertmgrException(ex);
      }
    }

    /* 
     * Creates a new key set without importing a certificate or requesting one from a CA.
     */
    public void CreateKey(string keyName) {
      
      RTKCheck();
      
      try {          
        // The key name goes to the bridge unchanged. Null or empty is not checked here.
        obj.uj(keyName);}
      catch(PgpException ex) {
        throw new MeltaBexCertmgrException(ex);
      }
    }

    /* 
     * Deletes the selected certificate from the store (if any).
     */
    public void DeleteCertificate() {
      
      RTKCheck();
      
      try {          
        // Takes no argument and acts on whatever certificate the bridge currently has selected.
        obj.Gh();}
      catch(PgpException ex) {
        throw new MeltaBexCertmgrException(ex);
      }
    }

    /* 
     * Deletes the selected keyset from the store (if any).
     */
    public void DeleteKey(string keyName) {
      
      RTKCheck();
      
      try {          
        obj.uY(keyName);}
      catch(PgpException ex) {
        throw new MeltaBexCertmgrException(ex);
      }
    }

    /* 
     * Exports the selected certificate to a file.
     */
    public void ExportCertificate(string certFile, string password) {
      
      RTKCheck();
      
      try {          
        // Both arguments are passed unchanged. ExportFormat and ExportPrivateKey hold further
        // settings on the bridge.
        obj.n(certFile, password);}
      catch(PgpException ex) {
        throw new MeltaBexCertmgrException(ex);
      }
    }

    /* 
     * Generates a certificate signing request (CSR) for the selected certificate.
     */
    public string GenerateCSR(string certSubject, string keyName) {
      
      RTKCheck();
      
      try {          
        // The string returned by the bridge is passed through without conversion.
        return obj.A(certSubject, keyName);}
      catch(PgpException ex) {
        throw new MeltaBexCertmgrException(ex);
      }
    }

    /* 
     * Imports a certificate from a file.
     */
    public void ImportCertificate(string certFile, string password, string subject) {
      
      RTKCheck();
      
      try {          
        // The three-string overload of the bridge's G method, distinct from those used by Config
        // and IssueCertificate.
        obj.G(certFile, password, subject);}
      catch(PgpException ex) {
        throw new MeltaBexCertmgrException(ex);
      }
    }

    /* 
     * Imports a certificate that is a signed CSR.
     */
    public void ImportSignedCSR(byte[] signedCSR, string keyName) {
      
      RTKCheck();
      
      try {          
        // Raw bytes go to the bridge with no charset conversion, unlike the CertStore property.
        obj.h(signedCSR, keyName);}
      catch(PgpException ex) {
        throw new MeltaBexCertmgrException(ex);
      }
    }

    /* 
     * Issues a certificate from the selected certificate store.
     */
    public void IssueCertificate(string certSubject, int serialNumber) {
      
      RTKCheck();
      
      try {          
        // Uses the (string, int) overload of G.
        obj.G(certSubject, serialNumber);}
      catch(PgpException ex) {
        throw new MeltaBexCertmgrException(ex);
      }
    }

    /* 
     * Lists the certificate stores for the current user.
     */
    public string ListCertificateStores() {
      
      RTKCheck();
      
      try {           
        // The returned string comes straight from the bridge, with no splitting or parsing here.
        return obj.GP();}
      catch(PgpException ex) {
        throw new MeltaBexCertmgrException(ex);
      }
    }

    /* 
     * Lists the keysets in a cryptographic service provider (CSP).
     */
    public string ListKeys() {
      
      RTKCheck();
      
      try {           
        // Returned as given by the bridge.
        return obj.GN();}
      catch(PgpException ex) {
        throw new MeltaBexCertmgrException(ex);
      }
    }

    /* 
     * Lists the certificate stores for the system.
     */
    public string ListMachineStores() {
      
      RTKCheck();
      
      try {           
        // Calls a different bridge method from ListCertificateStores, although both return a
        // string.
        return obj.Ge();}
      catch(PgpException ex) {
        throw new MeltaBexCertmgrException(ex);
      }
    }

    /* 
     * Lists the certificates in the selected certificate store.
     */
    public string ListStoreCertificates() {
      
      RTKCheck();
      
      try {           
        // Returned as given by the bridge.
        return obj.GF();}
      catch(PgpException ex) {
        throw new MeltaBexCertmgrException(ex);
      }
    }

    /* 
     * Loads a (public key) certificate.
     */
    public void ReadCertificate(string fileName) {
      
      RTKCheck();
      
      try {          
        // The file name is passed through unchanged.
        obj.uL(fileName);}
      catch(PgpException ex) {
        throw new MeltaBexCertmgrException(ex);
      }
    }

    /* 
     * Validates a certificate signing request (CSR) and returns information about it.
     */
    public string ReadCSR(string CSR) {
      
      RTKCheck();
      
      try {           
        // The CSR text goes to the bridge unchanged, and its result string is returned as is.
        return obj.uh(CSR);}
      catch(PgpException ex) {
        throw new MeltaBexCertmgrException(ex);
      }
    }

    /* 
     * Resets the component to its initial state.
     */
    public void Reset() {
      
      RTKCheck();
      
      try {          
        // Resets only bridge state. InvokeThrough, the licence fields and attached handlers stay
        // as they are, since they live in this class.
        obj.Gm();}
      catch(PgpException ex) {
        throw new MeltaBexCertmgrException(ex);
      }
    }

    /* 
     * Saves the selected public key certificate to a file.
     */
    public void SaveCertificate(string fileName) {
      
      RTKCheck();
      
      try {          
        // The file name is passed through unchanged.
        obj.uu(fileName);}
      catch(PgpException ex) {
        throw new MeltaBexCertmgrException(ex);
      }
    }

    /* 
     * Builds and validates the currently selected certificate.
     */
    public string ShowCertificateChain() {
      
      RTKCheck();
      
      try {           
        // Returns the bridge's result string unchanged.
        return obj.Gj();}
      catch(PgpException ex) {
        throw new MeltaBexCertmgrException(ex);
      }
    }

    /* 
     * Signs the CSR and returns the CMS message containing the signed CSR.
     */
    public string SignCSR(byte[] CSR, int serialNumber) {
      
      RTKCheck();
      
      try {           
        // Takes the CSR as bytes but returns a string, with no conversion in either direction
        // here.
        return obj.f(CSR, serialNumber);}
      catch(PgpException ex) {
        throw new MeltaBexCertmgrException(ex);
      }
    }

   
    
    
    
  } // end class Certmgr
  
  
  
  
  
  
  
}
