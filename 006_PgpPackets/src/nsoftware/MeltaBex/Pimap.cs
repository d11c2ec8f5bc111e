using System;
using System.Runtime.InteropServices;
using System.ComponentModel;
using System.Security;
using System.Text;

namespace nsoftware.MeltaBex {
internal sealed class PimapExtraValues: LicenseProvider{
   
   /// <summary>
   /// Grants a license at runtime only from a key saved in the context. Otherwise it fetches a key
   /// and saves it in the context. With a null context no license is granted. Every path that gets
   /// past the null check returns a non-null license.
   /// </summary>
   public override License GetLicense(LicenseContext context, Type type, object instance, bool allowExceptions){
      License license = null;
      string licFile;
      // A null context means there is nowhere to read or save a key, so null is returned and the
      // caller gets no license.
      bool rel = (context == null);
      if (rel)
         return null;

      if (context.UsageMode == LicenseUsageMode.Runtime) {
         licFile = null;
         // A SecurityException from reading the saved key is ignored, which leaves licFile null.
         // The method then falls through to the lookup below instead of failing.
         try {
            licFile = context.GetSavedLicenseKey(type, null);
         }catch(SecurityException){
         }
         if (licFile != null) {
            // The trailing "\0" makes the byte array end in a zero terminator. Encoding.Default is
            // the system ANSI code page, so key characters outside it are replaced.
            license = new PgpPackets.ComponentLicense(Encoding.Default.GetBytes(licFile + "\0"));
            // The cast needs instance to be a Pimap. Any other type throws InvalidCastException,
            // and a null instance throws on the next line.
            Pimap control = (Pimap)instance;
            control.RuntimeLicense = licFile;
         }
         // Only a runtime call that found a saved key returns here. Design-time calls, and runtime
         // calls with no saved key, continue below.
         if (license != null)
            return license;
      }
      
      // Always true at this point, since a non-null license has already been returned.
      if (license == null) {
         licFile = null;
         int errcode = 0;
         try {
            // The 31 matches the value AboutPimapTypeEditor passes to Edit.
            licFile = PgpPackets.LicenseValidator.P(31, type, ref errcode);
         }catch(Exception){
         }
         // Saving the key in the context is what lets a later runtime call find it through
         // GetSavedLicenseKey.
         if (licFile != null)
            context.SetSavedLicenseKey(type, licFile);
      }
       
      // Built from null whether or not a key was found or saved above.
      return new PgpPackets.ComponentLicense(null);
   }
}



[ComVisible(false)]
public class AboutPimapTypeEditor : PgpPackets.MeltaBexTypeEditor 
{
   /// <summary>
   /// Hands the edit to the base class with the same 31 used in GetLicense.
   /// </summary>
   public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value){
      return Edit(31, context, provider, value);
   }
}


/// <summary>    
///    Provides information about the progress of current connection event.
/// </summary>
public class PpopConnectionStatusEventArgs : EventArgs 
{
   /// <summary>
   /// Charset is null unless set before the event is raised. The args classes that expose byte data
   /// pass it to TextConverter.m when converting to a string.
   /// </summary>
   internal string Charset = null;
   internal string _ConnectionEvent = null;
   
   internal int _StatusCode = 0;
   
   internal string _Description = null;
   
   /// <summary>
   ///    Defines what connection event has occurred. Possible values may be:
   /// 
   /// 
   ///         CONNECTED - after the TCP session is successfully
   ///           established (once per connection session)
   /// 
   ///         DISCONNECTED - after the TCP session has ended
   ///           (once per connection session)
   /// 
   ///         CONROLUPDATE - after the control channel updates its
   ///           connection state (irequent)
   /// 
   ///         DATAUPDATE - after the data channel updates its connection
   ///           state (frequent)
   /// 
   ///         POLL (beta) - after the control channel status is polled,
   ///           but NOT updated. Poll events are fired automatically
   ///           when non-control data are being transferred across
   ///           the connection in asynchronous mode, solely for the
   ///           purpose of enabling the user to set breakpoints. It
   ///           is NOT intended for processing or display in the UI.
   /// 
   /// </summary>
   public string ConnectionEvent {
      get { return _ConnectionEvent;}
   }
   
   /// <summary>
   ///    For control channel events, this corresponds to the last reply code
   ///      received from the other side. For data channel events, this is set to zero.
   /// </summary>
   public int StatusCode {
      get { return _StatusCode;}
   }
   
   /// <summary>
   ///    For control channel events, this corresponds to the last reply line received
   ///      from the other side, or if a command has just been sent, the command itself.
   ///      For data channel events, this corresponds to the status of the data channel
   ///      at the moment it was polled.
   /// </summary>
   public string Description {
      get { return _Description;}
   }
   
   /// <summary>
   ///    Intializes PpopConnectionStatusEventArgs class.
   /// </summary>
   public PpopConnectionStatusEventArgs(){}
}


/// <summary>    
///    Information about the EndTransfer event.
/// </summary>
public class PpopEndTransferEventArgs : EventArgs 
{
   internal string Charset = null;
   internal int _Direction = 0;
   
   /// <summary>
   ///    The direction of the data transfer.  It will be the same value as was reported as the
   /// Direction in StartTransfer.
   ///       This property can contain one of the following values:
   /// 
   /// 
   ///         0 (xdUpload) - Sent from client to server
   /// 
   ///         1 (xdDownload) - Received from server to client
   /// 
   /// </summary>
   public int Direction {
      get { return _Direction;}
   }
   
   /// <summary>
   ///    Intializes PpopEndTransferEventArgs class.
   /// </summary>
   public PpopEndTransferEventArgs(){}
}


/// <summary>    
///    This is the event that is fired when an error occurs.
/// </summary>
public class PpopErrorEventArgs : EventArgs 
{
   internal string Charset = null;
   internal int _ErrorCode = 0;
   
   internal string _Description = null;
   
   /// <summary>
   ///    The error code.
   /// </summary>
   public int ErrorCode {
      get { return _ErrorCode;}
   }
   
   /// <summary>
   ///    Description of the error.
   /// </summary>
   public string Description {
      get { return _Description;}
   }
   
   /// <summary>
   ///    Intializes PpopErrorEventArgs class.
   /// </summary>
   public PpopErrorEventArgs(){}
}


/// <summary>    
///    Shows the value of a Header field.
/// </summary>
public class PpopHeaderEventArgs : EventArgs 
{
   internal string Charset = null;
   internal string _Field = null;
   
   internal string _Value = null;
   
   /// <summary>
   ///    Specifies the header field for which this value applies.
   /// </summary>
   public string Field {
      get { return _Field;}
   }
   
   /// <summary>
   ///    The header value.
   /// </summary>
   public string Value {
      get { return _Value;}
   }
   
   /// <summary>
   ///    Intializes PpopHeaderEventArgs class.
   /// </summary>
   public PpopHeaderEventArgs(){}
}


/// <summary>    
///    This event is fired for each message in the Pimap component's MessageList collection.
/// </summary>
public class PpopMessageListEventArgs : EventArgs 
{
   internal string Charset = null;
   internal int _MessageNumber = 0;
   
   internal string _MessageUID = null;
   
   internal int _MessageSize = 0;
   
   /// <summary>
   ///    The number (index) of the message within the Pimap component's MessageList collection.
   /// </summary>
   public int MessageNumber {
      get { return _MessageNumber;}
   }
   
   /// <summary>
   ///    A server-assigned identifier for the message, which should persist between
   ///      POP sessions (if no message has been added or removed from the selected mailbox).
   /// </summary>
   public string MessageUID {
      get { return _MessageUID;}
   }
   
   /// <summary>
   ///    The size (in bytes) of the message.
   /// </summary>
   public int MessageSize {
      get { return _MessageSize;}
   }
   
   /// <summary>
   ///    Intializes PpopMessageListEventArgs class.
   /// </summary>
   public PpopMessageListEventArgs(){}
}


/// <summary>    
///    Fired every time a protocol response is sent or received.
/// </summary>
public class PpopPITrailEventArgs : EventArgs 
{
   internal string Charset = null;
   internal int _Direction = 0;
   
   internal string _Message = null;
   
   /// <summary>
   ///    Defines whether message was received from (Diretion equals 0) the server or
   ///      sent (Diretion equals 1) to the server.
   /// </summary>
   public int Direction {
      get { return _Direction;}
   }
   
   /// <summary>
   ///    Contains the actual message that was sent or received.
   /// </summary>
   public string Message {
      get { return _Message;}
   }
   
   /// <summary>
   ///    Intializes PpopPITrailEventArgs class.
   /// </summary>
   public PpopPITrailEventArgs(){}
}


/// <summary>    
///    This event is fired during the processing of data.
/// </summary>
public class PpopProgressEventArgs : EventArgs 
{
   internal string Charset = null;
   /// <summary>
   /// BytesProcessed is a long, so counts past int range do not wrap. MessageSize in
   /// PpopMessageListEventArgs is an int.
   /// </summary>
   internal long _BytesProcessed = 0L;
   
   internal int _PercentProcessed = 0;
   
   /// <summary>
   ///    The number of bytes that have been processed.
   /// </summary>
   public long BytesProcessed {
      get { return _BytesProcessed;}
   }
   
   /// <summary>
   ///    The percentage of the data that has been processed.
   /// </summary>
   public int PercentProcessed {
      get { return _PercentProcessed;}
   }
   
   /// <summary>
   ///    Intializes PpopProgressEventArgs class.
   /// </summary>
   public PpopProgressEventArgs(){}
}


/// <summary>    
///    This is an event that relates information about a message recipient's encryption key.
/// </summary>
public class PpopRecipientInfoEventArgs : EventArgs 
{
   internal string Charset = null;
   internal string _KeyId = null;
   
   internal string _PublicKeyAlgorithm = null;
   
   /// <summary>
   ///    The unique ID of the recipient's public encryption key.
   /// </summary>
   public string KeyId {
      get { return _KeyId;}
   }
   
   /// <summary>
   ///    The algorithm that was used to encrypt the message for the recipient.
   ///       Possible values are:
   /// 
   ///       DSA
   ///       EDDSA
   ///       ELGAMAL
   ///       RSA
   /// 
   /// </summary>
   public string PublicKeyAlgorithm {
      get { return _PublicKeyAlgorithm;}
   }
   
   /// <summary>
   ///    Intializes PpopRecipientInfoEventArgs class.
   /// </summary>
   public PpopRecipientInfoEventArgs(){}
}


/// <summary>    
///    Fired once per each signature found in a signed message.
/// </summary>
public class PpopSignatureInfoEventArgs : EventArgs 
{
   internal string Charset = null;
   internal string _KeyId = null;
   
   internal string _SigningAlgorithm = null;
   
   internal string _PublicKeyAlgorithm = null;
   
   /// <summary>
   ///    The unique ID of the public key used to sign the message.
   /// </summary>
   public string KeyId {
      get { return _KeyId;}
   }
   
   /// <summary>
   ///    The algorithm by which the message is signed.
   /// </summary>
   public string SigningAlgorithm {
      get { return _SigningAlgorithm;}
   }
   
   /// <summary>
   ///    The algorithm by which the public key is encrypted.
   /// </summary>
   public string PublicKeyAlgorithm {
      get { return _PublicKeyAlgorithm;}
   }
   
   /// <summary>
   ///    Intializes PpopSignatureInfoEventArgs class.
   /// </summary>
   public PpopSignatureInfoEventArgs(){}
}


/// <summary>    
///    Fired when a server authentication message is sent by the server.
/// </summary>
public class PpopSSLServerAuthenticationEventArgs : EventArgs 
{
   internal string Charset = null;
   internal byte[] _CertEncodedB = null;
   
   internal string _CertSubject = null;
   
   internal string _CertIssuer = null;
   
   internal string _Status = null;
   
   /// <summary>
   /// Defaults to false. If nothing sets it before or during the handler, the value read back after
   /// the event is false.
   /// </summary>
   internal bool _Accept = false;
   
   /// <summary>
   ///    The certificate presented by the server.
   /// </summary>
   public byte[] CertEncodedB {
      get { return _CertEncodedB;}
   }
   public string CertEncoded {
      // Converts CertEncodedB with Charset on every read. Nothing is cached, so each read does the
      // conversion again.
      get { return PgpPackets.TextConverter.m(CertEncodedB, Charset);}
   }

   /// <summary>
   ///    The subject of the certificate presented by the server.
   /// </summary>
   public string CertSubject {
      get { return _CertSubject;}
   }
   
   /// <summary>
   ///    The name of the authority that issued the server's certificate.
   /// </summary>
   public string CertIssuer {
      get { return _CertIssuer;}
   }
   
   /// <summary>
   ///    A short description of the event.
   /// </summary>
   public string Status {
      get { return _Status;}
   }
   
   /// <summary>
   ///    Whether or not to accept the server's connection.  Setting this parameter to False
   /// will immediately close the connection and set the Status to "Connection
   ///         closed".
   /// </summary>
   public bool Accept {
      get { return _Accept;}
      set { _Accept = value;}
   }
   
   /// <summary>
   ///    Intializes PpopSSLServerAuthenticationEventArgs class.
   /// </summary>
   public PpopSSLServerAuthenticationEventArgs(){}
}


/// <summary>    
///    Shows the progress of the SSL connection.
/// </summary>
public class PpopSSLStatusEventArgs : EventArgs 
{
   internal string Charset = null;
   internal string _Message = null;
   
   /// <summary>
   ///    Provides the status message.
   /// </summary>
   public string Message {
      get { return _Message;}
   }
   
   /// <summary>
   ///    Intializes PpopSSLStatusEventArgs class.
   /// </summary>
   public PpopSSLStatusEventArgs(){}
}


/// <summary>    
///    Information about the StartTransfer event.
/// </summary>
public class PpopStartTransferEventArgs : EventArgs 
{
   internal string Charset = null;
   internal int _Direction = 0;
   
   /// <summary>
   ///    The direction of the data transfer that is about to take place.
   ///       This property can contain one of the following values:
   /// 
   /// 
   ///         0 (xdUpload) - Sent from client to server
   /// 
   ///         1 (xdDownload) - Received from server to client
   /// 
   /// </summary>
   public int Direction {
      get { return _Direction;}
   }
   
   /// <summary>
   ///    Intializes PpopStartTransferEventArgs class.
   /// </summary>
   public PpopStartTransferEventArgs(){}
}


/// <summary>    
///    Fired every time there is a status message.
/// </summary>
public class PpopStatusEventArgs : EventArgs 
{
   internal string Charset = null;
   internal string _Message = null;
   
   /// <summary>
   ///    The content of the status message.
   /// </summary>
   public string Message {
      get { return _Message;}
   }
   
   /// <summary>
   ///    Intializes PpopStatusEventArgs class.
   /// </summary>
   public PpopStatusEventArgs(){}
}


/// <summary>    
///    This event is fired when data is transferred.
/// </summary>
public class PpopTransferEventArgs : EventArgs 
{
   /// <summary>
   /// Static, so one array is shared by every instance and every thread. It is not reset per event.
   /// </summary>
   internal static byte[] InitializationVector;
   internal string Charset = null;
   internal int _Direction = 0;
   
   /// <summary>
   /// BytesTransferred is a long, so large transfers do not wrap.
   /// </summary>
   internal long _BytesTransferred = 0L;
   
   internal int _PercentDone = 0;
   
   internal byte[] _TextB = null;

   internal bool _EOL = false;
   
   /// <summary>
   ///    The direction of the data transfer.
   ///       This property can contain one of the following values:
   /// 
   /// 
   ///         0 (xdUpload) - Sent from client to server
   /// 
   ///         1 (xdDownload) - Received from server to client
   /// 
   /// </summary>
   public int Direction {
      get { return _Direction;}
   }
   
   /// <summary>
   ///    The number of bytes that have been transferred.
   /// </summary>
   public long BytesTransferred {
      get { return _BytesTransferred;}
   }
   
   /// <summary>
   ///    The percentage of the data that has been transferred.
   /// </summary>
   public int PercentDone {
      get { return _PercentDone;}
   }
   
   /// <summary>
   ///    The text that has been transferred.
   /// </summary>
   public byte[] TextB {
      get { return _TextB;}
   }
   /// <summary>
   /// Converts TextB with Charset on every read, with no caching. Use TextB where the raw bytes are
   /// needed, because a charset conversion can change them.
   /// </summary>
   public string Text {
      get { return PgpPackets.TextConverter.m(TextB, Charset);}
   }

   /// <summary>
   ///    Whether an EOL was found in the text or not.
   /// </summary>
   public bool EOL {
      get { return _EOL;}
   }
   
   /// <summary>
   ///    Intializes PpopTransferEventArgs class.
   /// </summary>
   public PpopTransferEventArgs(){}
}


/// <summary>    
///    Fires once for each key in the message that was used to encrypt or sign the message.
/// </summary>
public class PpopVerificationStatusEventArgs : EventArgs 
{
   internal string Charset = null;
   internal string _KeyId = null;
   
   internal int _Status = 0;
   
   /// <summary>
   ///    The unique ID of the public key used to sign the message.
   /// </summary>
   public string KeyId {
      get { return _KeyId;}
   }
   
   /// <summary>
   ///    The status of the key's signing process.
   ///       Possible values are:
   /// 
   /// 
   ///         0 (vsGood) - message signed successfully
   /// 
   ///         1 (vsPublicKeyNotFound) - either the message was not signed or the
   ///           public key could not be found
   /// 
   ///         2 (vsFailed) - message failed to be verified
   /// 
   /// </summary>
   public int Status {
      get { return _Status;}
   }
   
   /// <summary>
   ///    Intializes PpopVerificationStatusEventArgs class.
   /// </summary>
   public PpopVerificationStatusEventArgs(){}
}

}
