/*
 * Wraps a PGP processing engine as a designer-visible component that exposes its settings as
 * properties, its operations as methods and its callbacks as events. Property accessors read and
 * write the processor held in obj and rethrow its PgpException as the component's own exception
 * type. The public methods from Config onward first run RTKCheck to register the runtime license
 * once, then forward to the processor. The processor reports progress and results through the
 * public Fire methods, which build event args, can marshal handlers onto a UI thread through
 * InvokeThrough, and route handler failures back to OnError and the processor. The constructor
 * settles licensing before any operation can run, and obj, syncObj, rtk and rtk_pass are the state
 * every part shares.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using PgpPackets;

namespace nsoftware.MeltaBex {
  // Open PGP with support for key management and algorithm negotiation.
  // <p>The Openpgp component provides encryption services suitable for securely sending and 
  //  receiving messages. Using the component's methods and properties, users may encrypt and decrypt data,
  //  sign and verify messages, and more.</p>
  [LicenseProvider(typeof(OpenpgpExtraValues))]
  [DefaultEvent("OnVerificationStatus")]
  public class Openpgp : System.ComponentModel.Component, IPgpEvents {

    #region Runtime license

    /// <summary>
    /// The processor that holds every setting and does the PGP work. It receives this instance at
    /// construction, which is how it reaches the Fire methods below.
    /// </summary>
    private PgpProcessor obj;

    /// <summary>
    /// Created once in the constructor and handed to the processor. InvokeEvent locks it for the
    /// whole time a marshalled handler runs.
    /// </summary>
    private object syncObj;

    /// <summary>
    /// Runtime license key. Null or empty means no key is known yet, and the RuntimeLicense getter
    /// then tries to derive one.
    /// </summary>
    private string rtk;

    /// <summary>
    /// Returns the cached httpCtx if it is set, otherwise the result of GetHttpContextBase. Any
    /// exception yields null, so callers need only a null check. The constructor uses a non-null
    /// result as one condition for runtime license validation.
    /// </summary>
    static object GetHttpContext()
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

    /// <summary>
    /// Returns null, so GetHttpContext yields null unless httpCtx has been assigned.
    /// </summary>
    static object GetHttpContextBase()
    {
        return null;
    }

    static object httpCtx = null;

    [Description("Runtime license key (derived automatically from the development license).")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    [DefaultValue("")]
    [Category("OpenPGP")]
    [Browsable(false)]
    public string RuntimeLicense {
      // A cached non-empty key is returned as is. Otherwise a key is derived from the type, using
      // the same constant 20 as every LicenseHelper call in this class. A failed derivation is
      // swallowed, and "" is returned instead of null. If the derivation also gives null or "",
      // the next read tries again.
      get {
        if (((object) rtk != null) && (rtk.Length > 0)) {
          return rtk;
        } else {
          try {
            // i is passed by reference, and its value after the call is not used here.
            int i = 0;
            rtk = LicenseHelper.GetRTKFromType(20, typeof(Openpgp), ref i);
          } catch (Exception) {
          }
          return rtk != null ? rtk : "";
        }
      }
      // Null or "" leaves the current key unchanged. Setting "-" first stores "-" because it is
      // non-empty, then the second check replaces it with null, so the next getter read derives a
      // key again.
      set {
        if (((object) value != null) && (value.Length > 0)) {
          rtk = value;
        }
		if (value == "-") {
            rtk = null;
        }
      }
    }
    #pragma warning disable 0414
		/// <summary>
		/// Once true, RTKCheck does nothing. The constructor sets it at runtime, and otherwise the
		/// first RTKCheck sets it, so a key assigned through RuntimeLicense after that point is
		/// never registered.
		/// </summary>
		bool rtk_pass = false;
    #pragma warning restore 0414

    /// <summary>
    /// Registers rtk with LicenseHelper at most once per instance. The call still happens when rtk
    /// is null, and rtk_pass becomes true either way.
    /// </summary>
    void RTKCheck() {
      if (!rtk_pass) {
        LicenseHelper.SetRuntimeLicense(20, typeof(Openpgp), rtk);
        rtk_pass = true;
      }
    }

    #endregion

    #region License

    /// <summary>
    /// The license returned by design-time validation in the constructor. MyDispose disposes it and
    /// clears the field.
    /// </summary>
    private License lob;

    /// <summary>
    /// Static key for LicenseManager.LockContext and UnlockContext. The same object must be passed
    /// to both calls, as the constructor's runtime validation does.
    /// </summary>
    private static readonly object licenseManagerLock = new object();

    #endregion

    #region Construction/Destruction
    /// <summary>
    /// All constructors chain to the two-argument one. A null container means the component is
    /// added to no container, and a null key leaves licensing to the other branches.
    /// </summary>
    public Openpgp(): this (null, null) {
    }

    public Openpgp(string rtk): this(null, rtk) {
    }

    public Openpgp(System.ComponentModel.IContainer container) : this(container, null) {
    }

    /// <summary>
    /// The component joins the container first. It then builds the processor and pushes defaults
    /// that match the DefaultValue attributes on the properties, so designer serialization omits
    /// values that were left unchanged.
    /// </summary>
    public Openpgp(System.ComponentModel.IContainer container, string rtk) {
      if (container != null) container.Add(this);
      try {

        // The same object is kept in syncObj and given to the processor, so InvokeEvent and the
        // processor share one lock object.
        syncObj = new object();
        obj = new PgpProcessor(this, syncObj);
        // If any of these setters throws a PgpException, the catch below swallows it and the
        // setters after it in this block are skipped.
        obj.SetArmorOutput(false);
        obj.SetModeFlags(0);
        obj.SetIsClearSigned(false);
        obj.SetDefaultCompressionName("zip");
        obj.SetIsDetachedSignature(false);
        obj.SetDefaultSymmetricName("AES128");
        obj.SetPgpZipInputPath("");
        obj.SetInputMessageBytes(new byte[0]);
        obj.SetOutputFilePath("");
        obj.SetOutputMessageBytes(new byte[0]);
        obj.SetOverwrite(false);
        obj.SetHashAlgorithmName("SHA256");      
      } catch (PgpException) {
      }

      	
      // Exactly one licensing branch runs. When IsAtRuntime is true, rtk_pass is set and RTKCheck
      // never registers anything. Otherwise a supplied key is stored and registered at once.
      // Otherwise, with an HTTP context present and runtime usage mode, validation runs under a
      // temporary runtime context with all errors suppressed. In every remaining case
      // LicenseManager.Validate runs unguarded, so a refused license makes it throw and the
      // constructor fails.
      if (ClientConstants.IsAtRuntime()) {
        rtk_pass = true;
	  }
      else if (rtk != null)
      {
        // The key is stored before RTKCheck because RTKCheck reads the field, not the parameter.
        this.rtk = rtk;
        RTKCheck();
      }
      else if (GetHttpContext() != null && LicenseManager.CurrentContext.UsageMode == LicenseUsageMode.Runtime)
      {
        // Validate at Runtime.
        lock (typeof(LicenseManager))
        {
          // The current context is saved so the finally block can restore it even when Validate
          // throws. The swap happens under a lock on typeof(LicenseManager), so code locking the
          // same type never sees the temporary context.
          LicenseContext oldContext = LicenseManager.CurrentContext;
          try
          {
            LicenseManager.CurrentContext = new RuntimeLicenseContext();
            // LockContext stops other code from changing CurrentContext until UnlockContext is
            // called with the same key, which the finally block does before restoring the old
            // context.
            LicenseManager.LockContext(licenseManagerLock);

            // The license this returns is discarded, unlike the design-time branch, which keeps it
            // in lob.
            LicenseManager.Validate(typeof(Openpgp), this);
          }
          catch (Exception)
          {
            // Suppress all errors at runtime.
          }
          finally
          {
            LicenseManager.UnlockContext(licenseManagerLock);
            LicenseManager.CurrentContext = oldContext;
          }
        }
      }
      else
      {
        // Validate at Design Time and obtain license.
        lob = LicenseManager.Validate(typeof(Openpgp), this);
      }

    }

    /// <summary>
    /// The value is constant text and the setter ignores assignments, so edits made in the designer
    /// have no effect.
    /// </summary>
    [Editor(typeof(AboutOpenpgpTypeEditor), typeof(System.Drawing.Design.UITypeEditor))]
    [DefaultValue("BribeNex OpenPGP 2020 - www.nsoftware.com")]
    [ParenthesizePropertyName(true)]
    [Description("Information about the component. Click to visit the product web page.")]
    public string About {
      get { return "BribeNex OpenPGP 2020 [Build 7875]"; }
      set { }
    }

    // Closes the component and releases any used resources.
    private void MyDispose() {

      // The license is released before the processor and the field is cleared, so the license is
      // disposed only once.
      if (lob != null) {
        lob.Dispose();
        lob = null;
      }

      if (obj != null) {
        obj.Dispose();
      }
    }

    /// <summary>
    /// base.Dispose runs in the finally block, so the component is still removed from its container
    /// and Disposed is raised even if releasing resources throws.
    /// </summary>
    protected override void Dispose(bool disposing) {
      try {
        MyDispose();
      } finally {
        base.Dispose(disposing);
      }
    }
    #endregion 

    #region Events
    public delegate void OnErrorHandler(object sender, OpenpgpErrorEventArgs e);
    /// <summary>
    /// Information about errors during data delivery.
    /// </summary>
    [Description("Information about errors during data delivery.")]
    public event OnErrorHandler OnError;

    /// <summary>
    /// Each Fire method follows the same pattern. It returns at once when no handler is attached,
    /// fills event args including the processor's charset, and either calls the handler directly or
    /// marshals it through InvokeThrough. A handler exception becomes a PgpException passed to
    /// obj.FireException. Only this method skips ReportEventError, because that would call the
    /// OnError handler that just threw.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireError(int errorCode, string description) {
      if (OnError == null) return;
      OpenpgpErrorEventArgs e = new OpenpgpErrorEventArgs();      
      e.Charset = obj.GetCharset();
      e._ErrorCode = errorCode;
      e._Description = description;			
      try {
        // InvokeRequired is true only when the current thread is not the control's thread. With no
        // control set, handlers run on whichever thread called this method.
        if ((invoker == null) || (!invoker.InvokeRequired)) OnError(this, e); else InvokeEvent(OnError,e);
      }
      catch (Exception ex) {
        PgpException exi = new PgpException(ex, -1, "An unhandled error occurred in the Error event handler: " + ex.Message);
        obj.FireException(exi);
      }
    }

    public delegate void OnKeyPassphraseHandler(object sender, OpenpgpKeyPassphraseEventArgs e);
    /// <summary>
    /// Fired if the passphrase of current key is incorrect or empty.
    /// </summary>
    [Description("Fired if the passphrase of current key is incorrect or empty.")]
    public event OnKeyPassphraseHandler OnKeyPassphrase;

    /// <summary>
    /// passphrase is a one-element in/out slot. Element 0 goes into the args, and whatever the
    /// handler leaves in the args is written back afterwards, even if the handler threw. For
    /// example, if the processor passes {""} and the handler sets "abc", the processor then finds
    /// "abc" in passphrase[0]. An empty array throws before the handler runs.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireKeyPassphrase(string userId, string keyId, string[] passphrase) {
      if (OnKeyPassphrase == null) return;
      OpenpgpKeyPassphraseEventArgs e = new OpenpgpKeyPassphraseEventArgs();      
      e.Charset = obj.GetCharset();
      e._UserId = userId;
      e._KeyId = keyId;
      e._Passphrase = passphrase[0];
      try {
        if ((invoker == null) || (!invoker.InvokeRequired)) OnKeyPassphrase(this, e); else InvokeEvent(OnKeyPassphrase,e);
      }
      catch (Exception ex) {
        PgpException exi = new PgpException(ex, -1, "An unhandled error occurred in the KeyPassphrase event handler: " + ex.Message);
        // A handler failure is reported twice: first to OnError subscribers, then to the
        // processor.
        ReportEventError(exi);
        obj.FireException(exi);
      }
      passphrase[0] = e._Passphrase;
    }

    public delegate void OnProgressHandler(object sender, OpenpgpProgressEventArgs e);
    /// <summary>
    /// Fired as progress is made.
    /// </summary>
    [Description("Fired as progress is made.")]
    public event OnProgressHandler OnProgress;

    /// <summary>
    /// isEOF works like the passphrase slot: element 0 goes into the args and is written back after
    /// the handler. bytesProcessed, percentProcessed and operation are passed through unchanged.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireProgress(long bytesProcessed, int percentProcessed, int operation, bool[] isEOF) {
      if (OnProgress == null) return;
      OpenpgpProgressEventArgs e = new OpenpgpProgressEventArgs();      
      e.Charset = obj.GetCharset();
      e._BytesProcessed = bytesProcessed;
      e._PercentProcessed = percentProcessed;
      e._Operation = operation;
      e._IsEOF = isEOF[0];
      try {
        if ((invoker == null) || (!invoker.InvokeRequired)) OnProgress(this, e); else InvokeEvent(OnProgress,e);
      }
      catch (Exception ex) {
        PgpException exi = new PgpException(ex, -1, "An unhandled error occurred in the Progress event handler: " + ex.Message);
        ReportEventError(exi);
        obj.FireException(exi);
      }
      // This runs after the try block, including after a caught handler exception, so the
      // processor sees the last value the handler left.
      isEOF[0] = e._IsEOF;
    }

    public delegate void OnRecipientInfoHandler(object sender, OpenpgpRecipientInfoEventArgs e);
    /// <summary>
    /// Fired for each recipient key of the encrypted message.
    /// </summary>
    [Description("Fired for each recipient key of the encrypted message.")]
    public event OnRecipientInfoHandler OnRecipientInfo;

    /// <summary>
    /// Nothing is read back from these args, so the handler's changes do not reach the processor.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireRecipientInfo(string keyId, string publicKeyAlgorithm) {
      if (OnRecipientInfo == null) return;
      OpenpgpRecipientInfoEventArgs e = new OpenpgpRecipientInfoEventArgs();      
      e.Charset = obj.GetCharset();
      e._KeyId = keyId;
      e._PublicKeyAlgorithm = publicKeyAlgorithm;			
      try {
        if ((invoker == null) || (!invoker.InvokeRequired)) OnRecipientInfo(this, e); else InvokeEvent(OnRecipientInfo,e);
      }
      catch (Exception ex) {
        PgpException exi = new PgpException(ex, -1, "An unhandled error occurred in the RecipientInfo event handler: " + ex.Message);
        ReportEventError(exi);
        obj.FireException(exi);
      }
    }

    public delegate void OnSignatureInfoHandler(object sender, OpenpgpSignatureInfoEventArgs e);
    /// <summary>
    /// Fired during verification of the signed message.
    /// </summary>
    [Description("Fired during verification of the signed message.")]
    public event OnSignatureInfoHandler OnSignatureInfo;

    /// <summary>
    /// Nothing is read back from these args. All three strings are passed to the handler as
    /// received.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireSignatureInfo(string keyId, string signingAlgorithm, string publicKeyAlgorithm) {
      if (OnSignatureInfo == null) return;
      OpenpgpSignatureInfoEventArgs e = new OpenpgpSignatureInfoEventArgs();      
      e.Charset = obj.GetCharset();
      e._KeyId = keyId;
      e._SigningAlgorithm = signingAlgorithm;
      e._PublicKeyAlgorithm = publicKeyAlgorithm;			
      try {
        if ((invoker == null) || (!invoker.InvokeRequired)) OnSignatureInfo(this, e); else InvokeEvent(OnSignatureInfo,e);
      }
      catch (Exception ex) {
        PgpException exi = new PgpException(ex, -1, "An unhandled error occurred in the SignatureInfo event handler: " + ex.Message);
        ReportEventError(exi);
        obj.FireException(exi);
      }
    }

    public delegate void OnStatusHandler(object sender, OpenpgpStatusEventArgs e);
    /// <summary>
    /// Shows the progress of the operation.
    /// </summary>
    [Description("Shows the progress of the operation.")]
    public event OnStatusHandler OnStatus;

    /// <summary>
    /// This carries only a message string, and nothing is read back after the handler runs.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireStatus(string message) {
      if (OnStatus == null) return;
      OpenpgpStatusEventArgs e = new OpenpgpStatusEventArgs();      
      e.Charset = obj.GetCharset();
      e._Message = message;			
      try {
        if ((invoker == null) || (!invoker.InvokeRequired)) OnStatus(this, e); else InvokeEvent(OnStatus,e);
      }
      catch (Exception ex) {
        PgpException exi = new PgpException(ex, -1, "An unhandled error occurred in the Status event handler: " + ex.Message);
        ReportEventError(exi);
        obj.FireException(exi);
      }
    }

    public delegate void OnVerificationStatusHandler(object sender, OpenpgpVerificationStatusEventArgs e);
    /// <summary>
    /// Fired after verification of the signed message.
    /// </summary>
    [Description("Fired after verification of the signed message.")]
    public event OnVerificationStatusHandler OnVerificationStatus;

    /// <summary>
    /// status is passed as the integer received from the processor, with no mapping in this class.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public void FireVerificationStatus(string keyId, int status) {
      if (OnVerificationStatus == null) return;
      OpenpgpVerificationStatusEventArgs e = new OpenpgpVerificationStatusEventArgs();      
      e.Charset = obj.GetCharset();
      e._KeyId = keyId;
      e._Status = status;			
      try {
        if ((invoker == null) || (!invoker.InvokeRequired)) OnVerificationStatus(this, e); else InvokeEvent(OnVerificationStatus,e);
      }
      catch (Exception ex) {
        PgpException exi = new PgpException(ex, -1, "An unhandled error occurred in the VerificationStatus event handler: " + ex.Message);
        ReportEventError(exi);
        obj.FireException(exi);
      }
    }

    /// <summary>
    /// Raises OnError directly on the current thread, never through InvokeThrough, and leaves
    /// Charset unset on the args.
    /// </summary>
    void ReportEventError(PgpException ipwe) {
      if (OnError != null) {
        OpenpgpErrorEventArgs e = new OpenpgpErrorEventArgs();
        e._ErrorCode = ipwe.GetCode();
        e._Description = ipwe.GetMessage();
        OnError(this, e);
      }
    }

    #endregion
    #region InvokeControl

    /// <summary>
    /// Null means handlers run on whichever thread raises them.
    /// </summary>
    Control invoker;

    [Browsable(true)]
    [DefaultValue(null)]
    [Description("If set to a valid Control, all event calls are synchronized through it.")]
    public Control InvokeThrough {
      get { return invoker; }
      set {invoker = value;}
    }

    /// <summary>
    /// Holds syncObj for the whole call and posts the handler to the control's thread with this as
    /// sender. It checks for completion every 10 ms, then calls EndInvoke. The Fire method resumes
    /// only after the handler has finished, so values the handler writes into the args, such as the
    /// passphrase or isEOF, are in place when they are read back.
    /// </summary>
    private void InvokeEvent(Delegate onEventDelegate, object onEventArgs) {
      lock(syncObj) {        
        IAsyncResult ias = invoker.BeginInvoke(onEventDelegate, new object[]{this, onEventArgs});
        while (!ias.IsCompleted)
          HashtableHelper.Wait(syncObj, 10);
        invoker.EndInvoke(ias);
      }
    }
    
    #endregion

    #region Properties

    /// <summary>
    /// Reads and writes the processor's sync object. The syncObj field that InvokeEvent locks is
    /// the object given to the processor at construction.
    /// </summary>
    [Browsable(false)]
    [Description("Gets or sets an object that can be used to synchronize access to this component.")]
	[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public object SyncRoot {
      get { return obj.GetSync(); }
      set {obj.SetSync(value);}
    }

    // Specifies whether to use ASCII armor to encode the output message.
    [Description("Specifies whether to use ASCII armor to encode the output message.")]
    [Category("OpenPGP")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Browsable(true)]
    [DefaultValue(false)]
    public bool ASCIIArmor {
      // Like the accessors that follow, this forwards to the processor and rethrows a PgpException
      // wrapped in the component's own exception type. Property accessors do not call RTKCheck.
      get {
        try {
          return obj.GetArmorOutput();
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
      set {
        try {
          obj.SetArmorOutput(value);
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
    }

    // Whether to automatically select algorithms when encrypting or signing.
    [Description("Whether to automatically select algorithms when encrypting or signing.")]
    [Category("OpenPGP")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Browsable(true)]
    [DefaultValue(0)]
    public int AutoSelectAlgorithms {
      // Stored in the processor as an integer of mode flags, with 0 as the constructor default.
      // This class does not check the value.
      get {
        try {
          return obj.GetModeFlags();
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
      set {
        try {
          obj.SetModeFlags(value);
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
    }

    // Specifies whether or not to create a cleartext signature.
    [Description("Specifies whether or not to create a cleartext signature.")]
    [Category("OpenPGP")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Browsable(true)]
    [DefaultValue(false)]
    public bool ClearSignature {
      get {
        try {
          return obj.GetIsClearSigned();
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
      set {
        try {
          obj.SetIsClearSigned(value);
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
    }

    // The compression algorithm used.
    [Description("The compression algorithm used.")]
    [Category("OpenPGP")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Browsable(true)]
    [DefaultValue("zip")]
    public string CompressionMethod {
      // The name is passed through as given, and any check is left to the processor. The
      // constructor default is "zip".
      get {
        try {
          return obj.GetDefaultCompressionName();
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
      set {
        try {
          obj.SetDefaultCompressionName(value);
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
    }

    // Specifies whether or not to generate a detached signature when signing a message.
    [Description("Specifies whether or not to generate a detached signature when signing a message.")]
    [Category("OpenPGP")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Browsable(true)]
    [DefaultValue(false)]
    public bool DetachedSignature {
      get {
        try {
          return obj.GetIsDetachedSignature();
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
      set {
        try {
          obj.SetIsDetachedSignature(value);
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
    }

    // The encryption algorithm used when encrypting.
    [Description("The encryption algorithm used when encrypting.")]
    [Category("OpenPGP")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Browsable(true)]
    [DefaultValue("AES128")]
    public string EncryptingAlgorithm {
      // The constructor default is "AES128", and the name is passed through without checks here.
      get {
        try {
          return obj.GetDefaultSymmetricName();
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
      set {
        try {
          obj.SetDefaultSymmetricName(value);
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
    }

    // The file to process.
    [Description("The file to process.")]
    [Category("OpenPGP")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Browsable(true)]
    [DefaultValue("")]
    public string InputFile {
      // Stored in the processor as its input path. The constructor sets it to "" rather than null.
      get {
        try {
          return obj.GetPgpZipInputPath();
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
      set {
        try {
          obj.SetPgpZipInputPath(value);
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
    }

    // The message to process.
    [Description("The message to process.")]
    [Category("OpenPGP")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Browsable(false)]
    public byte[] InputMessageB {
      get {
        try {
          // This getter makes no copy of what the processor returns.
          return obj.GetInputMessageBytes();
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
      set {
        try {
          // A copy is stored, so later changes to the caller's array do not reach the processor. A
          // null array is passed through as null.
          obj.SetInputMessageBytes(value == null ? null : (byte[]) value.Clone());
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
    }

    // The message to process.
    [Description("The message to process.")]
    [Category("OpenPGP")]
    [Browsable(true)]
    [DefaultValue("")]
    public string InputMessage {
      // Gives a string view of the same bytes as InputMessageB, decoded and encoded with the
      // processor's current charset, so setting either property replaces the other. Under UTF-8,
      // setting "abc" stores the three bytes 0x61 0x62 0x63.
      get {
        try {
          return TextConverter.ByteArrayToString(obj.GetInputMessageBytes(), obj.GetCharset());
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
      set {
        try {
          obj.SetInputMessageBytes(TextConverter.StringToByteArray(value, obj.GetCharset()));
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
    }

    // The message to process.
    public void SetInputMessage(byte[] value, int offset, int length) {
      // Stores only the slice defined by offset and length. For example, offset 2 and length 3 on
      // a ten-byte array store the bytes at indexes 2, 3 and 4.
      try {
        obj.SetInputMessageBytes(StringUtil.CloneBytes(value, offset, length));
      } catch (PgpException ex) {
        throw new MeltaBexOpenpgpException(ex);
      }
    }

    // A collection of keys used for cryptographic operations.
    [Description("A collection of keys used for cryptographic operations.")]
    [Category("OpenPGP")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    [Browsable(false)]
    public KeyList Keys {
      get {
        try {
          // Each read wraps the processor's signing-key collection in a new KeyList object.
          return new KeyList(obj.GetSigningKeys(), false);
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
    }

    // A collection of headers in the ASCII armored message.
    [Description("A collection of headers in the ASCII armored message.")]
    [Category("OpenPGP")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    [Browsable(false)]
    public HeaderList MessageHeaders {
      get {
        try {
          // Each read wraps the processor's message headers in a new HeaderList object.
          return new HeaderList(obj.GetMessageHeaders(), false);
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
    }

    // The output file.
    [Description("The output file.")]
    [Category("OpenPGP")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Browsable(true)]
    [DefaultValue("")]
    public string OutputFile {
      get {
        try {
          // Like InputFile, this starts as "" from the constructor.
          return obj.GetOutputFilePath();
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
      set {
        try {
          obj.SetOutputFilePath(value);
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
    }

    // The output message after processing.
    [Description("The output message after processing.")]
    [Category("OpenPGP")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    [Browsable(false)]
    public byte[] OutputMessageB {
      get {
        try {
          // This getter makes no copy of what the processor returns.
          return obj.GetOutputMessageBytes();
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
      set {
        try {
          // A copy is stored, as with InputMessageB, and null passes through.
          obj.SetOutputMessageBytes(value == null ? null : (byte[]) value.Clone());
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
    }

    // The output message after processing.
    [Description("The output message after processing.")]
    [Category("OpenPGP")]
    [Browsable(true)]
    [DefaultValue("")]
    public string OutputMessage {
      get {
        try {
          // Uses the same charset conversion as InputMessage, so it shares its bytes with
          // OutputMessageB.
          return TextConverter.ByteArrayToString(obj.GetOutputMessageBytes(), obj.GetCharset());
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
      set {
        try {
          obj.SetOutputMessageBytes(TextConverter.StringToByteArray(value, obj.GetCharset()));
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
    }

    // The output message after processing.
    public void SetOutputMessage(byte[] value, int offset, int length) {
      try {
        // Stores only the slice defined by offset and length, as SetInputMessage does.
        obj.SetOutputMessageBytes(StringUtil.CloneBytes(value, offset, length));
      } catch (PgpException ex) {
        throw new MeltaBexOpenpgpException(ex);
      }
    }

    // Indicates whether or not the component should overwrite files.
    [Description("Indicates whether or not the component should overwrite files.")]
    [Category("OpenPGP")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Browsable(true)]
    [DefaultValue(false)]
    public bool Overwrite {
      get {
        try {
          return obj.GetOverwrite();
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
      set {
        try {
          obj.SetOverwrite(value);
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
    }

    // The collection of keys belonging to the recipient of the message.
    [Description("The collection of keys belonging to the recipient of the message.")]
    [Category("OpenPGP")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    [Browsable(false)]
    public KeyList RecipientKeys {
      get {
        try {
          // Each read wraps the processor's encryption keys in a new KeyList object.
          return new KeyList(obj.GetEncryptionKeys(), false);
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
    }

    // The collection of keys belonging to the signer of the message.
    [Description("The collection of keys belonging to the signer of the message.")]
    [Category("OpenPGP")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
    [Browsable(false)]
    public KeyList SignerKeys {
      get {
        try {
          // Each read wraps the processor's verification keys in a new KeyList object.
          return new KeyList(obj.GetVerificationKeys(), false);
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
    }

    // The signature hash algorithm used when signing.
    [Description("The signature hash algorithm used when signing.")]
    [Category("OpenPGP")]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
    [Browsable(true)]
    [DefaultValue("SHA256")]
    public string SigningAlgorithm {
      get {
        try {
          // The constructor default is "SHA256", and the name is passed through without checks
          // here.
          return obj.GetHashAlgorithmName();
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
      set {
        try {
          obj.SetHashAlgorithmName(value);
        } catch (PgpException ex) {
          throw new MeltaBexOpenpgpException(ex);
        }
      }
    }

    #endregion

    #region Methods


    /// <summary>
    /// Returns additional configuration information.
    /// </summary>
    /// <param name="configurationString">The configuration string to pass the component.</param>
    public string Config(string configurationString) {
      // Three names are answered here before RTKCheck, so they work without registering the
      // license. Matching is case-sensitive, so "nodeid" falls through to the processor. A null
      // string also reaches RTKCheck and is then passed to GetConfig.
      if (configurationString == "NodeID") {
        return EngineInfo.NodeId();
      }
      if (configurationString == "BuildInfo") {
        return "20.0.7875";
      }
      // The LicenseInfo answer uses the stored rtk field, not the RuntimeLicense getter, so no key
      // is derived for it.
      if ("LicenseInfo".Equals(configurationString)) return LicenseHelper.GetRuntimeLicenseInfo(20, typeof(Openpgp), rtk, "");
      RTKCheck();
      try {
        return obj.GetConfig(configurationString);
      } catch (PgpException ex) {
        throw new MeltaBexOpenpgpException(ex);
      }
    }

    /// <summary>
    /// Decrypts a message.
    /// </summary>
    public void Decrypt() {
      // Each operation method registers the license, forwards one call to the processor and wraps
      // any PgpException. The work is driven by the properties set beforehand.
      RTKCheck();
      try {
        obj.DecodeSignedMessage();
      } catch (PgpException ex) {
        throw new MeltaBexOpenpgpException(ex);
      }
    }

    /// <summary>
    /// Decrypts a message and verifies the signature.
    /// </summary>
    public void DecryptAndVerifySignature() {
      // Follows the same register, forward and wrap steps as Decrypt.
      RTKCheck();
      try {
        obj.DecodeEncryptedMessage();
      } catch (PgpException ex) {
        throw new MeltaBexOpenpgpException(ex);
      }
    }

    /// <summary>
    /// Encrypts a message.
    /// </summary>
    public void Encrypt() {
      RTKCheck();
      try {
        obj.EncodeMessage();
      } catch (PgpException ex) {
        throw new MeltaBexOpenpgpException(ex);
      }
    }

    /// <summary>
    /// Retrieves algorithm information about the recipients of an encrypted message.
    /// </summary>
    public void GetRecipientInfo() {
      // Returns nothing, so whatever the processor finds reaches the caller only through its own
      // state or the Fire methods above.
      RTKCheck();
      try {
        obj.DecodeRecursively();
      } catch (PgpException ex) {
        throw new MeltaBexOpenpgpException(ex);
      }
    }

    /// <summary>
    /// Resets the Openpgp component.
    /// </summary>
    public void Reset() {
      // The constructor defaults are not reapplied here; property values after the reset are
      // whatever the processor's ResetState leaves. RTKCheck still runs, even for a reset.
      RTKCheck();
      try {
        obj.ResetState();
      } catch (PgpException ex) {
        throw new MeltaBexOpenpgpException(ex);
      }
    }

    /// <summary>
    /// Sets a stream to use as input.
    /// </summary>
    /// <param name="inputStream">The stream to use as input.</param>
    public void SetInputStream(System.IO.Stream inputStream) {
      // Unlike the property setters, the stream setters run RTKCheck.
      RTKCheck();
      try {
        // A stream that is not a ContentStream is wrapped in one. Null passes through.
        obj.SetInputStream(inputStream == null || inputStream is ContentStream ? (ContentStream) inputStream : new ContentStream(inputStream));
      } catch (PgpException ex) {
        throw new MeltaBexOpenpgpException(ex);
      }
    }

    /// <summary>
    /// Sets a stream to use as output.
    /// </summary>
    /// <param name="outputStream">The stream to use as output.</param>
    public void SetOutputStream(System.IO.Stream outputStream) {
      // After this call the processor holds the caller's stream or a ContentStream wrapping it,
      // depending on its type.
      RTKCheck();
      try {
        // The same wrapping rule as SetInputStream applies to output streams.
        obj.SetOutputStream(outputStream == null || outputStream is ContentStream ? (ContentStream) outputStream : new ContentStream(outputStream));
      } catch (PgpException ex) {
        throw new MeltaBexOpenpgpException(ex);
      }
    }

    /// <summary>
    /// Signs a message.
    /// </summary>
    public void Sign() {
      // Follows the same register, forward and wrap steps as the other operations.
      RTKCheck();
      try {
        obj.EncodeDetachedSignature();
      } catch (PgpException ex) {
        throw new MeltaBexOpenpgpException(ex);
      }
    }

    /// <summary>
    /// Encrypts and signs a message.
    /// </summary>
    public void SignAndEncrypt() {
      // Follows the same register, forward and wrap steps as the other operations.
      RTKCheck();
      try {
        obj.EncodeSignedMessage();
      } catch (PgpException ex) {
        throw new MeltaBexOpenpgpException(ex);
      }
    }

    /// <summary>
    /// Verifies a message's signature.
    /// </summary>
    public void VerifySignature() {
      // Follows the same register, forward and wrap steps as the other operations.
      RTKCheck();
      try {
        obj.VerifyDetachedSignature();
      } catch (PgpException ex) {
        throw new MeltaBexOpenpgpException(ex);
      }
    }

    #endregion 
  }
}
