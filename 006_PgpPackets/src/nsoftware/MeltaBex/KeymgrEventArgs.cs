/*
 * Event data for the key manager's events. Each class exposes read-only public properties over
 * internal fields that code in the same assembly fills before the event is raised, so a handler
 * can read the values but not change them. KeymgrKeyPassphraseEventArgs is the one exception: its
 * Passphrase has a setter, so a handler's answer is left in _Passphrase for the raising code to
 * read back. Every field starts at null, zero or false, and a property returns that value when the
 * filler leaves it unset.
 */
using System;

namespace nsoftware.MeltaBex {
  /// <summary>Information about an error.</summary>
  public class KeymgrErrorEventArgs : EventArgs {
    public int ErrorCode { get { return _ErrorCode; } }
    public string Description { get { return _Description; } }
    /// <summary>
    /// Charset is internal and no property exposes it, so handlers never see it.
    /// </summary>
    internal string Charset = null;
    internal int _ErrorCode = 0;
    internal string _Description = null;
  }

  /// <summary>One key found by ListKeys.</summary>
  public class KeymgrKeyListEventArgs : EventArgs {
    public string UserId { get { return _UserId; } }
    public string KeyId { get { return _KeyId; } }
    public string Fingerprint { get { return _Fingerprint; } }
    /// <summary>
    /// Reads false unless the filler sets _HasSecretKey, so false may also mean the flag was never
    /// filled.
    /// </summary>
    public bool HasSecretKey { get { return _HasSecretKey; } }
    public string PublicKeyAlgorithm { get { return _PublicKeyAlgorithm; } }
    public int PublicKeyLength { get { return _PublicKeyLength; } }
    public string Curve { get { return _Curve; } }
    internal string Charset = null;
    internal string _UserId = null;
    internal string _KeyId = null;
    internal string _Fingerprint = null;
    internal bool _HasSecretKey = false;
    internal string _PublicKeyAlgorithm = null;
    internal int _PublicKeyLength = 0;
    internal string _Curve = null;
  }

  /// <summary>Asks for the passphrase of a secret key; set Passphrase to answer.</summary>
  public class KeymgrKeyPassphraseEventArgs : EventArgs {
    public string UserId { get { return _UserId; } }
    public string KeyId { get { return _KeyId; } }
    /// <summary>
    /// The only writable property in this file: a handler assigns it to supply the passphrase for
    /// the key named by UserId and KeyId.
    /// </summary>
    public string Passphrase { get { return _Passphrase; } set { _Passphrase = value; } }
    internal string Charset = null;
    internal string _UserId = null;
    internal string _KeyId = null;
    /// <summary>
    /// Starts null, so a request that no handler answered leaves it null rather than an empty
    /// string.
    /// </summary>
    internal string _Passphrase = null;
  }

  /// <summary>One signature found by ListSignatures.</summary>
  public class KeymgrSignatureListEventArgs : EventArgs {
    public string UserId { get { return _UserId; } }
    public string IssuerKeyId { get { return _IssuerKeyId; } }
    public string IssuerUserId { get { return _IssuerUserId; } }
    public string PublicKeyAlgorithm { get { return _PublicKeyAlgorithm; } }
    public string Curve { get { return _Curve; } }
    public string HashAlgorithm { get { return _HashAlgorithm; } }
    /// <summary>
    /// The date is kept as text exactly as the filler formatted it; nothing here parses or checks
    /// it.
    /// </summary>
    public string EffectiveDate { get { return _EffectiveDate; } }
    public int SignatureClass { get { return _SignatureClass; } }
    public int ValidityStatus { get { return _ValidityStatus; } }
    internal string Charset = null;
    internal string _UserId = null;
    internal string _IssuerKeyId = null;
    internal string _IssuerUserId = null;
    internal string _PublicKeyAlgorithm = null;
    internal string _Curve = null;
    internal string _HashAlgorithm = null;
    internal string _EffectiveDate = null;
    internal int _SignatureClass = 0;
    internal int _ValidityStatus = 0;
  }

  /// <summary>A status (log) message.</summary>
  public class KeymgrStatusEventArgs : EventArgs {
    public string Message { get { return _Message; } }
    internal string Charset = null;
    internal string _Message = null;
  }

  /// <summary>One subkey found by ListSubkeys.</summary>
  public class KeymgrSubkeyListEventArgs : EventArgs {
    public string KeyId { get { return _KeyId; } }
    public string Fingerprint { get { return _Fingerprint; } }
    public string PublicKeyAlgorithm { get { return _PublicKeyAlgorithm; } }
    public int PublicKeyLength { get { return _PublicKeyLength; } }
    public string Curve { get { return _Curve; } }
    /// <summary>
    /// UsageFlags and Usage are stored in separate fields, and nothing in this class keeps the
    /// number and its text in step.
    /// </summary>
    public int UsageFlags { get { return _UsageFlags; } }
    public string Usage { get { return _Usage; } }
    public string EffectiveDate { get { return _EffectiveDate; } }
    /// <summary>
    /// Like EffectiveDate, this is plain text and stays null when the filler sets no value.
    /// </summary>
    public string ExpirationDate { get { return _ExpirationDate; } }
    /// <summary>
    /// Reads false unless the filler sets _Revoked.
    /// </summary>
    public bool Revoked { get { return _Revoked; } }
    internal string Charset = null;
    internal string _KeyId = null;
    internal string _Fingerprint = null;
    internal string _PublicKeyAlgorithm = null;
    internal int _PublicKeyLength = 0;
    internal string _Curve = null;
    internal int _UsageFlags = 0;
    internal string _Usage = null;
    internal string _EffectiveDate = null;
    internal string _ExpirationDate = null;
    internal bool _Revoked = false;
  }

}
