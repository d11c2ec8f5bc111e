using System;

namespace nsoftware.MeltaBex {
  /// <summary>Information about an error.</summary>
  public class OpenpgpErrorEventArgs : EventArgs {
    public int ErrorCode { get { return _ErrorCode; } }
    public string Description { get { return _Description; } }
    internal string Charset = null;
    internal int _ErrorCode = 0;
    internal string _Description = null;
  }

  /// <summary>Asks for the passphrase of a secret key; set Passphrase to answer.</summary>
  public class OpenpgpKeyPassphraseEventArgs : EventArgs {
    public string UserId { get { return _UserId; } }
    public string KeyId { get { return _KeyId; } }
    public string Passphrase { get { return _Passphrase; } set { _Passphrase = value; } }
    internal string Charset = null;
    internal string _UserId = null;
    internal string _KeyId = null;
    internal string _Passphrase = null;
  }

  /// <summary>Progress of an operation; with ReadFromProgressEvent a handler sets IsEOF at the end of its data.</summary>
  public class OpenpgpProgressEventArgs : EventArgs {
    public long BytesProcessed { get { return _BytesProcessed; } }
    public int PercentProcessed { get { return _PercentProcessed; } }
    public int Operation { get { return _Operation; } }
    public bool IsEOF { get { return _IsEOF; } set { _IsEOF = value; } }
    internal string Charset = null;
    internal long _BytesProcessed = 0;
    internal int _PercentProcessed = 0;
    internal int _Operation = 0;
    internal bool _IsEOF = false;
  }

  /// <summary>One recipient key of an encrypted message.</summary>
  public class OpenpgpRecipientInfoEventArgs : EventArgs {
    public string KeyId { get { return _KeyId; } }
    public string PublicKeyAlgorithm { get { return _PublicKeyAlgorithm; } }
    internal string Charset = null;
    internal string _KeyId = null;
    internal string _PublicKeyAlgorithm = null;
  }

  /// <summary>One signature of a signed message, before it is verified.</summary>
  public class OpenpgpSignatureInfoEventArgs : EventArgs {
    public string KeyId { get { return _KeyId; } }
    public string SigningAlgorithm { get { return _SigningAlgorithm; } }
    public string PublicKeyAlgorithm { get { return _PublicKeyAlgorithm; } }
    internal string Charset = null;
    internal string _KeyId = null;
    internal string _SigningAlgorithm = null;
    internal string _PublicKeyAlgorithm = null;
  }

  /// <summary>A status (log) message.</summary>
  public class OpenpgpStatusEventArgs : EventArgs {
    public string Message { get { return _Message; } }
    internal string Charset = null;
    internal string _Message = null;
  }

  /// <summary>The result of verifying one signature: 0 valid, 1 invalid, 2 key not found, 3 valid but the key is not trusted.</summary>
  public class OpenpgpVerificationStatusEventArgs : EventArgs {
    public string KeyId { get { return _KeyId; } }
    public int Status { get { return _Status; } }
    internal string Charset = null;
    internal string _KeyId = null;
    internal int _Status = 0;
  }

}
