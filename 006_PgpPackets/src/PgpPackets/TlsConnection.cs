/*
 * Runs either side of an SSL 3 to TLS 1.3 connection over caller-supplied bytes: Feed joins
 * incoming bytes, ProcessRecords and NextRecord cut them into records, DecryptRecord opens them,
 * and ProcessRecord dispatches each one to the handshake, alert, cipher-switch or application-data
 * handler. On the way out, WriteRecord, EncryptAndSend and Output send records through the
 * ApplicationCallback. handshakeContext gathers randoms, secrets and cipher engines during a
 * handshake, and activeContext holds the keys protecting records now. The state field orders the
 * handshake: handlers check it and move it on, with 10 marking completion and 20 closure.
 * Handshake messages are appended to handshakeMessages, the transcript that Finished and
 * CertificateVerify hash.
 */
namespace PgpPackets {
  using System;
  using System.Security.Cryptography;

  /// <summary>
  /// Keeps all per-connection protocol state in instance fields, so an instance drives one
  /// connection. sendLock serialises outgoing application data, and receiveLock guards only the
  /// joining of leftover bytes with new input.
  /// </summary>
  internal sealed class TlsConnection : ISslProvider {

    /// <summary>
    /// clientSide decides whether BeginHandshake sends a hello or waits for one, and which random
    /// CreateContext fills. flags go unchanged to certificate validation, where a clear bit 31
    /// makes a client check the server name.
    /// </summary>
    public TlsConnection(bool clientSide, int flags) {
      isClient = clientSide;
      validationFlags = flags;
    }

    /// <summary>
    /// CreateContext copies this certificate into every new context. On the server, the
    /// connection-request event in ProcessClientHello may replace it.
    /// </summary>
    public void SetCertificate(CsrResult value) {
      certificate = value;
    }

    /// <summary>
    /// On a server this makes ContinueServerHandshake send a CertificateRequest, unless Engine.mS()
    /// is true. It also makes ProcessCertificate fail when the client sends no certificate.
    /// </summary>
    public void SetClientCertRequired(bool value) {
      requireClientCert = value;
    }

    public object GetSession() {
      return session;
    }

    /// <summary>
    /// Only a SessionEntry is accepted; any other value, null included, leaves the stored session
    /// unchanged.
    /// </summary>
    public void SetSession(object obj) {
      if (obj is SessionEntry) {
        session = (SessionEntry)obj;
      }
    }

    /// <summary>
    /// The server looks up resumable sessions here by id in ProcessClientHello and adds sessions to
    /// it in SendChangeCipherSpec. With null, no session is found or stored.
    /// </summary>
    public void SetSessionCache(SessionCache value) {
      sessionCache = value;
    }

    /// <summary>
    /// Each version owns two bits, as tested by the Is...Enabled methods: 48 for SSL3, 192 for
    /// TLS1.0, 768 for TLS1.1, 3072 for TLS1.2 and 12288 for TLS1.3. A server whose value is
    /// exactly 12288 refuses anything but TLS 1.3.
    /// </summary>
    public void SetProtocolFlags(int value) {
      protocolFlags = value;
    }

    /// <summary>
    /// Copied into both cipher states of each new context through SetEnabled in CreateContext.
    /// </summary>
    public void SetCompatibilityMode(bool value) {
      compatibilityMode = value;
    }

    /// <summary>
    /// Comma-separated group names used before TLS 1.3. They fill the client's supported-groups
    /// extension when an EC suite is offered, and the server matches client groups against them.
    /// </summary>
    public void SetNamedGroups(string value) {
      namedGroups = value;
    }

    /// <summary>
    /// Hash-signature pairs such as sha256-rsa. BuildSigAlgs encodes them for the TLS 1.2 client
    /// extension, and they are passed to certificate validation when the client's context reports
    /// y().
    /// </summary>
    public void SetSignatureAlgorithms(string value) {
      signatureAlgorithms = value;
    }

    /// <summary>
    /// TLS 1.3 scheme names mapped to ids by SslConstants.n. They fill the client extension and the
    /// server's CertificateRequest, and GetCertSignatureSchemes filters them by our key type.
    /// </summary>
    public void SetTls13SigAlgs(string value) {
      tls13SignatureAlgorithms = value;
    }

    /// <summary>
    /// Group names advertised in the TLS 1.3 supported-groups extension. On the server, the
    /// client's groups are matched against them.
    /// </summary>
    public void SetTls13Groups(string value) {
      tls13Groups = value;
    }

    /// <summary>
    /// BuildClientExtensions sends a key share for a TLS 1.3 group only when that group's name
    /// occurs somewhere in this text. The test is a substring search with Contains.
    /// </summary>
    public void SetKeyShareGroups(string value) {
      keyShareGroups = value;
    }

    /// <summary>
    /// Enables LogRecord dumps of every record sent and received.
    /// </summary>
    public void SetTraceLogging(bool value) {
      traceLogging = value;
    }

    /// <summary>
    /// Passed to certificate.u when SendCertificate builds the chain to send.
    /// </summary>
    public void SetClientCertAlias(string value) {
      clientCertAlias = value;
    }

    /// <summary>
    /// CRL settings and the revocation switch are passed to CertificateFactory.h in
    /// ValidateCertificate.
    /// </summary>
    public void SetCrlLocation(string value) {
      crlLocation = value;
    }

    public void SetCheckRevocation(bool value) {
      checkRevocation = value;
    }

    /// <summary>
    /// Comma-separated protocol names for the client's ALPN extension. Names longer than 255
    /// characters are skipped when the extension is built.
    /// </summary>
    public void SetAlpn(string value) {
      alpnProtocols = value;
    }

    /// <summary>
    /// BeginHandshake resets this to empty. It is filled from the peer's ALPN extension, several
    /// names joined with commas.
    /// </summary>
    public string GetNegotiatedAlpn() {
      return negotiatedAlpn;
    }

    /// <summary>
    /// Passed to cipher-suite selection. It also lets ProcessDhKeyExchange accept DH primes shorter
    /// than 1024 bits.
    /// </summary>
    public void SetAllowWeakKeys(bool value) {
      allowWeakKeys = value;
    }

    /// <summary>
    /// Size requested from ConfigureGroup when the server makes its DH parameters in
    /// SendDhKeyExchange.
    /// </summary>
    public void SetDhKeyBits(int value) {
      dhKeyBits = value;
    }

    public void SetCrlUrl(string value) {
      crlUrl = value;
    }

    /// <summary>
    /// A version counts as enabled when either of its two bits is set. For example, flags 3072
    /// enable only TLS 1.2, and 48 | 12288 enable SSL 3 and TLS 1.3.
    /// </summary>
    public bool IsSsl3Enabled() {
      return (protocolFlags & 48) != 0;
    }

    public bool IsTls10Enabled() {
      return (protocolFlags & 192) != 0;
    }

    public bool IsTls11Enabled() {
      return (protocolFlags & 768) != 0;
    }

    public bool IsTls12Enabled() {
      return (protocolFlags & 3072) != 0;
    }

    public bool IsTls13Enabled() {
      return (protocolFlags & 12288) != 0;
    }

    /// <summary>
    /// Used for the client's server-name extension, for matching a stored session in CreateContext,
    /// for the session record in SendChangeCipherSpec, and for certificate name checks.
    /// </summary>
    public void SetServerName(string value) {
      serverName = value;
    }

    /// <summary>
    /// The filter is stored upper-cased; null or empty resets it to "*". Example: "aes" becomes
    /// "AES".
    /// </summary>
    public void SetCipherFilter(string value) {
      if ((!(value == null)) && (value.Length != 0)) {
        cipherFilter = value.ToUpper();
      } else {
        cipherFilter = "*";
      }
    }

    /// <summary>
    /// When false, CreateContext never reuses a stored session id or master secret.
    /// </summary>
    public void SetAllowSessionResume(bool value) {
      allowSessionResume = value;
    }

    /// <summary>
    /// ProcessCertificate reads this; while it is false, only the first non-empty certificate of a
    /// received list is kept.
    /// </summary>
    public bool IsResumed() {
      return resumed;
    }

    public void SetResumed(bool value) {
      resumed = value;
    }

    /// <summary>
    /// When false, a HelloRequest or a ClientHello after completion gets warning alert 100. When
    /// true, pre-1.3 client hellos carry extension 65281 with the last Finished data.
    /// </summary>
    public void SetAllowRenegotiation(bool value) {
      allowRenegotiation = value;
    }

    public bool AllowsRenegotiation() {
      return allowRenegotiation;
    }

    /// <summary>
    /// Appended unchanged after all generated client extensions and counted in their length, so it
    /// has to consist of whole type-length-value entries.
    /// </summary>
    public void SetExtraHelloData(byte[] value) {
      extraHelloData = value;
    }

    /// <summary>
    /// True while the handshake is unfinished: CompleteHandshake sets state 10, and Close or a
    /// close alert sets 20. Receive and SendApplicationData loop on this, calling WaitForHandshake
    /// before writing data.
    /// </summary>
    public bool IsOpen() {
      return (state != 10) && (state != 20);
    }

    public object GetDefaultTag() {
      return null;
    }

    /// <summary>
    /// Clears both contexts and the ALPN result. A client sends its hello at once, while a server
    /// sets state 2, the only state in which ProcessRecord accepts an SSL 2 hello and a first
    /// ClientHello is valid. Failures go through HandleError and are rethrown as PgpException.
    /// </summary>
    public void BeginHandshake(ApplicationCallback appCallback) {
      callback = appCallback;
      try {
        activeContext = handshakeContext = null;
        negotiatedAlpn = "";

        if (isClient) {
          StartClientHandshake();
        } else {
          state = 2;
        }
      } catch (System.Exception ex) {
        HandleError(ex);
        throw new PgpException(ex);
      }
    }

    /// <summary>
    /// The first call sends a warning close alert (level 1, description 0), ignoring any send
    /// failure, and marks the connection closed. A later call only drops the callback, so no more
    /// output or events reach it.
    /// </summary>
    public void Close() {
      if (state != 20) {
        try {
          SendAlert(1, 0);
        } catch (System.Exception) {}
        state = 20;
      } else {
        callback = null;
      }
    }

    /// <summary>
    /// Pending data is application bytes that the callback's a() did not take during
    /// DeliverAppData.
    /// </summary>
    public bool HasPendingAppData() {
      return !(pendingAppData == null);
    }

    /// <summary>
    /// Copies at most size bytes, limited by the room after offset and by what is pending, and
    /// keeps the rest. Example: with 10 bytes pending and size 4, it copies 4 and keeps 6.
    /// pendingAppData must be non-null, since its length is read first.
    /// </summary>
    public int ReadPendingData(byte[] buffer, int offset, int size) {
      size = Math.Min(buffer.Length - offset, size);
      size = Math.Min(pendingAppData.Length, size);

      Array.Copy(pendingAppData, 0, buffer, offset, size);

      if (size < pendingAppData.Length) {
        pendingAppData = StringUtil.s(pendingAppData, size, pendingAppData.Length - size);
      } else {
        pendingAppData = null;
      }

      return size;
    }

    /// <summary>
    /// Entry point for bytes from the network. Leftover bytes of an incomplete record from earlier
    /// calls are joined with the new ones under receiveLock, and records are then processed outside
    /// the lock. Errors are reported via HandleError and rethrown as PgpException.
    /// </summary>
    public void Feed(byte[] data, int offset, int size) {
      System.Exception error = null;

      if (size == 0)
        return;

      SshDataBuffer buffer;
      lock (receiveLock) 
      {
        // Example: 3 leftover bytes plus 100 new ones give a 103-byte buffer with the old bytes
        // first, so a record split across calls is read whole.
        int pending = partialRecord == null ? 0 : partialRecord.Length;
        buffer = new SshDataBuffer(pending + size);
        if (pending > 0) 
        {
          buffer.n(partialRecord);
        }
        buffer.d(data, offset, size);
      }
      try {
        ProcessRecords(buffer);
      } catch (System.Exception ex) {
        error = ex;
      }
      if (error != null) {
        HandleError(error);

        if (error is PgpException) {
          throw (PgpException)error;
        } else {
          throw new PgpException(error);
        }
      }

      // A close alert processed in this batch leaves state 20; the callback is then told through
      // lE(true).
      if ((state == 20) && (callback != null)) {
        callback.lE(true);
      }
    }

    /// <summary>
    /// Sends caller data under sendLock. After close, the bytes go straight to the callback's F
    /// with the caller's flags and no record framing. Otherwise it waits until the handshake is no
    /// longer in progress, then encrypts through SendApplicationData, rethrowing failures as
    /// PgpException.
    /// </summary>
    public void Receive(byte[] data, int offset, int count, int flags) {
      lock (sendLock) {
        if ((state == 20) && (callback != null)) {
          callback.F(data, offset, count, flags, count);

          return;
        }

        // WaitForHandshake lets the callback block in lF; without an sslEvents sink it returns at
        // once, and this loop re-checks IsOpen.
        while (IsOpen()) {
          WaitForHandshake();
        }

        try {
          SendApplicationData(data, offset, count, flags);
        } catch (System.Exception ex) {
          HandleError(ex);
          if (ex is PgpException) {
            throw;
          } else {
            throw new PgpException(ex);
          }
        }
      }
    }

    /// <summary>
    /// One object may fill both roles; each interface is tested separately, and a non-matching
    /// object leaves the earlier sink in place.
    /// </summary>
    public void SetEventSinks(object obj) {
      if (obj is ISslNotifier) {
        sslEvents = (ISslNotifier)obj;
      }
      if (obj is ICertificateEvents) {
        certEvents = (ICertificateEvents)obj;
      }
    }

    /// <summary>
    /// Uses CryptoHelper.E when either the active or the handshake context has L() true with i()
    /// and y() false, and CryptoHelper.v otherwise. Both contexts may be null early in a handshake,
    /// which selects v.
    /// </summary>
    private System.Security.Cryptography.HashAlgorithm GetHashAlgorithm(string hashName) {
      if (((activeContext != null) && activeContext.L() && !activeContext.i() && !activeContext.y()) || ((handshakeContext != null) && handshakeContext.L() && !handshakeContext.i() && !handshakeContext.y()))
        return CryptoHelper.E(hashName);
      else
        return CryptoHelper.v(hashName);
    }

    /// <summary>
    /// Reports a non-fatal problem: the callback gets it as a PgpException, and a ClientConstants
    /// sink raises its error event. It neither throws nor changes state.
    /// </summary>
    private void FireError(int errorCode, string message) {
      if (callback != null) {
        callback.lB(new PgpException(errorCode, message));
      }
            
      if (sslEvents != null) {
        ClientConstants component = sslEvents as ClientConstants;
        if (component != null) {
          component.FireError(errorCode, message);
        }
      }
    }

    /// <summary>
    /// Common failure path. Non-PgpException errors are wrapped, the callback and a ClientConstants
    /// sink are told with the code from sse.L(), and, unless state is 10, handshake completion is
    /// reported with this error.
    /// </summary>
    private void HandleError(System.Exception ex) {
      PgpException sse;
      if (ex is PgpException) {
        sse = (PgpException)ex;
      } else {
        sse = new PgpException(ex);
      }

      if (callback != null) {
        callback.lB(sse);
      }
      
      if (sslEvents != null) {
        ClientConstants component = sslEvents as ClientConstants;
        if (component != null)
          component.FireError(sse.L(), ex.Message);
      }
      // State 10 means the handshake already finished and completion was already reported.
      if (state != 10) {
        NotifyHandshakeDone(sse);
      }
    }

    /// <summary>
    /// Every status line, hex dump and trace funnels through here; without an sslEvents sink
    /// nothing is logged.
    /// </summary>
    private void LogStatus(string msg) {
      if (sslEvents != null) {
        sslEvents.FireSSLStatus(msg);
      }
    }

    // returns false if connection should be closed.
    private bool FireServerAuthentication(byte[] certEncoded, CsrResult cert, uint trusted, string statusStr) {
      bool[] accept;
      bool ret;

      // accept starts true only when validation returned SslConstants.bco, and the handler may
      // flip it through the one-element array. A failing status code is shown in brackets before
      // the text. Without a sink, the validation result alone decides.
      if (sslEvents != null) {
        accept = new bool[] { trusted == SslConstants.bco };
        if (trusted != SslConstants.bco) {
          statusStr = "[" + StringUtil.Da((int)trusted) + "] " + statusStr;
        }
        sslEvents.FireSSLServerAuthentication(certEncoded, cert.ug(), cert.uD(), statusStr, accept);
        ret = accept[0];
      } else {
        ret = trusted == SslConstants.bco;
      }
      return ret;
    }

    /// <summary>
    /// Reports the end of a handshake, successful when sse is null. Only a SecureTcpClient sink
    /// receives OnSslHandshakeDone and has lastException set, while a present callback always gets
    /// lp().
    /// </summary>
    private void NotifyHandshakeDone(PgpException sse) {
      if (sslEvents != null) {
        if (sslEvents is SecureTcpClient) {
          SecureTcpClient comp = (SecureTcpClient)sslEvents;
          lastException = sse;
          comp.OnSslHandshakeDone(sse);
        }
      }

      if (callback != null) {
        callback.lp();
      }
    }

    /// <summary>
    /// The arrays are one-element in-out slots. The handler may overwrite them, and
    /// ProcessClientHello then compares them with the current certificate to detect a replacement.
    /// </summary>
    private void FireConnectionRequest(string cipherSuites, string signatureSchemes, int[] storeTypes, string[] stores, string[] storePasswords, string[] subjects) {
      if (certEvents != null) certEvents.T("", cipherSuites, signatureSchemes, storeTypes, stores, storePasswords, subjects);
    }

    // returns false if connection should be closed.
    private bool FireClientAuthentication(byte[] certEncoded, CsrResult cert, uint trusted, string statusStr) {
      bool[] accept;
      bool ret;

      // Same decision as FireServerAuthentication, but through the certificate-events sink on the
      // server side. Without that sink, only a passing validation result is accepted.
      if (certEvents != null) {
        accept = new bool[] { trusted == SslConstants.bco };
        if (trusted != SslConstants.bco) {
          statusStr = "[" + StringUtil.Da((int)trusted) + "] " + statusStr;
        }
        certEvents.L("", certEncoded, cert.ug(), cert.uD(), statusStr, accept);
        ret = accept[0];
      } else {
        ret = trusted == SslConstants.bco;
      }
      return ret;
    }

    /// <summary>
    /// Only calls the callback's lF when an sslEvents sink is set; otherwise it returns at once.
    /// </summary>
    private void WaitForHandshake() {
      if (sslEvents != null) {
        callback.lF();
      }
    }

    /// <summary>
    /// Until FlushBuffered, Output appends every record here, so a whole flight of handshake
    /// messages reaches the callback in a single F call.
    /// </summary>
    private void BeginBuffering() {
      outputBuffer = new SshDataBuffer(16384);
    }

    private void FlushBuffered() {
      SshDataBuffer buffered;
      buffered = outputBuffer;
      // outputBuffer is cleared before Output; otherwise Output would append the buffer to itself
      // instead of sending it.
      outputBuffer = null;
      Output(buffered);
    }

    /// <summary>
    /// Splits data into records of at most 16384 bytes; for example, 40000 bytes become 16384,
    /// 16384 and 7232. Each chunk waits for the handshake and goes out as type 23 with the active
    /// version. With flags 2 the chunk is then passed to lX; with flags 3, lX gets null.
    /// </summary>
    private void SendApplicationData(byte[] data, int offset, int size, int flags) 
    {
      int sizeToSend;
      for (; size > 0; size -= sizeToSend, offset += sizeToSend) 
      {
        sizeToSend = Math.Min(16384, size); 
        while (IsOpen())
        {
          WaitForHandshake();
        }

        WriteRecord((byte)23, activeContext.bcx, data, offset, sizeToSend);
        if (flags == 2 && callback != null) {
          byte[] restData = StringUtil.s(data, offset, sizeToSend);
          callback.lX(restData);
        } else if (flags == 3 && callback != null) {
          callback.lX(null);
        }
      }
    }

    /// <summary>
    /// When bypassRecordLayer is set, the buffer is sent as is. Otherwise its bytes from 0 to G()
    /// become the payload of a new record built by WriteRecord.
    /// </summary>
    private void SendRecord(byte contentType, short version, SshDataBuffer record) {
      if (bypassRecordLayer) {
        Output(record);
        if (traceLogging)
          LogRecord(record, null, true);
        return;
      }

      WriteRecord(contentType, version, record.m(), 0, record.G());
    }

    /// <summary>
    /// Builds a record of type, version, 2-byte length and payload. It is encrypted when
    /// activeContext.A() is true and sent in clear otherwise.
    /// </summary>
    private void WriteRecord(byte contentType, short version, byte[] data, int offset, int length) {
      // TLS 1.3 records always carry 771 (0x0303) in their header; the real version is negotiated
      // inside the handshake.
      if (isTls13) {
        version = 771;
      }

      SshDataBuffer record = CreateRecordHeader(contentType, version);
      record.QU(length);
      record.d(data, offset, length);

      // K() is called so that EncryptAndSend can read type, version and length back from the start
      // of the record.
      if (activeContext != null && activeContext.A()) {
        record.K();
        EncryptAndSend(record);
      } else {
        Output(record);
        if (traceLogging)
          LogRecord(record, null, true);
      }
    }

    /// <summary>
    /// Fills in the 3-byte body length, adds the full message to the transcript before sending, and
    /// sends it with the handshake context's version. Hashes computed after this call therefore
    /// include the message.
    /// </summary>
    private void SendHandshake(SshDataBuffer message) {
      SetHandshakeLength(message);
      handshakeMessages.n(message.m());

      SendRecord((byte)22, handshakeContext.bcx, message);
    }

    /// <summary>
    /// The 4 bytes subtracted are the type and the length field from CreateHandshakeHeader.
    /// Example: G() of 44 writes 40 at offset 1.
    /// </summary>
    private void SetHandshakeLength(SshDataBuffer message) {
      int payloadLength = message.G() - 4;
      message.u(1, payloadLength);
    }
    
    /// <summary>
    /// Sends a fatal (level 2) alert with the given description, then throws, so code after a call
    /// to it does not run.
    /// </summary>
    private void FailWithAlert(int alertDescription, string logMessage) {
      SendAlert(2, alertDescription);
      throw new PgpException(logMessage);
    }
    
    /// <summary>
    /// Encrypts a plain record from WriteRecord and sends it. Each call takes one write sequence
    /// number from bdj. AEAD engines (mg()) build a nonce and additional data; the other engines
    /// add an optional explicit IV, a MAC and block padding before encrypting.
    /// </summary>
    private void EncryptAndSend(SshDataBuffer record) {
      byte contentType = record.C();
      byte innerType = contentType;
      short version = record.f();
      if (isTls13) {
        contentType = 23;
      }

      // Fields come back in the order written: type, version, length; the payload then follows
      // with Qp(length).
      int length = record.f();
      SshDataBuffer plain = new SshDataBuffer();
      int blockSize = activeContext.bdj.Engine.W();
      byte[] payload = record.Qp(length);

      // TLS 1.3 appends the real content type as the last plaintext byte and sends the record as
      // type 23; e.g. a 5-byte handshake payload becomes 6 bytes ending in 22. No zero padding is
      // added.
      if (isTls13) {
        LogHexDump("AEAD plainText", payload);
        byte[] padded = new byte[payload.Length + 1];
        ArrayUtil.u(payload, 0, padded, 0, payload.Length);
        padded[payload.Length] = innerType;
        payload = padded;
        LogHexDump("AEAD plainTextWithPadding", padded);
      }

      SshDataBuffer output = CreateRecordHeader(contentType, version);

      if (activeContext.bdj.Engine.mg()) {
        SshDataBuffer nonce = new SshDataBuffer();
        SshDataBuffer additionalData = new SshDataBuffer();
        long sequence = activeContext.bdj.NextSequenceNumber();

        // TLS 1.3 nonce: ComputeNonce mixes the sequence number into the TakeOutput value. The
        // additional data is the outer header with the ciphertext length, which is the plaintext
        // plus tag size Z().
        if (isTls13) {
          byte[] iv = activeContext.bdj.TakeOutput();
          nonce.n(ComputeNonce(iv, sequence));
          additionalData.QO(contentType);
          additionalData.QT(version);
          additionalData.QU(payload.Length + activeContext.bdj.Engine.Z());
        } else {
          nonce.n(activeContext.bdj.TakeOutput());
          nonce.Qe(sequence);
          additionalData.Qe(sequence);
          additionalData.QO(contentType);
          additionalData.QT(version);
          additionalData.QU(length);
        }

        // Encryption passes null as the tag argument; DecryptRecord passes the received tag in
        // this position.
        activeContext.bdj.Engine.t(nonce.y(), additionalData.y(), (byte[])null);
        if (verboseLogging) {
          LogHexDump("AEAD encrypt Nonce", nonce.y());
          LogHexDump("AEAD encrypt additional_data", additionalData.y());
          LogHexDump("AEAD encrypt Key", activeContext.bdj.Engine.t());
        }

        byte[] encrypted = activeContext.bdj.Engine.v(payload);
        LogHexDump("AEAD encrypted data+tag", encrypted);

        if (isTls13) {
          output.QU(encrypted.Length);
          output.n(encrypted);
        } else {
          // The record length counts the 8-byte explicit sequence plus ciphertext and tag; e.g.
          // 100 bytes plus a 16-byte tag give 124.
          output.QU(8 + encrypted.Length);
          output.Qe(sequence);
          output.n(encrypted);
        }
        Output(output);
      } else {
        // One random block is placed before the data when the engine is not a stream cipher (mm()
        // false) and h() is true. It is encrypted along with everything else, and DecryptRecord
        // skips it.
        if (!activeContext.bdj.Engine.mm() && activeContext.h()) {
          byte[] iv = CryptoHelper.n(blockSize);
          plain.n(iv);
        }

        plain.n(payload);

        long sequence = activeContext.bdj.NextSequenceNumber();
        // The MAC covers only the payload, not the explicit IV, and uses the sequence number just
        // taken.
        AppendMac(payload, plain, sequence, contentType);

        if (!activeContext.bdj.Engine.mm()) {
          int plainLength = plain.G();
          // Pads up to a block boundary, counting the final length byte; every padding byte and
          // the length byte hold the padding value. Example: block 16 and 37 bytes give 16 - 38 %
          // 16 = 10, so eleven bytes of 10 and 48 in total. If 38 were already a multiple, the
          // result would be 0 and a single 0 byte.
          int padding = blockSize - (plainLength + 1) % blockSize;
          if (padding == blockSize) {
            padding = 0;
          }
          for (int i = 0; i < padding; i++) {
            plain.QQ(padding);
          }
          plain.QQ(padding);
        }

        byte[] block = plain.y();
        LogHexDump("Plain", block);
        byte[] encrypted = activeContext.bdj.Engine.v(block);
        LogHexDump("Encrypted", encrypted);
        output.QU(encrypted.Length);
        output.n(encrypted);
        Output(output);
      }

      // The trace shows the plain record, with the encrypted output passed as the second buffer.
      if (traceLogging)
        LogRecord(record, output, true);
    }
    
    /// <summary>
    /// Single exit to the network: the bytes from 0 to G() go to the callback's F with flag 1, or,
    /// while buffering, are appended to outputBuffer. With neither a buffer nor a callback, the
    /// bytes are not sent anywhere.
    /// </summary>
    private void Output(SshDataBuffer record) {
      byte[] data = record.m();
      int count = record.G();
      if (outputBuffer == null) {
        if (callback != null) {
          callback.F(data, 0, count, 1, count);
        }
      } else {
        outputBuffer.d(data, 0, count);
      }
    }
    
    /// <summary>
    /// Writes only type and version; the caller adds the 2-byte length once the payload is known.
    /// </summary>
    private SshDataBuffer CreateRecordHeader(byte contentType, short version) {
      SshDataBuffer header = new SshDataBuffer();
      header.QO(contentType);
      header.QT(version);
      return header;
    }

    /// <summary>
    /// Writes the type and a 3-byte zero length, which SendHandshake later patches through
    /// SetHandshakeLength.
    /// </summary>
    private SshDataBuffer CreateHandshakeHeader(byte messageType) {
      SshDataBuffer header = new SshDataBuffer();
      header.QO(messageType);
      header.Qb(0);
      return header;
    }
    
    /// <summary>
    /// Reads a length prefix of sizeBytes bytes, then integers of typeSize bytes until that many
    /// bytes are consumed. It returns the bytes read including the prefix, which callers compare
    /// with the extension size. Example: 00 04 00 17 00 18 with sizes 2 and 2 adds 23 and 24 and
    /// returns 6.
    /// </summary>
    private static int ReadIntList(SshDataBuffer input, int sizeBytes, int typeSize, PacketList types) {
      int consumed = 0;
      int total;
      switch (sizeBytes) {
      case 1:
        total = input.C();
        break;
      case 2:
        total = input.f();
        break;
      case 3:
        total = input.j();
        break;
      case 4:
        total = input.r();
        break;
      default:
        throw new PgpException("Invalid sizeBytes=" + sizeBytes);
      }

      while (consumed < total) {
        int value;
        switch (typeSize) {
        case 1:
          value = input.C();
          types.Add(value);
          consumed += typeSize;
          break;
        case 2:
          value = input.f();
          types.Add(value);
          consumed += typeSize;
          break;
        case 3:
          value = input.j();
          types.Add(value);
          consumed += typeSize;
          break;
        case 4:
          value = input.r();
          types.Add(value);
          consumed += typeSize;
          break;
        default:
          consumed += typeSize;
          throw new PgpException("Invalid intSize=" + typeSize);
        }
      }

      return consumed + sizeBytes;
    }

    /// <summary>
    /// Reads a length-prefixed list of type, length and value entries, the layout of extensions and
    /// key shares, into the parallel lists types and payloads. typeSize 0 reads no type. Example: a
    /// 2-byte prefix and one entry with a 2-byte type, 2-byte length and 4-byte value returns
    /// 2+2+2+4 = 10.
    /// </summary>
    private static int ReadTypedItems(SshDataBuffer input, int sizeBytes, int typeSize, int itemLenSize, PacketList types, PacketList payloads) {
      int consumed = 0;
      int total = 0;
      switch (sizeBytes) {
      case 1:
        total = input.C();
        break;
      case 2:
        total = input.f();
        break;
      case 3:
        total = input.j();
        break;
      case 4:
        total = input.r();
        break;
      default:
        throw new PgpException("Invalid sizeBytes=" + sizeBytes);
      }

      // consumed includes the prefix from here on, so the loop bound is total + sizeBytes and the
      // result can be compared directly with the full field size.
      consumed += sizeBytes;

      while (consumed < total + sizeBytes) {
        int type = 0;
        switch (typeSize) {
        case 0:
          break;
        case 1:
          type = input.C();
          types.Add(type);
          break;
        case 2:
          type = input.f();
          types.Add(type);
          break;
        case 3:
          type = input.j();
          types.Add(type);
          break;
        case 4:
          type = input.r();
          types.Add(type);
          break;
        default:
          throw new PgpException("Invalid typeSize=" + typeSize);
        }
        consumed += typeSize;

        int itemLength = 0;
        switch (itemLenSize) {
        case 1:
          itemLength = input.C();
          break;
        case 2:
          itemLength = input.f();
          break;
        case 3:
          itemLength = input.j();
          break;
        case 4:
          itemLength = input.r();
          break;
        default:
          throw new PgpException("Invalid itemLenSize=" + itemLenSize);
        }
        consumed += itemLenSize;

        byte[] item = input.Qp(itemLength);
        consumed += itemLength;
        payloads.Add(item);
      }
      return consumed;
    }

    /// <summary>
    /// Client side of TLS 1.3 EncryptedExtensions. Extensions 0 and 10 are only consumed or
    /// size-checked, 16 sets the ALPN result, and 65445 is kept in cookie; every other type gets
    /// fatal alert 47. Ends in state 31, which the certificate handlers expect next, and returns
    /// the bytes read including the 2-byte prefix.
    /// </summary>
    private int ParseEncryptedExtensions(SshDataBuffer message) {
      int payloadLength = message.f();
      int consumed = 0;

      while (consumed < payloadLength) {
        // Each entry costs 4 header bytes plus its body, which is how consumed tracks the declared
        // total.
        int extType = message.f() & 65535;
        int extLength = message.f();
        consumed += 4 + extLength;
        switch (extType) {
        case 0:
          message.W(extLength);
          break;
        case 1:
          message.W(extLength);
          FailWithAlert(47, "Unsupported extension: EXT_MAX_FRAGMENT_LENGTH");
          break;
        case 10: {
          PacketList groups = new PacketList();
          int read = ReadIntList(message, 2, 2, groups);
          if (read != extLength) {
            FailWithAlert(50, "Invalid EXT_SUPPORTED_GROUPS size.");
          }
          break;
        }
        case 14:
          message.W(extLength);
          FailWithAlert(47, "Unsupported extension: EXT_USE_SRTP");
          break;
        case 15:
          message.W(extLength);
          FailWithAlert(47, "Unsupported extension: EXT_HEARTBEAT");
          break;
        // ALPN: skips the 2-byte list length (hence position starts at 2), then reads
        // 1-byte-length names and joins the non-empty ones with commas. Example: 02 "h2" 08
        // "http/1.1" gives "h2,http/1.1".
        case 16: {
          message.f();
          int position = 2;
          negotiatedAlpn = "";
          while (position < extLength) {
            int nameLength = message.C() & 255;
            if (nameLength > 0 && negotiatedAlpn.Length > 0) {
              negotiatedAlpn += ",";
            }
            if (nameLength > 0) {
              negotiatedAlpn += StringUtil.Dn(message.Qp(nameLength));
            }
            position += nameLength + 1;
          }
          break;
        }
        case 19:
          message.W(extLength);
          FailWithAlert(47, "Unsupported extension: EXT_CLIENT_CERTIFICATE_TYPE");
          break;
        case 42:
          message.W(extLength);
          FailWithAlert(47, "Unsupported extension: EXT_EARLY_DATA");
          break;
        // The body is kept in cookie; BuildClientExtensions sends it back only when
        // bypassRecordLayer is set.
        case 65445:
          cookie = message.Qp(extLength);
          break;
        default:
          message.W(extLength);
          FailWithAlert(47, "Unsupported extension: " + extType);
          break;
        }
      }
      state = 31;
      return consumed + 2;
    }
    
    /// <summary>
    /// Reads past a TLS 1.3 ticket: two 4-byte fields, a 1-byte-length nonce, a 2-byte-length
    /// ticket and the extension list. Nothing is stored; only the byte count is returned, for the
    /// caller to compare with the message length.
    /// </summary>
    private int ParseNewSessionTicket(SshDataBuffer message) {
      int consumed = 0;
      
      message.r();
      consumed += 4;

      message.r();
      consumed += 4;

      int nonceLength = message.C();
      consumed++;

      message.Qp(nonceLength);
      consumed += nonceLength;
      int ticketLength = message.f();
      consumed += 2;

      byte[] ticket = message.Qp(ticketLength);
      consumed += ticket.Length;

      PacketList types = new PacketList();
      PacketList values = new PacketList();
      consumed += ReadTypedItems(message, 2, 2, 2, types, values);
      return consumed;
    }

    /// <summary>
    /// Handles one complete record. After close, its bytes go to the application unparsed.
    /// Otherwise it is decrypted when activeContext.b() is true, completed with a saved handshake
    /// fragment if one exists, traced, and dispatched by content type. Unknown types are read as an
    /// SSL 2 hello only in server state 2.
    /// </summary>
    private void ProcessRecord(SshDataBuffer record) {
      SshDataBuffer current = record;
      SshDataBuffer original = new SshDataBuffer();
      if (state == 20) {
        Deliver(current.m(), 0, current.G());
      } else {
        byte contentType = current.m(0);
        // TLS 1.3 sends change-cipher-spec in clear even after keys are on, so only type 23
        // records are decrypted there.
        if (activeContext != null && activeContext.b()) {
          if (!isTls13 || contentType == 23) {
            if (traceLogging) {
              original.n(record.y());
            }
            current = DecryptRecord(current);
          }
        }
        // This version is only used when a saved fragment is joined below, because no header is
        // read in that case.
        int version = activeContext != null ? activeContext.bcx : handshakeContext != null ? handshakeContext.bcx : GetHighestVersion();
        int length = 0;

        // C(5) takes the bytes after the 5-byte header. Together with the saved fragment they form
        // pure handshake data, so no header is parsed and the full joined length is used.
        if (partialHandshake != null) {
          byte[] joined = SslConstants.D(partialHandshake, current.C(5));
          current = new SshDataBuffer(joined);
          contentType = 22;
          length = joined.Length;
          partialHandshake = null;
        } else {
          contentType = current.C();
          version = current.f();
          length = current.f();
        }

        if (traceLogging) {
          LogRecord(current, original.G() > 0 ? original : null, false);
        }

        switch (contentType) {
        case 22:
          ProcessHandshakeRecord(current, length);
          return;
        case 21:
          ProcessAlert(current);
          return;
        case 20:
          ProcessChangeCipherSpec();
          return;
        case 23:
          DeliverAppData(current, length);
          return;
        }

        // State 2 is the server waiting for its first hello, the only place an SSL 2 record can
        // arrive.
        if (state == 2) {
          ProcessSsl2Record(record);
        } else {
          throw new PgpException(278, "SSL data packet with unknown Content Type");
        }
      }
    }

    /// <summary>
    /// An SSL 2 header is a 2-byte length with its top bit masked off, then the message type. Only
    /// type 1 is accepted. Its bytes after the length start a fresh transcript, matching what
    /// SendSsl2ClientHello records on the client.
    /// </summary>
    private void ProcessSsl2Record(SshDataBuffer record) {
      record.K();
      int length = record.f() & 32767;

      byte messageType = record.C();
      if (messageType == 1) {
        handshakeMessages = new SshDataBuffer();
        AppendHandshake(messageType, record, 2, length);

        ProcessSsl2ClientHello(record);
        return;
      }
      throw new PgpException(278, "SSL 2.0 not supported");
    }
    
    /// <summary>
    /// Type 0 is never added to the transcript; every other type adds size bytes from data's array
    /// at offset.
    /// </summary>
    private void AppendHandshake(byte messageType, SshDataBuffer data, int offset, int size) {
      if (messageType == 0) {
        return;
      }
      handshakeMessages.d(data.m(), offset, size);
    }

    /// <summary>
    /// XORs the 64-bit sequence number, big-endian, into the last 8 bytes of the array from
    /// StringUtil.o(iv). Example: an IV ending in 00 05 with sequence 3 gives a nonce ending in 00
    /// 06.
    /// </summary>
    internal byte[] ComputeNonce(byte[] iv, long sequenceNumber) {
      byte[] nonce = StringUtil.o(iv);
      for (int i = 0; i < 8; i++) {
        nonce[nonce.Length - i - 1] ^= (byte)((sequenceNumber >> i * 8) & 0xff);
      }

      return nonce;
    }

    /// <summary>
    /// Reverses EncryptAndSend and returns a new record of type, version, length and plaintext,
    /// rewound for reading. Each call takes one read sequence number from bdi. Any failure sends a
    /// fatal alert and throws error 286.
    /// </summary>
    private SshDataBuffer DecryptRecord(SshDataBuffer record) {
      SshDataBuffer result = new SshDataBuffer();
      byte contentType = record.C();
      short version = record.f();
      int length = record.f();

      if (activeContext.bdi.Engine.mg()) {
        SshDataBuffer nonce = new SshDataBuffer();
        SshDataBuffer additionalData = new SshDataBuffer();
        byte[] cipherText = ClientConstants.zh;
        byte[] tag = ClientConstants.zh;

        if (isTls13) {
          // TLS 1.3 ciphertext must be longer than the tag Z(), since at least the inner
          // content-type byte is encrypted.
          if (length <= activeContext.bdi.Engine.Z()) {
            SendAlert(2, 50);
            throw new PgpException(286, "AEAD encrypted packet is too short.");
          }

          byte[] iv = activeContext.bdi.TakeOutput();
          long sequence = activeContext.bdi.NextSequenceNumber();
          nonce.n(ComputeNonce(iv, sequence));

          // h() is what remains after the header, i.e. ciphertext plus tag, so the last Z() bytes
          // are the tag.
          cipherText = record.Qp(record.h() - activeContext.bdi.Engine.Z());
          tag = record.Qp(activeContext.bdi.Engine.Z());

          additionalData.QO(contentType);
          additionalData.QT(version);
          additionalData.QU(length);
        } else {
          // Pre-1.3 AEAD needs the 8-byte explicit nonce plus the tag. Example: tag 16 and length
          // 40 leave 16 bytes of ciphertext, and that plaintext length 16 goes into the additional
          // data.
          if (length < 8 + activeContext.bdi.Engine.Z()) {
            SendAlert(2, 50);
            throw new PgpException(286, "AEAD encrypted packet is too short.");
          }

          long sequence = activeContext.bdi.NextSequenceNumber();
          byte[] explicitNonce = record.Qp(8);
          int dataLength = length - 8 - activeContext.bdi.Engine.Z();

          // The nonce is the engine's n() value followed by the 8 explicit bytes read from the
          // record.
          nonce.n(activeContext.bdi.Engine.n());
          nonce.n(explicitNonce);
          additionalData.Qe(sequence);
          additionalData.QO(contentType);
          additionalData.QT(version);
          additionalData.QU(dataLength);

          cipherText = record.Qp(dataLength);
          tag = record.Qp(activeContext.bdi.Engine.Z());
        }
          
        try {
          activeContext.bdi.Engine.t(nonce.y(), additionalData.y(), tag);
          if (verboseLogging) {
            LogHexDump("AEAD decrypt Nonce", nonce.y());
            LogHexDump("AEAD decrypt additional_data", additionalData.y());
            LogHexDump("AEAD decrypt tag", tag);
            LogHexDump("AEAD encrypt Key", activeContext.bdi.Engine.t());
            LogHexDump("AEAD encrypted data", cipherText);
          }

          byte[] plainText = activeContext.bdi.Engine.i(cipherText);
          LogHexDump("PlainText from Decrypted", plainText);

          // TLS 1.3 plaintext is content, the real type byte, then zeros. Trailing zeros are
          // dropped and the last non-zero byte becomes the type; e.g. "AB" 17 00 00 gives type
          // 0x17 and content "AB". An all-zero plaintext indexes before the array and ends in the
          // catch below.
          if (isTls13) {
            int zeros = 0;
            for (int pos = plainText.Length - 1; pos >= 0; pos--) {
              if (plainText[pos] != 0)
                break;
              zeros++;
            }

            byte realType = plainText[plainText.Length - zeros - 1];
            if (verboseLogging) {
              LogDebug("Data realContentType:" + realType);
            }
            plainText = StringUtil.s(plainText, 0, plainText.Length - zeros - 1);
            result.QO(realType);
          } else {
            result.QO(contentType);
          }
          result.QT(version);
          LogHexDump("AEAD decrypted plaintext", plainText);
          result.QU(plainText.Length);
          result.n(plainText);
        } catch (Exception ex) {
          // Tag failures and decryption errors both land here; the peer gets fatal alert 20.
          if (verboseLogging) {
            LogDebug("AEAD decrypt failed. (" + PgpException.b(ex) + ")");
          }
          SendAlert(2, 20);
          throw new PgpException(286, "AEAD decrypt failed.");
        }
      } else {
        result.QO(contentType);
        result.QT(version);

        byte[] cipherText = record.Qp(length);
        LogHexDump("Encrypted data", cipherText);
        byte[] plainText = activeContext.bdi.Engine.i(cipherText);
        LogHexDump("Decrypted data", plainText);
        
        // After decryption the layout is an optional explicit IV of one block, then data, a MAC of
        // f() bytes and, for block ciphers, padding bytes and a padding-length byte.
        int total = plainText.Length;
        int paddingLength = 0;
        int start = 0;
        bool isStream = activeContext.bdi.Engine.mm();
        if (!isStream && activeContext.h()) {
          start += activeContext.bdi.Engine.W();
        }

        int macLength = activeContext.bdi.Engine.f();

        if (total < start + macLength + (isStream ? 0 : 1)) {
          SendAlert(2, 20);
          throw new PgpException(286, "Invalid MAC found in encrypted packet");
        }

        // An impossible padding length is remembered but set to 0, so dataEnd stays inside the
        // buffer and the MAC is still computed. The record is rejected only after the MAC
        // comparison.
        bool paddingValid = true;
        if (!isStream) {
          paddingLength = plainText[total - 1] & 255;
          if (paddingLength + 1 > total - start - macLength) {
            paddingValid = false;
            paddingLength = 0;
          }
        }

        int dataEnd = total - macLength - (isStream ? 0 : (paddingLength + 1));
        
        // The sequence number is taken whether or not the record verifies. Example: total 48,
        // start 16, MAC 20 and a last byte of 5 give dataEnd 48 - 20 - 6 = 22, i.e. 6 data bytes.
        long sequence = activeContext.bdi.NextSequenceNumber();
        byte[] mac = ComputeMac(activeContext.bdi, plainText, start, dataEnd - start, sequence, contentType);
        
        int diff = 0;
        // When L() is true every padding byte must equal the padding length. Padding and MAC
        // differences are OR-ed into diff, so both are checked before the one decision below.
        if (!isStream && activeContext.L()) {
          for (int j = total - 1 - paddingLength; j < total - 1; j++) {
            diff |= (plainText[j] ^ paddingLength) & 255;
          }
        }

        for (int i = 0; i < macLength; i++) {
          diff |= (plainText[dataEnd + i] ^ mac[i]) & 255;
        }

        if (diff != 0 || !paddingValid) {
          SendAlert(2, 20);
          throw new PgpException(286, "Invalid MAC found in encrypted packet");
        }
        result.QU(dataEnd - start);
        result.d(plainText, start, dataEnd - start);
      }
      // K() rewinds the result so that ProcessRecord can read type, version and length with C()
      // and f().
      result.K();
      return result;
    }

    /// <summary>
    /// Keeps the bytes from start onward for the next Feed call, or clears the field when nothing
    /// is left.
    /// </summary>
    private void SavePartial(SshDataBuffer data, int start) {
      int remaining = data.G() - start;
      if (remaining == 0) {
        partialRecord = null;
      } else {
        partialRecord = data.C(start);
      }
    }
    
    /// <summary>
    /// Returns the next complete record starting at start as an SshDataBuffer over data's array, or
    /// null after saving the tail when the record is incomplete. Example: header 17 03 03 00 20
    /// needs 5 + 32 = 37 bytes.
    /// </summary>
    private SshDataBuffer NextRecord(SshDataBuffer data, int start) {
      int available = data.G() - start;

      // Fewer than 5 bytes cannot hold a record header.
      if (available < 5) {
        SavePartial(data, start);
        return null;
      }

      byte contentType = data.m(start);
      // A byte that SslConstants.y accepts as a content type means a normal record with a 2-byte
      // length at offset 3.
      if (SslConstants.y(contentType)) {
        int length = data.e(start + 3);

        if (available < length + 5) {
          SavePartial(data, start);
          return null;
        }

        return new SshDataBuffer(data.m(), start, length + 5);
      }

      // Only a server, which may receive an SSL 2 hello, goes on to parse other leading bytes.
      if (isClient) {
        throw new PgpException(276, "Unrecognized SSL packet data received.");
      }

      // The SSL 2 length is 2 bytes with the top bit masked off, and the record includes those 2
      // bytes.
      int ssl2Length = data.e(0) & 32767;

      if (available < ssl2Length + 2) {
        SavePartial(data, start);
        return null;
      }
      return new SshDataBuffer(data.m(), start, ssl2Length + 2);
    }

    /// <summary>
    /// Walks the joined buffer record by record. It stops when NextRecord returns null, having
    /// saved any tail, or an empty record. An exception leaves later records in this buffer
    /// unprocessed.
    /// </summary>
    private void ProcessRecords(SshDataBuffer data) {
      int position = 0;

      while (true) {
        SshDataBuffer record = NextRecord(data, position);

        if (record != null && record.G() != 0) {
          position += record.G();
          ProcessRecord(record);
        } else {
          break;
        }
      }
    }
    
    /// <summary>
    /// Passes decrypted bytes to the callback's a(), which returns how many it took, and keeps the
    /// rest in pendingAppData. Older pending bytes go first; if they are still not all taken, the
    /// new bytes are queued behind them without delivery. Without a callback the data is dropped.
    /// </summary>
    private void DeliverAppData(SshDataBuffer record, int size) {
      if (callback != null) {
        int delivered = 0;
        int startIndex = record.A();
        byte[] data = record.m();

        // Example: 5 pending bytes all taken, then 100 new bytes of which 60 are taken, leaves 40
        // pending.
        if (pendingAppData != null) {
          delivered = Deliver(pendingAppData, 0, pendingAppData.Length);

          if (delivered < pendingAppData.Length) {
            SshDataBuffer joined = new SshDataBuffer(pendingAppData.Length - delivered + size);
            joined.d(pendingAppData, delivered, pendingAppData.Length - delivered);
            joined.d(data, startIndex, size);
            pendingAppData = joined.m();

            return;
          }
        }
        delivered = Deliver(data, startIndex, size);

        if (delivered < size) {
          pendingAppData = StringUtil.s(data, startIndex + delivered, size - delivered);
        } else {
          pendingAppData = null;
        }
      }
    }

    /// <summary>
    /// Without a callback, every byte counts as delivered.
    /// </summary>
    private int Deliver(byte[] data, int offset, int length) {
      if (callback != null) {
        return callback.a(data, offset, length);
      }
      return length;
    }

    /// <summary>
    /// Offers pending bytes once before closing; the accepted count is ignored and pendingAppData
    /// keeps its value.
    /// </summary>
    private void FlushPendingAppData() {
      if ((callback != null) && (pendingAppData != null)) {
        Deliver(pendingAppData, 0, pendingAppData.Length);
      }
    }

    /// <summary>
    /// The whole record, header included, goes into the transcript.
    /// </summary>
    private void AppendAlert(SshDataBuffer record) {
      AppendHandshake((byte)21, record, 0, record.G());
    }

    /// <summary>
    /// Reads the level and description bytes. Close-notify (0) ends the connection at any level;
    /// other fatal alerts are reported via HandleError without throwing, and warnings are only
    /// logged.
    /// </summary>
    private void ProcessAlert(SshDataBuffer record) {
      byte alertLevel = record.C();
      byte alertDesc = record.C();
      string alertText = SslConstants.r(alertDesc, isTls13);

      // In TLS 1.3 an alert with description 1 is also added to the transcript.
      if (isTls13 && alertDesc == 1) {
        AppendAlert(record);
      }

      // Pending data is offered first, then our own close alert is sent unless we are already
      // closed; send errors are ignored.
      if (alertDesc == 0) {
        FlushPendingAppData();
        LogStatus("Received ALERT_CLOSE_NOTIFY, closing SSL connection");
        if (state != 20) {
          try {
            SendAlert(1, 0);
          } catch (PgpException) {
          }
        }
        state = 20;
      } else if (alertLevel == 2) {
        // HandleError does not throw, so records later in the same Feed call are still processed.
        HandleError(new PgpException(286, "Received fatal alert: " + alertText));
      } else {
        LogStatus("Warning Alert: " + alertText);
      }
    }
    
    /// <summary>
    /// The peer has switched keys. The handshake context's read state becomes the active read state
    /// and is Reset(), then the active context takes over the handshake values through o() and K().
    /// Later records are decrypted with the new keys.
    /// </summary>
    private void ProcessChangeCipherSpec() {
      if (activeContext == null) activeContext = handshakeContext;
      activeContext.bdi = handshakeContext.bdi;
      activeContext.bdi.Reset();
      LogStatus("ChangeCipherSpec message received. Switching read context");
      activeContext.o(handshakeContext);
      activeContext.K();
    }
    
    /// <summary>
    /// A record may hold several handshake messages or part of one. An exact fit is processed in
    /// place, a shorter message is copied out with Qp, and a longer one is saved in
    /// partialHandshake for ProcessRecord to complete.
    /// </summary>
    private void ProcessHandshakeRecord(SshDataBuffer record, int size) {
      while (size > 0) {
        int start = record.A();

        // x reads the 3-byte body length at an absolute offset, just after the type byte.
        int messageLength = record.x(start + 1);

        int total = messageLength + 4;

        // Example: size 60 holding bodies of 40 and 12 handles 44 bytes, then 16 in place. Size 30
        // with a 100-byte body saves the 30 bytes.
        if (total == size) {
          ProcessHandshakeMessage(record);
          partialHandshake = null;
          size -= total;
        } else if (total < size) {
          SshDataBuffer message = new SshDataBuffer(record.Qp(total));
          ProcessHandshakeMessage(message);
          partialHandshake = null;
          size -= total;
        } else {
          partialHandshake = record.C(start);
          size = 0;
        }
      }
    }
    
    /// <summary>
    /// Dispatches one message by type. Most types are added to the transcript before their handler,
    /// so hashes computed there include them. CertificateVerify and Finished are added after, since
    /// their values cover only the earlier messages. NewSessionTicket and HelloRequest are never
    /// added, and unknown types are logged and ignored.
    /// </summary>
    public void ProcessHandshakeMessage(SshDataBuffer message) {
      int start = message.A();
      byte messageType = message.C();
      int messageLength = message.j();

      int total = messageLength + 4;
      int consumed;

      switch (messageType) {
      // The ticket is consumed and checked for length; the whole message must match the bytes
      // parsed.
      case 4:
        if (verboseLogging) {
          LogHexDump("NEW_SESSION_TICKET", message.e(start, total));
        }
        consumed = ParseNewSessionTicket(message);
        if (consumed != messageLength) {
          FailWithAlert(50, "Invalid NEW_SESSION_TICKET length.");
        }
        break;
      case 8:
        if (verboseLogging) {
          LogHexDump("EncryptedExtensions", message.e(start, total));
        }
        AppendHandshake(messageType, message, start, total);

        consumed = ParseEncryptedExtensions(message);
        if (consumed != messageLength) {
          FailWithAlert(50, "Invalid Encrypted Extensions length.");
        }
        break;
      // A TLS 1.3 second ClientHello after a retry keeps the transcript, which already holds the
      // synthetic hash entry; any other ClientHello starts a new one.
      case 1:
        if (!(isTls13 && (handshakeContext != null) && handshakeContext.S)) {
          handshakeMessages = new SshDataBuffer();
        }
        
        AppendHandshake(messageType, message, start, total);
        if (verboseLogging) {
          LogHexDump("ClientHello", message.e(start, total));
        }
        ProcessClientHello(message, messageLength);
        break;
      case 2:
        if (verboseLogging) {
          LogHexDump("ServerHello", message.e(start, total));
        }
        AppendHandshake(messageType, message, start, total);
        ProcessServerHello(message, messageLength);
        break;
      case 11:
        if (verboseLogging) {
          LogHexDump("CERTIFICATE", message.e(start, total));
        }
        AppendHandshake(messageType, message, start, total);
        ProcessCertificate(message, messageLength);
        break;
      case 12:
        AppendHandshake(messageType, message, start, total);
        ProcessServerKeyExchange(message, messageLength);
        break;
      case 13:
        AppendHandshake(messageType, message, start, total);
        if (isTls13) {
          ProcessTls13CertificateRequest(message, messageLength);
        } else {
          ProcessCertificateRequest(message, messageLength);
        }
        break;
      case 15:
        if (verboseLogging) {
          LogHexDump("CERTIFICATE_VERIFY", message.e(start, total));
        }
        ProcessCertificateVerify(message, messageLength);
        AppendHandshake(messageType, message, start, total);
        break;
      case 14:
        AppendHandshake(messageType, message, start, total);
        ProcessServerHelloDone(messageLength);
        break;
      // The server now has the master secret, so record keys are derived before the client's
      // ChangeCipherSpec arrives.
      case 16:
        AppendHandshake(messageType, message, start, total);
        ProcessClientKeyExchange(message, messageLength);
        DeriveKeys(handshakeContext);
        break;
      // Runs after the peer's Finished has been checked and added to the transcript.
      case 20: {
        if (verboseLogging) {
          LogHexDump("FINISHED", message.e(start, total));
        }
        ProcessFinished(message, messageLength);
        AppendHandshake(messageType, message, start, total);

        // TLS 1.3: the client (bcv) derives application secrets, answers a certificate request
        // (bcw) with Certificate and CertificateVerify, then sends its Finished. Both sides then
        // switch to the application keys.
        if (isTls13) {
          if (handshakeContext.bcv) {
            DeriveTrafficSecrets(false);
            if (handshakeContext.bcw) {
              SendCertificate();
              SendCertificateVerify();
            }
            SendFinished(handshakeContext);
          }

          SwitchToTrafficKeys(handshakeContext);
        } else {
          // Earlier versions: the side that has not yet sent Finished answers now, i.e. the client
          // when resuming and the server after a full handshake.
          if ((isClient && isAbbreviated) ||
              (!isClient && !isAbbreviated)) {
            SendChangeCipherSpec();
            SendFinished(handshakeContext);
          }
        }

        CompleteHandshake();
        break;		
      }
      case 0:
        ProcessHelloRequest(message, messageLength);
        break;
      case 6: {
        if (verboseLogging) {
          LogHexDump("Tls_1_3_HELLO_RETRY_REQUEST", message.e(start, total));
        }
        AppendHandshake(messageType, message, start, total);
        ProcessHelloRetryRequest(message, messageLength);
        break;
      }
      default:
        LogStatus("Unexpected Handshake message: " + messageType);
        break;
      }
    }

    /// <summary>
    /// Hashes the transcript through the server's Finished and derives client and server
    /// application secrets plus the bdl secret from the master secret bda. Each secret is then
    /// expanded into a key of j() bytes and an IV of W() bytes, stored in bdm to bdp.
    /// SwitchToTrafficKeys installs them later.
    /// </summary>
    private void DeriveTrafficSecrets(bool isServer) {
      byte[] allMessages = this.GetHandshakeMessages();
      this.LogHexDump("data for h4, hsMessages", allMessages);

      // activeContext.D hashes the transcript. Both sides call this after the server's Finished is
      // recorded, so they hash the same bytes.
      byte[] transcriptHash = this.activeContext.D(allMessages);
      this.LogHexDump("h4", transcriptHash);

      CipherSuiteComparer suite = this.activeContext.v(isServer);
      clientTrafficSecret = CipherSuiteComparer.h(suite.mf(), this.activeContext.bda, SslConstants.t, transcriptHash, SslConstants.L);
      this.LogHexDump("context.Tls13_ClientTrafficSecret", clientTrafficSecret);
      serverTrafficSecret = CipherSuiteComparer.h(suite.mf(), this.activeContext.bda, SslConstants.w, transcriptHash, SslConstants.L);
      this.LogHexDump("context.Tls13_ServerTrafficSecret", serverTrafficSecret);
      this.activeContext.bdl = CipherSuiteComparer.h(suite.mf(), this.activeContext.bda, SslConstants.bcs, transcriptHash, SslConstants.L);

      this.LogHexDump("context.Tls13_ExportSecret", this.activeContext.bdl);

      this.activeContext.bdm = CipherSuiteComparer.t(suite.mf(), clientTrafficSecret, StringUtil.DG("key"), ClientConstants.zh, suite.j(), SslConstants.L);
      this.LogHexDump("context.Tls13_ClientTrafficKey", this.activeContext.bdm);

      this.activeContext.bdn = CipherSuiteComparer.t(suite.mf(), clientTrafficSecret, StringUtil.DG("iv"), ClientConstants.zh, suite.W(), SslConstants.L);
      this.LogHexDump("context.Tls13_ClientTrafficIV", this.activeContext.bdn);

      this.activeContext.bdo = CipherSuiteComparer.t(suite.mf(), serverTrafficSecret, StringUtil.DG("key"), ClientConstants.zh, suite.j(), SslConstants.L);
      this.LogHexDump("context.Tls13_ServerTrafficKey", this.activeContext.bdo);

      this.activeContext.bdp = CipherSuiteComparer.t(suite.mf(), serverTrafficSecret, StringUtil.DG("iv"), ClientConstants.zh, suite.W(), SslConstants.L);
      this.LogHexDump("context.Tls13_ServerTrafficIV", this.activeContext.bdp);
    }

    /// <summary>
    /// Acted on only after a completed handshake (state 10); during a handshake it is ignored. It
    /// then starts a new ClientHello, or sends warning alert 100 when renegotiation is off.
    /// </summary>
    private void ProcessHelloRequest(SshDataBuffer message, int size) {
      LogStatus("HelloRequest message received; server wants to renegotiate connection");
      if (state == 10) {
        if (!AllowsRenegotiation()) {
          LogStatus("Renegotiate is disabled. Send NO_RENEGOTIATION alert message.");
          SendAlert(1, 100);
        } else
          SendClientHello();
      }
    }

    /// <summary>
    /// Handles message type 6, allowed once per handshake through the S flag. After a 2-byte field,
    /// the extensions must account for the whole message. The key-share entry (51) must name one of
    /// the listed groups; that group goes into bdr and a new ClientHello follows.
    /// </summary>
    private void ProcessHelloRetryRequest(SshDataBuffer message, int size) {
      if (handshakeContext.S) {
        FailWithAlert(10, "HELLO_RETRY_REQUEST can only be sent once.");
      }
      handshakeContext.S = true;

      message.f(); 
      int consumed = 2;

      PacketList types = new PacketList();
      PacketList values = new PacketList();
      consumed += ReadTypedItems(message, 2, 2, 2, types, values);

      if (consumed != size) {
        FailWithAlert(50, "Invalid length of HELLO_RETRY_REQUEST");
      }
      // Only the first two bytes of the value are read, as a big-endian id; e.g. 00 1D gives 29. A
      // group id of 0 counts as missing.
      int groupId = 0;
      for (int i = 0; i < types.r(); i++) {
        int type = (int)types.W(i);
        if (type == 51) {
          byte[] value = (byte[])values.W(i);
          groupId = value[0] & 255;
          groupId <<= 8;
          groupId |= value[1] & 255;
          break;
        }
      }
      if (groupId == 0) {
        FailWithAlert(50, "Cannot find group id in HELLO_RETRY_REQUEST");
      }
      bool found = false;
      string[] groups = StringUtil.p("ecdhe_x25519,ecdhe_x448,ecdhe_secp256r1,ecdhe_secp384r1,ecdhe_secp521r1,ffdhe_2048,ffdhe_3072,ffdhe_4096,ffdhe_6144,ffdhe_8192", ",", true, false);

      for (int i = 0; i < groups.Length; i++) {
        if (SslConstants.i(groups[i]) == groupId) {
          found = true;
          break;
        }
      }
      if (!found) {
        FailWithAlert(50, "Cannot find a matching group id in HELLO_RETRY_REQUEST, the selected groupid is: " + groupId);
      }
      // BuildClientExtensions will send a key share only for bdr, because S is now set.
      handshakeContext.bdr = groupId;
      SendClientHello();
    }

    /// <summary>
    /// Server side: negotiates version, suite, group and signature scheme from the hello. It may
    /// answer with a HelloRetryRequest; otherwise it fills the handshake context and continues in
    /// ContinueServerHandshake. Renegotiation is refused with a warning when disabled, and states
    /// other than 10 or 2 are unexpected.
    /// </summary>
    private void ProcessClientHello(SshDataBuffer message, int size) {
      LogStatus("ClientHello message received");

      if (state == 10 && !AllowsRenegotiation()) {
        LogStatus("Renegotiate is disabled. Send NO_RENEGOTIATION alert message.");
        SendAlert(1, 100);
        return;
      }

      if (state != 10 && state != 2) {
        UnexpectedMessage("ClientHello");
      }
      LogStatus(DescribeEnabledVersions());

      // A TLS 1.3 second hello after a retry keeps the existing context and its saved values.
      if (!(isTls13 && handshakeContext != null && handshakeContext.S)) {
        handshakeContext = CreateContext();
      }

      // bcy keeps the client's offered version, later checked against the RSA pre-master secret.
      // bcx holds the negotiated one, which the supported-versions extension may still change.
      short version = message.f();
      handshakeContext.bcy = version;
      version = NegotiateVersion(version);
      handshakeContext.bcx = version;

      // The next 32 bytes are the client random.
      handshakeContext.bdb = message.Qp(32);

      // The session id is looked up in the cache; a hit resumes that session.
      byte[] sessionId = message.Qp(message.C());
      SessionEntry resumedSession = LookupSession(sessionId);

      if (resumedSession != null)
        LogStatus("Resuming previous SSL session.");

      // The suite list length is in bytes, at 2 bytes per suite.
      int suiteCount = message.f() / 2;
      int[] cipherSuites = new int[suiteCount];
      for (int i = 0; i < suiteCount; i++) {
        cipherSuites[i] = message.f() & 65535;
      }
      LogStatus(DescribeCipherSuites(cipherSuites));

      byte[] compressionMethods = message.Qp(message.C());
      // Only compression method 0 is acceptable; without it, fatal alert 40.
      int compression = -1;
      for (int i = 0; i < compressionMethods.Length; i++) {
        if (compressionMethods[i] == 0) {
          compression = compressionMethods[i];
          break;
        }
      }

      if (compression != 0) {
        SendAlert(2, 40);
        throw new PgpException(278, "Could not agree on a compression method");
      }

      PacketList extensionTypes = new PacketList();
      PacketList extensionValues = new PacketList();

      // Extensions are optional, but when present the parsed size must match all remaining bytes.
      int remaining = message.h();
      if (remaining > 0) {
        int read = ReadTypedItems(message, 2, 2, 2, extensionTypes, extensionValues);
        if (read != remaining) {
          FailWithAlert(50, "Invalid Extensions.");
        }
      }

      PacketList shareGroups = new PacketList();
      PacketList shareValues = new PacketList();
      PacketList matchedTls13Groups = new PacketList();
      PacketList matchedGroups = new PacketList();
      PacketList peerSchemes = new PacketList();

      for (int i = 0; i < extensionTypes.r(); i++) {
        int extType = (int)extensionTypes.W(i);
        byte[] extValue = (byte[])extensionValues.W(i);

        switch (extType) {
        // Client groups are matched against both the TLS 1.3 and the older configured lists,
        // keeping the client's order.
        case 10: {
          PacketList groups = new PacketList();
          int read = ReadIntList(new SshDataBuffer(extValue), 2, 2, groups);
          if (read != extValue.Length) {
            FailWithAlert(50, "Invalid EXT_SUPPORTED_GROUPS");
          }

          string[] tls13List = StringUtil.p(tls13Groups, ",", true, false);
          string[] groupList = StringUtil.p(namedGroups, ",", true, false);

          for (int j = 0; j < groups.r(); j++) {
            int group = (int)groups.W(j);
            for (int k = 0; k < tls13List.Length; k++) {
              if (SslConstants.i(tls13List[k]) == group) {
                matchedTls13Groups.Add(group);
                break;
              }
            }
            for (int k = 0; k < groupList.Length; k++) {
              if (SslConstants.i(groupList[k]) == group) {
                matchedGroups.Add(group);
                break;
              }
            }
          }
          break;
        }
        case 13: {
          int read = ReadIntList(new SshDataBuffer(extValue), 2, 2, peerSchemes);
          if (read != extValue.Length) {
            FailWithAlert(50, "Invalid EXT_SIG_ALG");
          }
          break;
        }
        // Takes the first client version that is TLS 1.3 with 1.3 enabled or is accepted by
        // NegotiateVersion. Versions for which NegotiateVersion throws are skipped. isTls13 is
        // decided here.
        case 43: {
          PacketList versions = new PacketList();
          ReadIntList(new SshDataBuffer(extValue), 1, 2, versions);

          for (int j = 0; j < versions.r(); j++) {
            int offered = (int)versions.W(j);
            version = (short)(offered & 65535);

            try {
              if (!(TlsContext.e((int)version) && IsTls13Enabled())) {
                version = NegotiateVersion(version);
              }
              isTls13 = TlsContext.e((int)version);
              handshakeContext.bcx = version;
            } catch (System.Exception) {
              continue;
            }
            break;
          }
          break;
        }
        // Key shares are collected as parallel group and value lists for the TLS 1.3 step below.
        case 51: {
          SshDataBuffer shares = new SshDataBuffer(extValue);
          int read = ReadTypedItems(shares, 2, 2, 2, shareGroups, shareValues);
          if (read != extValue.Length) {
            FailWithAlert(50, "Invalid EXT_KEY_SHARE");
          }
          break;
        }
        // PSK modes are only checked for well-formedness: a count byte, that many bytes, and
        // nothing left.
        case 45: {
          SshDataBuffer modes = new SshDataBuffer(extValue);
          int modeCount = modes.C();
          while (modeCount > 0) {
            modes.C();
            modeCount--;
          }
          if (modes.h() != 0) {
            FailWithAlert(50, "Invalid EXT_PSK_KEY_EXCHANGE_MODES");
          }
          break;
        }
        }
      }

      // Readable lists for the connection-request event. Suites whose names start with "Unknown",
      // and schemes whose name is just their number, are left out.
      string suiteNames = "";
      string schemeNames = "";
      for (int i = 0; i < cipherSuites.Length; i++) {
        string name = CipherSuiteComparer.L(cipherSuites[i]);
        if (!name.StartsWith("Unknown")) {
          if (suiteNames.Length > 0) suiteNames += ",";
          suiteNames += name;
        }
      }
      for (int i = 0; i < peerSchemes.r(); i++) {
        string name = SslConstants.q((int)peerSchemes.W(i));
        if (!name.Equals(((int)peerSchemes.W(i)).ToString())) {
          if (schemeNames.Length > 0) schemeNames += ",";
          schemeNames += name;
        }
      }

      // Current certificate details are placed in the in-out slots so the event handler can read
      // or replace them.
      string storeText = StringUtil.DS(certificate.t());
      int[] storeTypes = { certificate.A() };
      string[] stores = { storeText };
      string[] storePasswords = { certificate.C() };
      string[] subjects = { certificate.ug() };

      FireConnectionRequest(suiteNames, schemeNames, storeTypes, stores, storePasswords, subjects);

      // When the handler returned non-null values that differ from the current ones, a new
      // CsrResult replaces the certificate, both here and in the handshake context.
      if (stores[0] != null && storePasswords[0] != null && subjects[0] != null) {
        if (storeTypes[0] != certificate.A() ||
            !stores[0].Equals(storeText) ||
            !storePasswords[0].Equals(certificate.C()) ||
            !subjects[0].Equals(certificate.ug())) {
          certificate = new CsrResult(storeTypes[0], stores[0], storePasswords[0], subjects[0]);
          handshakeContext.bdf = certificate;
          LogStatus("The certificate is changed in the event SSLConnectionRequest.");
        }
      }

      // The first client scheme that our certificate's key supports is chosen and stored as both
      // the peer scheme E and our scheme bdq.
      int selectedScheme = 0;
      if (peerSchemes.r() != 0) {
        PacketList ourSchemes = GetCertSignatureSchemes(certificate, tls13SignatureAlgorithms);

        for (int i = 0; i < peerSchemes.r(); i++) {
          int scheme = (int)peerSchemes.W(i);
          for (int j = 0; j < ourSchemes.r(); j++) {
            if (scheme == (int)ourSchemes.W(j)) {
              handshakeContext.E = scheme;
              selectedScheme = scheme;
              break;
            }
          }
          if (selectedScheme != 0) {
            handshakeContext.bdq = selectedScheme;
            break;
          }
        }

        if (verboseLogging) {
          LogDebug("Selected Tls13_PeerSignatureScheme:" + SslConstants.q(handshakeContext.E));
          LogDebug("Selected Tls13_OurSignatureScheme:" + SslConstants.q(handshakeContext.bdq));
        }
      }

      // Flags of exactly 12288 enable TLS 1.3 alone, so a lower result fails with alert 40.
      if (protocolFlags == 12288 && !isTls13) {
        SendAlert(2, 40);
        throw new PgpException(278, "Could not agree on tls version. Only tls 1.3 is accepted.");
      }
      // TLS 1.3 needs a shared signature scheme for CertificateVerify.
      if (isTls13 && selectedScheme == 0) {
        FailWithAlert(40, "Cannot find a matching signature scheme.");
      }

      // Suite choice is delegated to CipherSuiteComparer.L, with the group list of the negotiated
      // version; null means nothing is acceptable.
      CipherSuiteComparer suite = CipherSuiteComparer.L(cipherSuites, certificate, isTls13 ? matchedTls13Groups : matchedGroups, cipherFilter, requireClientCert, allowWeakKeys, isTls13, (int)GetHighestVersion());

      if (suite == null) {
        SendAlert(2, 40);
        throw new PgpException(278, "Could not agree on a cipher suite");
      }

      LogStatus(DescribeVersion(version));
      LogStatus("Selected Cipher Suite: " + suite);

      // With TLS 1.3 enabled but 771 or 770 chosen, the end of our server random is overwritten
      // with SslConstants.z or iE. ProcessServerHello on a client checks for these bytes.
      if (IsTls13Enabled() && !TlsContext.e((int)version) && !isTls13) {
        byte[] sentinel = null;
        if (version == 771)
          sentinel = SslConstants.z;
        else if (version == 770)
          sentinel = SslConstants.iE;
        if (sentinel != null) {
          Array.Copy(sentinel, 0, handshakeContext.bdc, handshakeContext.bdc.Length - sentinel.Length, sentinel.Length);
        }
      }

      // TLS 1.3: the first client key share whose group is in the matched list supplies the peer
      // key.
      if (isTls13) {
        byte[] peerKey = null;
        int selectedGroup = 0;

        for (int i = 0; i < shareValues.r(); i++) {
          int group = (int)shareGroups.W(i);
          for (int j = 0; j < matchedTls13Groups.r(); j++) {
            if ((int)matchedTls13Groups.W(j) == group) {
              peerKey = (byte[])shareValues.W(i);
              selectedGroup = group;
              break;
            }
          }
          if (peerKey != null) break;
        }

        LogStatus("Selected Group: " + SslConstants.K(selectedGroup));

        // No usable share, but a common group exists and no retry has happened yet: ask again for
        // the first matched group.
        if (peerKey == null) {
          if (matchedTls13Groups.r() > 0 && !handshakeContext.S) {
            handshakeContext.bcz = sessionId;

            // SendHelloRetryRequest writes GetEpoch() as the compression byte and bcz as the
            // session id, so both are set first.
            handshakeContext.bdi.UseEngine(suite);
            handshakeContext.bdi.SetEpoch(compression);
            handshakeContext.K();

            // The transcript so far is replaced by its hash in a synthetic entry: byte 254, two
            // zero bytes, the hash length, then the hash.
            byte[] transcriptHash = handshakeContext.D(handshakeMessages.m());
            handshakeMessages.L();
            handshakeMessages.QQ(254);
            handshakeMessages.n(new byte[2]);
            handshakeMessages.QQ(transcriptHash.Length);
            handshakeMessages.n(transcriptHash);

            SendHelloRetryRequest(handshakeContext, suite.mu(), (int)matchedTls13Groups.W(0));
            return;
          }
          FailWithAlert(50, "Invalid key share for DHE group.");
        }

        // ECDH groups (IsEcdhGroup) and finite-field groups use different agreement objects; both
        // receive the client's public value.
        KeyAgreement agreement;
        if (IsEcdhGroup(selectedGroup)) {
          agreement = KeyAgreement.CreateEcdh();
          EcdhAgreement ecdh = (EcdhAgreement)agreement;
          ecdh.SetCurveFromTls(selectedGroup, true);
          ecdh.LoadPublicPoint();
        } else {
          agreement = KeyAgreement.CreateServer();
          agreement.ConfigureGroup(false, selectedGroup, true);
        }
        handshakeContext.bdh = agreement;
        LogHexDump("selectedKeyShare", peerKey);
        handshakeContext.bdh.SetPeerPublicValue(peerKey);
      } else {
        // Pre-1.3 suites with mO(): when ma() is true the curve comes from the certificate's EC
        // key, otherwise the first matched group is used.
        if (suite.mO()) {
          int groupId;
          if (suite.ma()) {
            groupId = EcdhAgreement.ToNamedCurve(((CurveKeyPair)CertificateFactory.ExtractEcKey(certificate)).AlgorithmId);
          } else
            groupId = (int)matchedGroups.W(0);
          LogStatus("Selected Group: " + SslConstants.K(groupId));

          KeyAgreement agreement = KeyAgreement.CreateEcdh();
          ((EcdhAgreement)agreement).SetCurveFromTls(groupId, false);
          handshakeContext.bdh = agreement;
        }
      }
      // Pre-1.3 full handshakes get a fresh 32-byte random id. A resumed session keeps the
      // client's id, and TLS 1.3 echoes it.
      if (!isTls13 && resumedSession == null) {
        sessionId = CreateSessionId();
      }

      // Both cipher states get the suite and compression here; keys are installed later by
      // DeriveKeys or DeriveHandshakeSecrets.
      handshakeContext.bcz = sessionId;
      handshakeContext.bdi.UseEngine(suite);
      handshakeContext.bdi.SetEpoch(compression);
      handshakeContext.bdj.UseEngine(suite);
      handshakeContext.bdj.SetEpoch(compression);
      handshakeContext.K();

      ContinueServerHandshake(resumedSession);
    }

    /// <summary>
    /// Returns the configured TLS 1.3 scheme ids that fit the certificate key. Key type 1 allows
    /// six listed ids, type 3 one id per curve value 0 to 2, and type 4 one per curve value 3 or 4.
    /// A null certificate or another key type gives an empty list. Order follows the configured
    /// text.
    /// </summary>
    private static PacketList GetCertSignatureSchemes(CsrResult cert, string schemes) {
      string[] names = StringUtil.p(schemes, ",", true, false);
      int[] ids = new int[names.Length];
      for (int i = 0; i < names.Length; i++) {
        ids[i] = SslConstants.n(names[i]);
      }
      PacketList result = new PacketList();
      int keyType = (cert == null) ? 0 : cert.ur();
      if (keyType == 1) {
        for (int i = 0; i < ids.Length; i++) {
          int id = ids[i];
          if (id == 1025 || id == 1281 ||
              id == 1537 || id == 2052 ||
              id == 2053 || id == 2054) {
            result.Add(id);
          }
        }
      } else if (keyType == 3) {
        int curve = ((CurveKeyPair)CertificateFactory.ExtractEcKey(cert)).AlgorithmId;
        for (int i = 0; i < ids.Length; i++) {
          int id = ids[i];
          if (curve == 0 && id == 1027) {
            result.Add(id);
          } else if (curve == 1 && id == 1283) {
            result.Add(id);
          } else if (curve == 2 && id == 1539) {
            result.Add(id);
          }
        }
      } else if (keyType == 4) {
        int curve = ((CurveKeyPair)CertificateFactory.ExtractEdKey(cert)).AlgorithmId;
        for (int i = 0; i < ids.Length; i++) {
          int id = ids[i];
          if (curve == 3 && id == 2055) {
            result.Add(id);
          } else if (curve == 4 && id == 2056) {
            result.Add(id);
          }
        }
      }
      return result;
    }
    
    /// <summary>
    /// Sent as message type 2 with version 0x0303 and the fixed random SslConstants.ii, which
    /// ProcessServerHello recognises as a retry. Its extensions name the wanted group (51) and the
    /// version (43). S is set so that a second retry is refused.
    /// </summary>
    private void SendHelloRetryRequest(TlsContext context, int cipherSuiteId, int namedGroup) {
      SshDataBuffer message = null;
      message = CreateHandshakeHeader(2);
      message.QU(0x0303);
      message.n(SslConstants.ii);
      message.QQ(context.bcz.Length);
      message.n(context.bcz);
      message.QU(cipherSuiteId);
      // GetEpoch() holds the compression value stored by SetEpoch in ProcessClientHello.
      message.QQ(context.bdi.GetEpoch());
      
      SshDataBuffer extensions = new SshDataBuffer();
      extensions.QU(51);
      extensions.QU(2);
      extensions.QU(namedGroup);
      extensions.QU(43);
      extensions.QU(2);
      extensions.QT(context.bcx);
      message.QU(extensions.G());
      message.n(extensions.y());

      SendHandshake(message);
      LogStatus("HelloRetryRequest message sent");
      context.S = true;
    }

    /// <summary>
    /// Handles an SSL 2-format hello carrying version 768 or later. It has 3-byte cipher specs and
    /// a session id that is read but replaced, so no resumption. The challenge becomes the client
    /// random, padded or trimmed to 32 bytes.
    /// </summary>
    private void ProcessSsl2ClientHello(SshDataBuffer message) {
      LogStatus("ClientHello (SSL2) message received");
      short version = message.f();

      if (version < 768) {
        throw new PgpException(278, "SSL2 not supported");
      }
      
      handshakeContext = CreateContext();
      handshakeContext.bcy = version;
      version = NegotiateVersion(version);
      handshakeContext.bcx = version;
      // The three 2-byte fields give the spec list size in bytes, the session id length and the
      // challenge length.
      int suiteCount = message.f() / 3;
      int sessionIdLength = message.f();
      int challengeLength = message.f();

      int[] suites = new int[suiteCount];
      for (int i = 0; i < suiteCount; i++) {
        suites[i] = message.j();
      }

      LogStatus(DescribeCipherSuites(suites));
      CipherSuiteComparer suite = CipherSuiteComparer.L(suites, certificate, (PacketList)null, cipherFilter, requireClientCert, allowWeakKeys, false, (int)GetHighestVersion());

      if (suite == null) {
        SendAlert(2, 40);
        throw new PgpException(278, "Could not agree on a cipher suite");
      }

      LogStatus(DescribeVersion(version));
      LogStatus("Selected Cipher Suite: " + suite);
      byte[] sessionId = message.Qp(sessionIdLength);
      sessionId = CreateSessionId();
      byte[] challenge = message.Qp(challengeLength);
      // Example: a 16-byte challenge is right-aligned after 16 zero bytes, and a 40-byte one keeps
      // its last 32 bytes.
      if (challengeLength < 16) {
        throw new PgpException(278, "SSL2 ClientHello challenge too short");
      } else if (challengeLength < 32) {
        byte[] padded = new byte[32];
        Array.Copy(challenge, 0, padded, padded.Length - challengeLength, challengeLength);
        challenge = padded;
      } else if (challengeLength > 32) {
        byte[] trimmed = new byte[32];
        Array.Copy(challenge, challenge.Length - trimmed.Length, trimmed, 0, trimmed.Length);
        challenge = trimmed;
      }

      handshakeContext.bcz = sessionId;
      handshakeContext.bdb = challenge;

      handshakeContext.bdi.UseEngine(suite);
      handshakeContext.bdj.UseEngine(suite);

      handshakeContext.bdi.SetEpoch(0);
      handshakeContext.bdj.SetEpoch(0);

      handshakeContext.K();

      ContinueServerHandshake(null);
    }

    /// <summary>
    /// Sends EncryptedExtensions with an empty extension block (length 0).
    /// </summary>
    private void SendEncryptedExtensions(TlsContext context) {
      SshDataBuffer message = CreateHandshakeHeader(8);
      
      SshDataBuffer extensions = new SshDataBuffer();
      message.QU(extensions.G());
      message.n(extensions.y());

      SendHandshake(message);
      LogStatus("Encrypted Extensions message sent");
    }

    /// <summary>
    /// Sends the server's part after ServerHello. TLS 1.3 first derives handshake keys and makes
    /// the context active, then sends its messages and derives application secrets. Earlier
    /// versions either resume with ChangeCipherSpec and Finished, or buffer Certificate,
    /// ServerKeyExchange, an optional CertificateRequest and ServerHelloDone into one output.
    /// </summary>
    private void ContinueServerHandshake(SessionEntry resumedSession) {
      SendServerHello(handshakeContext);

      if (isTls13) {
        DeriveHandshakeSecrets();
        SendEncryptedExtensions(handshakeContext);

        // No CertificateRequest when Engine.mS() is true, even if client certificates are
        // required.
        if (requireClientCert && !handshakeContext.bdi.Engine.mS()) {
          SendTls13CertificateRequest();
        }

        SendCertificate();
        SendCertificateVerify();
        SendFinished(handshakeContext);
        DeriveTrafficSecrets(true);
        
        // State 3 waits for the client's Certificate; state 8 waits for its Finished.
        state = !requireClientCert || handshakeContext.bdi.Engine.mS() ? 8 : 3;
      } else {
        state = 8;

        if (activeContext == null) activeContext = CreateContext();
        // Resumption uses the cached master secret, so no key exchange or certificate follows.
        if (resumedSession != null) {
          handshakeContext.bda = resumedSession.MasterSecret();
          isAbbreviated = true;
          DeriveKeys(handshakeContext);
          SendChangeCipherSpec();
          SendFinished(handshakeContext);
        } else {
          BeginBuffering();
          try {
            if (certificate != null && !handshakeContext.bdi.Engine.mS()) {
              SendCertificate();
            }
            SendServerKeyExchange();
            if (requireClientCert && !handshakeContext.bdi.Engine.mS()) {
              SendCertificateRequest();
            }
            SendServerHelloDone();
          } finally {
            // Runs from finally, so buffering ends and whatever was built is sent even when a step
            // throws.
            FlushBuffered();
          }
        }
      }
    }

    /// <summary>
    /// TLS 1.3 key schedule up to the handshake keys. It computes the DH secret and derives early,
    /// handshake and master secrets. From the transcript through ServerHello it derives client and
    /// server handshake keys, IVs and finished keys, then resets both sequence numbers and
    /// activates the handshake context.
    /// </summary>
    private void DeriveHandshakeSecrets() {
      handshakeContext.bdk = null;
      handshakeContext.bdh.DeriveSharedSecret();

      byte[] sharedSecret = handshakeContext.bdh.ExportSharedSecret();
      LogHexDump("dhSecret", sharedSecret);

      handshakeContext.K();
      CipherSuiteComparer suite = handshakeContext.bdi.Engine;

      // bdk is cleared above, so the key input here is always f() zero bytes.
      byte[] zeros = new byte[suite.f()];
      if (handshakeContext.bdk == null) {
        handshakeContext.bdk = zeros;
      }
      LogHexDump("PSK", handshakeContext.bdk);

      byte[] earlySecret = CipherSuiteComparer.h(suite.mf(), handshakeContext.bdk, zeros);
      LogHexDump("Tls13_EarlySecret", earlySecret);

      // Hash of empty input, used as the context of both derived-secret steps.
      byte[] emptyHash = CryptoHelper.v(suite.mh()).ComputeHash(ClientConstants.zh);
      LogHexDump("h0", emptyHash);

      byte[] derivedSecret = CipherSuiteComparer.h(suite.mf(), earlySecret, SslConstants.J, emptyHash, SslConstants.L);
      LogHexDump("preHandshakeSecret", derivedSecret);

      byte[] handshakeSecret = CipherSuiteComparer.h(suite.mf(), derivedSecret, sharedSecret);
      LogHexDump("Tls13_HandshakeSecret", handshakeSecret);

      if (verboseLogging) LogHexDump("h2 bytes:", handshakeMessages.y());

      // The transcript ends with ServerHello on both sides, because each side records it before
      // calling this.
      byte[] transcriptHash = handshakeContext.D(handshakeMessages.y());
      LogHexDump("h2", transcriptHash);

      clientHandshakeSecret = CipherSuiteComparer.h(suite.mf(), handshakeSecret, SslConstants.U, transcriptHash, SslConstants.L);
      LogHexDump("Tls13_ClientHandshakeTrafficSecret", clientHandshakeSecret);
      serverHandshakeSecret = CipherSuiteComparer.h(suite.mf(), handshakeSecret, SslConstants.h, transcriptHash, SslConstants.L);
      LogHexDump("Tls13_ServerHandshakeTrafficSecret", serverHandshakeSecret);

      byte[] clientKey = CipherSuiteComparer.t(suite.mf(), clientHandshakeSecret, StringUtil.DG("key"), ClientConstants.zh, suite.j(), SslConstants.L);
      LogHexDump("Tls13_ClientHandshakeKey", clientKey);
      byte[] clientIv = CipherSuiteComparer.t(suite.mf(), clientHandshakeSecret, StringUtil.DG("iv"), ClientConstants.zh, suite.W(), SslConstants.L);
      LogHexDump("Tls13_ClientHandshakeIV", clientIv);

      byte[] serverKey = CipherSuiteComparer.t(suite.mf(), serverHandshakeSecret, StringUtil.DG("key"), ClientConstants.zh, suite.j(), SslConstants.L);
      LogHexDump("Tls13_ServerHandshakeKey", serverKey);

      byte[] serverIv = CipherSuiteComparer.t(suite.mf(), serverHandshakeSecret, StringUtil.DG("iv"), ClientConstants.zh, suite.W(), SslConstants.L);
      LogHexDump("Tls13_ServerHandshakeIV", serverIv);

      // The master secret lands in bda for DeriveTrafficSecrets.
      byte[] derivedMaster = CipherSuiteComparer.h(suite.mf(), handshakeSecret, SslConstants.J, emptyHash, SslConstants.L);
      handshakeContext.bda = CipherSuiteComparer.h(suite.mf(), derivedMaster, zeros);
      LogHexDump("MasterSecret", handshakeContext.bda);

      // Installs the handshake keys and IVs, then the finished keys through e() and the IVs again
      // through D().
      handshakeContext.v(clientKey, clientIv);
      handshakeContext.s(serverKey, serverIv);

      byte[] clientFinishedKey = CipherSuiteComparer.t(suite.mf(), clientHandshakeSecret, SslConstants.M, ClientConstants.zh, suite.f(), SslConstants.L);
      LogHexDump("client_finished_key", clientFinishedKey);
      byte[] serverFinishedKey = CipherSuiteComparer.t(suite.mf(), serverHandshakeSecret, SslConstants.M, ClientConstants.zh, suite.f(), SslConstants.L);
      LogHexDump("server_finished_key", serverFinishedKey);

      handshakeContext.e(clientFinishedKey, serverFinishedKey);
      handshakeContext.D(clientIv, serverIv);
      handshakeContext.bdi.Reset();
      handshakeContext.bdj.Reset();

      // On a first handshake there is no active context yet; afterwards the handshake values are
      // merged in with o().
      if (activeContext == null)
        activeContext = handshakeContext;
      else
        activeContext.o(handshakeContext);
    }

    /// <summary>
    /// Client side. Checks the version, detects a HelloRetryRequest by its random, finds TLS 1.3
    /// through extension 43, and requires the version and suite to be ones we offered. TLS 1.3 then
    /// either retries or installs the key share and derives keys (state 30). Older versions check
    /// the downgrade marker, read extensions and resume or go to state 1.
    /// </summary>
    private void ProcessServerHello(SshDataBuffer message, int size) {
      bool retryRequest = false;
      LogStatus("ServerHello message received");
      if (state != 0) {
        UnexpectedMessage("ServerHello");
      }

      short version = message.f();
      // IsVersionEnabled accepts 771 whenever TLS 1.3 is enabled, since a TLS 1.3 ServerHello
      // carries 771 here.
      if (!IsVersionEnabled(version)) {
        throw new PgpException(276, "Error during handshake: The client and server cannot communicate, because they do not possess a common algorithm.");
      }

      size -= 2;
      handshakeContext.bdc = message.Qp(32);

      LogHexDump("ServerRandom", handshakeContext.bdc);

      // A server random equal to SslConstants.ii marks a HelloRetryRequest; a second one in the
      // same handshake gets fatal alert 10.
      if (StringUtil.a(handshakeContext.bdc, SslConstants.ii)) {
        if (handshakeContext.S) {
          FailWithAlert(10, "HELLO_RETRY_REQUEST can only be sent once.");
        }
        retryRequest = true;
        handshakeContext.S = true;
      }

      size -= 32;
      handshakeContext.bcx = version;
      byte[] sessionId = null;

      // A legacy 771 may hide TLS 1.3 in extension 43. FindSupportedVersion peeks ahead without
      // moving the read position.
      if (version == 771)
      {
        int[] selected = { version };
        if (FindSupportedVersion(message, selected)) {
          version = (short)(selected[0] & 65535);
          handshakeContext.bcx = version;
        }
      }

      isTls13 = TlsContext.e((int)version);
      if (isTls13) {
        bool offered = false;

        // A TLS 1.3 answer must choose a version (else alert 70) and a suite (else alert 47) that
        // our hello offered.
        for (int i = 0; i < offeredVersions.r(); i++) {
          if (version == (int)offeredVersions.W(i)) {
            offered = true;
            break;
          }
        }

        if (!offered) {
          FailWithAlert(70, "Invalid version.");
        }

        // TLS 1.3 reads session id, suite and compression here; the older branch reads them
        // further down.
        handshakeContext.bcz = message.Qp(message.C());
        size -= handshakeContext.bcz.Length + 1;
        short suiteId = message.f();
        size -= 2;

        bool suiteOffered = false;
        for (int j = 0; j < offeredCipherSuites.Length; j++) {
          if (suiteId == offeredCipherSuites[j]) {
            suiteOffered = true;
            break;
          }
        }

        if (!suiteOffered) {
          FailWithAlert(47, "Cipher suite invalid.");
        }

        handshakeContext.bdi.CreateEngine(suiteId);
        handshakeContext.bdj.CreateEngine(suiteId);

        byte compression = message.C();
        size--;

        handshakeContext.bdi.SetEpoch(compression);
        handshakeContext.bdj.SetEpoch(compression);

        // Extension 51 holds only a group in a retry, but a group and public key in a real
        // ServerHello. That key is matched to one of our keyShares by GetRequestedBits. Extension
        // 44 is stored in M for the next hello, 41 is refused, and other types are skipped by
        // size.
        if (size > 0) {
          int extensionsLength = message.f();
          short group = 0;
          short keyLength = 0;
          byte[] serverKey = null;

          while (extensionsLength > 0) {
            int extensionType = message.f();
            int extensionSize = message.f();
            switch (extensionType) {
            case 51: {
              if (retryRequest) {
                bool found = false;
                int groupId = message.f();
                string[] groups = StringUtil.p("ecdhe_x25519,ecdhe_x448,ecdhe_secp256r1,ecdhe_secp384r1,ecdhe_secp521r1,ffdhe_2048,ffdhe_3072,ffdhe_4096,ffdhe_6144,ffdhe_8192", ",", true, false);

                for (int j = 0; j < groups.Length; j++) {
                  if (groupId == SslConstants.i(groups[j])) {
                    found = true;
                    break;
                  }
                }

                if (!found) {
                  FailWithAlert(50, "Cannot find a matching group id in HELLO_RETRY_REQUEST, the selected groupid is: " + groupId);
                }
                handshakeContext.bdr = groupId;
              } else {
                // Only one server key share may arrive; a second one is refused with alert 47.
                if (handshakeContext.bdh != null) {
                  FailWithAlert(47, "The server sent more than one server_share entry.");
                }
                group = message.f();
                LogStatus("Selected Group: " + SslConstants.K(group));
                keyLength = message.f();
                serverKey = message.Qp(keyLength);
                LogHexDump("group_key", serverKey);

                for (int j = 0; j < keyShares.r(); j++) {
                  KeyAgreement share = (KeyAgreement)keyShares.W(j);
                  if (share.GetRequestedBits() == group) {
                    handshakeContext.bdh = share;
                    break;
                  }
                }
                if (handshakeContext.bdh == null) {
                  FailWithAlert(47, "No matching group found.");
                }
              }
              break;
            }
            case 41: {
              message.f();
              FailWithAlert(47, "Unsupported EXT_PRE_SHARED_KEY.");
              break;
            }
            case 44: {
              handshakeContext.M = message.Qp(message.f());
              break;
            }
            default: {
              message.Qp(extensionSize);
              break;
            }
            }
            extensionsLength = extensionsLength - (4 + extensionSize);
          }

          // A retry installs no key; the second ServerHello does that.
          if (!retryRequest) {
            LogHexDump("group_key", serverKey);
            handshakeContext.bdh.SetPeerPublicValue(serverKey);
            DeriveHandshakeSecrets();
          }
        }

        // A retry rewrites the transcript: everything before the HelloRetryRequest is hashed into
        // a synthetic 254 entry, the retry message is put back after it, and a second ClientHello
        // is sent.
        if (retryRequest) {
          handshakeContext.bcz = null;
          handshakeContext.K();
          
          byte[] messages = handshakeMessages.m();
          int previousLength = messages.Length - (message.G() - 4 - 1);
          byte[] transcriptHash = handshakeContext.D(handshakeMessages.e(0, previousLength));

          handshakeMessages.L();
          handshakeMessages.QQ(254);
          handshakeMessages.n(new byte[2]);
          handshakeMessages.QQ(transcriptHash.Length);
          handshakeMessages.n(transcriptHash);
          handshakeMessages.d(messages, previousLength, messages.Length - previousLength);

          SendClientHello();
        } else {
          state = 30;
        }
      } else {
        // With TLS 1.3 enabled, an older ServerHello whose random ends in the marker for its
        // version fails with alert 47. The marker is SslConstants.z for 771 and iE otherwise.
        if (IsTls13Enabled()) {
          byte[] sentinel = null;
          string warning = "";

          if (version == 771)
          {
            sentinel = SslConstants.z;
            warning = "tls 1.2 downgrade attack detected.";
          } else {
            sentinel = SslConstants.iE;
            warning = "tls 1.1 downgrade attack detected.";
          }

          if (sentinel != null) {
            int offset = handshakeContext.bdc.Length - sentinel.Length;
            int j = sentinel.Length - 1;

            for (; j >= 0; j--) {
              if (sentinel[j] != handshakeContext.bdc[offset + j]) {
                break;
              }
            }

            if (j < 0) {
              FailWithAlert(47, warning);
            }
          }
        }

        sessionId = message.Qp(message.C());
        size -= sessionId.Length + 1;

        int suiteId = message.f() & 65535;
        byte compression = message.C();
        size -= 3;

        handshakeContext.bcz = sessionId;
        handshakeContext.bdi.CreateEngine(suiteId);
        handshakeContext.bdi.SetEpoch(compression);
        handshakeContext.bdj.CreateEngine(suiteId);
        handshakeContext.bdj.SetEpoch(compression);
        handshakeContext.K();

        if (size > 0) {
          int extensionsLength = message.f();
          ParseServerExtensions(message, extensionsLength);
        }

        LogStatus(DescribeVersion(handshakeContext.bcx));
        LogStatus("Selected " + handshakeContext.bdi.Engine + " cipher suite");

        state = 1;
        isAbbreviated = false;

        // The server echoed the session id we offered from the stored session, so the stored
        // master secret is used: keys are derived now, and state 8 waits for the server's
        // Finished.
        if (session != null && sessionId.Length > 0 && session.MatchesSessionId(sessionId)) {
          state = 8;
          DeriveKeys(handshakeContext);

          if (activeContext == null)
            activeContext = handshakeContext;
          else
            activeContext.o(handshakeContext);

          isAbbreviated = true;
          LogStatus("Resuming previous SSL session.");
        }
      }
    }

    /// <summary>
    /// Walks older ServerHello extensions: ALPN (16) updates negotiatedAlpn, and others are skipped
    /// by their size.
    /// </summary>
    private void ParseServerExtensions(SshDataBuffer message, int extensionsLength) {
      while (extensionsLength > 0) {
        int extensionType = message.f();
        int extensionSize = message.f();
  
        if (extensionType == 16) {
          int remaining = message.f();
          while (remaining > 0) {
            int nameLength = message.C();
            if (negotiatedAlpn.Length > 0) {
              negotiatedAlpn += ",";
            }
            negotiatedAlpn = StringUtil.Dn(message.Qp(nameLength));
            remaining -= nameLength + 1;
          }
        } else 
          message.Qp(extensionSize);
        extensionsLength = extensionsLength - (4 + extensionSize);
      }
    }

    /// <summary>
    /// Peeks ahead for extension 43 and writes its 2-byte value into selectedVersion[0], after
    /// stepping over session id, suite and compression. The read position is restored in finally,
    /// and a parse error just gives false.
    /// </summary>
    private bool FindSupportedVersion(SshDataBuffer message, int[] selectedVersion) {
      int position = message.A();
      try {
        message.Qp(message.C());
        message.f();
        message.C();

        if (message.h() > 2) {
          int length = message.f();
          int end = length + message.A();
          while (message.A() < end) {
            int extensionType = message.f();
            int extensionSize = message.f();
            if (extensionType == 43) {
              selectedVersion[0] = message.f();
              return true;
            }
            message.Qp(extensionSize);
          }
        }
        return false;
      } catch (System.Exception) {
        return false;
      } finally {
        message.L(position);
      }
    }

    /// <summary>
    /// Reads a certificate list with 3-byte lengths. TLS 1.3 adds a request context before it and
    /// an extension block after each entry. The first certificate becomes the peer certificate bdd,
    /// and ValidateCertificate may abort the handshake.
    /// </summary>
    private void ProcessCertificate(SshDataBuffer message, int size) {
      LogStatus("Certificate message received");

      if (isTls13) {
        if (!(state == 3 || state == 31)) {
          UnexpectedMessage("Certificate");
        }

        // The TLS 1.3 request context is read and ignored.
        int contextLength = message.C();
        message.Qp(contextLength);
      } else {
        if (!((isClient && (state == 1)) ||
              (!isClient && (state == 3)))) {
          UnexpectedMessage("Certificate");
        }
      }

      PacketList certs = new PacketList();
      int listLength = message.j();
      int position = 0;
      // position counts the 3-byte length of each entry plus its body, and for TLS 1.3 its
      // extensions, against the declared list length.
      while (position < listLength) {
        int certLength = message.j();
        position += 3;
        if (certLength > 0) {
          byte[] certBlob = message.Qp(certLength);
          certs.Add(certBlob);
          position += certLength;

          if (isTls13) {
            int extLength = message.f();
            position += 2;

            if (extLength > 0) {
              PacketList types = new PacketList();
              PacketList values = new PacketList();

              int read = ReadTypedItems(message, 2, 2, 2, types, values);
              position += read;

              if (extLength != read) {
                FailWithAlert(50, "Invalid contentLen");
              }
            }
          }
          // While IsResumed() is false, the loop stops after the first non-empty certificate, so
          // certs then holds one entry.
          if (!IsResumed()) break;
        }
      }

      if (certs.r() > 0) {
        handshakeContext.bdd = new CsrResult((byte[])certs.W(0));
      }

      // A server that requires client certificates aborts when none arrived.
      if (handshakeContext.bdd == null) {
        if (!isClient && requireClientCert) {
          throw new PgpException(276, "Client did not send any certificates and SSLAuthenticateClients is true");
        }
      }

      ValidateCertificate(handshakeContext.bdd, certs);
      // Suites of kind 13 or 14 get no ServerKeyExchange, so the peer's EC key is taken from its
      // certificate.
      if (handshakeContext.bdi.Engine.e() == 13 || handshakeContext.bdi.Engine.e() == 14) {
        KeyAgreement agreement = KeyAgreement.CreateEcdh();
        EcdhAgreement ecdh = (EcdhAgreement)agreement;
        CurveKeyPair key = (CurveKeyPair)CertificateFactory.ExtractEcKey(handshakeContext.bdd);
        ecdh.SetKeyParams(key);

        handshakeContext.bdh = agreement;
      }
      
      // An older client stays in state 1 so that ServerKeyExchange or CertificateRequest can
      // follow; everyone else moves to state 4.
      if (!(isClient && !isTls13)) {
        state = 4;
      }
    }

    /// <summary>
    /// Checks the peer's signature over the transcript before this message, which is added after.
    /// With y() or q() a 2-byte scheme comes first: q() keeps it in E, y() takes the hash from its
    /// high byte. State 8 follows on success.
    /// </summary>
    private void ProcessCertificateVerify(SshDataBuffer message, int size) {
      LogStatus("CertificateVerify message received");

      if (state != 4) {
        UnexpectedMessage("CertificateVerify");
      }

      string hashAlg = "";
      // Example: scheme 0x0401 gives SHA256 through GetHashName, while a high byte of 0 leaves the
      // name empty and falls back to the key-type defaults below.
      if (handshakeContext.y() || handshakeContext.q()) {

        int scheme = message.f();
        if (handshakeContext.q()) {
          handshakeContext.E = scheme;
        } else {
          hashAlg = GetHashName(scheme);
        }

        if (verboseLogging) {
          LogDebug("CertificateVerify SignatureScheme:" + SslConstants.q(scheme));
        }
      }

      byte[] signature = message.Qp(message.f());
      LogHexDump("signature", signature);

      byte[] messages = GetHandshakeMessages();
      LogHexDump("data for h2 : hsMessages", messages);
      bool isRsa = (handshakeContext.bdd.ur() == 1);
      // Defaults: MD5SHA1 for RSA keys and SHA1 otherwise. For RSA, bde 1 or 2 selects SHA256 or
      // SHA384.
      if (hashAlg.Length == 0) {
        if (isRsa) {
          hashAlg = "MD5SHA1";
        } else {
          hashAlg = "SHA1";
        }
        if (isRsa && handshakeContext.bde == 1) {
          hashAlg = "SHA256";
        }
        if (isRsa && handshakeContext.bde == 2) {
          hashAlg = "SHA384";
        }
      }

      // With i() the value comes from ComputeSsl3Verify, with q() from the context's m(messages,
      // false), and otherwise from a plain hash of the transcript.
      byte[] toVerify = null;
      if (handshakeContext.i()) {
        toVerify = ComputeSsl3Verify((byte[])null, handshakeContext.bda, messages);
      } else {
        if (handshakeContext.q()) {
          hashAlg = SslConstants.o(handshakeContext.E);
          toVerify = handshakeContext.m(messages, false);
        } else {
          toVerify = CryptoHelper.E(hashAlg).ComputeHash(messages);
        }
        LogHexDump("toVerify", toVerify);
      }

      if (!(handshakeContext.Il(toVerify, signature, hashAlg))) {
        LogStatus("Could not validate client certificate verify message");
        throw new PgpException(276, "Could not verify certificate verify signature");
      }
      state = 8;
    }

    /// <summary>
    /// Valid only in state 1. Kinds 1 and 2 read RSA parameters, 11, 12 and 15 ECDH, and 13 and 14
    /// must not send this message; every other kind is read as DH.
    /// </summary>
    private void ProcessServerKeyExchange(SshDataBuffer message, int size) {
      LogStatus("ServerKeyExchange message received");

      if (state != 1) {
        UnexpectedMessage("ServerKeyExchange");
      }

      switch (handshakeContext.bdi.Engine.e()) {
      case 1:
      case 2:
        ProcessRsaKeyExchange(message, size);
        break;
      case 11:
      case 12:
      case 15:
        ProcessEcdhKeyExchange(message, size);
        break;
      case 13:
      case 14:
        UnexpectedMessage("ServerKeyExchange");
        break;
      default:
        ProcessDhKeyExchange(message, size);
        break;
      }
    }

    /// <summary>
    /// Client side, state 31 only. Stores the request context X, which our Certificate echoes, then
    /// reads extensions. Signature algorithms (13) must share a scheme with our certificate, and
    /// the first server-listed match goes into bdq. Sets state 3 and bcw so that the client answers
    /// after the server's Finished.
    /// </summary>
    private void ProcessTls13CertificateRequest(SshDataBuffer message, int size) {
      LogStatus("CertificateRequest message received");

      if (state != 31) {
        UnexpectedMessage("CertificateRequest");
      }
      
      // size counts down from the message length as each field is read.
      byte contextLength = message.C();
      size--;

      handshakeContext.X = message.Qp(contextLength);
      size -= contextLength;

      SshDataBuffer extension = new SshDataBuffer();
      // Each pass reads a 2-byte length and that many bytes into extension, then reads the type
      // from it. size going below zero means the lengths overran the message.
      while (size > 0) {
        int length = message.f();

        extension.b(message.Qp(length));

        size = size - 2 - length;
        if (size < 0) {
          FailWithAlert(40, "Failed to parse the extensions of CertificateRequest.");
          return;
        }

        // For type 13, the next 2 bytes must equal the bytes left, and ReadIntList then reads the
        // length-prefixed scheme list.
        int extensionType = extension.f();
        if (extensionType == 13) {
          if (extension.f() != extension.h()) {
            FailWithAlert(40, "Invalid signature schemes: bad length.");
            return;
          }
          PacketList peerSchemes = new PacketList();
          ReadIntList(extension, 2, 2, peerSchemes);

          PacketList ourSchemes = GetCertSignatureSchemes(certificate, tls13SignatureAlgorithms);

          if (ourSchemes.r() == 0) {
            FailWithAlert(40, "Invalid signature schemes: " + tls13SignatureAlgorithms);
          }

          int selected = 0;
          for (int i = 0; i < peerSchemes.r(); i++) {
            int scheme = (int)peerSchemes.W(i);
            for (int j = 0; j < ourSchemes.r(); j++) {
              if (scheme == (int)ourSchemes.W(j)) {
                selected = scheme;
                break;
              }
            }
            if (selected > 0) break;
          }
          if (selected == 0) {
            FailWithAlert(109, "No matching signature scheme.");
          }
          if (verboseLogging)
            LogDebug("Selected Tls13_OurSignatureScheme:" + SslConstants.q(selected));
          handshakeContext.bdq = selected;
        } else {
          LogStatus("Unknown extention \"" + extensionType + "\" in the CertificateRequest, ignore it.");
        }
      }

      state = 3;
      handshakeContext.bcw = true;
    }
    
    /// <summary>
    /// Older client side: the certificate types and CA names are read and discarded. Only bcw is
    /// set, so the client answers with its configured certificate.
    /// </summary>
    private void ProcessCertificateRequest(SshDataBuffer message, int size) {
      LogStatus("CertificateRequest message received");

      if (state != 1) {
        UnexpectedMessage("CertificateRequest");
      }

      int typeCount = message.C() & 65535;
      int[] types = new int[typeCount];
      for (int i = 0; i < typeCount; i++) {
        types[i] = message.C();
      }

      int authoritiesLength = message.f();
      message.Qp(authoritiesLength);
      handshakeContext.bcw = true;
    }
    
    /// <summary>
    /// Reads named-curve parameters: curve type 3 only, a 2-byte group and a 1-byte-length point.
    /// Unless Engine.mS() is true it then checks the server's signature over them. The configured
    /// agreement becomes bdh.
    /// </summary>
    private void ProcessEcdhKeyExchange(SshDataBuffer message, int size) {
      KeyAgreement agreement = KeyAgreement.CreateEcdh();

      // start and end mark the exact parameter bytes, because the signature covers them as sent.
      int start = message.A();
      byte curveType = message.C();
      if (curveType != 3) {
        throw new PgpException("Unsupported curve type: " + curveType);
      }

      int group = message.f() & 65535;
      LogStatus("Selected Group: " + SslConstants.K(group));
      byte[] publicKey = message.Qp(message.C() & 255);
      
      EcdhAgreement ecdh = (EcdhAgreement)agreement;
      ecdh.SetCurveFromTls(group, false);
      ecdh.SetPeerPublicValue(publicKey);

      int end = message.A();
      byte[] parameters = message.e(start, end - start);

      if (!(handshakeContext.bdi.Engine.mS())) {
        bool usePss = false;
        string hashAlg = handshakeContext.bdi.Engine.mj() ? "MD5SHA1" : "SHA1";
        // With y(), hash ids 1 to 6 map directly. The combined values 0x0804/0x0809, 0x0805/0x080A
        // and 0x0806/0x080B select SHA256, SHA384 and SHA512 with PSS. Unknown values are only
        // logged and keep the default.
        if (handshakeContext.y()) {
          int hashId = message.C();
          int scheme = ((hashId << 8) | message.C());

          if (hashId == 1)
            hashAlg = "MD5";
          else if (hashId == 2)
            hashAlg = "SHA1";
          else if (hashId == 3)
            hashAlg = "SHA224";
          else if (hashId == 4)
            hashAlg = "SHA256";
          else if (hashId == 5)
            hashAlg = "SHA384";
          else if (hashId == 6)
            hashAlg = "SHA512";
          else if (scheme == 0x804 || scheme == 0x809) {
            hashAlg = "SHA256";
            usePss = true;
          } else if (scheme == 0x805 || scheme == 0x80a) {
            hashAlg = "SHA384";
            usePss = true;
          } else if (scheme == 0x806 || scheme == 0x80b) {
            hashAlg = "SHA512";
            usePss = true;
          } else {
            LogStatus("onServerECDHKeyExchange: Unknown hash algorithm value 0x" + StringUtil.Da(scheme));
          }
        }
        VerifyKeyExchangeSignature(parameters, message, hashAlg, usePss);
      }
      handshakeContext.bdh = agreement;
    }
    
    /// <summary>
    /// Reads prime, generator and server public value, each with a 2-byte length, then verifies the
    /// signature over their exact bytes unless Engine.mS() is true.
    /// </summary>
    private void ProcessDhKeyExchange(SshDataBuffer message, int size) {
      KeyAgreement agreement = KeyAgreement.CreateClient();

      int start = message.A();
      agreement.SetPrime(message.Qp(message.f()));
      agreement.SetGenerator(message.Qp(message.f()));
      agreement.SetPeerPublicValue(message.Qp(message.f()));

      // Example: a 96-byte prime is 768 bits and is refused with alert 47 unless weak keys are
      // allowed.
      if (!allowWeakKeys && (agreement.GetPrime().Length * 8) < 1024) {
        SendAlert(2, 47);
        throw new PgpException(286, "Received a weak ephemeral Diffie-Hellman key (less than 1024 bits) in Server Key Exchange handshake message.");
      }

      int end = message.A();
      byte[] parameters = message.e(start, end - start);

      if (!handshakeContext.bdi.Engine.mS()) {
        string hashAlg = handshakeContext.bdi.Engine.mj() ? "MD5SHA1" : "SHA1";
        // With y(), the 2-byte scheme picks the hash: 513 SHA1, 1025 SHA256, 1537 SHA512. Other
        // values are logged and keep the default, which is SHA256 (SHA384 when bde is 2) for
        // suites where mj() is true.
        if (handshakeContext.y()) {
          int scheme = message.f();
          if (handshakeContext.bdi.Engine.mj()) {
            hashAlg = "SHA256";
            if (handshakeContext.bde == 2) hashAlg = "SHA384";
          }

          if (scheme == 513) hashAlg = "SHA1"; else if (scheme == 1025) hashAlg = "SHA256"; else if (scheme == 1537) hashAlg = "SHA512"; else {
            LogStatus("onServerDHKeyExchange: Unknown hash algorithm value 0x" + StringUtil.Da(scheme));
          }
        }

        VerifyKeyExchangeSignature(parameters, message, hashAlg, false);
      }
      handshakeContext.bdh = agreement;
    }
    
    /// <summary>
    /// Reads an RSA modulus and exponent, verifies the server's signature over them, and stores the
    /// key with s() for the client key exchange.
    /// </summary>
    private void ProcessRsaKeyExchange(SshDataBuffer message, int size) {
      RSAParameters certParams = new RSAParameters();

      int start = message.A();
      certParams.Modulus = message.Qp(message.f());
      certParams.Exponent = message.Qp(message.f());

      int end = message.A();
      byte[] parameters = message.e(start, end - start);

      // The hash follows the same rules as in ProcessDhKeyExchange; 0x201, 0x401 and 0x601 are the
      // same scheme values as 513, 1025 and 1537.
      string hashAlg = handshakeContext.bdi.Engine.mj() ? "MD5SHA1" : "SHA1";
      if (handshakeContext.y()) {
        int scheme = message.f();
        if (handshakeContext.bdi.Engine.mj()) {
          hashAlg = "SHA256";
          if (handshakeContext.bde == 2)
            hashAlg = "SHA384";
        }

        if (scheme == 0x201)
          hashAlg = "SHA1";
        else if (scheme == 0x401)
          hashAlg = "SHA256";
        else if (scheme == 0x601)
          hashAlg = "SHA512";
        else {
          LogStatus("onServerRSAKeyExchange: Unknown hash algorithm value 0x" + StringUtil.Da(scheme));
        }
      }

      VerifyKeyExchangeSignature(parameters, message, hashAlg, false);
      handshakeContext.s(certParams);
    }
    
    /// <summary>
    /// The client's second flight, buffered into one output: Certificate and CertificateVerify only
    /// when requested (bcw), ClientKeyExchange (which also derives keys), ChangeCipherSpec and
    /// Finished. State 8 then waits for the server's Finished.
    /// </summary>
    private void ProcessServerHelloDone(int size) {
      LogStatus("ServerHelloDone message received");

      state = 8;

      BeginBuffering();
      try {
        if (handshakeContext.bcw) {
          SendCertificate();
        }
        SendClientKeyExchange();
        if (handshakeContext.bcw) {
          SendCertificateVerify();
        }
        SendChangeCipherSpec();

        SendFinished(handshakeContext);
      } finally {
        FlushBuffered();
      }
    }
    
    /// <summary>
    /// Compares the peer's verify data with our own, computed from the active context with the
    /// peer-side label m(false). A mismatch sends fatal alert 40.
    /// </summary>
    private void ProcessFinished(SshDataBuffer message, int size) {
      // With bypassRecordLayer, no separate change-cipher-spec record arrives, so the read switch
      // happens here.
      if (bypassRecordLayer) {
        ProcessChangeCipherSpec();
      }
      if (state != 8) {
        UnexpectedMessage("Finished");
      }
      byte[] theirVerify = message.Qp(size);
      LogHexDump("theirVerify", theirVerify);

      byte[] label = activeContext.m(false);
      LogHexDump("label", label);
      byte[] ourVerify = ComputeVerifyData(activeContext, label, false);
      LogHexDump("ourVerify", ourVerify);

      if (!StringUtil.a(ourVerify, theirVerify)) {
        SendAlert(2, 40);
        throw new PgpException(286, "Could not verify the Finished message received");
      }

      LogStatus("Finished message received and verified successfully");
    }

    /// <summary>
    /// Server side, state 8 or 4. The dispatch matches ProcessServerKeyExchange, except that kinds
    /// 13 and 14 take the ECDH path.
    /// </summary>
    private void ProcessClientKeyExchange(SshDataBuffer message, int size) {
      if (!(state == 8 || state == 4)) {
        UnexpectedMessage("ClientKeyExchange");
      }

      switch (handshakeContext.bdi.Engine.e()) {
      case 1:
      case 2:
        ProcessRsaClientKeyExchange(message, size);
        break;
      case 11:
      case 12:
      case 13:
      case 14:
      case 15:
        ProcessEcdhClientKeyExchange(message);
        break;
      default:
        ProcessDhClientKeyExchange(message, size);
        break;
      }
    }
    
    /// <summary>
    /// Decrypts the pre-master secret; a 2-byte length comes first when L() is true, otherwise the
    /// whole body is used. It becomes the master secret and is then zeroed.
    /// </summary>
    private void ProcessRsaClientKeyExchange(SshDataBuffer message, int size) {
      LogStatus("ClientKeyExchange message with rsa encrypted pre-master-secret received");

      int length = size;
      if (handshakeContext.L()) {
        length = message.f();
      }
      byte[] encrypted = message.Qp(length);
      byte[] preMasterSecret = handshakeContext.q(encrypted);
      short major = (byte)(handshakeContext.bcy >> 8);
      short minor = (byte)(handshakeContext.bcy & 255);
      // If the first two bytes are not the client's offered version bcy (e.g. 03 03), 48 random
      // bytes are used instead, so the mismatch surfaces at Finished.
      if (preMasterSecret[0] != major || preMasterSecret[1] != minor) {
        preMasterSecret = CryptoHelper.n(48);
        LogStatus("Failed to decrypt Client RSA pre-master-secret, generating new random one");
      }
      GenerateMasterSecret(preMasterSecret);
      Clear(preMasterSecret);
    }
    
    /// <summary>
    /// An empty public value would mean DH keys from the client certificate, which is refused. The
    /// shared secret goes through TlsContext.r before the master secret is made, as on the client's
    /// sending side.
    /// </summary>
    private void ProcessDhClientKeyExchange(SshDataBuffer message, int size) {
      LogStatus("ClientKeyExchange with client's diffie-hellman public key received");
      byte[] publicKey = message.Qp(message.f());
      if (publicKey.Length != 0) {
        handshakeContext.bdh.SetPeerPublicValue(publicKey);
      } else {
        if (handshakeContext.bdd == null) throw new PgpException(276, "Client has no certificate and didn't provide DH keys");
        throw new PgpException(278, "Certificates with Fixed Diffie-Hellman keys not supported at this time");
      }

      byte[] sharedSecret = handshakeContext.bdh.GetSharedSecret();
      GenerateMasterSecret(TlsContext.r(sharedSecret));
      Clear(sharedSecret);
    }
    
    /// <summary>
    /// Reads a 1-byte-length point. For kinds 13 and 14 our certificate's EC key is set on the
    /// agreement before the secret is computed.
    /// </summary>
    private void ProcessEcdhClientKeyExchange(SshDataBuffer message) {
      LogStatus("ClientKeyExchange with client's Elliptic Curve Diffie-Hellman public key received");
      int length = message.C() & 255;
      byte[] publicKey = message.Qp(length);
      if (publicKey.Length != 0) {
        handshakeContext.bdh.SetPeerPublicValue(publicKey);
      } else {
        if (handshakeContext.bdd == null) throw new PgpException(276, "Client has no certificate and didn't provide ECDH keys");
        throw new PgpException(278, "Certificates with Fixed Elliptic Curve Diffie-Hellman keys not supported at this time");
      }
      if (handshakeContext.bdi.Engine.e() == 14 || handshakeContext.bdi.Engine.e() == 13) {
        CurveKeyPair key = (CurveKeyPair)CertificateFactory.ExtractEcKey(certificate);
        ((EcdhAgreement)handshakeContext.bdh).SetPublicPoint(key);
      }
      byte[] sharedSecret = handshakeContext.bdh.GetSharedSecret();
      GenerateMasterSecret(sharedSecret);
      Clear(sharedSecret);
    }

    /// <summary>
    /// Logs the negotiated parameters, drops the transcript, sets state 10, clears the retry flag S
    /// for any later handshake, and reports success with NotifyHandshakeDone(null).
    /// </summary>
    private void CompleteHandshake() {
      string str = "Negotiated SSL parameters:";
      str = str + " Protocol: ";
      switch (activeContext.bcx) {
      case 768: {
        str = str + "SSL3";
        break;
      }
      case 769: {
        str = str + "TLS1";
        break;
      }
      case 770: {
        str = str + "TLS1.1";
        break;
      }
      case 771: {
        str = str + "TLS1.2";
        break;
      }
      case 772: {
        str = str + "TLS1.3";
        break;
      }
      }
      CipherSuiteComparer suite = activeContext.bdi.Engine;
      str = str + " Cipher: " + suite.h() + " Cipher strength: " + (suite.j() * 8);

      if (!(suite.mg())) {
        str = str + " Hash: " + suite.mh();
        str = str + " Hash Strength: " + StringUtil.v((long)(suite.f()), 4);
      }
      if (isTls13) {
        str = str + " Key exchange: " + SslConstants.K(activeContext.bdh.GetRequestedBits());
      } else {
        str = str + " Key exchange: " + suite.i();
      }
      str = str + " Key exchange strength: " + activeContext.x();
      if (isTls13) {
        str = str + " Local Signature scheme: " + (activeContext.bdq == 0 ? "None" : SslConstants.q(activeContext.bdq));
        str = str + " Remote Signature scheme: " + (activeContext.E == 0 ? "None" : SslConstants.q(activeContext.E));
      }
      LogStatus(str);

      // handshakeMessages is null from here until the next hello creates it.
      handshakeMessages = null;
      state = 10;
      activeContext.S = false;

      NotifyHandshakeDone(null);
    }
    
    /// <summary>
    /// Sends fatal alert 10 and throws; handlers call this when their state check fails.
    /// </summary>
    private void UnexpectedMessage(string messageName) {
      SendAlert(2, 10);
      LogStatus("Unexpected " + messageName + " message received from peer. Aborting.");
      throw new PgpException(276, messageName);
    }
    
    /// <summary>
    /// The SSL 2-format hello is used only when SSL 3 is enabled and TLS 1.3 is not.
    /// </summary>
    private void StartClientHandshake() {
      if (IsSsl3Enabled() && !IsTls13Enabled()) {
        SendSsl2ClientHello();
      } else {
        SendClientHello();
      }
    }

    /// <summary>
    /// Builds an SSL 2 hello: 2-byte length with the top bit set, type 1, version, then the sizes
    /// of the 3-byte cipher specs, the session id and a 16-byte challenge. The transcript gets
    /// everything after the length field.
    /// </summary>
    private void SendSsl2ClientHello() {
      state = 0;
      partialHandshake = null;

      handshakeMessages = new SshDataBuffer();
      handshakeContext = CreateContext();
      SshDataBuffer hello = new SshDataBuffer();

      // Length placeholder, patched at offset 0 once the size is known.
      hello.QU(0);
      hello.QO(1);

      handshakeContext.bcy = GetHighestVersion();
      hello.QT(handshakeContext.bcy);

      LogStatus(DescribeEnabledVersions());

      int[] suites = CipherSuiteComparer.t(cipherFilter, (int)handshakeContext.bcy, allowWeakKeys, protocolFlags, ClientConstants.zt);
      byte[] sessionId = handshakeContext.bcz;
      if (sessionId == null) {
        sessionId = ClientConstants.zh;
      }
      hello.QU(suites.Length * 3);  
      hello.QU(sessionId.Length);
      hello.QU(16);
      for (int i = 0; i < suites.Length; i++) {
        hello.Qb(suites[i]);
      }
      LogStatus(DescribeCipherSuites(suites));
      hello.n(sessionId);

      // The challenge is the last 16 bytes of the client random, and the first 16 are zeroed. This
      // matches the random that ProcessSsl2ClientHello rebuilds by padding the challenge.
      for (int i = 0; i < 16; i++) {
        handshakeContext.bdb[i] = 0;
      }
      hello.d(handshakeContext.bdb, 16, 16);

      // Example: 40 bytes after the length field give 40 | 0x8000 = 0x8028.
      int length = hello.G() - 2;
      length = (length & 32767) | 32768;
      hello.m(0, (long)length);

      handshakeMessages.d(hello.m(), 2, hello.G() - 2);
      Output(hello);
      LogStatus("ClientHello (SSL2) message sent");
    }

    /// <summary>
    /// Starts or restarts the client handshake in state 0. The suite list is computed for 772 when
    /// TLS 1.3 is enabled and kept in offeredCipherSuites for checking the ServerHello.
    /// </summary>
    private void SendClientHello() {
      state = 0;
      partialHandshake = null;

      // A TLS 1.3 second hello after a retry (S set) keeps its transcript and context. A first
      // hello, or one after CompleteHandshake has cleared the transcript, starts fresh.
      if (!(handshakeMessages != null && IsTls13Enabled() && 
        (handshakeContext == null || handshakeContext.S))) {
        handshakeMessages = new SshDataBuffer();
        handshakeContext = CreateContext();
      }

      // The legacy version is the highest enabled one, which is at most 771.
      handshakeContext.bcy = GetHighestVersion();

      // bcx follows the offered version only until TLS 1.3 or a retry has fixed it.
      if (!(isTls13 || handshakeContext.S)) {
        handshakeContext.bcx = handshakeContext.bcy;
      }

      offeredCipherSuites = CipherSuiteComparer.t(cipherFilter, IsTls13Enabled() ? 772 : handshakeContext.bcy, allowWeakKeys, protocolFlags, ClientConstants.zt);
      LogStatus(DescribeEnabledVersions());
      LogStatus(DescribeCipherSuites(offeredCipherSuites));

      SshDataBuffer hello = BuildClientHello();

      if (verboseLogging) LogHexDump("ClientHello", hello.y());
      
      SendHandshake(hello);
      LogStatus("ClientHello message sent");
    }

    /// <summary>
    /// Layout: header, version, client random, session id (empty unless resuming), suite list with
    /// a 2-byte length, one compression method 0, then extensions. The extension length is written
    /// even when it is 0.
    /// </summary>
    private SshDataBuffer BuildClientHello() {
      SshDataBuffer hello = CreateHandshakeHeader(1);

      hello.QT(handshakeContext.bcy);
      hello.n(handshakeContext.bdb);

      if (handshakeContext.bcz != null) {
        hello.QQ(handshakeContext.bcz.Length);
        hello.n(handshakeContext.bcz);
      } else {
        hello.QQ(0);
      }

      hello.QU(offeredCipherSuites.Length * 2);
      for (int i = 0; i < offeredCipherSuites.Length; i++) {
        hello.QU(offeredCipherSuites[i]);
      }
      hello.QQ(1);
      hello.QQ(0);

      SshDataBuffer extensions = BuildClientExtensions();
      hello.QU(extensions.G());
      if (extensions.G() > 0) {
        hello.n(extensions.y());
      }
      return hello;
    }

    /// <summary>
    /// Writes type, total length and a 1- or 2-byte inner length before the value. Example: 4 value
    /// bytes with lengthSize 1 give type, 00 05, 04, then the bytes.
    /// </summary>
    private void WriteExtension(SshDataBuffer target, int extensionType, byte[] value, int lengthSize) {
      target.QU(extensionType);
      target.QU(value.Length + lengthSize);
      if (lengthSize == 1)
        target.QQ(value.Length);
      else
        target.QU(value.Length);
      target.n(value);
    }

    /// <summary>
    /// Builds the client extensions. With TLS 1.3 enabled: versions, groups, key shares, the retry
    /// value M and PSK modes. Then the server name, signature algorithms, EC groups and formats for
    /// older EC suites, ALPN, renegotiation info, a cookie when bypassing the record layer, and the
    /// extra data.
    /// </summary>
    private SshDataBuffer BuildClientExtensions() {
      SshDataBuffer extensions = new SshDataBuffer();

      if (IsTls13Enabled()) {
        SshDataBuffer versions = new SshDataBuffer();

        // Offered versions are recorded with TLS 1.3 first; ProcessServerHello checks a TLS 1.3
        // answer against this list.
        offeredVersions.Clear();
        versions.QU(0x0304);
        offeredVersions.Add(0x0304);
        if (IsTls12Enabled()) {
          versions.QU(0x0303);
          offeredVersions.Add(0x0303);
        }
        if (IsTls11Enabled()) {
          versions.QU(0x0302);
          offeredVersions.Add(0x0302);
        }
        if (IsTls10Enabled()) {
          versions.QU(0x0301);
          offeredVersions.Add(0x0301);
        }
        if (IsSsl3Enabled()) {
          versions.QU(0x0300);
          offeredVersions.Add(0x0300);
        }
        WriteExtension(extensions, 43, versions.y(), 1);

        SshDataBuffer groups = new SshDataBuffer();
        SshDataBuffer shares = new SshDataBuffer();
        string[] groupNames = StringUtil.p(tls13Groups, ",", true, false);
        keyShares.Clear();
        offeredGroups.Clear();
        // Every configured group is advertised in the groups extension, but only some get a key
        // share.
        for (int i = 0; i < groupNames.Length; i++) {
          string name = groupNames[i];
          int group = SslConstants.i(name);
          offeredGroups.Add(group);
          groups.QU(group);

          // After a retry only the group in bdr gets a share, and the loop stops after it.
          bool sendShare = keyShareGroups.Contains(name);
          if (handshakeContext.S) {
            sendShare = group == handshakeContext.bdr;
          }
          if (sendShare) {
            KeyAgreement agreement;
            if (IsEcdhGroup(group)) {
              agreement = KeyAgreement.CreateEcdh();
              EcdhAgreement ecdh = (EcdhAgreement)agreement;
              ecdh.SetCurveFromTls(group, true);
              ecdh.LoadPublicPoint();
            } else {
              agreement = KeyAgreement.CreateClient();
              agreement.ConfigureGroup(false, group, true);
            }
            keyShares.Add(agreement);
            shares.QU(group);
            byte[] publicValue = agreement.GetPublicValue();
            shares.QU(publicValue.Length);
            shares.n(publicValue);
            LogHexDump("send keyshare pbk", publicValue);

            // Each agreement is kept in keyShares so that ProcessServerHello can find the one
            // matching the server's group.
            if (handshakeContext.S) break;
          }
        }
        WriteExtension(extensions, 10, groups.y(), 2);

        WriteExtension(extensions, 51, shares.y(), 2);

        // M holds extension 44 from a retry, sent back unchanged.
        if (IsTls13Enabled() && handshakeContext.S) {
          if (handshakeContext.M != null) {
            WriteExtension(extensions, 44, handshakeContext.M, 2);
          }
        }

        SshDataBuffer modes = new SshDataBuffer();
        modes.QQ(1);
        WriteExtension(extensions, 45, modes.y(), 1);
      }

      // Written when IsIpAddress returns true, i.e. the name is set and does not parse as an
      // address. Layout: total length, list length, name type 0, 2-byte name length, name.
      if (IsIpAddress(serverName)) {
        byte[] hostName = StringUtil.Dt(serverName);
        extensions.QU(0);
        extensions.QU(hostName.Length + 1 + 2 + 2);
        extensions.QU(hostName.Length + 1 + 2);
        extensions.QQ(0);
        extensions.QU(hostName.Length);
        extensions.n(hostName);
      }

      if (IsTls13Enabled()) {
        SshDataBuffer schemes = new SshDataBuffer();
        string[] schemeNames = StringUtil.p(tls13SignatureAlgorithms, ",", true, false);
        for (int i = 0; i < schemeNames.Length; i++) {
          schemes.QU(SslConstants.n(schemeNames[i]));
        }
        WriteExtension(extensions, 13, schemes.y(), 2);
      } else {
        // Older EC suites also get the groups from namedGroups and extension 11 built from
        // certificateTypes.
        bool hasEcc = CipherSuiteComparer.kL(offeredCipherSuites);
        if (hasEcc) {
          SshDataBuffer groups = new SshDataBuffer();
          string[] groupNames = StringUtil.p(namedGroups, ",", true, false);
          for (int i = 0; i < groupNames.Length; i++) {
            int group = SslConstants.i(groupNames[i]);
            groups.QU(group);
          }
          WriteExtension(extensions, 10, groups.y(), 2);

          groups.L();
          for (int i = 0; i < certificateTypes.Length; i++) {
            groups.QQ(certificateTypes[i]);
          }
          WriteExtension(extensions, 11, groups.y(), 1);
        }

        // The TLS 1.2 list is sent only when TLS 1.2 is enabled and the setting is not empty.
        if (IsTls12Enabled() && !StringUtil.Dz(signatureAlgorithms)) {
          byte[] algorithms = BuildSigAlgs(signatureAlgorithms);
          if (algorithms.Length > 0) {
            extensions.QU(13);
            extensions.QU(algorithms.Length + 2);
            extensions.QU(algorithms.Length);
            extensions.n(algorithms);
          }
        }
      }

      if (!(StringUtil.Dz(alpnProtocols))) {
        string[] protocols = StringUtil.Q(alpnProtocols, ",");
        if (protocols.Length > 0) {
          SshDataBuffer list = new SshDataBuffer();
          for (int i = 0; i < protocols.Length; i++) {
            // Names over 255 characters are skipped, since their length must fit in one byte.
            if (protocols[i].Length > 255)
              continue;
            list.QO((byte)(protocols[i].Length & 255));
            list.n(StringUtil.DG(protocols[i]));
          }
          byte[] alpn = list.y();

          extensions.QU(16);
          extensions.QU(alpn.Length + 2);
          extensions.QU(alpn.Length);
          extensions.n(alpn);
        }
      }

      // Carries lastFinished, which stays empty until this side has sent a Finished.
      if (allowRenegotiation && !IsTls13Enabled()) {
        WriteExtension(extensions, 65281, lastFinished, 1);
      }

      if (bypassRecordLayer && (cookie != null)) {
        extensions.QU(65445);
        extensions.QU(cookie.Length);
        extensions.n(cookie);
      }

      if (extraHelloData != null && extraHelloData.Length > 0)
        extensions.n(extraHelloData);
      return extensions;
    }

    /// <summary>
    /// TLS 1.3 writes 771 as the version and puts the real one in extension 43, next to the key
    /// share holding our group and public value. Older EC suites (CipherSuiteComparer.m) get
    /// extension 11. The extension length is written only when there are extensions.
    /// </summary>
    private void SendServerHello(TlsContext context) {
      bool tls13Version = TlsContext.e((int)context.bcx);
      SshDataBuffer hello = CreateHandshakeHeader(2);

      if (tls13Version) {
        hello.QU(771);
      } else {
        hello.QT(context.bcx);
      }

      hello.n(context.bdc);
      hello.QQ(context.bcz.Length);
      hello.n(context.bcz);

      int suiteId = context.bdi.Engine.mu();

      hello.QU(suiteId);

      SshDataBuffer extensions = new SshDataBuffer();

      if (isTls13) {
        hello.QQ(context.bdi.GetEpoch());
        extensions.QU(51);
        SshDataBuffer share = new SshDataBuffer();
        share.QU(context.bdh.GetRequestedBits());
        byte[] publicValue = context.bdh.GetPublicValue();
        share.QU(publicValue.Length);
        share.n(publicValue);
        extensions.QU(share.G());
        extensions.n(share.y());

        share.L();
        share.QT(context.bcx);
        extensions.QU(43);
        extensions.QU(share.G());
        extensions.n(share.y());
      } else {
        hello.QQ(context.bdi.GetEpoch());

        // Same format bytes as the client sends, from certificateTypes.
        if (CipherSuiteComparer.m(suiteId)) {
          SshDataBuffer formats = new SshDataBuffer();
          for (int i = 0; i < certificateTypes.Length; i++) {
            formats.QQ(certificateTypes[i]);
          }
          WriteExtension(extensions, 11, formats.y(), 1);
        }
      }

      int extensionsLength = extensions.G();
      if (extensionsLength > 0) {
        hello.QU(extensionsLength);
        hello.n(extensions.y());
      }

      SendHandshake(hello);
      if (verboseLogging) {
        LogHexDump("ServerHello", hello.y());
      }

      LogStatus("ServerHello message sent");
    }

    private void SendServerHelloDone() {
      SshDataBuffer message = CreateHandshakeHeader(14);
      SendHandshake(message);
      LogStatus("ServerHelloDone message sent");
    }
    
    /// <summary>
    /// Older server side. Offers two certificate types, 1 and 2, adds signature algorithms when y()
    /// is true, and lists CA names from CaList. The list length placeholder is patched afterwards.
    /// State 3 then expects the client's Certificate.
    /// </summary>
    private void SendCertificateRequest() {
      SshDataBuffer request = CreateHandshakeHeader(13);
      request.QQ(2);
      request.QQ(1);
      request.QQ(2);
      if (handshakeContext.y()) {
        byte[] algorithms = BuildSigAlgs("sha256-rsa,sha1-dsa");
        request.QU(algorithms.Length);
        request.n(algorithms);
      }
      CaList authorities = new CaList();

      PacketList names = authorities.i();
      int lengthPosition = request.A();
      request.QU(0);
      int total = 0;
      for (int i = 0; i < names.r(); i++) {
        byte[] name = (byte[])names.W(i);
        // Stops before the message passes 16384 bytes. Example: at position 16300, a 100-byte name
        // would reach 16402 and is left out, along with all later names.
        if (request.A() + name.Length + 2 > 16384) {
          LogStatus("CA certificates list exceeds 16K. The list will be truncated.");
          break;
        }
        request.QU(name.Length);
        request.n(name);
        total += name.Length + 2;
      }

      request.m(lengthPosition, (long)total);
      
      SendHandshake(request);
      state = 3;
      LogStatus("CertificateRequest message sent");
    }

    /// <summary>
    /// Echoes context X and lists the configured TLS 1.3 schemes. The lengths are the name count
    /// times 2 bytes, plus 2 for the inner length field.
    /// </summary>
    private void SendTls13CertificateRequest() {
      SshDataBuffer request = CreateHandshakeHeader(13);
      int contextLength = (handshakeContext.X == null) ? 0 : handshakeContext.X.Length;
      request.QQ(contextLength);
      if (contextLength > 0) 
        request.n(handshakeContext.X);

      SshDataBuffer extension = new SshDataBuffer();
      extension.QU(13);
      string[] schemeNames = StringUtil.p(tls13SignatureAlgorithms, ",", true, false);
      extension.QU(schemeNames.Length * 2 + 2);
      extension.QU(schemeNames.Length * 2);
      for (int i = 0; i < schemeNames.Length; i++) {
        extension.QU(SslConstants.n(schemeNames[i]));
      }
      request.QU(extension.G());
      request.n(extension.y());

      SendHandshake(request);
      LogStatus("CertificateRequest message sent");
    }
    
    /// <summary>
    /// Sends the one-byte message, then records the session: a client keeps it with the server name
    /// for CreateContext, and a server adds it to the cache. The handshake context's write state
    /// then becomes active and is Reset(), so later records use the new keys.
    /// </summary>
    private void SendChangeCipherSpec() {
      SshDataBuffer record = new SshDataBuffer();
      record.QQ(1);
      
      SendRecord((byte)20, handshakeContext.bcx, record);
      if (isClient) {
        session = handshakeContext.s();
        session.SetHostName(serverName);
      } else {
        CacheSession(handshakeContext.s());
      }

      // A server always activates the handshake context; a client does so only when none is active
      // yet, and otherwise swaps in just the write state.
      if (!isClient || activeContext == null) {
        activeContext = handshakeContext;
      }
      activeContext.bdj = handshakeContext.bdj;
      activeContext.bdj.Reset();

      LogStatus("ChangeCipherSpec message sent. Switching write context");
    }
    
    /// <summary>
    /// lastFinished keeps our verify data for the renegotiation extension of the next ClientHello.
    /// </summary>
    private void SendFinished(TlsContext context) {
      byte[] label = context.m(true);
      SshDataBuffer finished = CreateHandshakeHeader(20);

      lastFinished = ComputeVerifyData(context, label, true);
      finished.n(lastFinished);
      SendHandshake(finished);
      LogStatus("Finished message sent");
    }

    /// <summary>
    /// Recreates both engines for the same suite and installs the application keys and IVs from
    /// DeriveTrafficSecrets (bdm/bdn for the client, bdo/bdp for the server), then resets both
    /// sequence numbers.
    /// </summary>
    private void SwitchToTrafficKeys(TlsContext context) {
      context.bdi.CreateEngine(context.bdi.Engine.mu());
      context.bdj.CreateEngine(context.bdj.Engine.mu());
      context.v(context.bdm, context.bdn);
      context.s(context.bdo, context.bdp);
      context.D(context.bdn, context.bdp);
      context.bdi.Reset();
      context.bdj.Reset();
    }

    /// <summary>
    /// Uses the handshake context's version while one exists, else the active one. The alert is
    /// encrypted whenever keys are on.
    /// </summary>
    private void SendAlert(int alertLevel, int alertDescription) {
      SshDataBuffer alert = new SshDataBuffer(2);
      alert.QQ(alertLevel);
      alert.QQ(alertDescription);
      short version = handshakeContext != null ? handshakeContext.bcx : activeContext.bcx;
      SendRecord((byte)21, version, alert);
    }

    private byte[] GetHandshakeMessages() {
      return handshakeMessages.y();
    }

    /// <summary>
    /// Sends our chain, leaf first, from certificate.u(alias). If the chain cannot be built,
    /// FireError reports it and only the leaf is sent. Without a certificate, an empty list is
    /// sent.
    /// </summary>
    private void SendCertificate() {
      SshDataBuffer message = CreateHandshakeHeader(11);

      if (isTls13) {
        message.QQ(handshakeContext.X == null ? 0 : handshakeContext.X.Length);
        if (handshakeContext.X != null) {
          message.n(handshakeContext.X);
        }
      }

      if (certificate == null) {
        message.Qb(0);
        if (handshakeContext.bcv && handshakeContext.bcw) {
          LogStatus("Client certificate is not specified.");
        }
      } else {
        SshDataBuffer list = new SshDataBuffer();

        CsrResult[] chain = null;
        try {
          chain = certificate.u(clientCertAlias);
        } catch (PgpException) {
          FireError(279, "Could not get certificate chain for our certificate");
          chain = new CsrResult[] { certificate };
        }
        for (int i = 0; chain != null && i < chain.Length; i++) {
          // In a chain of more than one entry, the last entry is not sent.
          if (i == chain.Length - 1 && i > 0) break;
          byte[] encoded = chain[i].uY();
          if (encoded != null && encoded.Length > 0) {
            list.Qb(encoded.Length);
            list.n(encoded);
            // Each TLS 1.3 entry is followed by an empty 2-byte extension block.
            if (isTls13) {
              int extensionsLength = 0;
              list.QU(extensionsLength);
            }
          }
        }

        message.Qb(list.G());
        message.d(list.m(), 0, list.G());
      }

      SendHandshake(message);
      LogStatus("Certificate sent to peer");
    }

    /// <summary>
    /// Kind 2 sends RSA parameters only when the context's v() is true, kinds 5 to 10 send DH, and
    /// 11, 12 and 15 send ECDH. All other kinds send nothing.
    /// </summary>
    private void SendServerKeyExchange() {
      switch (handshakeContext.bdi.Engine.e()) {
      case 2: {
        if (handshakeContext.v()) {
          SendRsaKeyExchange();
        }
        break;
      }
      case 5:
      case 6:
      case 7:
      case 8:
      case 9:
      case 10: {
        SendDhKeyExchange();
        break;
      }
      case 11:
      case 12:
      case 15: {
        SendEcdhKeyExchange();
        break;
      }
      default:
        break;
      }
    }

    /// <summary>
    /// Sends the RSA key from TlsContext.iE() as modulus and exponent, stores it in the context,
    /// and signs randoms plus parameters.
    /// </summary>
    private void SendRsaKeyExchange() {
      RSAParameters certParams = TlsContext.iE();
      byte[] modulus = TlsContext.r(certParams.Modulus);
      byte[] exponent = TlsContext.r(certParams.Exponent);

      handshakeContext.s(certParams);
      SshDataBuffer parameters = new SshDataBuffer(modulus.Length + exponent.Length + 4);
      parameters.QU(modulus.Length);
      parameters.n(modulus);
      parameters.QU(exponent.Length);
      parameters.n(exponent);

      byte[] data = parameters.y();
      SshDataBuffer message = CreateHandshakeHeader(12);
      message.n(data);

      // With y(), the hash follows bde (1 gives SHA256, 2 gives SHA384, otherwise SHA1), and
      // BuildSigAlgs encodes the matching pair.
      bool isTls12Hash = handshakeContext.bdi.Engine.mj();
      string hashAlg = isTls12Hash ? "MD5SHA1" : "SHA1";
      if (handshakeContext.y()) {
        string algorithm = "sha1";
        if (isTls12Hash && handshakeContext.bde == 1) {
          algorithm = "sha256";
          hashAlg = "SHA256";
        }
        if (isTls12Hash && handshakeContext.bde == 2) {
          algorithm = "sha384";
          hashAlg = "SHA384";
        }
        message.n(BuildSigAlgs(algorithm + (isTls12Hash ? "-rsa" : "-dsa")));
      }

      byte[] signature = SignKeyExchange(data, hashAlg);
      message.QU(signature.Length);
      message.n(signature);

      SendHandshake(message);
      LogStatus("ServerKeyExchange message with ephemeral RSA keys sent");
    }

    /// <summary>
    /// Creates server DH parameters of dhKeyBits, passing the suite's mW() to ConfigureGroup. It
    /// sends prime, generator and public value, signed unless Engine.mS() is true, and keeps the
    /// agreement for the client's reply.
    /// </summary>
    private void SendDhKeyExchange() {
      KeyAgreement agreement = KeyAgreement.CreateServer();
      agreement.ConfigureGroup(handshakeContext.bdi.Engine.mW(), dhKeyBits, false);
      byte[] prime = TlsContext.r(agreement.GetPrime());
      byte[] generator = agreement.GetGenerator();
      byte[] publicValue = TlsContext.r(agreement.ReadPublicValue());

      SshDataBuffer parameters = new SshDataBuffer(prime.Length + generator.Length + publicValue.Length + 6);
      parameters.QU(prime.Length);
      parameters.n(prime);
      parameters.QU(generator.Length);
      parameters.n(generator);
      parameters.QU(publicValue.Length);
      parameters.n(publicValue);

      byte[] data = parameters.y();
      SshDataBuffer message = CreateHandshakeHeader(12);
      message.n(data);
      if (!(handshakeContext.bdi.Engine.mS())) {
        bool isTls12Hash = handshakeContext.bdi.Engine.mj();
        string hashAlg = isTls12Hash ? "MD5SHA1" : "SHA1";
        if (handshakeContext.y()) {
          string algorithm = "sha1";
          if (isTls12Hash && handshakeContext.bde == 1) {
            algorithm = "sha256";
            hashAlg = "SHA256";
          }
          if (isTls12Hash && handshakeContext.bde == 2) {
            algorithm = "sha384";
            hashAlg = "SHA384";
          }
          message.n(BuildSigAlgs(algorithm + (isTls12Hash ? "-rsa" : "-dsa")));
        }

        byte[] signature = SignKeyExchange(data, hashAlg);
        message.QU(signature.Length);
        message.n(signature);
      }

      handshakeContext.bdh = agreement;
      SendHandshake(message);

      LogStatus("ServerKeyExchange message with Diffie-Hellman keys sent");
    }

    /// <summary>
    /// Sends curve type 3, the 2-byte curve id and our point from the agreement set up in
    /// ProcessClientHello, signed unless Engine.mS() is true.
    /// </summary>
    private void SendEcdhKeyExchange() {
      EcdhAgreement agreement = (EcdhAgreement)handshakeContext.bdh;
      agreement.LoadPublicPoint();

      byte[] publicValue = agreement.ReadPublicValue();
      SshDataBuffer parameters = new SshDataBuffer();
      parameters.QQ(3);
      parameters.QU(agreement.GetCurveId());
      parameters.QQ(publicValue.Length);
      parameters.n(publicValue);

      byte[] data = parameters.y();
      SshDataBuffer message = CreateHandshakeHeader(12);
      message.n(data);

      if (!(handshakeContext.bdi.Engine.mS())) {
        string hashAlg = "MD5SHA1";
        // With y(), the hash id follows bde (4, 5 or 2), and the signature id is 3 for kind 11 and
        // 1 otherwise.
        if (handshakeContext.y()) {
          int hashId, signatureId;
          if (handshakeContext.bde == 1) {
            hashId = 4;
            hashAlg = "sha256";
          } else if (handshakeContext.bde == 2) {
            hashId = 5;
            hashAlg = "sha384";
          } else {
            hashId = 2;
            hashAlg = "sha1";
          }
          if (handshakeContext.bdi.Engine.e() == 11) {
            signatureId = 3;
          } else {
            signatureId = 1;
          }
          message.QQ(hashId);
          message.QQ(signatureId);
        }

        byte[] signature = SignKeyExchange(data, hashAlg);
        message.QU(signature.Length);
        message.n(signature);
      }
      SendHandshake(message);

      LogStatus("ServerKeyExchange message with Elliptic Curve Diffie-Hellman keys sent");
    }

    /// <summary>
    /// Dispatches on the write state's key-exchange kind. All three paths set the master secret, so
    /// record keys are derived right after.
    /// </summary>
    private void SendClientKeyExchange() {
      switch (handshakeContext.bdj.Engine.e()) {
      case 1:
      case 2: {
        SendRsaClientKeyExchange();
        break;
      }
      case 11:
      case 12:
      case 13:
      case 14:
      case 15: {
        SendEcdhClientKeyExchange();
        break;
      }
      default: {
        SendDhClientKeyExchange();
        break;
      }
      }
      DeriveKeys(handshakeContext);
    }

    /// <summary>
    /// 48 random bytes whose first two are our offered version bcy; e.g. 0x0303 gives 03 03. The
    /// master secret is made before o() encrypts the secret into the message.
    /// </summary>
    private void SendRsaClientKeyExchange() {
      byte[] preMasterSecret = CryptoHelper.n(48);
      preMasterSecret[0] = (byte)(handshakeContext.bcy >> 8);
      preMasterSecret[1] = (byte)(handshakeContext.bcy & 255);
      GenerateMasterSecret(preMasterSecret);
      SshDataBuffer message = CreateHandshakeHeader(16);
      handshakeContext.o(preMasterSecret, message);
      SendHandshake(message);

      LogStatus("ClientKeyExchange message with encrypted pre-master-secret sent");

      Clear(preMasterSecret);
    }

    /// <summary>
    /// Regenerate() is called before the public value is read, then the shared secret becomes the
    /// master secret and is zeroed.
    /// </summary>
    private void SendEcdhClientKeyExchange() {
      handshakeContext.bdh.Regenerate();
      byte[] publicValue = handshakeContext.bdh.ReadPublicValue();

      int length = publicValue.Length;
      SshDataBuffer message = CreateHandshakeHeader(16);
      message.QQ(length);
      message.n(publicValue);
      SendHandshake(message);

      LogStatus("ClientKeyExchange message with Elliptic Curve Diffie-Hellman public key sent");
      byte[] sharedSecret = handshakeContext.bdh.GetSharedSecret();
      GenerateMasterSecret(sharedSecret);
      Clear(sharedSecret);
    }

    /// <summary>
    /// A public value of odd length has its first byte left out; e.g. 129 bytes are sent as 128.
    /// </summary>
    private void SendDhClientKeyExchange() {
      handshakeContext.bdh.Regenerate();
      byte[] publicValue = handshakeContext.bdh.GetPublicValue();

      SshDataBuffer message = CreateHandshakeHeader(16);
      if ((publicValue.Length & 1) != 0) {
        message.QU(publicValue.Length - 1);
        message.d(publicValue, 1, publicValue.Length - 1);
      } else {
        message.QU(publicValue.Length);
        message.n(publicValue);
      }
      SendHandshake(message);

      LogStatus("ClientKeyExchange message with Diffie-Hellman public key sent");

      byte[] sharedSecret = handshakeContext.bdh.GetSharedSecret();
      GenerateMasterSecret(TlsContext.r(sharedSecret));
      Clear(sharedSecret);
    }

    /// <summary>
    /// Signs the transcript so far, and is skipped without a certificate. With i() the signed value
    /// is ComputeSsl3Verify, with q() m(messages, true), otherwise the context's D hash for RSA
    /// keys or SHA1 for others.
    /// </summary>
    private void SendCertificateVerify() {
      if (certificate == null) return;

      SshDataBuffer message = CreateHandshakeHeader(15);
      byte[] messages = GetHandshakeMessages();
      LogHexDump("Calc certificate verify, hsMessages:", messages);
      byte[] toSign = null;

      if (handshakeContext.i()) {
        toSign = ComputeSsl3Verify((byte[])null, handshakeContext.bda, messages);
      } else {
        if (handshakeContext.q()) {
          toSign = handshakeContext.m(messages, true);
        } else {
          toSign = (handshakeContext.bdf.ur() == 1) ? handshakeContext.D(messages) : CryptoHelper.E("SHA1").ComputeHash(messages);
        }
      }

      LogHexDump("Calc certificate verify, toVerify:", toSign);

      byte[] signature = handshakeContext.t(toSign);
      LogHexDump("Calc certificate verify, signature:", signature);
      
      // y() adds a hash and signature pair chosen like the key-exchange hash, while q() adds our
      // scheme bdq.
      if (handshakeContext.y()) {
        bool isRsa = handshakeContext.bdf.ur() == 1;
        string hashAlg = "sha1";

        if (isRsa && handshakeContext.bde == 1)
          hashAlg = "sha256";
        if (isRsa && handshakeContext.bde == 2)
          hashAlg = "sha384";

        message.n(BuildSigAlgs(hashAlg + (isRsa ? "-rsa" : "-dsa")));
      } else if (handshakeContext.q()) {
        message.QU(handshakeContext.bdq);
      }

      message.QU(signature.Length);
      message.n(signature);

      SendHandshake(message);
    }

    /// <summary>
    /// Computes Finished data over the current transcript. With i() it uses ComputeSsl3Verify with
    /// the label. With q() the transcript hash goes to the W() of the suite that v(isSender) picks.
    /// Otherwise activeContext.k combines master secret, label and hash to the suite's mV() length.
    /// </summary>
    private byte[] ComputeVerifyData(TlsContext context, byte[] label, bool isSender) {
      byte[] masterSecret = context.bda;
      byte[] messages = GetHandshakeMessages();
      LogHexDump("masterSecret", masterSecret);
      LogHexDump("data for hsMessages", messages);

      if (context.i()) {
        return ComputeSsl3Verify(label, masterSecret, messages);
      } else {
        if (context.q()) {
          byte[] transcriptHash = context.D(messages);
          LogHexDump("hash", transcriptHash);
          CipherSuiteComparer suite = context.v(isSender);
          LogHexDump("cipher hmac base key", suite.mL());
          return suite.W(transcriptHash);
        } else {
          byte[] transcriptHash = context.D(messages);
          CipherSuiteComparer suite = context.bdj.Engine;
          if (suite == null) suite = context.bdi.Engine;
          // The write engine is preferred, with the read engine used when no write engine is set.
          return activeContext.k(masterSecret, label, transcriptHash, suite.mV());
        }
      }
    }

    /// <summary>
    /// Returns the MD5 result followed by the SHA1 result. Each is an outer hash of master secret,
    /// pad and an inner hash of transcript, label and master secret followed by a second pad.
    /// </summary>
    private byte[] ComputeSsl3Verify(byte[] label, byte[] masterSecret, byte[] handshakeData) {
      System.Security.Cryptography.HashAlgorithm md5 = CryptoHelper.E("MD5");
      System.Security.Cryptography.HashAlgorithm sha1 = CryptoHelper.E("SHA1");

      SshDataBuffer input = new SshDataBuffer();
      input.n(handshakeData);
      if (label != null) {
        input.n(label);
      }
      input.n(masterSecret);
      byte[] md5Hash = HashOuter(md5, masterSecret, CipherSuiteComparer.l, HashInner(md5, input.y(), CipherSuiteComparer.V));
      byte[] sha1Hash = HashOuter(sha1, masterSecret, CipherSuiteComparer.X, HashInner(sha1, input.y(), CipherSuiteComparer.N));

      return SslConstants.D(md5Hash, sha1Hash);
    }
    
    /// <summary>
    /// Stores the master secret in bda. When L() is true, the seed starts with a label; otherwise
    /// it is the two randoms alone. Both paths ask handshakeContext.IN for 48 bytes.
    /// </summary>
    private void GenerateMasterSecret(byte[] preMasterSecret) {
      LogHexDump("pre-master-secret", preMasterSecret);

      handshakeContext.bda = handshakeContext.L() ? DeriveTlsMasterSecret(preMasterSecret) : DeriveSsl3MasterSecret(preMasterSecret);

      LogHexDump("master-secret", handshakeContext.bda);
      LogStatus("Master Secret Key generated");
    }

    private byte[] DeriveTlsMasterSecret(byte[] preMasterSecret) {
      byte[] label = SslConstants.bcl;
      byte[] clientRandom = handshakeContext.bdb;
      LogHexDump("client-random", clientRandom);
      byte[] serverRandom = handshakeContext.bdc;
      LogHexDump("server-random", serverRandom);

      byte[] seed = SslConstants.y(label, clientRandom, serverRandom);
      return handshakeContext.IN(preMasterSecret, seed, 48);
    }

    private byte[] DeriveSsl3MasterSecret(byte[] preMasterSecret) {
      byte[] clientRandom = handshakeContext.bdb;
      LogHexDump("client-random", clientRandom);
      byte[] serverRandom = handshakeContext.bdc;
      LogHexDump("server-random", serverRandom);

      byte[] seed = SslConstants.D(clientRandom, serverRandom);
      return handshakeContext.IN(preMasterSecret, seed, 48);
    }

    /// <summary>
    /// Initialize resets the shared hash object, so one instance can be reused between calls.
    /// </summary>
    private byte[] HashInner(System.Security.Cryptography.HashAlgorithm hash, byte[] data, byte[] pad) {
      hash.Initialize();
      hash.TransformBlock(data, 0, data.Length, data, 0);
      hash.TransformFinalBlock(pad, 0, pad.Length);
      return CryptoHelper.p(hash);
    }

    private byte[] HashOuter(System.Security.Cryptography.HashAlgorithm hash, byte[] secret, byte[] pad, byte[] inner) {
      hash.Initialize();
      hash.TransformBlock(secret, 0, secret.Length, secret, 0);
      hash.TransformBlock(pad, 0, pad.Length, pad, 0);
      hash.TransformFinalBlock(inner, 0, inner.Length);
      return CryptoHelper.p(hash);
    }

    /// <summary>
    /// A new context for a handshake: version 769, our certificate, and the session id, peer
    /// certificate and master secret of a previous active context. Our random is a time value
    /// divided by 1000 plus 28 more bytes.
    /// </summary>
    private TlsContext CreateContext() {
      TlsContext context = new TlsContext();
      context.bdi.SetEnabled(this.compatibilityMode);
      context.bdj.SetEnabled(this.compatibilityMode);
      context.bcv = this.isClient;

      context.bcx = 769;
      context.bdf = this.certificate;

      // Carrying over the previous context's values lets a renegotiation offer the current
      // session.
      if (this.activeContext != null) {
        context.bcz = this.activeContext.bcz;
        context.bdd = this.activeContext.bdd;
        context.bda = this.activeContext.bda;
      }

      // A stored session for the same host replaces id and master secret, but only when resumption
      // is allowed.
      if (session != null && session.IsValid()) {
        if (allowSessionResume && session.MatchesHostName(serverName)) {
          context.bcz = session.SessionId();
          context.bda = session.MasterSecret();
          LogStatus("Resuming previous SSL session.");
        }
      }

      SshDataBuffer random = new SshDataBuffer();
      random.QI(ArrayUtil.t() / 1000L);
      random.QL(28);

      if (this.isClient) {
        context.bdb = random.y();
      } else {
        context.bdc = random.y();
      }

      return context;
    }

    /// <summary>
    /// Expands the master secret with server random plus client random into a key block. AEAD
    /// suites take two keys of j() bytes and two 4-byte salts. Other suites take two MAC keys of
    /// f(), two keys of j() and two IVs of W() from 256 bytes. Example: a 16-byte key gives
    /// 2*(16+4) = 40 bytes.
    /// </summary>
    private void DeriveKeys(TlsContext context) {
      byte[] masterSecret = context.bda;
      CipherSuiteComparer suite = context.bdi.Engine;
      // The label is empty when i() is true, otherwise SslConstants.p.
      byte[] label = context.i() ? ClientConstants.zh : SslConstants.p;
      byte[] seed = SslConstants.D(context.bdc, context.bdb);

      if (suite.mg()) {
        byte[] keyBlock = context.k(masterSecret, label, seed, 2 * (suite.j() + 4));
        LogHexDump("Key Block", keyBlock);
        SshDataBuffer block = new SshDataBuffer(keyBlock);
        byte[] clientKey = block.Qp(suite.j());
        byte[] serverKey = block.Qp(suite.j());
        byte[] clientSalt = block.Qp(4);
        byte[] serverSalt = block.Qp(4);

        context.v(clientKey, ClientConstants.zh);
        context.s(serverKey, ClientConstants.zh);
        context.D(clientSalt, serverSalt);
      } else {
        byte[] keyBlock = context.k(masterSecret, label, seed, 256);
        LogHexDump("Key Block", keyBlock);
        SshDataBuffer block = new SshDataBuffer(keyBlock);
        byte[] clientMacKey = block.Qp(suite.f());
        LogHexDump("Client MAC Key", clientMacKey);
        byte[] serverMacKey = block.Qp(suite.f());
        LogHexDump("Server MAC Key", serverMacKey);
        byte[] clientKey = block.Qp(suite.j());
        byte[] serverKey = block.Qp(suite.j());

        // When mW() is true, the keys are shortened to x() bytes with their own labels, and the
        // IVs come from a separate block over client random plus server random.
        if (suite.mW()) {
          seed = SslConstants.D(context.bdb, context.bdc);
          clientKey = context.k(clientKey, SslConstants.bcm, seed, suite.x());
          serverKey = context.k(serverKey, SslConstants.x, seed, suite.x());
          block = new SshDataBuffer(context.k(ClientConstants.zh, SslConstants.F, seed, 2 * suite.W()));
        }
        byte[] clientIv = block.Qp(suite.W());
        byte[] serverIv = block.Qp(suite.W());
        LogHexDump("Client Encryption Key", clientKey);
        LogHexDump("Server Encryption Key", serverKey);
        LogHexDump("Client IV", clientIv);
        LogHexDump("server IV", serverIv);
        context.e(clientMacKey, serverMacKey);
        context.v(clientKey, clientIv);
        context.s(serverKey, serverIv);
      }
    }

    /// <summary>
    /// Each exact version needs its own flag.
    /// </summary>
    private bool IsVersionEnabled(short version) {
      if (version == 768 && IsSsl3Enabled()) {
        return true;
      }
      if (version == 769 && IsTls10Enabled()) {
        return true;
      }
      if (version == 770 && IsTls11Enabled()) {
        return true;
      }
      if (version == 771 && IsTls12Enabled()) {
        return true;
      }

      // With TLS 1.3 enabled, 771 and any version TlsContext.e accepts are allowed regardless of
      // their own flags.
      if (IsTls13Enabled()) {
        return TlsContext.e((int)version) || version == 771;
      }
      return false;
    }

    /// <summary>
    /// Converts each received certificate to PEM and runs CertificateFactory.h with the CRL
    /// settings and flags. A client also checks the server name unless bit 31 is set, and passes
    /// its signature algorithms when y(). Result 280 throws at once; other failures are reported,
    /// then the authentication event decides, and rejection sends fatal alert 46.
    /// </summary>
    private bool ValidateCertificate(CsrResult cert, PacketList certificates) {
      string[] certValid = new string[1];
      string[] err = new string[1];

      PacketList pemCerts = new PacketList();

      string chainText = "";
      for (int i = 0; i < certificates.r(); i++) {
        if (chainText.Length > 0)
          chainText += "\r\n";
        pemCerts.Add(StringUtil.Dn(StringUtil.d((byte[])certificates.W(i), "CERTIFICATE")));
        chainText += (string)(pemCerts.W(i));
      }
      uint result = CertificateFactory.h(cert, pemCerts, crlLocation, crlUrl, validationFlags,
          (isClient && ((validationFlags & 2147483648L) == 0L)) ? serverName : "", isClient && handshakeContext.y() ? signatureAlgorithms : "", certValid, err, checkRevocation);
      if (checkRevocation && (result == SslConstants.bco))
      {
        LogStatus("CRL check OK.");
      }

      if (!(StringUtil.Dz(certValid[0]))) {
        FireError(280, certValid[0]);
      }
      if (result == 280u) {
        LogStatus(err[0]);
        throw new PgpException(280, err[0]);
      }

      string peer = isClient ? "Server" : "Client";
      if (result != SslConstants.bco) {
        string text = "Error verifying " + peer + " certificate: " +
          StringUtil.c(result, 4, true) + " " + err[0];
        LogStatus(text);
        FireError(280, text);
      }

      // A passing result can still be rejected by the event handler, and a failing one accepted.
      bool accepted = false;
      if (isClient) {
        accepted = FireServerAuthentication(StringUtil.DG(chainText), cert, result, err[0]);
      }
      else {
        accepted = FireClientAuthentication(StringUtil.DG(chainText), cert, result, err[0]);
      }
      if (!(accepted)) {
        SendAlert(2, 46);
        LogStatus(peer + " certificate validation failed. Aborting connection...");
        throw new PgpException(280, peer + " certificate validation failed. Connection aborted.");
      }
      return accepted;
    }

    private void AppendMac(byte[] message, SshDataBuffer target, long sequence, byte contentType) {
      byte[] mac = ComputeMac(activeContext.bdj, message, 0, message.Length, sequence, contentType);
      target.n(mac);
    }

    /// <summary>
    /// When L() is true, the TLS form over sequence, type, version, length and data is used;
    /// otherwise the form with pads.
    /// </summary>
    private byte[] ComputeMac(CipherState cipherState, byte[] data, int offset, int length, long sequenceNumber, byte contentType) {
      if (activeContext.L()) {
        return ComputeTlsMac(cipherState, data, offset, length, sequenceNumber, contentType);
      }
      return ComputeSsl3Mac(cipherState, data, offset, length, sequenceNumber, contentType);
    }

    /// <summary>
    /// Input is 8-byte sequence, type, version, 2-byte length and data, i.e. 13 + length bytes,
    /// MAC'ed by the engine's W().
    /// </summary>
    private byte[] ComputeTlsMac(CipherState cipherState, byte[] data, int offset, int length, long sequenceNumber, byte contentType)
    {
      SshDataBuffer input = new SshDataBuffer(13 + length);
      input.Qe(sequenceNumber);
      input.QO(contentType);
      input.QT(activeContext.bcx);
      input.QU(length);
      input.d(data, offset, length);

      return cipherState.Engine.W(input.y());
    }
    
    /// <summary>
    /// Computes hash(key + mQ() + hash(key + mp() + sequence + type + length + data)) with the
    /// suite's hash.
    /// </summary>
    private byte[] ComputeSsl3Mac(CipherState cipherState, byte[] data, int offset, int length, long sequenceNumber, byte contentType)
    {
      CipherSuiteComparer suite = cipherState.Engine;
      byte[] macKey = suite.mL();
      byte[] pad1 = suite.mp();

      SshDataBuffer input = new SshDataBuffer(macKey.Length + 8 + 1 + 2 + length + pad1.Length);
      input.n(macKey);
      input.n(pad1);
      input.Qe(sequenceNumber);
      input.QO(contentType);
      input.QU(length);
      input.d(data, offset, length);

      string hashName = suite.mh();
      byte[] innerHash = Hash(hashName, input.y());
      byte[] outer = SslConstants.y(macKey, suite.mQ(), innerHash);

      return Hash(hashName, outer);
    }

    private static byte[] Hash(string hashName, byte[] data) {
      System.Security.Cryptography.HashAlgorithm hash = CryptoHelper.E(hashName);
      return hash.ComputeHash(data);
    }
    
    /// <summary>
    /// Hashes client random, server random and the exact parameter bytes, then reads a
    /// 2-byte-length signature and checks it with the context's p(). On failure it sends alert 40
    /// at level 1 and throws.
    /// </summary>
    private void VerifyKeyExchangeSignature(byte[] parameters, SshDataBuffer message, string hashAlg, bool usePss) {
      byte[] data = SslConstants.y(handshakeContext.bdb, handshakeContext.bdc, parameters);
      System.Security.Cryptography.HashAlgorithm hash = GetHashAlgorithm(hashAlg);
      data = hash.ComputeHash(data);

      byte[] signature = message.Qp(message.f());

      if (handshakeContext.p(data, signature, hashAlg, usePss) == false) {
        SendAlert(1, 40);
        throw new PgpException(276, "Failed to verify key exchange signature");
      }
    }

    /// <summary>
    /// Same input as VerifyKeyExchangeSignature, hashed and then signed by the context's t().
    /// </summary>
    private byte[] SignKeyExchange(byte[] parameters, string hashAlg) {
      byte[] data = SslConstants.y(handshakeContext.bdb, handshakeContext.bdc, parameters);
      data = GetHashAlgorithm(hashAlg).ComputeHash(data);
      return handshakeContext.t(data);
    }

    private byte[] CreateSessionId() {
      return CryptoHelper.n(32);
    }

    /// <summary>
    /// Zeroes secret material in place once it has been used.
    /// </summary>
    private void Clear(byte[] key) {
      for (int i = 0; i < key.Length; i++) {
        key[i] = 0;
      }
    }

    private void CacheSession(SessionEntry entry) {
      if (this.sessionCache != null) {
        this.sessionCache.AddSession(entry);
      }
    }

    /// <summary>
    /// Without a cache, no session is found and the handshake is a full one.
    /// </summary>
    private SessionEntry LookupSession(byte[] sessionId) {
      if (sessionCache != null) {
        return sessionCache.FindSession(sessionId);
      }
      return null;
    }

    /// <summary>
    /// TLS 1.3 also returns 771; TLS 1.3 itself is offered and found through extension 43.
    /// </summary>
    private short GetHighestVersion() {
      if (IsTls12Enabled() || IsTls13Enabled())
        return 771;
      if (IsTls11Enabled())
        return 770;
      if (IsTls10Enabled())
        return 769;
      if (IsSsl3Enabled())
        return 768;
      throw new PgpException(278, "No supported protocol versions enabled");
    }

    private short GetLowestVersion() {
      if (IsSsl3Enabled())
        return 768;
      if (IsTls10Enabled())
        return 769;
      if (IsTls11Enabled())
        return 770;
      if (IsTls12Enabled() || IsTls13Enabled())
        return 771;
      throw new PgpException(278, "No supported protocol versions enabled");
    }

    private string VersionName(short version) {
      switch ((int)version) {
      case 768:
        return "SSL3.0";
      case 769:
        return "TLS1.0";
      case 770:
        return "TLS1.1";
      case 771:
        return "TLS1.2";
      case 772:
        return "TLS1.3";
      default:
        return "Unknown SSL/TLS version";
      }
    }

    /// <summary>
    /// Caps the client's version at 0x0303 and steps it down past disabled versions. Example:
    /// 0x0303 with only TLS 1.0 enabled becomes 0x0301. Below 0x0300 fails. 0x0300 with SSL 3 off,
    /// or any result under the lowest enabled version, sends alert 40 and throws.
    /// </summary>
    private short NegotiateVersion(short version) {
      if (version < 0x300) {
        throw new PgpException(278, "SSL 2.0 not supported");
      }
      if (version > 0x303) {
        version = 0x303;
      }
      if (version > 0x302 && !IsTls12Enabled() && !IsTls13Enabled()) {
        version = 0x302;
      }
      if (version > 0x301 && !IsTls11Enabled() && !IsTls12Enabled() && !IsTls13Enabled()) {
        version = 0x301;
      }
      if (version > 0x300 && !IsTls10Enabled() && !IsTls11Enabled() && !IsTls12Enabled() && !IsTls13Enabled()) {
        version = 0x300;
      }
      if (version == 0x300 && !IsSsl3Enabled()) {
        this.SendAlert(2, 40);
        throw new PgpException(276, "Client wants SSL3 protocol and it's disabled, or both SSL3 and TLS1 are disabled");
      }

      if (version < GetLowestVersion()) {
        this.SendAlert(2, 40);
        throw new PgpException(276, "Client wants " + VersionName(version) + " protocol, but the lowest enabled protocol is " + (VersionName(GetLowestVersion())));
      }
      return version;
    }

    /// <summary>
    /// Returns false for null, empty or text that IPAddress.Parse accepts, and true for anything
    /// else. BuildClientExtensions writes the server-name extension only on true.
    /// </summary>
    internal static bool IsIpAddress(string hostStr) {
      if ((hostStr == null) || (hostStr.Length == 0))
        return false;

      try {
        System.Net.IPAddress.Parse(hostStr);
        return false;
      } catch
      {
        return true;
      }
    }

    /// <summary>
    /// Turns hash-signature pairs into 2-byte entries; e.g. "sha256-rsa,sha1-dsa" gives 04 01 02
    /// 02. Entries without exactly two parts, or with an unknown name, are dropped.
    /// </summary>
    internal static byte[] BuildSigAlgs(string sigAlgsStr) {
      string[] entries = StringUtil.p(sigAlgsStr, ",", true, true);
      ByteBuffer buffer = new ByteBuffer();
      for (int i = 0; i < entries.Length; i++) {
        string[] parts = StringUtil.p(entries[i], "-", true, true);
        if (parts.Length == 2) {
          int hashId = -1;
          int signatureId = -1;
          string lowerHash = parts[0].Trim().ToLower();
          string lowerSig = parts[1].Trim().ToLower();
          if (lowerHash.Equals("none")) hashId = 0;
          else
            if (lowerHash.Equals("md5")) hashId = 1;
          else
            if (lowerHash.Equals("sha1")) hashId = 2;
          else
            if (lowerHash.Equals("sha224")) hashId = 3;
          else
            if (lowerHash.Equals("sha256")) hashId = 4;
          else
            if (lowerHash.Equals("sha384")) hashId = 5;
          else
            if (lowerHash.Equals("sha512")) hashId = 6;
          else
            if (lowerHash.Equals("all")) hashId = 255;
          if (lowerSig.Equals("anonymous")) signatureId = 0;
          else
            if (lowerSig.Equals("rsa")) signatureId = 1;
          else
            if (lowerSig.Equals("dsa")) signatureId = 2;
          else
            if (lowerSig.Equals("ecdsa")) signatureId = 3;
          else
            if (lowerSig.Equals("all")) signatureId = 255;
          if (hashId >= 0 && signatureId >= 0) {
            buffer.o(new byte[] { (byte)hashId, (byte)signatureId });
          }
        }
      }
      return buffer.t();
    }

    /// <summary>
    /// Maps the high byte of a scheme to a hash name; e.g. 0x0603 gives SHA512. Zero, 255 and
    /// unknown bytes give "", which makes ProcessCertificateVerify use its key-type defaults.
    /// </summary>
    internal static string GetHashName(int schemeId) {
      int hashId = (schemeId & 65280) >> 8;

      if (hashId == 0)
        return "";
      if (hashId == 1)
        return "MD5";
      if (hashId == 2)
        return "SHA1";
      if (hashId == 3)
        return "SHA224";
      if (hashId == 4)
        return "SHA256";
      if (hashId == 5)
        return "SHA384";
      if (hashId == 6)
        return "SHA512";
      if (hashId == 255)
        return "";
      return "";
    }

    /// <summary>
    /// One line per suite, named by CipherSuiteComparer.L, separated by semicolons.
    /// </summary>
    internal static string DescribeCipherSuites(int[] cipherSuites) {
      TextAccumulator text = new TextAccumulator();
      text.II("Cipher Suites:\r\n    ");
      for (int i = 0; i < cipherSuites.Length; i++) {
        if (i > 0) {
          text.II(";\r\n    ");
        }
        text.II(CipherSuiteComparer.L(cipherSuites[i]));
      }
      return text.r();
    }

    internal static string DescribeVersion(int selectedVersion) {
      TextAccumulator text = new TextAccumulator();
      text.II("Selected TLS Version: ");
      switch (selectedVersion) {
      case 0x303:
        text.II("TLS1.2");
        break;
      case 0x302:
        text.II("TLS1.1");
        break;
      case 0x301:
        text.II("TLS1.0");
        break;
      case 0x300:
        text.II("SSL3.0");
        break;
      // 772, or any value TlsContext.e accepts, prints as TLS1.3.
      default:
        if (TlsContext.e((int)(short)(selectedVersion & 65535)))
          text.II("TLS1.3");
        else
          text.II("Unknown (" + selectedVersion + ")");
        break;
      }
      return text.r();
    }

    internal string DescribeEnabledVersions() {
      TextAccumulator text = new TextAccumulator();
      text.II("Enabling TLS versions: ");
      if (IsTls13Enabled()) text.II("TLS1.3 ");
      if (IsTls12Enabled()) text.II("TLS1.2 ");
      if (IsTls11Enabled()) text.II("TLS1.1 ");
      if (IsTls10Enabled()) text.II("TLS1.0 ");
      if (IsSsl3Enabled()) text.II("SSL3.0");

      return text.r();
    }   

    internal void LogDebug(string str) {
      if (!verboseLogging) return;
      LogStatus("==" + str);
    }
 
    /// <summary>
    /// Prints 16 bytes per line as hex followed by printable ASCII, with dots for other bytes. A
    /// short last line is padded so the ASCII column lines up; e.g. 3 bytes get 13 three-space
    /// gaps.
    /// </summary>
    internal void LogHexDump(string str, byte[] buf)
    {
      if (verboseLogging == false) return;

      string dump = "==" + str + "==(" + buf.Length + " bytes)\r\n";

      string hex = "0123456789ABCDEF";
      string ascii = "";

      for (int i = 0; i < buf.Length; i++)
      {
        dump += hex[(buf[i] & 0xff) >> 4].ToString() + hex[buf[i] & 0x0f] + " ";
        if ((buf[i] < 32) || (buf[i] > 126))
        {
          ascii += '.';
        }
        else
        {
          ascii += (char)buf[i];
        }
        if ((i + 1) % 16 == 0)
        {
          dump += "    " + ascii + "\r\n";
          ascii = "";
        }
      }

      if (ascii.Length > 0)
      {
        for (int i = 0; i < 16 - ascii.Length; i++)
        {
          dump += "   ";
        }
        dump += "    " + ascii;
      }

      LogStatus(dump);
    }

    /// <summary>
    /// Names the record by its content type and, for handshake records, by the message type at byte
    /// 5. When rest is given, it is dumped first, its size is reported, and the plaintext follows.
    /// </summary>
    internal void LogRecord(SshDataBuffer record, SshDataBuffer rest, bool isOutgoing) {
      if (traceLogging == false) return;

      byte[] source = record.y();
      byte[] restBuf = rest != null ? rest.y() : ClientConstants.zh;
      ByteBuffer2 text = new ByteBuffer2();
      ByteBuffer2 description = new ByteBuffer2();

      int contentType = source[0];
      if (contentType == 22)
      {
        int messageType = source[5];
        switch (messageType)
        {
          case 1:  description.W("Handshake Protocol: Client Hello"); break;
          case 2:  description.W("Handshake Protocol: Server Hello"); break;
          case 11: description.W("Handshake Protocol: Certificate"); break;
          case 12: description.W("Handshake Protocol: Server Key Exchange"); break;
          case 13: description.W("Handshake Protocol: Certificate Request"); break;
          case 15: description.W("Handshake Protocol: Certificate Verify"); break;
          case 14: description.W("Handshake Protocol: Server Hello Done"); break;
          case 16: description.W("Handshake Protocol: Client Key Exchange"); break;
          case 20: description.W("Handshake Protocol: Finished"); break;
          case 0:  description.W("Handshake Protocol: Hello Request"); break;
          case 6:  description.W("Handshake Protocol: Hello Retry Request"); break;
          case 4:  description.W("Handshake Protocol: New Session Ticket"); break;
          case 8:  description.W("Handshake Protocol: Encrypted Extensions"); break;
          default: description.H("Handshake Protocol: Unknown (%d)", new object[] { messageType }); break;
        }
      }
      else if (contentType == 20)
      {
        description.W("ChangeCipherSpecProtocol: ChangeCipherSpec");
      }
      else if (contentType == 21)
      {
        description.W("Alert");
      }
      else if (contentType == 23)
      {
        description.W("Application Data Protocol: Application Data");
      }
      else
      {
        description.H("Unknown SSL Content Type (%d)", new object[] { contentType });
      }

      text.H("[TLS] %s %s (%d bytes)\r\n", new object[] { isOutgoing ? "Outgoing" : "Incoming", description.r(), restBuf.Length > 0 ? restBuf.Length : source.Length });

      if (rest != null)
      {
        text.LU(restBuf);
        text.A("\r\n-----Decrypted (%d bytes)-----\r\n", new object[] { source.Length });
      }
      text.LU(source);

      LogStatus(text.r());
    }

    /// <summary>
    /// These group ids use an EC agreement object; all others use finite-field DH.
    /// </summary>
    public static bool IsEcdhGroup(int namedGroup) {
      switch (namedGroup) {
        case 23:
        case 24:
        case 25:
        case 29:
        case 30:
          return true;
      }
      return false;
    }

    /// <summary>
    /// Returns the trimmed text, or "" for null or blank input. Any entry that is not a
    /// hash-signature pair from the accepted names throws error 202.
    /// </summary>
    public static string ValidateTls12SigAlgs(string sigAlgsStr)
    {
      if (sigAlgsStr == null) return "";
      sigAlgsStr = sigAlgsStr.Trim();
      if (sigAlgsStr.Length == 0) return "";

      string[] entries = StringUtil.p(sigAlgsStr, ",", true, false);
      for (int i = 0; i < entries.Length; i++)
      {
        string[] parts = StringUtil.p(entries[i], "-", true, false);
        if (parts.Length == 2)
        {
          string lowerHash = parts[0].Trim().ToLower();
          string lowerSig = parts[1].Trim().ToLower();
          if (!((lowerHash.Equals("none") ||
            lowerHash.Equals("md5") ||
            lowerHash.Equals("sha1") ||
            lowerHash.Equals("sha224") ||
            lowerHash.Equals("sha256") ||
            lowerHash.Equals("sha384") ||
            lowerHash.Equals("sha512") ||
            lowerHash.Equals("all")) &&
            (lowerSig.Equals("anonymous") ||
            lowerSig.Equals("rsa") ||
            lowerSig.Equals("dsa") ||
            lowerSig.Equals("ecdsa") ||
            lowerSig.Equals("all"))))
          {
            throw new PgpException(202, "Invalid TLS12SignatureAlgorithms value '" + entries[i] + "'.");
          }
        }
        else
        {
          throw new PgpException(202, "Invalid TLS12SignatureAlgorithms value '" + entries[i] + "'.");
        }
      }

      return sigAlgsStr;
    }

    /// <summary>
    /// Each comma-separated entry must occur within the accepted list text. Returns the trimmed
    /// text, or "" for null or blank input.
    /// </summary>
    public static string ValidateTls13SigAlgs(string sigAlgsStr)
    {
      if (sigAlgsStr == null) return "";
      sigAlgsStr = sigAlgsStr.Trim();
      if (sigAlgsStr.Length == 0) return "";
      const string expectedSigAlgs = "rsa_pss_sha256,rsa_pss_sha384,rsa_pss_sha512,rsa_pkcs1_sha256,rsa_pkcs1_sha384,rsa_pkcs1_sha512,ecdsa_secp256r1_sha256,ecdsa_secp384r1_sha384,ecdsa_secp521r1_sha512,ed25519,ed448";
      string[] entries = StringUtil.p(sigAlgsStr, ",", true, false);
      for (int i = 0; i < entries.Length; i++)
      {
        if (expectedSigAlgs.Contains(entries[i]) == false)
        {
          throw new PgpException(202, "Invalid TLS13SignatureAlgorithms value '" + entries[i] + "'.");
        }
      }

      return sigAlgsStr;
    }

    /// <summary>
    /// The accepted names depend on enableTls13: the full TLS 1.3 list, or only the three secp
    /// curves. Returns the trimmed text, or "" for null or blank input.
    /// </summary>
    public static string ValidateNamedGroups(string supportedGroups, bool enableTls13)
    {
      if (supportedGroups == null) return "";
      supportedGroups = supportedGroups.Trim();
      if (supportedGroups.Length == 0) return "";
      const string expectedNamedGroups = "ecdhe_x25519,ecdhe_x448,ecdhe_secp256r1,ecdhe_secp384r1,ecdhe_secp521r1,ffdhe_2048,ffdhe_3072,ffdhe_4096,ffdhe_6144,ffdhe_8192";
      const string expectedNamedGroupsWithoutTls13 = "ecdhe_secp256r1,ecdhe_secp384r1,ecdhe_secp521r1";

      string[] entries = StringUtil.p(supportedGroups, ",", true, false);
      string expectedGroups;
      if (enableTls13) {
        expectedGroups = expectedNamedGroups;
      } else {
        expectedGroups = expectedNamedGroupsWithoutTls13;
      }
      for (int i = 0; i < entries.Length; i++) {
        if (expectedGroups.Contains(entries[i]) == false) {
          throw new PgpException(202, "Invalid TLSSupportedGroups value '" + entries[i] + "'.");
        }
      }
      return supportedGroups;
    }

    /// <summary>
    /// Decides the hello sent by BeginHandshake, which random CreateContext fills, and which side
    /// answers after Finished.
    /// </summary>
    private bool isClient = true;
    
    /// <summary>
    /// Held by Receive for a whole send, so data from concurrent callers is written one call at a
    /// time.
    /// </summary>
    private object sendLock = new object();
    
    /// <summary>
    /// Guards only the joining of partialRecord with new bytes in Feed.
    /// </summary>
    private object receiveLock = new object();
    
    /// <summary>
    /// Bytes of an incomplete record left over from the previous Feed call.
    /// </summary>
    private byte[] partialRecord = null;

    /// <summary>
    /// activeContext protects records now. handshakeContext holds the handshake in progress and
    /// becomes active at ChangeCipherSpec or TLS 1.3 key derivation.
    /// </summary>
    private TlsContext activeContext = null;
    private TlsContext handshakeContext = null;

    /// <summary>
    /// Handshake progress. 0 means hello sent, 1 pre-1.3 ServerHello read, 2 server waiting, 3
    /// certificate expected, 4 certificate read, 8 Finished expected, 10 done and 20 closed. 30 and
    /// 31 follow a TLS 1.3 ServerHello and EncryptedExtensions.
    /// </summary>
    private int state = 0;
    /// <summary>
    /// Transcript of recorded handshake messages, from the first hello until CompleteHandshake sets
    /// it to null.
    /// </summary>
    private SshDataBuffer handshakeMessages = null;
    
    /// <summary>
    /// Server setting read when sending the certificate request and when checking the client's
    /// Certificate.
    /// </summary>
    private bool requireClientCert = false;
    
    private CsrResult certificate = null;
    private SessionEntry session = null;
    private bool allowSessionResume = true;
    /// <summary>
    /// Only set from outside; ProcessCertificate reads it through IsResumed.
    /// </summary>
    private bool resumed = false;
    /// <summary>
    /// True for a resumed pre-1.3 handshake; it decides which side answers a received Finished.
    /// </summary>
    private bool isAbbreviated = false;
    private SessionCache sessionCache = null;

    /// <summary>
    /// All bits are set by default, so every version from SSL 3 to TLS 1.3 is enabled.
    /// </summary>
    private int protocolFlags = 65535;

    private string serverName = null;
    /// <summary>
    /// Non-null only between BeginBuffering and FlushBuffered.
    /// </summary>
    private SshDataBuffer outputBuffer = null;

    private string cipherFilter = "*";
    /// <summary>
    /// Application bytes the callback has not yet accepted.
    /// </summary>
    private byte[] pendingAppData = null;
    /// <summary>
    /// Start of a handshake message that continues in the next record; ProcessRecord prepends it.
    /// </summary>
    private byte[] partialHandshake = null;
    /// <summary>
    /// Bit 31 clear makes a client pass the server name to certificate validation.
    /// </summary>
    private int validationFlags = 0;
    private bool allowRenegotiation = true;
    
    /// <summary>
    /// Default TLS 1.2 pairs, strongest hash first.
    /// </summary>
    private string signatureAlgorithms = "sha512-ecdsa,sha512-rsa,sha512-dsa,sha384-ecdsa,sha384-rsa,sha384-dsa,sha256-ecdsa,sha256-rsa,sha256-dsa,sha224-ecdsa,sha224-rsa,sha224-dsa,sha1-ecdsa,sha1-rsa,sha1-dsa";

    private string alpnProtocols = "";
    private string negotiatedAlpn = "";
    private bool allowWeakKeys = false;
    private int dhKeyBits = 1024;
    private string namedGroups = "ecdhe_secp256r1,ecdhe_secp384r1,ecdhe_secp521r1";
    private bool compatibilityMode = true;
    private bool verboseLogging = false;
    private bool traceLogging = false;
    private bool checkRevocation = false;

    private string clientCertAlias = "";
    private string crlLocation = "";
    /// <summary>
    /// Set once TLS 1.3 is negotiated; it changes record headers, encryption and message formats.
    /// </summary>
    private bool isTls13 = false;
    /// <summary>
    /// What our ClientHello offered; a TLS 1.3 ServerHello outside these is refused.
    /// </summary>
    private PacketList offeredVersions = new PacketList();
    /// <summary>
    /// Filled by SendClientHello and checked against the TLS 1.3 suite chosen by the server.
    /// </summary>
    private int[] offeredCipherSuites = new int[0];
    private string tls13SignatureAlgorithms = "rsa_pss_sha256,rsa_pss_sha384,rsa_pss_sha512,rsa_pkcs1_sha256,rsa_pkcs1_sha384,rsa_pkcs1_sha512,ecdsa_secp256r1_sha256,ecdsa_secp384r1_sha384,ecdsa_secp521r1_sha512,ed25519,ed448";

    private string tls13Groups = "ecdhe_x25519,ecdhe_x448,ecdhe_secp256r1,ecdhe_secp384r1,ecdhe_secp521r1,ffdhe_2048,ffdhe_3072,ffdhe_4096,ffdhe_6144,ffdhe_8192";
    /// <summary>
    /// Key shares are sent only for these groups, found by substring search.
    /// </summary>
    private string keyShareGroups = "ecdhe_x25519,ecdhe_secp256r1,ecdhe_secp384r1,ffdhe_2048,ffdhe_3072";

    /// <summary>
    /// One agreement per key share sent, cleared on each new hello.
    /// </summary>
    private PacketList keyShares = new PacketList();
    private PacketList offeredGroups = new PacketList();

    /// <summary>
    /// Empty by default, so nothing is appended to the client extensions.
    /// </summary>
    private byte[] extraHelloData = ClientConstants.zh;

    private string crlUrl = "";
    /// <summary>
    /// Our last Finished data; it starts empty.
    /// </summary>
    private byte[] lastFinished = ClientConstants.zh;

    /// <summary>
    /// Set only when the sink is a SecureTcpClient.
    /// </summary>
    protected internal PgpException lastException = null;
    private ApplicationCallback callback = null;
    private ISslNotifier sslEvents = null;
    private ICertificateEvents certEvents = null;

    /// <summary>
    /// When true, records are emitted as built and the read switch happens at Finished.
    /// </summary>
    private bool bypassRecordLayer = false;
    
    private byte[] clientHandshakeSecret = null;
    private byte[] serverHandshakeSecret = null;
    private byte[] clientTrafficSecret = null;
    private byte[] serverTrafficSecret = null;
    /// <summary>
    /// Extension 65445 body from EncryptedExtensions.
    /// </summary>
    private byte[] cookie = null;

    /// <summary>
    /// Bytes for extension 11 in hellos; new int[1] gives a single 0 byte.
    /// </summary>
    public static int[] certificateTypes = new int[1];
  }
}
