/*
 * Manages one TCP client connection from start to finish. It holds connection, line-mode, proxy
 * and SSL settings and starts connects and disconnects through socketConnection. When a proxy is
 * set, it runs the proxy handshake (HTTP CONNECT with Basic, Digest or NTLM/Negotiate, SOCKS4,
 * SOCKS4a or SOCKS5) before the connection counts as open, and then it can negotiate SSL through a
 * platform or an internal provider. Control flows from ConnectInternal into ChangeConnection, then
 * through the socket callbacks OnDisconnected and OnDataReceived, then to OnTunnelEstablished,
 * CompleteConnection and OnConnected. These steps share connectionState and firewallState, and
 * many changes are made under the lock aaa; when abd is set and differs from HashtableHelper.t(),
 * events are queued on eventForwarder.
 */
using System;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Sockets;

using nsoftware.Sys.Internal.Public;

namespace PgpPackets {
  /// <summary>
  /// Implements IClientNotifier and ISslNotifier itself, so NegotiateSsl can hand this object to
  /// the SSL provider as its event sink.
  /// </summary>
  internal class SecureTcpClient : BaseSocketClient, IClientNotifier, ISslNotifier
  {
    #region Fields

    // Firewall Data
    private static string[] socks5Errors = new string[]{
    "", /* 0 never */
    "General SOCKS server failure.",
    "Connection not allowed by ruleset.",
    "Network unreachable.",
    "Host unreachable.",
    "Connection refused.",
    "TTL expired.",
    "Command not supported.",
    "Address type not supported."};
    /// <summary>
    /// Indexed by the SOCKS4 reply code minus 90, so 91 maps to entry 1 and 93 to entry 3;
    /// ProcessSocks4Reply reports any index outside the table as "&lt;not known&gt;". socks5Errors
    /// above is indexed by the SOCKS5 reply code directly, and codes above 8 are reported as
    /// "Unassigned".
    /// </summary>
    private static string[] socks4Errors = new string[]{
    "", /* 90 never */
    "Request rejected or failed.",
    "Request rejected because SOCKS server cannot connect to identd on the client.",
    "Request rejected because the client program and identd report different user-ids."};

    /// <summary>
    /// Line mode for the connected session; RestoreLineSettings passes it to
    /// socketConnection.SetSecureFlag, the same call the proxy handshakes use to switch between
    /// line reads and raw blocks.
    /// </summary>
    private bool singleLineMode;
    /// <summary>
    /// Connection life cycle: 0 idle, 1 connecting, 2 connected, 3 closing. The host, port,
    /// firewall and local-address setters accept changes only in 0 or 3, and OnConnected sets 2 on
    /// success and 0 on error.
    /// </summary>
    private int connectionState = 0;
    /// <summary>
    /// Step inside the current proxy handshake; what each number means depends on the firewall
    /// type, as the SOCKS5, Digest and NTLM handlers show. ChangeConnection sets it back to 0
    /// before each connect.
    /// </summary>
    private int firewallState = 0;
    /// <summary>
    /// 1 when ChangeConnection ran blocking and waits in its MD loop, 2 otherwise; the handshake
    /// error paths reset connectionState to 0 only when this is 1, so the blocking loop can end.
    /// </summary>
    private int connectMode = 0;
    /// <summary>
    /// Read state wanted by the caller; SetKeepAlive stores it, and CompleteConnection applies it
    /// after the connect, because reading is paused while SSL starts.
    /// </summary>
    private bool readEnabled = true;
    /// <summary>
    /// Delimiter for the connected session. Proxy handshakes swap in their own socket delimiter,
    /// and RestoreLineSettings puts this one back.
    /// </summary>
    private byte[] eolBytes = ClientConstants.zh;
    /// <summary>
    /// Socket buffer size restored by RestoreLineSettings after SOCKS steps shrink it to 2, 5 or 8
    /// bytes; the MaxLineLength setting reads and writes it.
    /// </summary>
    private int maxLineLength = 2048;
    private int remotePort = 0;
    private string remoteHost = "";
    /// <summary>
    /// Filled from the first SOCKS5 BIND reply; GetLocalPort returns it instead of the socket's own
    /// port only while connected and nonzero.
    /// </summary>
    protected internal int localPortValue = 0;
    /// <summary>
    /// Set by SetLocalHost and by the first SOCKS5 BIND reply; GetLocalHost returns it only while
    /// connected and non-empty.
    /// </summary>
    protected internal string localHostValue = "";
    /// <summary>
    /// Set true by MarkSslReady when the connection is ready for use and cleared by ClearSslFlag;
    /// IsEnabledFlag reports it.
    /// </summary>
    protected internal bool isSslCloseRequested = false;
    /// <summary>
    /// During SOCKS5, null means the reply address is read and dropped. A string, which may be
    /// empty, holds the bound address being built in listener mode.
    /// </summary>
    private string socksBindAddress = "";
    /// <summary>
    /// Created as a TcpSocket in the constructor; socket options, reads and writes go through it.
    /// </summary>
    protected IFirewallHandler socketConnection = null;
    protected internal string domainName = "";
    /// <summary>
    /// Created on first use by BuildAuthToken and kept for the later challenge steps of the same
    /// exchange; ResetFields drops it.
    /// </summary>
    private NtlmAuthenticator ntlmAuthenticator = null;
    private bool noLmResponse = true;
    protected internal bool useSystemSspi = false;
    protected internal bool extendedProtection = false;
    protected internal int connectFlag = 0;
    private string kerberosSpn = "";
    /// <summary>
    /// Null after SetFirewallSettings(null); the Firewall* branches of GetProperty create a new one
    /// before using it.
    /// </summary>
    protected internal FirewallSettings firewallSettings = new FirewallSettings();
    private byte[] firewallData = ClientConstants.zh;
    /// <summary>
    /// Line-mode flag and delimiter saved in OnDisconnected before a proxy handshake changes them;
    /// they are put back once the tunnel is up, before OnTunnelEstablished.
    /// </summary>
    private bool savedSecureFlag = false;
    private byte[] savedDelimiter = ClientConstants.zh;
    private ConnectRequestBuilder digestBuilder = new ConnectRequestBuilder();
    private string proxyExceptions = "";
    /// <summary>
    /// Collects proxy reply lines during the handshake and, once connected, the bytes of a line
    /// being read into ioLineBuffer.
    /// </summary>
    private ByteBuffer responseBuffer = new ByteBuffer();
    /// <summary>
    /// Holds the HTTP CONNECT status-line bytes, or the NTLM challenge text taken from
    /// Proxy-Authenticate.
    /// </summary>
    private ByteBuffer authBuffer = new ByteBuffer();
    /// <summary>
    /// Body length or current chunk size of a proxy reply; bytesReceived counts the bytes seen
    /// against it.
    /// </summary>
    private int contentLength = 0;
    private int bytesReceived = 0;
    private bool isChunked = false;
    /// <summary>
    /// Status line of the HTTP CONNECT reply; null until the first complete line arrives.
    /// </summary>
    private byte[] statusLine = ClientConstants.zh;
    /// <summary>
    /// Makes SOCKS5 send BIND instead of CONNECT; it can be changed only while idle or closing.
    /// </summary>
    private bool firewallListener = false;
    private ErrorForwarder eventForwarder = null;
    /// <summary>
    /// When true, ReportStatus queues status events on eventForwarder whenever abd is set and
    /// differs from HashtableHelper.t().
    /// </summary>
    private bool syncConnectionStatus = false;
    private ContentStream outputStream = null;
    protected internal bool closeStreamAfterTransfer = true;
    private bool pauseInSingleLineMode = true;
    /// <summary>
    /// With bytesSent, lets GetPendingBytes report how far SendFile has got; Send clears it.
    /// </summary>
    private bool isSendingFile = false;
    private bool reserved1 = false;
    private bool reserved2 = false;
    private int bytesSent = 0;
    /// <summary>
    /// When positive, makes a connect blocking, replaces aay for that call, and overrides the SSL
    /// timeout in CompleteConnection.
    /// </summary>
    private int connectionTimeout = 0;
    /// <summary>
    /// Read and written by Get/SetSslCipherStrength and passed to PlatformSslProvider; the
    /// CertChainFlags setting maps to sslCipherStrength instead.
    /// </summary>
    internal int certChainFlags = 40;
    internal int sslSecurityFlags = 0;
    internal int sslCipherStrength = 0;
    /// <summary>
    /// True while NegotiateSsl runs; it keeps the blocking loop in ChangeConnection waiting until
    /// the handshake returns.
    /// </summary>
    private bool isNegotiatingSsl = false;
    /// <summary>
    /// Last session from OnSslHandshakeDone that differed from sslSession; it is disposed when
    /// replaced and in T.
    /// </summary>
    private Object previousSession = null;
    public string sslProtocolList = "*";
    public int sslEnabledProtocols = 4032;
    public int maxFragmentSize = 1024;
    /// <summary>
    /// Certificate received last in FireSSLServerAuthentication; GetLocalCertificate returns it and
    /// BuildAuthToken hands it to a new authenticator.
    /// </summary>
    private CsrResult peerCertificate = null;
    private SessionCache sessionCache = null;
    /// <summary>
    /// Session handed to the next provider for resumption; NegotiateSsl drops it when its type does
    /// not fit the provider kind.
    /// </summary>
    private Object sslSession = null;
    private string tls12SignatureAlgorithms = "sha512-ecdsa,sha512-rsa,sha512-dsa,sha384-ecdsa,sha384-rsa,sha384-dsa,sha256-ecdsa,sha256-rsa,sha256-dsa,sha224-ecdsa,sha224-rsa,sha224-dsa,sha1-ecdsa,sha1-rsa,sha1-dsa";
    private string tls12SupportedGroups = "ecdhe_secp256r1,ecdhe_secp384r1,ecdhe_secp521r1";
    private string alpnProtocols = "";
    private string negotiatedAlpn = "";
    private string caCerts = "";
    private string serverCaCerts = "";
    private bool allowWeakDhKeys = false;
    private bool logSslPackets = false;
    private bool checkCrl = false;
    private byte[] sslExtensions = ClientConstants.zh;
    private string tls13SignatureAlgorithms = "rsa_pss_sha256,rsa_pss_sha384,rsa_pss_sha512,rsa_pkcs1_sha256,rsa_pkcs1_sha384,rsa_pkcs1_sha512,ecdsa_secp256r1_sha256,ecdsa_secp384r1_sha384,ecdsa_secp521r1_sha512,ed25519,ed448";
    private string tls13SupportedGroups = "ecdhe_x25519,ecdhe_x448,ecdhe_secp256r1,ecdhe_secp384r1,ecdhe_secp521r1,ffdhe_2048,ffdhe_3072,ffdhe_4096,ffdhe_6144,ffdhe_8192";
    private string tls13KeyShareGroups = "ecdhe_x25519,ecdhe_secp256r1,ecdhe_secp384r1,ffdhe_2048,ffdhe_3072";
    public string sslProviderName = "*";
    private CsrResult sslCertificate = null;
    protected internal CsrResult serverCertificate = null;
    protected internal CsrResult clientCertificate = null;
    /// <summary>
    /// Explicit-SSL progress. CompleteConnection turns 1 into 2 and negotiates in 2;
    /// OnSslHandshakeDone and FinishSslNegotiation set 3, which ends the wait in NegotiateSsl.
    /// </summary>
    protected internal int sslStartPhase = 0;
    /// <summary>
    /// Mode chosen through SetConnectionMode; UpdateSslMode copies it into sslMode at each connect
    /// and maps 0 to 1.
    /// </summary>
    private int connectionMode = 3;
    protected internal int sslMode = 3;
    /// <summary>
    /// Passed to both providers. It also picks GetRemoteHost or GetLocalHost as the server name.
    /// </summary>
    private bool clientMode = true;
    private bool useDefaultCredentials = false;
    private bool reuseSslSession = false;
    private bool platformIncludeCertChain = false;
    private bool internalIncludeCertChain = true;
    private bool acceptAnyServerCert = false;
    private bool renegotiationEnabled = true;
    private ISslNotifier sslEvents = null;
    private bool allowPlatformAes = true;
    /// <summary>
    /// When null, OnDataReceived builds a string line into it and then pauses reading; otherwise
    /// incoming data goes to outputStream.
    /// </summary>
    protected internal string ioLineBuffer = "";
    private string lineEncoding = null;
    private IClientEventSink clientEvents = null;
    protected internal bool raiseProxyReadErrors = true;
    private bool useNtlmV2 = false;
    private bool maskSensitive = false;
    public bool reduceMemoryAllocation = false;
    public int reducedBufferSize = 0;
    protected internal string kerberosKdc = "";
    /// <summary>
    /// When positive, caps how many bytes are gathered for ioLineBuffer before the line is taken
    /// without a delimiter.
    /// </summary>
    private int lineBufferLimit = 0;
    /// <summary>
    /// When positive, OnDataReceived sends data through DispatchRecords in pieces of this size
    /// instead of firing it whole.
    /// </summary>
    private int recordSize = 0;
    private ByteBuffer recordBuffer = new ByteBuffer();
    private bool isDispatchingRecords = false;
    private string httpErrorEncoding = "UTF-8";
    private string caCertFilePaths = "/etc/ssl/ca-bundle.pem;/etc/pki/tls/certs/ca-bundle.crt;/etc/ssl/certs/ca-certificates.crt;/etc/pki/tls/cacert.pem";
    private bool reserved3 = false;
    #endregion

    #region Constructors
    /// <summary>
    /// Binds the event sinks and wraps the given socket in a TcpSocket. For a non-null socket, the
    /// remote host and port are read from it at once through HashtableHelper.
    /// </summary>
    public SecureTcpClient(object sinks, System.Net.Sockets.Socket socket, object owner) : base(owner)
    {
      SetEventSinks(sinks);
      connectionMode = 3;
      eventForwarder = new ErrorForwarder(this);
      this.socketConnection = new TcpSocket(this, socket, owner);
      if (socket != null)
      {
        remoteHost = HashtableHelper.v(socket);
        remotePort = HashtableHelper.i(socket);
      }

      // Extended protection is used on Windows versions newer than 6.0
      if (!(System.Environment.OSVersion.Platform != System.PlatformID.Win32NT || System.Environment.OSVersion.Version.Major <= 6 && (System.Environment.OSVersion.Version.Major != 6 || !(System.Environment.OSVersion.Version.Minor > 0))))
      {
        // For example, Windows 6.1 or 10.0 sets the flag, while 6.0 or any non-NT platform leaves
        // it false.
        extendedProtection = true;
      }
    }

    #endregion

    #region Methods
    public virtual void ResetAll()
    {
      ResetFields();
    }

    /// <summary>
    /// Puts the settings back to their field initializers, including new buffers, a new
    /// FirewallSettings and a new ConnectRequestBuilder. It keeps socketConnection, eventForwarder
    /// and both event sinks, and it does not touch sslExtensions, checkCrl, maskSensitive or
    /// reduceMemoryAllocation. extendedProtection becomes false even where the constructor set it
    /// true.
    /// </summary>
    protected internal virtual void ResetFields()
    {
      connectionState = 0;
      firewallState = 0;
      connectMode = 0;
      readEnabled = true;
      eolBytes = ClientConstants.zh;
      maxLineLength = 2048;
      singleLineMode = false;
      remotePort = 0;
      remoteHost = "";
      localPortValue = 0;
      localHostValue = "";
      isSslCloseRequested = false;
      socksBindAddress = "";
      domainName = "";
      ntlmAuthenticator = null;
      noLmResponse = true;
      useSystemSspi = false;
      extendedProtection = false;
      connectFlag = 0;
      this.kerberosSpn = "";
      firewallSettings = new FirewallSettings();
      firewallData = ClientConstants.zh;
      savedSecureFlag = false;
      savedDelimiter = ClientConstants.zh;
      digestBuilder = new ConnectRequestBuilder();
      proxyExceptions = "";
      responseBuffer = new ByteBuffer();
      authBuffer = new ByteBuffer();
      contentLength = 0;
      bytesReceived = 0;
      isChunked = false;
      statusLine = ClientConstants.zh;
      this.firewallListener = false;
      syncConnectionStatus = false;
      outputStream = null;
      this.closeStreamAfterTransfer = true;
      this.pauseInSingleLineMode = true;
      isSendingFile = false;
      reserved1 = false;
      reserved2 = false;
      bytesSent = 0;
      connectionTimeout = 0;
      // abb and abc feed the expiry check in WaitForConnection; a zero in either turns that check
      // off.
      abb = 0;
      abc = 0L;
      certChainFlags = 40;
      sslSecurityFlags = 0;
      sslCipherStrength = 0;
      isNegotiatingSsl = false;
      previousSession = null;
      sslProtocolList = "*";
      sslEnabledProtocols = 4032;
      maxFragmentSize = 1024;
      peerCertificate = null;
      sessionCache = null;
      sslSession = null;
      tls12SignatureAlgorithms = "sha512-ecdsa,sha512-rsa,sha512-dsa,sha384-ecdsa,sha384-rsa,sha384-dsa,sha256-ecdsa,sha256-rsa,sha256-dsa,sha224-ecdsa,sha224-rsa,sha224-dsa,sha1-ecdsa,sha1-rsa,sha1-dsa";
      tls12SupportedGroups = "ecdhe_secp256r1,ecdhe_secp384r1,ecdhe_secp521r1";
      alpnProtocols = "";
      negotiatedAlpn = "";
      caCerts = "";
      serverCaCerts = "";
      allowWeakDhKeys = false;
      logSslPackets = false;
      tls13SignatureAlgorithms = "rsa_pss_sha256,rsa_pss_sha384,rsa_pss_sha512,rsa_pkcs1_sha256,rsa_pkcs1_sha384,rsa_pkcs1_sha512,ecdsa_secp256r1_sha256,ecdsa_secp384r1_sha384,ecdsa_secp521r1_sha512,ed25519,ed448";
      tls13SupportedGroups = "ecdhe_x25519,ecdhe_x448,ecdhe_secp256r1,ecdhe_secp384r1,ecdhe_secp521r1,ffdhe_2048,ffdhe_3072,ffdhe_4096,ffdhe_6144,ffdhe_8192";
      tls13KeyShareGroups = "ecdhe_x25519,ecdhe_secp256r1,ecdhe_secp384r1,ffdhe_2048,ffdhe_3072";
      sslProviderName = "*";
      sslCertificate = null;
      serverCertificate = null;
      clientCertificate = null;
      sslStartPhase = 0;
      connectionMode = 3;
      sslMode = 3;
      clientMode = true;
      useDefaultCredentials = false;
      reuseSslSession = false;
      platformIncludeCertChain = false;
      internalIncludeCertChain = true;
      acceptAnyServerCert = false;
      renegotiationEnabled = true;
      allowPlatformAes = true;
      ioLineBuffer = "";
      lineEncoding = null;
      raiseProxyReadErrors = true;
      useNtlmV2 = false;
      kerberosKdc = "";
      lineBufferLimit = 0;
      recordSize = 0;
      recordBuffer = new ByteBuffer();
      httpErrorEncoding = "UTF-8";
      caCertFilePaths = "/etc/ssl/ca-bundle.pem;/etc/pki/tls/certs/ca-bundle.crt;/etc/ssl/certs/ca-certificates.crt;/etc/pki/tls/cacert.pem";
      reserved3 = false;
    }

    /// <summary>
    /// Also passes the value to socketConnection when that object is a ClientConstants.
    /// </summary>
    public override void R(object value)
    {
      base.R(value);
      if (socketConnection != null && (object)socketConnection is ClientConstants) ((ClientConstants)(object)socketConnection).R(value);
    }

    /// <summary>
    /// One object may fill both sinks. A value of neither type changes nothing, and an existing
    /// sink is not cleared here.
    /// </summary>
    public virtual void SetEventSinks(object sinks)
    {
      if (sinks is IClientEventSink) 
      {
        clientEvents = (IClientEventSink)sinks;
      }
      if (sinks is ISslNotifier)
      {
        sslEvents = (ISslNotifier)sinks;
      }
    }

    public virtual void ClearEventSinks()
    {
      clientEvents = null;
      sslEvents = null;
    }

    /// <summary>
    /// When disposing and zy is false, it closes the connection, ignores any failure and drops
    /// eventForwarder. In every case it then disposes socketConnection and previousSession when
    /// they implement IDisposable, and finally calls base.T.
    /// </summary>
    public override void T(bool disposing)
    {
      if (disposing && ! zy)
      {
        try 
        {
          ChangeConnection(false, false);
        }catch(Exception ) {}
        eventForwarder = null;
      }
      if (socketConnection != null && ((object)socketConnection is System.IDisposable))
      {
        ((System.IDisposable)socketConnection).Dispose();
      }
      if (previousSession is System.IDisposable)
      {
        ((System.IDisposable)previousSession).Dispose();
      }
      base.T(disposing);
    }

    public string GetCurrentNtlmUser()
    {
      return ntlmAuthenticator.v();
    }

    /// <summary>
    /// Reads or writes one named setting. When setting.G() is true, each branch returns the current
    /// value as text; otherwise it stores a value taken from setting, and the method returns an
    /// empty string. Unmatched names go to base.GetProperty. CurrentNTLMUser, KerberosLog,
    /// NegotiateLog and RemoteHostIP match only on a read, so a write to them falls through to
    /// base.
    /// </summary>
    protected internal override string GetProperty(IPropertyReader setting)
    {
      if (setting.e("Domain"))
      {
        if (setting.G())
        {
          return domainName;
        }
        domainName = setting.A();
      }
      else if (setting.e("ShareLocalPort"))
      {
        if (setting.G())
        {
          return Convert.ToString(socketConnection.IsFastPath());
        }
        socketConnection.SetFastPath(setting.f());
      }
      else if (setting.e("LocalHost"))
      {
        if (setting.G())
        {
          return this.GetLocalHost();
        }
        this.SetLocalHost(setting.n());
      }
      else if (setting.e("LocalPort"))
      {
        if (setting.G())
        {
          return Convert.ToString(this.GetLocalPort());
        }
        SetLocalPort(setting.h());
      }
      else if (setting.e("FirewallData"))
      {
        if (setting.G())
        {
          return StringUtil.DS(this.GetFirewallData());
        }
        this.SetFirewallData(StringUtil.DQ(setting.A()));
      }
      else if (setting.e("FirewallListener"))
      {
        if (setting.G())
        {
          return Convert.ToString(this.GetFirewallListener());
        }
        this.SetFirewallListener(setting.f());
      }
      else if (setting.e("SingleLineMode"))
      {
        if (setting.G())
        {
          return Convert.ToString(this.GetSingleLineMode());
        }
        this.SetSingleLineMode(setting.f());
      }
      else if (setting.e("TcpNoDelay"))
      {
        if (setting.G())
        {
          return Convert.ToString(GetTcpNoDelay());
        }
        SetTcpNoDelay(setting.f());
      }
      else if (setting.e("InBufferSize"))
      {
        if (setting.G())
        {
          return Convert.ToString(GetInBufferSize());
        }
        this.SetInBufferSize(setting.h());
      }
      else if (setting.e("OutBufferSize"))
      {
        if (setting.G())
        {
          return Convert.ToString(GetOutBufferSizeInternal());
        }
        this.SetOutBufferSizeInternal(setting.h());
      }
      else if (setting.e("MaxLineLength"))
      {
        // MaxLineLength maps to maxLineLength through Get/SetOutBufferSize, while OutBufferSize
        // above maps to the socket send buffer.
        if (setting.G())
        {
          return Convert.ToString(this.GetOutBufferSize());
        }
        this.SetOutBufferSize(setting.h());
      }
      else if (setting.e("UseHTTPPolicyFileMethod"))
      {
        if (setting.G())
        {
          return Convert.ToString(this.GetUseHttpPolicy());
        }
        SetUseHttpPolicy(setting.f());
      }
      else if (setting.e("hf13FireConnectionStatusFromMainThread") || setting.e("SynchronizeConnectionStatusEvent"))
      {
        if (setting.G())
        {
          return Convert.ToString(syncConnectionStatus);
        }
        syncConnectionStatus = setting.f();
      }
      else if (setting.e("HF12FireFromMasterThread"))
      {
        if (setting.G())
        {
          return Convert.ToString(b());
        }
        base.u(setting.f());
      }
      else if (setting.e("UseIPv6"))
      {
        if (setting.G())
        {
          return Convert.ToString(GetUseIPv6());
        }
        // The text "2" goes to SetIPVersion as a number; any other value is read as a boolean for
        // SetUseIPv6.
        if (setting.n().Trim().Equals(Convert.ToString(2)))
        {
          this.SetIPVersion(setting.h());
        }
        else
        {
          this.SetUseIPv6(setting.f());
        }
      }
      else if (setting.e("MaxTransferRate"))
      {
        if (setting.G())
        {
          return Convert.ToString(GetMaxTransferRate());
        }
        this.SetMaxTransferRate(setting.L());
      }
      else if (setting.e("RaiseProxyReadErrors"))
      {
        if (setting.G())
        {
          return Convert.ToString(this.raiseProxyReadErrors);
        }
        this.raiseProxyReadErrors = setting.f();
      }
      else if (setting.e("RecvBufferSize"))
      {
        // The cast succeeds for the TcpSocket that the constructor creates; any other
        // IFirewallHandler here would throw InvalidCastException.
        TcpSocket tcpSocket = (TcpSocket)(object)socketConnection;
        if (setting.G())
        {
          return Convert.ToString(tcpSocket.ReceiveBufferLength());
        }
        tcpSocket.CommitRead(setting.h());
      }
      else if (setting.e("IgnoreResetErrors"))
      {
        if (setting.G())
        {
          return Convert.ToString(socketConnection.GetFlushOnWrite());
        }
        socketConnection.SetFlushOnWrite(setting.f());
      }
      else if (setting.e("MustUseThreadPool"))
      {
        if (setting.G())
        {
          return Convert.ToString(socketConnection.GetKeepAlive());
        }
        socketConnection.SetKeepAlive(setting.f());
      }
      else if (setting.e("Blocking"))
      {
        if (setting.G())
        {
          return Convert.ToString(socketConnection.Blocking());
        }
        socketConnection.SetBlocking(setting.f());
      }
      else if (setting.e("ForceDisconnectOnSSLExpiredContext"))
      {
        if (setting.G())
        {
          return Convert.ToString(this.GetForceDisconnect());
        }
        SetForceDisconnect(setting.f());
      }
      else if (setting.e("CertChainFlags"))
      {
        // This setting reads and writes sslCipherStrength, which NegotiateSsl passes to
        // PlatformSslProvider; SSLCipherStrength further down maps to certChainFlags.
        if (setting.G())
        {
          return Convert.ToString(sslCipherStrength);
        }
        sslCipherStrength = setting.h();
      }
      else if (setting.e("GracefullyShutDownSSL"))
      {
        if (setting.G())
        {
          return Convert.ToString(socketConnection.GetKeepPartial());
        }
        socketConnection.SetKeepPartial(setting.f());
      }
      else if (setting.e("SSLAlgorithmList"))
      {
        if (setting.G())
        {
          return GetSslProtocolList();
        }
        // SSLAlgorithmList and SSLEnabledCipherSuites share sslProtocolList; the list is checked
        // only when NegotiateSsl calls SetCipherSuites.
        SetSslProtocolList(setting.A());
      }
      else if(setting.e("SSLSecurityFlags"))
      {
        if (setting.G())
        {
          return Convert.ToString(GetSslSecurityFlags());
        }
        this.SetSslSecurityFlags(setting.h());
      }
      else if (setting.e("CurrentNTLMUser") && setting.G())
      {
        return ntlmAuthenticator == null ? "" : ntlmAuthenticator.D();
      }
      else if (setting.e("TLS12SignatureAlgorithms"))
      {
        if (setting.G())
        {
          return tls12SignatureAlgorithms;
        }
        // The value stored is whatever TlsConnection.ValidateTls12SigAlgs returns, so an invalid
        // list is handled by that call before anything changes here.
        tls12SignatureAlgorithms = TlsConnection.ValidateTls12SigAlgs(setting.n());
      }
      else if (setting.e("ALPNExtension"))
      {
        if (setting.G())
        {
          return alpnProtocols;
        }
        alpnProtocols = setting.n();
      }
      else if (setting.e("SSLExtensions"))
      {
        if (setting.G())
        {
          return  StringUtil.DB(sslExtensions) ?? "";
        }
        // Stored as the bytes from StringUtil.Dc and read back through StringUtil.DB, with null
        // shown as an empty string; TlsConnection gets them through SetExtraHelloData.
        sslExtensions = StringUtil.Dc(setting.n());
      }
      else if (setting.e("AllowWeakDHKeys"))
      {
        if (setting.G())
        {
          return Convert.ToString(allowWeakDhKeys);
        }
        allowWeakDhKeys = setting.f();
      }
      else if (setting.e("SSLIncludeCertChain"))
      {
        if (setting.G())
        {
          return Convert.ToString(GetIncludeCertChain());
        }
        SetIncludeCertChain(setting.f());
      }
      else if (setting.e("SSLEnabledCipherSuites"))
      {
        if (setting.G())
        {
          return GetSslProtocolList();
        }
        SetSslProtocolList(setting.A());
      }
      else if (setting.e("ReuseSSLSession"))
      {
        if (setting.G())
        {
          return Convert.ToString(this.IsReuseSslSession());
        }
        SetReuseSslSession(setting.f());
      }
      else if (setting.e("SSLProvider"))
      {
        if (setting.G())
        {
          return GetSslProviderValue() ?? "";
        }
        this.SetSslProvider(setting.n());
      }
      else if (setting.e("SSLCipherStrength"))
      {
        if (setting.G())
        {
          return Convert.ToString(GetSslCipherStrength());
        }
        SetSslCipherStrength(setting.h());
      }
      else if (setting.e("SSLEnabledProtocols"))
      {
        if (setting.G())
        {
          return Convert.ToString(GetSslEnabledProtocols());
        }
        this.SetSslEnabledProtocols(setting.h());
      }
      else if (setting.e("SSLClientMode"))
      {
        // SSLClientMode reads and writes clientMode, which NegotiateSsl passes to both providers.
        if (setting.G())
        {
          return Convert.ToString(IsUseInternalSsl());
        }
        SetUseInternalSsl(setting.f());
      }
      else if (setting.e("UseDefaultCredentials"))
      {
        // UseDefaultCredentials reads and writes useDefaultCredentials, which goes only to
        // PlatformSslProvider.
        if (setting.G())
        {
          return Convert.ToString(IsSslClientMode());
        }
        SetSslClientMode(setting.f());
      }
      else if (setting.e("AcceptAnyServerCert"))
      {
        if (setting.G())
        {
          return Convert.ToString(IsAcceptAnyServerCert());
        }
        this.SetAcceptAnyServerCert(setting.f());
      }
      else if (setting.e("SSLEnableRenegotiation"))
      {
        if (setting.G())
        {
          return Convert.ToString(this.IsRenegotiationEnabled());
        }
        this.SetRenegotiationEnabled(setting.f());
      }
      else if (setting.e("ExtendedProtection"))
      {
        if (setting.G())
        {
          return Convert.ToString(extendedProtection);
        }
        extendedProtection = setting.f();
      }
      else if (setting.e("FirewallAutoDetect"))
      {
        // firewallSettings may be null after SetFirewallSettings(null), so each Firewall* branch
        // creates a new one before using it.
        if (firewallSettings == null)
        {
          firewallSettings = new FirewallSettings();
        }
        if (setting.G())
        {
          return Convert.ToString(firewallSettings.f());
        }
        firewallSettings.n(setting.f());
      }
      else if (setting.e("FirewallType"))
      {
        if (firewallSettings == null)
        {
          firewallSettings = new FirewallSettings();
        }
        if (setting.G())
        {
          return Convert.ToString(firewallSettings.s());
        }
        firewallSettings.W(setting.h());
      }
      else if (setting.e("FirewallHost"))
      {
        if (firewallSettings == null)
        {
          firewallSettings = new FirewallSettings();
        }
        if (setting.G())
        {
          return firewallSettings.P();
        }
        firewallSettings.y(setting.n());
      }
      else if (setting.e("FirewallPort"))
      {
        if (firewallSettings == null)
        {
          firewallSettings = new FirewallSettings();
        }
        if (setting.G())
        {
          return Convert.ToString(firewallSettings.r());
        }
        firewallSettings.b(setting.h());
      }
      else if (setting.e("FirewallUser"))
      {
        if (firewallSettings == null)
        {
          firewallSettings = new FirewallSettings();
        }
        if (setting.G())
        {
          return firewallSettings.v();
        }
        firewallSettings.u(setting.n());
      }
      else if (setting.e("FirewallPassword"))
      {
        if (firewallSettings == null)
        {
          firewallSettings = new FirewallSettings();
        }
        if (setting.G())
        {
          return firewallSettings.n();
        }
        firewallSettings.e(setting.n());
      }
      else if (setting.e("FirewallAuthorization"))
      {
        if (firewallSettings == null)
        {
          firewallSettings = new FirewallSettings();
        }
        if (setting.G())
        {
          return firewallSettings.C();
        }
        firewallSettings.G(setting.n());
      }
      else if (setting.e("CloseStreamAfterTransfer"))
      {
        if ( setting.G())
        {
          return Convert.ToString(closeStreamAfterTransfer);
        }
        this.closeStreamAfterTransfer = setting.f();
      }
      else if (setting.e("UseSystemSSPI"))
      {
        if ( setting.G())
        {
          return Convert.ToString(useSystemSspi);
        }
        this.useSystemSspi = setting.f();
      }
      else if (setting.e("KerberosSPN"))
      {
        if (setting.G())
        {
          return kerberosSpn;
        }
        kerberosSpn = setting.n();
      }
      else if (setting.e("TCPKeepAlive"))
      {
        if (setting.G())
        {
          return Convert.ToString(GetTcpKeepAlive());
        }
        this.SetTcpKeepAlive(setting.f());
      }
      else if (setting.e("KeepAliveTime"))
      {
        if (setting.G())
        {
          return Convert.ToString(GetKeepAliveTime());
        }
        this.SetKeepAliveTime(setting.h());
      }
      else if (setting.e("KeepAliveInterval"))
      {
        if (setting.G())
        {
          return Convert.ToString(GetKeepAliveInterval());
        }
        this.SetKeepAliveInterval(setting.h());
      }
      else if (setting.e("LingerTime"))
      {
        if (setting.G())
        {
          return Convert.ToString(GetLingerTime());
        }
        this.SetLingerTime(setting.h());
      }
      else if (setting.e("Linger"))
      {
        if (setting.G())
        {
          return Convert.ToString(GetLingerFlag());
        }
        // Linger goes to SetNoLmResponse, which applies the socket linger option. The UseNTLMV2
        // branch calls SetLinger, which sets useNtlmV2.
        this.SetNoLmResponse(setting.f());
      }
      else if (setting.e("NoLMResponseNTLMv1"))
      {
        if (setting.G())
        {
          return Convert.ToString(noLmResponse);
        }
        this.noLmResponse = setting.f();
      }
      else if (setting.e("UseNTLMV2"))
      {
        if (setting.G())
        {
          return Convert.ToString(this.GetUseNtlmV2());
        }
        this.SetLinger(setting.f());
      }
      else if (setting.e("KerberosKDC"))
      {
        if (setting.G())
        {
          return kerberosKdc;
        }
        kerberosKdc = setting.n();
      }
      else if ((setting.e("KerberosLog") || setting.e("NegotiateLog")) && setting.G())
      {
        // With no authenticator yet, the branch falls through and the read returns an empty
        // string.
        if (ntlmAuthenticator != null)
          return ntlmAuthenticator.v();
      }
      else if (setting.e("HTTPErrorEncoding"))
      {
        if (setting.G())
        {
          return httpErrorEncoding;
        }
        httpErrorEncoding = setting.n();
      }
      else if (setting.e("ConnectionTimeout"))
      {
        if (setting.G())
        {
          return Convert.ToString(this.connectionTimeout);
        }
        this.connectionTimeout = setting.h();
      }
      else if (setting.e("CACertFilePaths"))
      {
        if (setting.G())
        {
          return caCertFilePaths ?? "";
        }
        caCertFilePaths = setting.A();
      }
      else if (setting.e("TLS13SignatureAlgorithms"))
      {
        if ( setting.G())
        {
          return tls13SignatureAlgorithms;
        }
        tls13SignatureAlgorithms = TlsConnection.ValidateTls13SigAlgs(setting.n());
      }
      else if (setting.e("TLS13KeyShareGroups"))
      {
        if (setting.G()) return tls13KeyShareGroups;
        // true is passed for the TLS 1.3 group lists, and false for the TLS 1.2 list below.
        tls13KeyShareGroups = TlsConnection.ValidateNamedGroups(setting.n(), true);
      }
      else if (setting.e("TLS13SupportedGroups"))
      {
        if (setting.G()) return tls13SupportedGroups;
        tls13SupportedGroups = TlsConnection.ValidateNamedGroups(setting.n(), true);
      }
      else if (setting.e("TLS12SupportedGroups"))
      {
        if (setting.G()) return tls12SupportedGroups;
        tls12SupportedGroups = TlsConnection.ValidateNamedGroups(setting.n(), false);
      }
      else if (setting.e("LogSSLPackets"))
      {
        if (setting.G()) return Convert.ToString(this.logSslPackets);
        this.logSslPackets = setting.f();
      }
      else if (setting.e("ProxyExceptionsList"))
      {
        if (setting.G())
        {
          return GetProxyExceptions();
        }
        this.SetProxyExceptions(setting.A());
      }
      else if (setting.e("MaskSensitive"))
      {
        if (setting.G())
        {
          return Convert.ToString(this.GetMaskSensitive());
        }
        this.SetMaskSensitive(setting.f());
      }
      else if (setting.e("AllowPlatformAES"))
      {
        if (setting.G())
        {
          return Convert.ToString(allowPlatformAes);
        }
        this.allowPlatformAes = setting.f();
      }
      else if (setting.e("ReduceMemoryAllocation"))
      {
        if (setting.G())
        {
          return Convert.ToString(this.reduceMemoryAllocation);
        }
        this.reduceMemoryAllocation = setting.f();
      }
      else if (setting.e("CACerts") || setting.e("SSLCACerts"))
      {
        if (setting.G())
        {
          return caCerts;
        }
        caCerts = setting.A();
      }
      else if (setting.e("SSLServerCACerts"))
      {
        if (setting.G())
        {
          return serverCaCerts;
        }
        serverCaCerts = setting.A();
      }
      else if (setting.e("CheckCRL") || setting.e("SSLCheckCRL"))
      {
        if (setting.G())
        {
          return Convert.ToString(checkCrl);
        }
        checkCrl = setting.f();
      }
      else if (setting.e("RemoteHostIP") && setting.G())
      {
        return this.GetRemoteHostIp();
      }
      else
      {
        return base.GetProperty(setting);
      }
      // Reached after any write, and after a KerberosLog or NegotiateLog read made before an
      // authenticator exists.
      return "";
    }

    internal bool GetForceDisconnect()
    {
      return socketConnection.GetAutoReconnect();
    }

    internal void SetForceDisconnect(bool value)
    {
      socketConnection.SetAutoReconnect(value);
    }

    public virtual void SetConnectionTimeout(int value)
    {
      connectionTimeout = value;
    }

    public virtual int GetConnectionTimeout()
    {
      return connectionTimeout;
    }

    /// <summary>
    /// Sets useNtlmV2, which BuildAuthToken hands to a newly created NtlmAuthenticator; the
    /// UseNTLMV2 setting calls it.
    /// </summary>
    public void SetLinger(bool value)
    {
      useNtlmV2 = value;
    }

    public bool GetUseNtlmV2()
    {
      return useNtlmV2;
    }

    public void SetUseIPv6(bool value)
    {
      socketConnection.SetUseIPv6(value);
    }

    public bool GetUseIPv6()
    {
      return socketConnection.UseIPv6();
    }

    public void SetIPVersion(int value)
    {
      socketConnection.SetIPVersion(value);
    }

    public void SetMaskSensitive(bool value)
    {
      this.maskSensitive = value;
    }

    public virtual bool GetMaskSensitive()
    {
      return maskSensitive;
    }

    /// <summary>
    /// After the base check, it also calls eventForwarder.G() when abd is null.
    /// </summary>
    internal override void OnBeforeCheck()
    {
      base.OnBeforeCheck();

      if (abd == null)
      {
        eventForwarder.G();
      }
    }

    /// <summary>
    /// Waits through the base class, then closes a connected session whose limit has run out,
    /// computed as remaining = abc + abb * aba - ArrayUtil.t(). With abc 1000, abb 5, aba 1000 and
    /// ArrayUtil.t() at 7000, remaining is -1000 and ChangeConnection(false, false) runs.
    /// </summary>
    internal override void WaitForConnection(int timeout)
    {
      long remaining;

      try
      {
        base.WaitForConnection(timeout);

        if (abb > 0 && abc > 0 && this.IsConnectedState())
        {

          remaining = abc + (abb * aba) - ArrayUtil.t();
          if (remaining <= 0)
          {
            ChangeConnection(false, false);
          }
        }
      }
      finally
      {
        // Runs even when the wait throws. When HashtableHelper.t() equals abd, it calls
        // CheckReceive under aaa, flushes eventForwarder and calls base.r().
        if (HashtableHelper.t() == abd)
        {
          lock (aaa)
          {
            socketConnection.CheckReceive();
          }
          eventForwarder.G();
          base.r();
        }
      }
    }

    public bool GetCloseStreamAfterTransfer()
    {
      return closeStreamAfterTransfer;
    }

    public bool GetSingleLineMode()
    {
      return singleLineMode;
    }

    /// <summary>
    /// Turning line mode on also pauses reading through SetKeepAlive(false), because
    /// pauseInSingleLineMode is true by default; that call takes aaa again, which the reentrant
    /// Monitor lock allows. The socket flag changes only while connected; otherwise
    /// RestoreLineSettings applies singleLineMode when the connection completes.
    /// </summary>
    public void SetSingleLineMode(bool value)
    {
      bool connected;
      lock (aaa)
      {
        singleLineMode = value;
        if (value && pauseInSingleLineMode) { this.SetKeepAlive(false); }
        connected = connectionState == 2;
        if (connected)
        {
          socketConnection.SetSecureFlag(value);
        }
      }
    }

    /// <summary>
    /// The SOCKS5 command is chosen when the handshake starts, so the flag cannot change while
    /// connecting or connected (error 211).
    /// </summary>
    public void SetFirewallListener(bool value)
    {
      lock (aaa)
      {
        if (connectionState == 0 || connectionState == 3)
        {
          this.firewallListener = value;
        }
        else
        {
          throw new PgpException(211, "Action impossible in control's present state.");
        }
      }
    }

    public bool GetFirewallListener()
    {
      return this.firewallListener;
    }

    public void SetProxyExceptions(string value)
    {
      proxyExceptions = value;
    }

    public string GetProxyExceptions()
    {
      return proxyExceptions;
    }

    public virtual string GetKerberosSpn()
    {
      return kerberosSpn;
    }

    /// <summary>
    /// One flag is kept for each provider kind. When L() is true, internalIncludeCertChain is used,
    /// otherwise platformIncludeCertChain, and NegotiateSsl passes the same choice to SetResumed.
    /// </summary>
    public bool GetIncludeCertChain()
    {
      return L() ? internalIncludeCertChain : platformIncludeCertChain;
    }

    public void SetIncludeCertChain(bool value)
    {
      if (L()) internalIncludeCertChain = value;
      else platformIncludeCertChain = value;
    }

    public bool IsReuseSslSession()
    {
      return reuseSslSession;
    }

    public void SetReuseSslSession(bool value)
    {
      reuseSslSession = value;
    }

    /// <summary>
    /// Refused with error 212 while connecting or connected. OnSettingsChanged runs only when the
    /// mode really changes, so setting the same mode twice fires nothing.
    /// </summary>
    public void SetConnectionMode(int mode)
    {
      lock (aaa)
      {
        if (connectionState == 1 || connectionState == 2)
        {
          throw new PgpException(212, "Action impossible while connected.");
        }

        if (mode != connectionMode)
        {
          connectionMode = mode;
          OnSettingsChanged();
        }
      }
    }

    public int GetConnectionMode()
    {
      return connectionMode;
    }

    /// <summary>
    /// Any mode other than 3 counts as set.
    /// </summary>
    public bool IsConnectionModeSet()
    {
      return !(connectionMode == 3);
    }

    /// <summary>
    /// true switches to connectFlag and false to 3, and nothing happens when the current state
    /// already matches. With connectFlag 0, true stores 0, which UpdateSslMode later treats as 1.
    /// </summary>
    public void SetConnectionModeFlag(bool value)
    {
      if (IsConnectionModeSet() != value)
      {
        this.SetConnectionMode(value ? connectFlag : 3);
      }
    }

    /// <summary>
    /// Runs at each connect: connectionMode 0 becomes sslMode 1, and other values are copied, so 2
    /// stays explicit and 3 stays off.
    /// </summary>
    internal virtual void UpdateSslMode()
    {
      sslMode = connectionMode == 0 ? 1 : connectionMode;
    }

    public bool IsUseInternalSsl()
    {
      return clientMode;
    }

    public void SetUseInternalSsl(bool value)
    {
      clientMode = value;
    }

    public bool IsRenegotiationEnabled()
    {
      return renegotiationEnabled;
    }

    public void SetRenegotiationEnabled(bool value)
    {
      renegotiationEnabled = value;
    }

    public bool IsSslClientMode()
    {
      return useDefaultCredentials;
    }

    public void SetSslClientMode(bool value)
    {
      useDefaultCredentials = value;
    }
             
    /// <summary>
    /// Uses aay as the timeout when aaz is nonzero, otherwise 20.
    /// </summary>
    internal void StartSslDefault()
    {
      StartSsl(aaz != 0 ? aay : 20);
    }

    /// <summary>
    /// Allowed only while connected (error 211). A PgpException from the negotiation first closes
    /// the connection, ignoring any close error, and is then thrown again.
    /// </summary>
    internal void StartSsl(int timeout)
    {
      lock (aaa)
      {
        if (!this.IsConnectedState())
          throw new PgpException(211, "StartSSL can only be invoked while the control is connected.");

        try
        {
          this.NegotiateSsl(timeout);
        }
        catch (PgpException ex)
        {
          try
          {
            ChangeConnection(false, false);
          }
          catch (PgpException)
          {
          }

          throw ex;
        }
      }

    }

    public void SetSslCertificate(CsrResult certificate)
    {
      sslCertificate = certificate;
    }

    public CsrResult GetSslCertificate()
    {
      return sslCertificate;
    }

    public CsrResult GetClientCertificate()
    {
      return clientCertificate;
    }
    /// <summary>
    /// null clears the certificate without checks. A non-null one must pass uV() (error 223 asks
    /// for a private key) and must not be jV() (error 702). When ClientConstants.p is true, its
    /// jo() handle must also be nonzero (error 281).
    /// </summary>
    public void SetClientCertificate(CsrResult certificate)
    {
      if (certificate != null)
      {
        if (!certificate.uV())
        {
          throw new PgpException(223, "SSLCert must have a private key.");
        }

        if (certificate.jV()) 
        {
          throw new PgpException(702, "PKCS11 certificates are not yet supported for this operation.");
        }

        if (ClientConstants.p && certificate.jo() == System.IntPtr.Zero)
        {
          throw new PgpException(281, "SSLCert must have an X509 certificate.");
        }
      }

      clientCertificate = certificate;
    }

    public void SetSslProviderInternal(string provider)
    {
      lock (aaa)
      {
        sslProviderName = StringUtil.D(provider);
      }
    }

    /// <summary>
    /// "*" stands for the default platform provider and is reported under that provider's name.
    /// </summary>
    public string GetSslProviderName()
    {
      if (sslProviderName.Equals("*"))
      {
        return "Microsoft Unified Security Protocol Provider";
      }

      return sslProviderName;
    }
    /// <summary>
    /// "Internal" clears ClientConstants.p and returns without storing a name, and
    /// "InternalThisInstance" calls n(true) on this instance. Any other value sets
    /// ClientConstants.p and stores the name. ClientConstants.p is static, so the first and last
    /// cases affect every instance.
    /// </summary>
    public void SetSslProvider(string provider)
    {
      lock (aaa)
      {
        if (StringUtil.G(provider, "Internal"))
        {
          ClientConstants.p = false;
          return;
        }
        else if (StringUtil.G(provider, "InternalThisInstance"))
        {
          ((ClientConstants)this).n(true);
          return;
        }
        else
        {
          ClientConstants.p = true;
          SetSslProviderInternal(provider);
        }

      }
    }

    /// <summary>
    /// Reports "Internal" when L() is true, otherwise the platform provider name.
    /// </summary>
    public string GetSslProviderValue()
    {
      if (L())
        return "Internal";
      else
        return this.GetSslProviderName();
    }

    public void SetAcceptAnyServerCert(bool value)
    {
      acceptAnyServerCert = value;
    }
    public bool IsAcceptAnyServerCert()
    {
      return acceptAnyServerCert;
    }

    public virtual void OnSslReady(bool value)
    {
    }

    public virtual bool HasPlatformSsl()
    {
      return false;
    }

    public CsrResult GetLocalCertificate()
    {
      return peerCertificate;
    }
    public void SetSslCipherStrength(int value)
    {
      certChainFlags = value;
    }
    public int GetSslCipherStrength()
    {
      return certChainFlags;
    }
    public string GetSslProtocolList()
    {
      return sslProtocolList;
    }
    public void SetSslProtocolList(string value)
    {
      sslProtocolList = value;
    }

    /// <summary>
    /// Sets bit 2 of aab when both bits of 12288 (4096 and 8192) are on, and clears it otherwise.
    /// 12288 or 16383 set it, while 4096 alone or the default 4032 clear it.
    /// </summary>
    public void SetSslEnabledProtocols(int protocols)
    {
      if ((protocols & 12288) == 12288)
      {
        aab |= 2;
      }
      else
      {
        aab &= ~2;
      }

      sslEnabledProtocols = protocols;
    }

    public int GetSslEnabledProtocols()
    {
      return sslEnabledProtocols;
    }

    public void SetSslSecurityFlags(int flags)
    {
      sslSecurityFlags = flags;
    }

    public int GetSslSecurityFlags()
    {
      return sslSecurityFlags;
    }

    /// <summary>
    /// Any exception from CFLib is turned into false.
    /// </summary>
    public static bool IsCfAvailable()
    {
      try
      {
        return nsoftware.Sys.Internal.Public.CFLib.IsCFAvailable();
      }
      catch (Exception)
      {
        return false;
      }
    }

    /// <summary>
    /// Exceptions are dropped and proxyHost and proxyPort keep their incoming values; DetectProxy
    /// passes "" and -1, which it reads as no proxy.
    /// </summary>
    public static void GetMacProxy(string url, ref string proxyHost, ref int proxyPort)
    {
      try
      {
        nsoftware.Sys.Internal.Public.CFLib.GetMacProxy(url, ref proxyHost, ref proxyPort);
      }
      catch (Exception)
      {
      }
    }

    public static bool TranslateCipherName(string name, ref uint cipherId)
    {
      return nsoftware.Sys.Internal.Public.CertLib.TransCipherName(name, ref cipherId);
    }

    /// <summary>
    /// Allowed only while idle (state 0), not while closing.
    /// </summary>
    public virtual void SetSocket(System.Net.Sockets.Socket socket)
    {
      lock (aaa)
      {
        if (connectionState != 0)
        {
          throw new PgpException(211, "Action impossible in control's present state.");
        }

        socketConnection.ReplaceSocket(socket);
      }
    }

    public virtual void Connect(string host, int port)
    {
      SetRemoteHost(host);
      this.SetRemotePort(port);
      ConnectInternal(true);
    }

    public virtual void Disconnect()
    {
      ConnectInternal(false);
    }

    public virtual void SendBytes(byte[] data)
    {
      this.SendData(data);
    }

    public virtual FirewallSettings GetFirewallSettings()
    {
      return firewallSettings;
    }

    /// <summary>
    /// Stores a clone, so the caller's object is not shared; if Clone throws, the caller's instance
    /// is used instead. j(false) is then called on whichever object was stored.
    /// </summary>
    public virtual void SetFirewallSettings(FirewallSettings settings)
    {
      lock (aaa)
      {
        if (connectionState == 0 || connectionState == 3)
        {
          if (settings != null)
          {
            try
            {
              firewallSettings = (FirewallSettings)settings.Clone();
            }
            catch (Exception)
            {
              firewallSettings = settings;
            }
            firewallSettings.j(false);
          }
          else
          {
            firewallSettings = null;
          }
        }
        else
        {
          throw new PgpException(211, "Action impossible in control's present state.");
        }
      }
    }
    public byte[] GetFirewallData()
    {
      return firewallData;
    }
    /// <summary>
    /// Allowed only while idle or closing. It fills a new array of length bytes from data starting
    /// at offset; null sets ClientConstants.zh instead.
    /// </summary>
    public void SetFirewallData(byte[] data, int offset, int length)
    {
      lock (aaa)
      {
        if (connectionState == 0 || connectionState == 3)
        {
          if (data == null)
          {
            firewallData = ClientConstants.zh;
          }
          else
          {
            firewallData = new byte[length];
            ArrayUtil.u(data, offset, firewallData, 0, length);
          }
        }
        else
        {
          throw new PgpException(211, "Action impossible in control's present state.");
        }
      }
    }

    /// <summary>
    /// A null array passes length 0 and reaches the null branch.
    /// </summary>
    public void SetFirewallData(byte[] data)
    {
      this.SetFirewallData(data, 0, data == null ? 0 : data.Length);
    }

    public virtual void SetLocalHost(string host)
    {
      string msg;
      lock (aaa)
      {
        if (connectionState == 0 || connectionState == 3)
        {
          localHostValue = host;
          socketConnection.SetLocalHost(StringUtil.D(host));
        }
        else
        {
          msg = "Cannot change the LocalHost at this time. A connection is in progress.";
          throw new PgpException(107, msg);
        }
      }
    }

    /// <summary>
    /// Only while connected does the stored LocalHost value take priority; before that the socket
    /// reports its own local name.
    /// </summary>
    public virtual string GetLocalHost()
    {
      lock (aaa)
      {
          if (connectionState == 2 && localHostValue.Length > 0)
          {
            return localHostValue;
          }
          else
          {
            return socketConnection.LocalHostName();
          }
      }
    }

    public virtual void SetLocalPort(int port)
    {
      string msg;

      lock (aaa)
      {
        if (connectionState == 0 || connectionState == 3)
        {
          socketConnection.SetLocalPort(port);
        }
        else
        {
          msg = "Cannot change the LocalPort at this time. A connection is in progress.";
          throw new PgpException(106, msg);
        }
      }

    }

    public virtual int GetLocalPort()
    {
      lock (aaa)
      {
        if (connectionState == 2 && localPortValue != 0)
        {
          return localPortValue;
        }
        else
        {
          return (int)socketConnection.LocalPort();
        }
      }
    }

    public virtual void SetRemoteHost(string host)
    {
      string msg;

      lock (aaa)
      {
        if (connectionState == 0 || connectionState == 3)
        {
          remoteHost = StringUtil.D(host);
        }
        else
        {
          msg = "Cannot change the RemoteHost at this time. A connection is in progress.";
          throw new PgpException(101, msg);
        }
      }

    }

    public string GetRemoteHost()
    {
      return remoteHost;
    }

    /// <summary>
    /// Any exception from the socket is turned into an empty string, as is a null socketConnection.
    /// </summary>
    public string GetRemoteHostIp()
    {
      try
      {
        if (socketConnection != null)
        {
          return socketConnection.RemoteHostName();
        }
      }
      catch (Exception )
      {
      }

      return "";
    }
    public void SetRemotePort(int port)
    {
      string msg;

      lock (aaa)
      {
        if (connectionState == 0 || connectionState == 3)
        {
          remotePort = port;
        }
        else
        {
          msg = "Cannot change the RemotePort at this time. A connection is in progress.";
          throw new PgpException(100, msg);
        }

      }
    }
    public virtual int GetRemotePort()
    {
      return remotePort;
    }

    /// <summary>
    /// Also clears sslStartPhase, so a new timed operation starts with no explicit-SSL progress.
    /// </summary>
    internal override void IR()
    {
      base.IR();
      sslStartPhase = 0;
    }

    /// <summary>
    /// Front end for Connect and Disconnect. A call is blocking when aay is positive, or when it is
    /// a connect and connectionTimeout is positive. useTimeout is true only for blocking calls made
    /// while aaz is 0; IR then starts the timing, and the finally block resets aaz and runs
    /// OnBeforeCheck when abf is set. Connects are refused while connecting (1105) or connected
    /// (104).
    /// </summary>
    public virtual void ConnectInternal(bool connect)
    {
      bool blocking;
      bool useTimeout;

      lock (aaa)
      {
        blocking = aay > 0 || (connect && connectionTimeout > 0);
        useTimeout = blocking && (aaz == 0);

        if (connect)
        {
          if (connectionState == 1)
          {
            throw new PgpException(1105, "Already connecting. If you want to reconnect, close the current connection first.");
          }
          else if (connectionState == 2)
          {
            throw new PgpException(104, "Already connected. If you want to reconnect, close the current connection first.");
          }

          if (useTimeout)
          {
            IR();
          }
          else
          {
            // Without IR, sslStartPhase is still cleared so an explicit SSL sequence starts over.
            this.sslStartPhase = 0;
          }
        }

        try
        {
          ChangeConnection(connect, blocking);
        }
        finally
        {
          if (useTimeout)
          {
            aaz = 0;

            if (abf)
            {
              this.OnBeforeCheck();
            }
          }
        }
      }
    }

    /// <summary>
    /// Starts a connect or disconnect on socketConnection and, when blocking, drives MD until a
    /// callback changes connectionState and no SSL negotiation is running. For a blocking connect,
    /// connectionTimeout temporarily replaces aay. The finally block restores the old aay, and the
    /// old aaz too when base.S is true.
    /// </summary>
    internal virtual void ChangeConnection(bool connect, bool blocking)
    {
      int savedTimeout = aay;
      long savedDeadline = aaz;
      bool restoreTimeout = false;

      if (connect && blocking)
      {
        if (connectionTimeout > 0)
        {
          aay = connectionTimeout;
          restoreTimeout = true;
        }
        if (aay > 0)
          IR();
      }
      else if (!connect && blocking && aay > 0) {
        // A blocking disconnect with a positive aay calls MU first.
        this.MU();
      }

      try
      {
        if (connect)
        {
          UpdateSslMode();
          // Proxy detection runs only while not connected and when firewallSettings.f() is true.
          // When ProxyResolver.M(host, port, null) returns true, it calls W(0), the same call the
          // FirewallType setting uses to store a type.
          if (this.IsConnectedState() == false && firewallSettings != null && firewallSettings.f())
          {
            if (ProxyResolver.M(remoteHost, remotePort, (string)null) == false)
            {
              this.DetectProxy();
            }
            else
            {
              firewallSettings.W(0);
            }
          }

          bool bypassProxy;

          // The result from matching the ProxyExceptions list is passed, negated, to
          // firewallSettings.x.
          bypassProxy = ProxyResolver.M(GetProxyExceptions(), remoteHost, remotePort, (string)null);

          if (firewallSettings != null)
          {
            firewallSettings.x(bypassProxy == false);
          }

          // Through a proxy, the socket dials the proxy host and port; remoteHost and remotePort
          // travel later inside the proxy request.
          if (IsFirewallConnection())
          {
            socketConnection.SetRemoteHost(firewallSettings.P());
            socketConnection.SetRemotePort(firewallSettings.r());
          }
          else
          {
            socketConnection.SetRemoteHost(remoteHost);
            socketConnection.SetRemotePort(remotePort);
          }

          // Per-connection state is cleared before the socket starts, so the callbacks for the new
          // attempt begin in state 1 with an empty reply buffer and no stored negotiated ALPN.
          negotiatedAlpn = "";
  
          connectionState = 1;
          firewallState = 0;
          responseBuffer.b();
          ((ClientConstants)this).t(null);
          socketConnection.SetReadEnabled(true);
        }
        else
        {
          // Disconnecting while idle only tells the socket to close and returns; no state change
          // or event follows.
          if (connectionState == 0)
          {
            socketConnection.Disconnect(false, false);
            return;
          }
          connectionState = 3;
        }

        connectMode = blocking ? 1 : 2;
        // startState is compared in the wait loop below; if the socket call throws, the state is
        // forced back to 0 before the error is thrown again.
        int startState = connectionState;
        try{
        socketConnection.Disconnect(connect, blocking);
        }catch (PgpException ex){
          connectionState = 0;
          throw ex;
        }
        // Blocking loop: a connect started in state 1 ends once OnConnected sets 2 or 0 and no SSL
        // negotiation is running. If MD throws, the connection is closed, a Disconnected event
        // fires only if the state was 2, and the error is thrown again.
        if (connectMode == 1)
          while (startState == connectionState || isNegotiatingSsl)
          {
            try
            {
              this.MD();
            }
            catch (PgpException ex)
            {
              bool wasConnected = connectionState == 2;

              connectionState = 0;
              socketConnection.Disconnect(false, false);
              if (wasConnected)
                this.OnDisconnectedInternal(ex);
              throw ex;
            }
          }
      }
      finally
      {
        if (restoreTimeout)
        {
          aay = savedTimeout;

          if (base.S)
          {
            aaz = savedDeadline;
          }
        }
      }
    }

    /// <summary>
    /// Fills firewallSettings from system proxy data. When ClientConstants.h() is true and CFLib is
    /// available, an https proxy for the host is tried first and a SOCKS one second. Otherwise the
    /// ProxyResolver text is split at ';' and socks=host:port and https=host:port entries are read.
    /// For "https=p1:8080;socks=p2:1080", host p1, port 8080 and type 1 are stored through y, b and
    /// W.
    /// </summary>
    private void DetectProxy()
    {
      string proxyHost;
      int proxyPort;
      DelimitedReader reader;
      string socksHost, httpsHost;
      int socksPort, httpsPort;
      string entry;
      int equalsPos, colonPos;
      if (ClientConstants.h())
      {
        if (IsCfAvailable())
        {
          proxyHost = "";
          proxyPort = -1;
          GetMacProxy("https://" + remoteHost, ref proxyHost, ref proxyPort);

          if (proxyHost.Length > 0 && proxyPort > -1)
          {
            firewallSettings.y(proxyHost);
            firewallSettings.b(proxyPort);
            firewallSettings.W(1);
            return;
          }

          GetMacProxy("socks://" + remoteHost + ":" + remotePort, ref proxyHost, ref proxyPort);

          if (proxyHost.Length > 0 && proxyPort > -1)
          {
            firewallSettings.y(proxyHost);
            firewallSettings.b(proxyPort);
            firewallSettings.W(3);
            return;
          }

        }
      }

      // With nothing to read, the firewall settings stay as they were.
      if (ProxyResolver.r(this.raiseProxyReadErrors) == false)
        return;

      reader = new DelimitedReader(ProxyResolver.L(this.raiseProxyReadErrors), ";");
      socksHost = "";
      httpsHost = "";
      socksPort = -1;
      httpsPort = -1;

      while (reader.f())
      {
        entry = reader.s();
        equalsPos = entry.IndexOf("=");
        colonPos = entry.IndexOf(":");

        // An entry needs both '=' and ':'. The positions of '=' and the first ':' split host from
        // port, and the port text goes to int.Parse, so a non-numeric port throws out of this
        // method.
        if (equalsPos > -1 && colonPos > -1 && entry.StartsWith("socks="))
        {
          socksHost = StringUtil.q(entry, equalsPos + 1, colonPos);
          socksPort = int.Parse(StringUtil.L(entry, colonPos + 1).Trim());
        }
        else if (equalsPos > -1 && colonPos > -1 && entry.StartsWith("https="))
        {
          httpsHost = StringUtil.q(entry, equalsPos + 1, colonPos);
          httpsPort = int.Parse(StringUtil.L(entry, colonPos + 1).Trim());
        }
      }

      // An https entry wins over a socks entry when both appear, whatever their order; a socks
      // entry alone gives type 3.
      if (httpsHost.Length > 0 && httpsPort > -1)
      {
        firewallSettings.y(httpsHost);
        firewallSettings.b(httpsPort);
        firewallSettings.W(1);
      }
      else if (socksHost.Length > 0 && socksPort > -1)
      {
        firewallSettings.y(socksHost);
        firewallSettings.b(socksPort);
        firewallSettings.W(3);
      }
    }

    public virtual bool IsConnectedState()
    {
      return connectionState == 2;
    }

    /// <summary>
    /// Stores the read flag and applies it to the socket only while connected; CompleteConnection
    /// applies the stored value once connecting ends.
    /// </summary>
    public virtual void SetKeepAlive(bool value)
    {
      lock (aaa)
      {
        readEnabled = value;
        if (connectionState == 2)
        {
          socketConnection.SetReadEnabled(value);
        }
      }
    }

    /// <summary>
    /// Replaces eolBytes with the value from StringUtil.o. The socket gets it now when connected,
    /// or from RestoreLineSettings at connect.
    /// </summary>
    public void SetCustomData(byte[] value)
    {
      lock (aaa)
      {
        eolBytes = StringUtil.o(value);
        if (connectionState == 2)
        {
          socketConnection.SetDelimiter(eolBytes);
        }
      }
    }

    public byte[] GetCustomData()
    {
      return eolBytes;
    }

    /// <summary>
    /// isSendingFile and bytesSent are set before the file opens, so GetPendingBytes reports
    /// progress from zero; an IOException while opening becomes error 303.
    /// </summary>
    public virtual void SendFile(string fileName)
    {
      try
      {
          isSendingFile = true;
          bytesSent = 0;
          System.IO.Stream source = new FileDataSource(fileName);
          System.IO.Stream decoded = new DecodingStream(source);
          this.SendStream((ContentStream)decoded, true);
      }
      catch (IOException ex)
      {
        string msg = "Could not open file: " + PgpException.b(ex);
        throw new PgpException(303, msg);
      }
    }

    /// <summary>
    /// Copies a ContentStream to the connection. It refuses with error 702 unless the socket is
    /// blocking or v() is nonzero. The buffer takes the socket send-buffer size, or 65536 when that
    /// is 0. Each filled buffer goes out through SendRange with aaa held for that buffer only, so
    /// other writers can slip in between buffers but not inside one.
    /// </summary>
    public virtual void SendStream(ContentStream input, bool closeInput)
    {
      try
      {
        if (!(socketConnection.Blocking() || ((BaseSocketClient)this).v() != 0))
        {
          throw new PgpException(702, "This operation cannot be performed in a non-blocking manner.");
        }

        bool useTimeout = aay > 0 && aaz == 0;

        if (useTimeout)
        {
          IR();
        }

        try
        {
          byte[] buffer = new byte[GetOutBufferSizeInternal() == 0 ? 65536 : GetOutBufferSizeInternal()];
          int count = -1;

          // The loop ends when input.X returns 0 or less; a read IOException becomes error 305.
          while ((count = input.X(buffer, 0, buffer.Length)) > 0)
          {
            bool lockTaken = false;

            try
            {
              System.Threading.Monitor.Enter(aaa, ref lockTaken);
              this.SendRange(buffer, 0, count, 1);
              if (isSendingFile)
              {
                bytesSent += count;
              }
            }
            finally
            {
              if (lockTaken)
                System.Threading.Monitor.Exit(aaa);
            }

          }
        }
        finally
        {
          if (useTimeout)
          {
            aaz = 0;

            if (abf)
            {
              this.OnBeforeCheck();
            }
          }
        }
      }
      catch (IOException ex)
      {
        throw new PgpException(305, "Cannot read from stream: " + PgpException.b(ex));
      }
      finally
      {
        // With closeInput, the source is closed even when sending fails, and an IOException from
        // closing is dropped.
        try
        {
          if (closeInput && input != null)
            input.IY();
        }
        catch (IOException ) { }
      }
    }

    public virtual void SetOutputStream(ContentStream stream)
    {
      outputStream = stream;
    }

    protected internal virtual void SafeDisconnect()
    {
      try
      {
        ChangeConnection(false, false);
      }
      catch (PgpException) { }
    }

    public void SendData(byte[] data)
    {
      if ((data == null || data.Length == 0))
        return;
      Send(data, 0, data.Length);
    }

    /// <summary>
    /// Writes the range in one call with no chunking, and throws 1117 unless connected. When aay is
    /// positive and aaz is 0, it starts timing with IR and resets aaz afterwards. Clearing
    /// isSendingFile first makes GetPendingBytes stop reporting file progress.
    /// </summary>
    public virtual void Send(byte[] data, int offset, int length)
    {
      isSendingFile = false;
      bool lockTaken = false;
      if (data == null || length == 0)
        return;

      try
      {
        System.Threading.Monitor.Enter(aaa, ref lockTaken);
        if (connectionState == 2)
        {
          bool useTimeout = aay > 0 && aaz == 0;
          if (useTimeout)
          {
            IR();
          }

          try
          {
            socketConnection.WriteSegment(data, offset, length);
          }
          finally
          {
            if (useTimeout)
            {
              aaz = 0;

              if (abf)
              {
                this.OnBeforeCheck();
              }
            }
          }
        }
        else
        {
          throw new PgpException(1117, "Action impossible while not connected.");
        }
      }
      finally
      {
        if (lockTaken)
          System.Threading.Monitor.Exit(aaa);
      }
    }

    /// <summary>
    /// Splits data into pieces of at most chunkSize and queues each with the given code, holding
    /// aaa for the whole loop. For length 150000 and chunkSize 65536 the pieces are 65536, 65536
    /// and 18928. The state is checked before every piece, so a drop part-way throws 1117 after the
    /// earlier pieces were queued.
    /// </summary>
    internal void SendChunks(byte[] data, int offset, int length, int code, int chunkSize)
    {
      object lockObject = default;
      int chunk = 0;
      bool lockTaken = false;

      try
      {
        System.Threading.Monitor.Enter(lockObject = aaa, ref lockTaken);
        while (length > 0)
        {
          if (connectionState != 2)
          {
            throw new PgpException(1117, "Action impossible while not connected.");
          }

          chunk = length > chunkSize ? chunkSize : length;

          socketConnection.QueueWrite(data, offset, chunk, code);

          offset += chunk;
          length -= chunk;
        }
      }
      finally
      {
        if (lockTaken)
          System.Threading.Monitor.Exit(lockObject);
      }
    }

    internal virtual void SendWithCode(byte[] data, int code)
    {
      this.SendChunks(data, 0, data.Length, code, 65536);
    }

    internal void SendRange(byte[] data, int offset, int length, int code)
    {
      this.SendChunks(data, offset, length, code, 65536);
    }


    /// <summary>
    /// Returns 0 when not connected, the running byte count during SendFile, and 0 when v() is
    /// nonzero; otherwise it returns the value of socketConnection.GetReplyCode().
    /// </summary>
    public virtual int GetPendingBytes()
    {
      lock (aaa)
      {
        if (connectionState != 2)
        {
          return 0;
        }

        if (isSendingFile)
        {
          return bytesSent;
        }

        if (((BaseSocketClient)this).v() != 0)
        {
          return 0;
        }

        return socketConnection.GetReplyCode();
      }
    }

    public virtual bool IsEnabledFlag()
    {
      return isSslCloseRequested;
    }

    /// <summary>
    /// Sets maxLineLength and the socket buffer size together; RestoreLineSettings applies
    /// maxLineLength again after a proxy handshake shrinks that size.
    /// </summary>
    public void SetOutBufferSize(int value)
    {
      lock (aaa)
      {
        maxLineLength = value;
        socketConnection.SetBufferSize(value);
      }
    }

    public int GetOutBufferSize()
    {
      return maxLineLength;
    }

    public bool GetUseHttpPolicy()
    {
      return this.socketConnection.GetKeepOpen();
    }

    public void SetUseHttpPolicy(bool value)
    {
      lock (aaa)
      {
        this.socketConnection.SetKeepOpen(value);
      }
    }

    /// <summary>
    /// Applies the socket linger option; noLmResponse itself changes only through the
    /// NoLMResponseNTLMv1 setting.
    /// </summary>
    public void SetNoLmResponse(bool value)
    {
      lock (aaa)
      {
        this.socketConnection.ApplyLinger(value);
      }
    }

    public bool GetLingerFlag()
    {
      return this.socketConnection.LingerEnabled();
    }

    public void SetLingerTime(int value)
    {
      lock (aaa)
      {
        this.socketConnection.SetLingerTime(value);
      }
    }

    public int GetLingerTime()
    {
      return this.socketConnection.LingerTime();
    }

    public void SetTcpNoDelay(bool value)
    {
      lock (aaa)
      {
        this.socketConnection.SetDebug(value);
      }
    }

    public bool GetTcpNoDelay()
    {
      return this.socketConnection.Debug();
    }

    public virtual void SetTcpKeepAlive(bool value)
    {
      lock (aaa)
      {
        this.socketConnection.ApplyKeepAlive(value);
      }
    }

    public virtual bool GetTcpKeepAlive()
    {
      return this.socketConnection.KeepAliveEnabled();
    }

    public void SetKeepAliveTime(int value)
    {
      lock (aaa)
      {
        this.socketConnection.SetKeepAliveTime(value);
      }
    }

    public int GetKeepAliveTime()
    {
      return this.socketConnection.KeepAliveTime();
    }

    public virtual void SetKeepAliveInterval(int value)
    {
      lock (aaa)
      {
        this.socketConnection.SetKeepAliveInterval(value);
      }
    }

    public virtual int GetKeepAliveInterval()
    {
      return this.socketConnection.KeepAliveInterval();
    }

    public virtual void SetInBufferSize(int value)
    {
      lock (aaa)
      {
        this.socketConnection.ApplyReceiveBufferSize(value);
      }
    }
    
    public int GetInBufferSize()
    {
      return this.socketConnection.ReceiveBufferSize();
    }

    public virtual void SetOutBufferSizeInternal(int value)
    {
      lock (aaa)
      {
        this.socketConnection.SetSendBufferSize(value);
      }
    }

    public int GetOutBufferSizeInternal()
    {
      return this.socketConnection.SendBufferSize();
    }

    internal void SetMaxTransferRate(long value)
    {
      lock (aaa)
      {
        this.socketConnection.SetBandwidthLimit(value);
      }
    }

    internal long GetMaxTransferRate()
    {
      return this.socketConnection.GetBandwidthLimit();
    }

    /// <summary>
    /// A positive value also switches the socket to blocking mode, and zero or less to
    /// non-blocking.
    /// </summary>
    public override void OnConnectionStart(int value)
    {
      base.OnConnectionStart(value);
      this.socketConnection.SetBlocking((value > 0));
    }

    /// <summary>
    /// True only with settings present, a nonzero firewall type and CC() true; OnDisconnected and
    /// OnDataReceived use the same three tests to choose the proxy path.
    /// </summary>
    public bool IsFirewallConnection()
    {
      return firewallSettings != null && firewallSettings.s() != 0 && firewallSettings.CC();
    }

    /// <summary>
    /// Returns a header line ending in CRLF, or an empty string when StringUtil.Dz reports the K()
    /// value as empty, so callers can append it without checks.
    /// </summary>
    private string GetUserAgentHeader()
    {
      string userAgent = firewallSettings.K();

      if (!StringUtil.Dz(userAgent))
      {
        return "User-Agent: " + userAgent + "\r\n";
      }

      return "";
    }

    /// <summary>
    /// Sends an HTTP/1.0 CONNECT naming remoteHost:remotePort, such as "CONNECT host:443 HTTP/1.0".
    /// A non-empty firewallSettings.C() value goes into a Basic Proxy-Authorization header exactly
    /// as stored, with no encoding here. FirewallData bytes, when set, follow the headers before
    /// the final ClientConstants.zm write.
    /// </summary>
    private void SendHttpConnect()
    {
      // Request line
      string request = "CONNECT " + remoteHost + ":" + remotePort + " HTTP/1.0\r\n";

      string authorization = firewallSettings.C();

      if (authorization.Length > 0)
      {
        request += "Proxy-Authorization: " + "Basic " + authorization + "\r\n";
      }

      request += GetUserAgentHeader(); // User-Agent

      SendRawBytes(StringUtil.DQ(request.ToString()));

      if (firewallData.Length > 0)
      {
        SendRawBytes(firewallData);
      }

      SendRawBytes(ClientConstants.zm);
    }

    /// <summary>
    /// Handles the reply to SendHttpConnect in line mode. Until statusLine is set, data collects in
    /// authBuffer; on the first complete line, a trailing CR (13) is cut off before the line is
    /// stored. After that, an empty line or one starting with CR ends the headers and the status is
    /// judged. Every piece also goes to OnDataLine, minus the CR trimmed from the status line.
    /// </summary>
    private void ProcessHttpTunnelResponse(byte[] data, bool lineComplete)
    {
      int length = data.Length;
      int lineLength;

      if (statusLine == null)
      {
        if (lineComplete)
        {
          authBuffer.B(data, 0, data.Length);
          lineLength = authBuffer.D();

          if (authBuffer.f(lineLength - 1) == 13)
          {
            lineLength--;
            length--;
          }

          statusLine = authBuffer.X(0, lineLength);
        }
        else
        {
          authBuffer.D(data);
        }
      }
      else
      {
        if (lineComplete && (data.Length == 0 || data[0] == 13))
        {
          try
          {
            // Index 9 is the first digit of the status code, because "HTTP/1.0 " takes nine
            // characters, so "HTTP/1.0 200 OK" opens the tunnel. Any exception, such as a status
            // line shorter than 10 bytes, becomes the same error 118, with the line decoded using
            // httpErrorEncoding.
            if (statusLine[9] == '2')
            {
              OnTunnelEstablished();
            }
            else
            {
              throw new PgpException(118, "Firewall error. " + StringUtil.b(statusLine, httpErrorEncoding) + ".");
            }
          }
          catch (Exception)
          {
            throw new PgpException(118, "Firewall error. " + StringUtil.b(statusLine, httpErrorEncoding) + ".");
          }
        }
      }

      if (length == data.Length)
      {
        OnDataLine(data);
      }
      else
      {
        byte[] trimmed = StringUtil.s(data, 0, length);
        OnDataLine(trimmed);
      }
    }

    /// <summary>
    /// Type 4 uses NTLM; type 5, the other type that reaches the NTLM path, uses Negotiate.
    /// </summary>
    private string GetAuthScheme()
    {
      return firewallSettings.s() == 4 ? "NTLM" : "Negotiate";
    }

    /// <summary>
    /// Passes the attached stream's default tag when an SSL stream is active, and null otherwise.
    /// </summary>
    private object GetChannelBinding()
    {
      return socketConnection.GetActiveStream() == null ? null : socketConnection.GetActiveStream().GetDefaultTag();
    }

    /// <summary>
    /// Produces the Proxy-Authorization token text. On first use the authenticator is built with
    /// the useSystemSspi and extendedProtection values of that moment, plus the NTLMv2 flag and
    /// GetLocalCertificate(), so later changes reach it only after ResetFields drops it.
    /// noLmResponse is applied on every call. The empty challenge from SendNtlmConnect starts the
    /// exchange. Line breaks are removed so the token fits on one header line, a null token gives
    /// "", and any exception becomes PgpException code 0.
    /// </summary>
    internal string BuildAuthToken(string scheme, string user, string password, string host, string challenge)
    {
      if (ntlmAuthenticator == null)
      {
        ntlmAuthenticator = new NtlmAuthenticator(false, useSystemSspi, extendedProtection);
        ntlmAuthenticator.f(this.GetUseNtlmV2());
        ntlmAuthenticator.P(this.GetLocalCertificate());
      }

      try
      {
        ntlmAuthenticator.L(noLmResponse);
        byte[] challengeBytes = StringUtil.K(StringUtil.DG(challenge));
        byte[] token = ntlmAuthenticator.o(scheme, user, domainName, password, host, challengeBytes, GetChannelBinding());
        if (token == null) return "";

        string encoded = StringUtil.Dn(StringUtil.t(token));
        return encoded.Replace("\r\n", "");
      }
      catch (Exception ex)
      {
        throw new PgpException(0, PgpException.b(ex));
      }
    }

    /// <summary>
    /// Returns "" until BuildAuthToken has created the authenticator. Otherwise it passes the
    /// converted challenge, flags and the done array to ntlmAuthenticator.R and encodes the result,
    /// keeping any line breaks, unlike the other token helpers.
    /// </summary>
    internal string ProcessDigestResponse(string challenge, int flags, bool[] done)
    {
       
      if (ntlmAuthenticator == null) return "";
      {
        try
        {
          byte[] challengeBytes = StringUtil.K(StringUtil.DG(challenge));
          byte[] response = ntlmAuthenticator.R(challengeBytes, flags, done);

          string encoded = StringUtil.Dn(StringUtil.t(response));
          return encoded;
        }
        catch (Exception ex)
        {
          throw new PgpException(0, PgpException.b(ex));
        }
      }
    }

    /// <summary>
    /// Returns "" until an authenticator exists; otherwise it encodes the output of
    /// ntlmAuthenticator.S and removes line breaks, as BuildAuthToken does.
    /// </summary>
    internal string WrapSecurityToken(byte[] data, int flags, bool encrypt)
    {
       
      if (ntlmAuthenticator == null) return "";
      {
        try
        {
          byte[] wrapped = ntlmAuthenticator.S(data, flags, encrypt);

          string encoded = StringUtil.Dn(StringUtil.t(wrapped));
          return encoded.Replace("\r\n", "");
        }
        catch (Exception ex)
        {
          throw new PgpException(0, PgpException.b(ex));
        }
      }
    }

    /// <summary>
    /// Feeds the server challenge through ProcessDigestResponse and ignores its text, then wraps a
    /// reply of 4 + user length bytes: byte 0 is 1, bytes 1 to 3 stay 0, and the user name follows.
    /// For user "abc" the message is 1, 0, 0, 0, 'a', 'b', 'c' before it is wrapped with encrypt
    /// set to true.
    /// </summary>
    internal string BuildSaslResponse(string challenge, string user)
    {
      if (ntlmAuthenticator == null) return "";
      {
        bool[] done = new bool[]
        {
        false
        };

        ProcessDigestResponse(challenge, 0, done);

        byte[] userBytes = StringUtil.DQ(user);

        byte[] message = new byte[4 + userBytes.Length];
        message[0] = 1;
        // Compose array with security layer and maximum buffer size
        ArrayUtil.u(userBytes, 0, message, 4, userBytes.Length);

        return this.WrapSecurityToken(message, 0, true);
      }
    }

    protected internal virtual void SendRawBytes(byte[] data)
    {
      socketConnection.WriteAll(data);
    }

    /// <summary>
    /// First leg of NTLM or Negotiate proxy authentication. It builds a token from an empty
    /// challenge, logs the current user at level 2, and sends CONNECT with the token and
    /// Proxy-Connection: Keep-Alive, so the challenge round can use the same socket. State 1 then
    /// waits for the status line in ProcessNtlmProxyData.
    /// </summary>
    private void SendNtlmConnect()
    {
      String token = BuildAuthToken(GetAuthScheme(), firewallSettings.v(), firewallSettings.n(), GetRemoteHost(), "");
      FireLog(2, GetCurrentNtlmUser(), "Info");
      string request;

      // Request line
      request = "CONNECT " + remoteHost + ":" + remotePort + " HTTP/1.0\r\n" + "Proxy-Authorization: " + GetAuthScheme() + " " + token + "\r\n" +
        "Proxy-Connection: Keep-Alive\r\n" + GetUserAgentHeader();

      SendRawBytes(StringUtil.DQ(request.ToString()));

      if (firewallData.Length > 0)
      {
        SendRawBytes(firewallData);
      }

      SendRawBytes(ClientConstants.zm);

      firewallState = 1;
    }

    private void SendDigestConnect()
    {
      String request;
      
      // Request line
      request = "CONNECT " + remoteHost + ":" + remotePort + " HTTP/1.0\r\nHost: " + remoteHost + ":" + remotePort + "\r\nContent-Length: 0" +
        "\r\nProxy-Connection: Keep-Alive\r\nPragma: no-cache\r\n" + GetUserAgentHeader();

      SendRawBytes(StringUtil.DQ(request.ToString()));

      if (firewallData.Length > 0)
      {
        SendRawBytes(firewallData);
      }

      SendRawBytes(ClientConstants.zm);

      firewallState = 1;
    }

    /// <summary>
    /// Sends the second CONNECT with the header that digestBuilder.y() produces after u and U
    /// receive the user, password, method CONNECT and firewallSettings.D(). The request already
    /// ends with the blank line, so no separate terminator is written, and state 5 waits for the
    /// final status.
    /// </summary>
    private void SendDigestAuthorization()
    {
      digestBuilder.u(firewallSettings.v(), firewallSettings.n());
      digestBuilder.U("CONNECT", firewallSettings.D(), ClientConstants.zh);
      string authorization = digestBuilder.y();

      string request;

      // Request line 
      request = "CONNECT " + GetRemoteHost() + ":" + GetRemotePort() + " HTTP/1.0\r\n" +
        "Content-Length: 0\r\nProxy-Connection: Keep-Alive\r\nPragma: no-cache\r\nProxy-Authorization: " + authorization + "\r\n" + GetUserAgentHeader() + "\r\n";

      SendRawBytes(StringUtil.DQ(request));
      firewallState = 5;
    }

    /// <summary>
    /// Digest proxy state machine. 1 reads the status line. 2 reads headers. 7 reads a chunk size.
    /// 3 skips the body. 4 sends the authorized CONNECT. 5 reads the final status. 9 skips the
    /// headers of a first 2xx reply. 6 means the
    /// tunnel is up. In line mode a step runs on each complete line. Once line mode is off, it runs
    /// on every block of data.
    /// </summary>
    private void ProcessDigestProxyData(byte[] data, bool lineComplete)
    {
      // Every piece is appended first. A step runs only on a complete line or when line mode is
      // off, and responseBuffer is emptied after each step.
      responseBuffer.D(data);
      if (lineComplete || !socketConnection.GetSecureFlag())
      {
        string line = "";
        int firstSpace = 0;
        int secondSpace = 0;
        string statusCode = "";
        string statusText = "";
        switch (firewallState)
        {
          case 1:
            line = responseBuffer.P();

            firstSpace = line.IndexOf(" ");
            secondSpace = line.IndexOf(" ", firstSpace + 1);
            statusCode = StringUtil.q(line, firstSpace + 1, secondSpace);
            statusText = StringUtil.L(line, secondSpace + 1);

            // A status line with fewer than two spaces or a non-numeric code makes this parsing
            // throw, and the catch in OnDataReceived then ends the handshake.
            int code = int.Parse(statusCode.Trim());
            // Only 401, 407 or a 2xx reply is accepted for the first CONNECT. A 2xx means the
            // proxy needed no authentication, so the tunnel is finished when its headers end.
            if (!(code == 401 || code == 407 || statusCode[0] == '2'))
            {
              // The connection is closed before the error is raised, and FireError gives the sinks
              // the raw status line.
              ChangeConnection(false, false);
              FireError(118, line);
              string msg = "Firewall error while attempting digest authentication. Expected 401 or 407 but got: " + code + " " + statusText;
              throw new PgpException(118, msg);
            }

            responseBuffer.b();

            if (statusCode[0] == '2')
            {
              firewallState = 9;
            }
            else
            {
              firewallState = 2;
            }

            break;
          case 2:
            line = responseBuffer.P();

            // The blank line ends the headers. A chunked body goes to state 7 for its size line;
            // otherwise line mode goes off and the body is counted raw in state 3, or, with no
            // body, the authorized CONNECT goes out at once. The blank line then still passes
            // through the header matching below and matches nothing.
            if (line.Length == 0)
            {
              if (isChunked)
              {
                firewallState = 7;
                break;
              }

              firewallState = 3;
              socketConnection.SetSecureFlag(false);
              socketConnection.SetDelimiter(ClientConstants.zh);
              if (contentLength == 0)
              {
                firewallState = 4;
                SendDigestAuthorization();
              }
            }

            string headerName = HttpHeaderParser.K(line);
            string headerValue = HttpHeaderParser.s(line);

            // Content-Length also clears isChunked and restarts the byte count; only challenges
            // that begin with "digest" reach digestBuilder.Ia.
            if (StringUtil.G(headerName, "Content-Length"))
            {
              contentLength = int.Parse(headerValue.Trim());
              bytesReceived = 0;
              isChunked = false;
            }
            else if (StringUtil.G(headerName, "Proxy-Authenticate"))
            {
              if (headerValue.ToLower().Trim().StartsWith("digest"))
              {
                digestBuilder.Ia(headerValue);
              }
            }
            else if (StringUtil.G(headerName, "Transfer-Encoding"))
            {
              if (headerValue.Length > 0 && StringUtil.G(headerValue, "Chunked"))
              {
                isChunked = true;
              }
            }

            break;
          case 7:
            try
            {
              // Chunk sizes are hexadecimal, so "1a" gives 26. A size of 0 ends the body: line
              // mode goes off, and state 4 sends the authorization when the next data arrives. An
              // unreadable size becomes error 118.
              contentLength = int.Parse(responseBuffer.P().Trim(), NumberStyles.HexNumber);
              bytesReceived = 0;
              if (contentLength == 0)
              {
                socketConnection.SetSecureFlag(false);
                socketConnection.SetDelimiter(ClientConstants.zh);
                firewallState = 4;
              }
              else
              {
                firewallState = 3;
              }
            }
            catch (Exception ex)
            {
              throw new PgpException(118, "Failed to parse trunked length: " + PgpException.b(ex));
            }

            break;

          case 4:
            SendDigestAuthorization();
            break;
          case 3:
            // Counts raw body bytes. A plain body stays here until bytesReceived reaches
            // contentLength and then sends the authorization; with Content-Length 300, blocks of
            // 200 and 100 trigger it on the second. For a chunked body, a count still below the
            // chunk size gains 2 and stays here, and otherwise state 7 reads the next size.
            bytesReceived += data.Length;

            if (!(isChunked || bytesReceived >= contentLength))
            {
              break;
            }

            if (isChunked)
            {
              if (bytesReceived < contentLength)
              {
                bytesReceived += 2;
              }
              else
              {
                firewallState = 7;
              }

              break;
            }

            firewallState = 4;
            SendDigestAuthorization();
            break;
          case 5:
            line = responseBuffer.P();

            firstSpace = line.IndexOf(" ");
            secondSpace = line.IndexOf(" ", firstSpace + 1);
            statusCode = StringUtil.q(line, firstSpace + 1, secondSpace);
            statusText = StringUtil.L(line, secondSpace + 1);

            // A non-2xx reply to the authorized CONNECT closes the connection, and FireError
            // receives the text in authBuffer.
            if (!(statusCode[0] == '2'))
            {
              ChangeConnection(false, false);
              FireError(118, authBuffer.P());
              string msg = "Firewall error after digest authentication. Expected a status code beginning with 2 but got: " + statusCode + " " + statusText;
              throw new PgpException(118, msg);
            }

            responseBuffer.b();

            // The rest of the reply headers, up to the blank line, are read in state 9.
            firewallState = 9;
            break;
          case 9:
            // The blank line after the final headers restores the saved line mode and delimiter
            // before OnTunnelEstablished, so the caller's framing applies to the first bytes from
            // the target.
            line = responseBuffer.P();
            if (line.Length == 0)
            {
              firewallState = 6;
              socketConnection.SetSecureFlag(savedSecureFlag);
              socketConnection.SetDelimiter(savedDelimiter);
              OnTunnelEstablished();
            }
            break;
          // The tunnel is up, so further data through this path is ignored.
          case 6:
            break;
        }

        responseBuffer.b();
      }

    }

    /// <summary>
    /// Counts the body of the 401 or 407 reply, which is read raw. Once bytesReceived reaches
    /// contentLength, line mode returns. A chunked body with a nonzero chunk goes back to state 6
    /// for the next size line; a finished body leads to a second CONNECT carrying the token built
    /// from the challenge in authBuffer. The counters are cleared and state 4 waits for the final
    /// status.
    /// </summary>
    private void ProcessNtlmChallengeBody()
    {
      bytesReceived += responseBuffer.D();

      responseBuffer.b();
      if (!(bytesReceived < contentLength))
      {
        socketConnection.SetDelimiter(ClientConstants.zm);
        socketConnection.SetSecureFlag(true);


        if (isChunked && contentLength > 0)
        {
          firewallState = 6;

          return;
        }


        string token = BuildAuthToken(GetAuthScheme(), firewallSettings.v(), firewallSettings.n(), GetRemoteHost(), authBuffer.P());

        string request;

        // Request line 
        request = "CONNECT " + GetRemoteHost() + ":" + GetRemotePort() + " HTTP/1.0\r\n" +
          "Proxy-Authorization: " + GetAuthScheme() + " " + token + "\r\nProxy-Connection: Keep-Alive\r\n" + GetUserAgentHeader() + "\r\n";

        SendRawBytes(StringUtil.DQ(request));
        isChunked = false;
        bytesReceived = contentLength = 0;

        firewallState = 4;
      }
    }

    /// <summary>
    /// NTLM or Negotiate proxy steps: 1 reads the first status, 2 reads headers, 3 counts the
    /// challenge body, 6 reads a chunk size, 4 reads the status of the authenticated CONNECT and 5
    /// skips the remaining headers. A 2xx first reply needed no authentication and goes straight to
    /// 5. As in the Digest handler, a step runs on a complete line or, with line mode off, on each
    /// block.
    /// </summary>
    private void ProcessNtlmProxyData(byte[] data, bool lineComplete)
    {
      responseBuffer.D(data);

      if (lineComplete || !socketConnection.GetSecureFlag())
      {
        string line = "";
        int firstSpace = 0;
        int secondSpace = 0;
        string statusCode = "";
        string statusText = "";

        switch (firewallState)
        {
          case 1:
            line = responseBuffer.P();

            firstSpace = line.IndexOf(" ");
            secondSpace = line.IndexOf(" ", firstSpace + 1);
            statusCode = StringUtil.q(line, firstSpace + 1, secondSpace);
            statusText = StringUtil.L(line, secondSpace + 1);

            int code = int.Parse(statusCode.Trim());
            
            if (!(code == 401 ||code == 407 || statusCode[0] == '2'))
            {
              ChangeConnection(false, false);
              FireError(118, line);

              string msg = "Firewall error while attempting NTLM authentication. Expected 401 or 407 but got: " + code + " " + statusText;
              throw new PgpException(118, msg);
            }

            responseBuffer.b();

            firewallState = statusCode[0] == '2' ? (5) : (2);
            return;

          case 2:
            line = responseBuffer.P();

            string headerName = HttpHeaderParser.K(line);
            string headerValue = HttpHeaderParser.s(line);

            if (StringUtil.G(headerName, "Content-Length"))
            {
              contentLength = int.Parse(headerValue.Trim());
              bytesReceived = 0;
            }
            else if (StringUtil.G(headerName, "Proxy-Authenticate"))
            {
              string scheme = GetAuthScheme();

              // The challenge is the header value after the scheme name and one space, cut at
              // index scheme.Length + 1, which is 5 for NTLM. A value no longer than that, such as
              // a bare "NTLM", adds nothing to authBuffer.
              if (headerValue.Length > scheme.Length + 1)
              {
                authBuffer.e(StringUtil.L(headerValue, scheme.Length + 1));
              }
            }
            else if (StringUtil.G(headerName, "Transfer-Encoding"))
            {
              if (headerValue.Length > 0 && StringUtil.G(headerValue, "Chunked"))
              {
                isChunked = true;
              }
            }

            // An empty complete line ends the headers: chunked bodies go to 6 for a size line, and
            // others go to 3 with line mode off. A reply with contentLength 0 is handled at once
            // through ProcessNtlmChallengeBody, which sends the next CONNECT.
            if (lineComplete && data.Length == 0)
            {
              firewallState = isChunked ? (6) : (3);
              if (firewallState == 3)
              {
                socketConnection.SetDelimiter(ClientConstants.zh);
                socketConnection.SetSecureFlag(false);
              }
            }

            responseBuffer.b();

            if (firewallState == 3 && contentLength == 0)
            {
              ProcessNtlmChallengeBody();
            }
            return;

          case 3:
            ProcessNtlmChallengeBody();
            return;

          case 6:
            // Empty lines between chunks are skipped. A non-empty line is a hexadecimal chunk size
            // and switches to raw counting in state 3.
            if (responseBuffer.D() > 0)
            {
              contentLength = int.Parse(responseBuffer.P().Trim(), NumberStyles.HexNumber);
              bytesReceived = 0;

              firewallState = 3;
              socketConnection.SetDelimiter(ClientConstants.zh);
              socketConnection.SetSecureFlag(false);
            }

            responseBuffer.b();
            return;
          case 4:
            line = responseBuffer.P();

            firstSpace = line.IndexOf(" ");
            secondSpace = line.IndexOf(" ", firstSpace + 1);
            statusCode = StringUtil.q(line, firstSpace + 1, secondSpace);
            statusText = StringUtil.L(line, secondSpace + 1);

            if (!(statusCode[0] == '2'))
            {
              ChangeConnection(false, false);
              FireError(118, authBuffer.P());
              string msg = "Firewall error after NTLM authentication. Expected a status code beginning with 2 but got: " + statusCode + " " + statusText;
              throw new PgpException(118, msg);
            }

            responseBuffer.b();

            firewallState = 5;
            return;

          case 5:
            responseBuffer.b();

            // The empty line that ends the final headers restores the saved line mode and
            // delimiter and completes the tunnel.
            if (lineComplete && data.Length == 0)
            {
              socketConnection.SetSecureFlag(savedSecureFlag);
              socketConnection.SetDelimiter(savedDelimiter);
              OnTunnelEstablished();
            }

            break;
        }
      }
    }

    /// <summary>
    /// SOCKS4 carries only an IPv4 address, so a host name is first replaced through
    /// HashtableHelper.o and encoded again, and on success remoteHost keeps the replacement; a
    /// failure becomes error 118. The request is version 4, command 1, the port high byte then low
    /// byte, four address bytes, the user name and a closing 0, so it is user length + 9 bytes;
    /// port 443 becomes bytes 1 and 187.
    /// </summary>
    private void SendSocks4Request()
    {
      byte[] address = EncodeSocksAddress(remoteHost);

      if (address[0] != 1)
      {
        try
        {
          remoteHost = HashtableHelper.o(remoteHost, this.GetUseIPv6());
          address = this.EncodeSocksAddress(remoteHost);
        }
        catch (Exception )
        {
          throw new PgpException(118, "Firewall error. Only resolved ip addresses are accepted.");
        }
      }

      byte[] user = StringUtil.DQ(firewallSettings.v());
      byte[] request = new byte[user.Length + 9];
      request[0] = 4;
      request[1] = 1;
      request[2] = (byte)(remotePort >> 8);
      request[3] = (byte)(remotePort & 255);
      ArrayUtil.u(address, 1, request, 4, 4);
      ArrayUtil.u(user, 0, request, 8, user.Length);
      request[request.Length - 1] = 0;

      SendRawBytes(request);
    }

    /// <summary>
    /// The second reply byte is the status. 90 completes the tunnel, 91 to 93 map to socks4Errors,
    /// and any other code reports "&lt;not known&gt;" because its index falls outside the table and
    /// throws.
    /// </summary>
    private void ProcessSocks4Reply(byte[] reply, bool lineComplete)
    {
      if (reply[1] == 90)
      {
        OnTunnelEstablished();
      }
      else
      {
        string reason;
        try
        {
          reason = reply[1] + ": " + socks4Errors[reply[1] - 90];
        }
        catch (Exception )
        {
          reason = reply[1] + ": " + "<not known>";
        }

        throw new PgpException(118, "Firewall error. " + reason + ".");
      }
    }

    private void SendSocks4aRequest()
    {
      byte[] user = StringUtil.DQ(firewallSettings.v());
      byte[] host = StringUtil.DQ(remoteHost);
      int hostLength = host.Length;

      byte[] request = new byte[8 + user.Length + 1 + hostLength + 1];
      request[0] = 4;
      request[1] = 1;
      request[2] = (byte)(remotePort >> 8);
      request[3] = (byte)(remotePort & 255);
      request[4] = 0;
      request[5] = 0;
      request[6] = 0;
      request[7] = 1;
      ArrayUtil.u(user, 0, request, 8, user.Length);
      request[8 + user.Length] = 0;
      ArrayUtil.u(host, 0, request, 9 + user.Length, hostLength);
      request[request.Length - 1] = 0;

      SendRawBytes(request);
    }

    /// <summary>
    /// Version 5 greeting that offers two methods, 0 (no authentication) and 2 (user name and
    /// password); OnDisconnected set a 2-byte read for the method reply.
    /// </summary>
    private void SendSocks5Greeting()
    {
      byte[] greeting = new byte[4];
      greeting[0] = 5;
      greeting[1] = 2;
      greeting[2] = 0;
      greeting[3] = 2;

      SendRawBytes(greeting);
    }

    /// <summary>
    /// Sub-negotiation request: version 1, user length, user, password length and password, so it
    /// is 3 + user + password bytes long.
    /// </summary>
    private void SendSocks5Credentials()
    {
      byte[] user = StringUtil.DQ(firewallSettings.v());
      byte[] password = StringUtil.DQ(firewallSettings.n());

      byte[] request = new byte[3 + user.Length + password.Length];
      request[0] = 1;
      request[1] = (byte)user.Length;
      ArrayUtil.u(user, 0, request, 2, user.Length);
      request[2 + user.Length] = (byte)password.Length;
      ArrayUtil.u(password, 0, request, 3 + user.Length, password.Length);

      this.SendRawBytes(request);
    }

    private byte[] EncodeSocksAddress(string host)
    {
      DelimitedReader reader = new DelimitedReader(host, ".");

      byte[] address = new byte[5];
      address[0] = 1;
      int index = 1;
      while (reader.f())
      {
        try
        {
          if (index > 4)
          {
            index = 6; // not IP address
            break;
          }

          address[index++] = (byte)Convert.ToInt32((reader.s()).Trim());
        }
        catch (FormatException )
        {
          index = 6; // not IP address
          break;
        }
      }

      if (index == 1 || index == 6)
      {
        byte length = (byte)host.Length;
        address = new byte[length + 2];
        address[0] = 3;
        address[1] = length;
        ArrayUtil.u(StringUtil.DQ(host), 0, address, 2, length);
      }

      return address;
    }

    /// <summary>
    /// Sets a 5-byte read: the four fixed bytes of a SOCKS5 reply plus the first address byte. In
    /// listener mode the local and remote addresses are cleared so the two BIND replies can fill
    /// them in that order.
    /// </summary>
    private void SendSocks5Command()
    {
      socksBindAddress = null;
      socketConnection.SetBufferSize(5);

      if (this.firewallListener)
      {
        localHostValue = "";
        localPortValue = 0;
        remoteHost = "";
        remotePort = 0;
        SendSocks5Bind();
      }
      else
      {
        SendSocks5Connect();
      }
    }

    private void SendSocks5Connect()
    {
      byte[] address = this.EncodeSocksAddress(remoteHost);
      int length = address.Length;
      byte[] request = new byte[length + 5];
      request[0] = 5;
      request[1] = 1;
      request[2] = (byte)0;
      ArrayUtil.u(address, 0, request, 3, length);
      request[3 + length] = (byte)(remotePort >> 8);
      request[4 + length] = (byte)(remotePort & 255);

      SendRawBytes(request);
    }

    /// <summary>
    /// BIND request: command 2 with the address built from an empty string, and port 0.
    /// </summary>
    private void SendSocks5Bind()
    {
      byte[] address = this.EncodeSocksAddress("");
      int length = address.Length;
      byte[] request = new byte[length + 5];
      request[0] = 5;
      request[1] = 2;
      request[2] = (byte)0;
      ArrayUtil.u(address, 0, request, 3, length);
      request[3 + length] = (byte)0;
      request[4 + length] = (byte)0;

      SendRawBytes(request);
    }

    /// <summary>
    /// Takes the address type and first address byte of a SOCKS5 reply and sizes the next read.
    /// Type 1 needs 3 more address bytes plus 2 port bytes, so 5; type 3 needs the rest of a name
    /// whose length is that first byte, plus 2, so a 9-byte name reads 11; type 4 needs 15 + 2 =
    /// 17. In listener mode the prefix keeps the first byte for ProcessSocks5Address, and any other
    /// type raises error 118.
    /// </summary>
    private void PrepareSocks5Address(byte addressType, byte firstByte)
    {
      string prefix;
      int remaining;
      switch (addressType)
      {
        case 1:
          prefix = (firstByte & 255) + ".";
          remaining = 5;
          break;
        case 3:
          prefix = "";
          remaining = (byte)(firstByte + 2);
          break;
        case 4:
          prefix = StringUtil.Dy(firstByte) + ":";
          remaining = 17;
          break;
        default:
          throw new PgpException(118, "Firewall error. " + StringUtil.Do(statusLine) + ".");
      }

      if (this.firewallListener)
      {
        socksBindAddress = prefix;
      }
      
      firewallState = 4;
      socketConnection.SetBufferSize(remaining);
    }

    /// <summary>
    /// Finishes a SOCKS5 reply. Outside listener mode the address is dropped and the tunnel is up.
    /// In listener mode the prefix gives the form: ending in '.' adds three IPv4 bytes with the
    /// port at index 3, empty means a name that stops 2 bytes before the end, and otherwise 15 more
    /// bytes are joined with ':' with the port at 15. The port is big-endian, so bytes 31 and 144
    /// give 8080. The first BIND reply sets the local address and state 3; the second sets the
    /// remote address.
    /// </summary>
    private void ProcessSocks5Address(byte[] data)
    {
      int port;
      int index;

      if (socksBindAddress == null)
      {
        OnTunnelEstablished();
      }
      else
      {
        try
        {
          if (socksBindAddress.EndsWith("."))
          {
            index = 3;
            socksBindAddress = socksBindAddress + (data[0] & 255) + "." + (data[1] & 255) + "." + (data[2] & 255);
          }
          else if (socksBindAddress.Length == 0)
          {
            index = data.Length - 2;

            socksBindAddress = StringUtil.F(data, 0, index);
          }
          else
          {
            index = 0;
            for (; index < 15; index++)
            {
              socksBindAddress = socksBindAddress + StringUtil.Dy(data[index]);

              if (index < 14)
              {
                socksBindAddress = socksBindAddress + ":";
              }
            }
          }

          port = (data[index] & 255) << 8 | data[index + 1] & 255;
        }
        catch (Exception )
        {
          throw new PgpException(118, "Firewall error. " + StringUtil.Do(statusLine) + ".");
        }

        if (localHostValue.Length == 0)
        {
          localHostValue = socksBindAddress;
          localPortValue = port;
          firewallState = 3;
        }
        else
        {
          remoteHost = socksBindAddress;
          remotePort = port;
          OnTunnelEstablished();
        }

        socksBindAddress = null;
      }

    }

    /// <summary>
    /// State 1 handles the method choice (2 asks for credentials, 0 needs none, and 255 or anything
    /// else is refused), state 2 the credential status, state 3 the request reply and state 4 the
    /// address tail. A failed request maps its code through socks5Errors, so 5 gives "Connection
    /// refused." and codes above 8 report "Unassigned".
    /// </summary>
    private void ProcessSocks5Reply(byte[] reply, bool lineComplete)
    {
      string reason;

      switch (firewallState)
      {
        case 1:
          if (reply[1] == 2)
          {
            firewallState = 2;
            SendSocks5Credentials();
          }
          else if (reply[1] == 0)
          {
            firewallState = 3;
            SendSocks5Command();
          }
          else if (reply[1] == 255)
          {
            firewallState = 0;
            throw new PgpException(118, "Firewall error. Authentication method not accepted by server.");
          }
          else
          {
            throw new PgpException(118, "Firewall error. Authentication method not accepted by server.");
          }
          break;
        case 2:
          if (reply[1] == 0)
          {
            firewallState = 3;
            SendSocks5Command();
          }
          else
          {
            throw new PgpException(118, "Firewall error. User " + firewallSettings.v() + " not accepted.");
          }
          break;
        case 3:
          if (reply[1] == 0)
          {
            PrepareSocks5Address(reply[3], reply[4]);
          }
          else
          {
            try
            {
              reason = reply[1] + ": " + socks5Errors[reply[1]];
            }
            catch (Exception )
            {
              reason = reply[1] + ": " + "Unassigned";
            }
            throw new PgpException(118, "Firewall error." + reason + ".");
          }
          break;
        case 4:
          ProcessSocks5Address(reply);
          break;
      }
    }

    /// <summary>
    /// Applies the delimiter, buffer size and line mode again after a proxy handshake changed them;
    /// CompleteConnection calls it just before the Connected event.
    /// </summary>
    private void RestoreLineSettings()
    {
      socketConnection.SetDelimiter(eolBytes);

      socketConnection.SetBufferSize(maxLineLength);
      socketConnection.SetSecureFlag(singleLineMode);
    }

    protected internal virtual void OnRawData(Object data)
    {
    }

    /// <summary>
    /// Callback for the end of the socket connect. With an error, it reports the failure and ends
    /// the attempt through OnConnected. Otherwise, after MM and MX, a direct connection goes
    /// straight to OnTunnelEstablished, while a proxied one saves the current line mode and
    /// delimiter, turns line mode off and starts the exchange for its type: 1 HTTP CONNECT, 8
    /// Digest, 4 and 5 NTLM or Negotiate, 2 SOCKS4, 10 SOCKS4a and 3 SOCKS5.
    /// </summary>
    internal void OnDisconnected(PgpException error)
    {
      if (error != null)
      {
        ReportStatus("Remote host disconnected.", error);
        ((ClientConstants)this).t(error);

        OnConnected(error);
      }
      else
      {
        MM();
        MX();

        try
        {
          // Firewall protocol
          if (firewallSettings == null || firewallSettings.s() == 0 || !firewallSettings.CC())
          {
            OnTunnelEstablished();
          }
          else
          {
            savedSecureFlag = socketConnection.GetSecureFlag();
            savedDelimiter = socketConnection.GetDelimiter();
            socketConnection.SetSecureFlag(false);

            switch (firewallSettings.s())
            {
              case 1:
                socketConnection.SetDelimiter(ClientConstants.zk);
                authBuffer.b();
                statusLine = null;
                SendHttpConnect();
                break;
              case 8:
                // Digest and NTLM read their replies line by line after clearing authBuffer and
                // statusLine; the SOCKS types below read fixed sizes, 8 bytes for a SOCKS4 reply
                // and 2 for the SOCKS5 method reply.
                socketConnection.SetSecureFlag(true);
                authBuffer.b();
                statusLine = null;
                digestBuilder.L();
                SendDigestConnect();
                break;
              case 4:
              case 5:
                socketConnection.SetSecureFlag(true);
                authBuffer.b();
                statusLine = null;
                SendNtlmConnect();
                break;
              case 2:
                socketConnection.SetDelimiter(ClientConstants.zh);
                socketConnection.SetBufferSize(8);
                SendSocks4Request();
                break;
              case 10:
                socketConnection.SetDelimiter(ClientConstants.zh);
                socketConnection.SetBufferSize(8);
                SendSocks4aRequest();
                break;
              case 3:
                firewallState = 1;
                socketConnection.SetDelimiter(ClientConstants.zh);
                socketConnection.SetBufferSize(2);
                SendSocks5Greeting();
                break;
            }
          }
        }
        catch (PgpException ex)
        {
          ((ClientConstants)this).t(ex);

          // A failed start resets connectionState only in blocking mode, which lets the
          // ChangeConnection loop end; the socket is then closed and close errors are dropped.
          if (connectMode == 1)
          {
            connectionState = 0;
          }

          try
          {
            socketConnection.Disconnect(false, false);
          }
          catch(PgpException ) {}
        }
      }
    }

    /// <summary>
    /// Entry point for all incoming data, and it does nothing once base.X is set. When connected, a
    /// pending line read or outputStream takes the data first, then it goes to DispatchRecords or
    /// FireData. Before the connection is up, data on a direct connection waits for state 2 and is
    /// then handled again, while proxy replies go to the matching handler. A PgpException during
    /// the handshake is stored, resets the state in blocking mode and closes the socket.
    /// </summary>
    internal void OnDataReceived(byte[] data, bool lineComplete)
    {
      bool connected;
      if (base.X != null)
        return;

      connected = connectionState == 2;

      if (connected)
      {
        if (ioLineBuffer == null)
        {
          // With reduceMemoryAllocation on, only reducedBufferSize bytes of each piece are used;
          // DispatchRecords sets that value from the last record it fired.
          responseBuffer.X(data, 0, this.reduceMemoryAllocation ? (reducedBufferSize) : (data.Length));

          // A line ends on a complete line or once lineBufferLimit bytes are gathered. The text is
          // decoded with lineEncoding when one is set, and reading is then paused through
          // SetKeepAlive(false).
          if (lineComplete || (lineBufferLimit > 0 && responseBuffer.D() >= lineBufferLimit))
          {
            if (lineEncoding == null)
              ioLineBuffer = responseBuffer.K();
            else
              ioLineBuffer = StringUtil.b(responseBuffer.t(), lineEncoding);

            responseBuffer.b();
            this.SetKeepAlive(false);
          }
        }
        else
        {
          try
          {
            if (outputStream != null)
            {
              outputStream.B(data, 0, this.reduceMemoryAllocation ? (reducedBufferSize) : (data.Length));
            }
          }
          catch (Exception ex)
          {
            ((ClientConstants)this).t(ex);
          }
        }

        if (recordSize > 0)
        {
          this.DispatchRecords(data, 0, this.reduceMemoryAllocation ? (reducedBufferSize) : (data.Length), lineComplete);
        }
        else
          this.FireData(data, lineComplete);

        return;
      }

      try
      {
        if (firewallSettings == null || firewallSettings.s() == 0 || !firewallSettings.CC())
        {
          Object socket = socketConnection.GetSocket();

          // Loops with HashtableHelper.t(aaa, 100) until the connect callbacks reach state 2. It
          // gives up if the socket object changes or the state becomes 3; once connected, the same
          // data is handled again as connected data.
          while (socket == socketConnection.GetSocket() && connectionState != 3)
          {
            HashtableHelper.t(aaa, 100);

            if (connectionState == 2)
            {
              this.OnDataReceived(data, lineComplete);
              break;
            }
          }

          return;
        }

        // HTTP CONNECT replies reach OnDataLine inside ProcessHttpTunnelResponse, minus the status
        // line's CR; every other proxy type passes the raw data here.
        if (firewallSettings.s() != 1)
          this.OnDataLine(data);

        switch (firewallSettings.s())
        {
          case 1:
            ProcessHttpTunnelResponse(data, lineComplete);
            break;
          case 8:
            ProcessDigestProxyData(data, lineComplete);
            break;
          case 4:
          case 5:
            ProcessNtlmProxyData(data, lineComplete);
            break;
          case 2:
          case 10:
            ProcessSocks4Reply(data, lineComplete);
            break;
          case 3:
            ProcessSocks5Reply(data, lineComplete);
            break;
        }
      }
      catch (PgpException ex)
      {
        ((ClientConstants)this).t(ex);

        if (connectMode == 1)
        {
          connectionState = 0;
        }

        try
        {
          socketConnection.Disconnect(false, false);
        }catch(PgpException ) {}
      }
    }

    protected internal virtual void OnDataLine(byte[] data)
    {
    }

    /// <summary>
    /// Called when the socket attempt fails. During a connect it ends with OnConnected, passing
    /// either base.X or a generic error 32000; in states 2 or 3 a Disconnected event fires instead.
    /// sslStartPhase is cleared in both cases.
    /// </summary>
    internal void OnConnectFailed(PgpException error)
    {
      if (error != null)
        ((ClientConstants)this).t(error);

      Ml();

      sslStartPhase = 0;

      if (connectionState == 1)
      {
        OnConnected(base.X == null ? (new PgpException(32000, "Could not establish connection.")) : base.X);
      }
      else if (connectionState != 0)
        this.OnDisconnectedInternal(base.X);
      if (firewallSettings != null)
        firewallSettings.j(false);
    }

    /// <summary>
    /// I/O errors are passed to IO only while connected.
    /// </summary>
    internal void OnIoError(PgpException error)
    {
      if (connectionState == 2)
        this.IO(error);
    }
    /// <summary>
    /// Normally any connected state counts as ready, but with connectionMode 1 only a finished
    /// handshake (sslStartPhase 3) does; MarkSslReady then sets the ready flag and fires the ready
    /// event.
    /// </summary>
    internal void CheckSslStart()
    {
      bool ready = connectionState == 2;

      if (connectionMode == 1)
      {
        ready = sslStartPhase == 3;
      }

      if (ready)
      {
        MarkSslReady();
      }
    }

    internal void ClearSslFlag()
    {
      isSslCloseRequested = false;
    }

    /// <summary>
    /// Builds and attaches one SSL provider, then can wait for the handshake. When L() is false, a
    /// PlatformSslProvider is built from the platform settings. Otherwise a TlsConnection receives
    /// the TLS 1.2 and 1.3 algorithm and group lists, ALPN, extensions and certificate options. A
    /// stored sslSession of the other provider's type is dropped, and shared settings such as the
    /// client certificate, session cache, enabled protocols and server name follow before
    /// AttachStream.
    /// </summary>
    private bool NegotiateSsl(int timeout)
    {
      lock (aaa)
      {
        bool useInternal = L();

        try
        {
          isNegotiatingSsl = true;
          ISslProvider provider = null;

          if (!useInternal)
          {
            provider = new PlatformSslProvider(clientMode, useDefaultCredentials, GetSslCipherStrength(), GetSslProviderName(), GetSslSecurityFlags(), reuseSslSession, sslCipherStrength, platformIncludeCertChain);
            ((PlatformSslProvider)provider).u(alpnProtocols);
            ((PlatformSslProvider)provider).D(checkCrl);

            if (sslSession != null && !(sslSession is CredentialHandle))
              sslSession = null;

            FireSSLStatus("Using platform security API.");
          }
          else
          {
            provider = new TlsConnection(clientMode, GetSslSecurityFlags());
            ((TlsConnection)provider).SetCompatibilityMode(this.allowPlatformAes);
            ((TlsConnection)provider).SetSignatureAlgorithms(tls12SignatureAlgorithms);
            ((TlsConnection)provider).SetNamedGroups(tls12SupportedGroups);
            ((TlsConnection)provider).SetTls13SigAlgs(tls13SignatureAlgorithms);
            ((TlsConnection)provider).SetTls13Groups(tls13SupportedGroups);
            ((TlsConnection)provider).SetKeyShareGroups(tls13KeyShareGroups);
            ((TlsConnection)provider).SetAlpn(this.alpnProtocols);
            ((TlsConnection)provider).SetExtraHelloData(this.sslExtensions);
            ((TlsConnection)provider).SetAllowWeakKeys(this.allowWeakDhKeys);
            ((TlsConnection)provider).SetDhKeyBits(this.maxFragmentSize);
            ((TlsConnection)provider).SetCrlUrl(caCertFilePaths);
            ((TlsConnection)provider).SetTraceLogging(this.logSslPackets);
            ((TlsConnection)provider).SetClientCertAlias(this.caCerts);
            ((TlsConnection)provider).SetCheckRevocation(this.checkCrl);
            ((TlsConnection)provider).SetCrlLocation(this.serverCaCerts);

            if (sslSession != null && !(sslSession is SessionEntry))
              sslSession = null;

            FireSSLStatus("Using internal security API.");
          }

          // The cipher list is checked before the provider is attached, so an invalid entry throws
          // error 202 without touching the socket.
          SetCipherSuites(useInternal, sslProtocolList);

          provider.SetEventSinks((Object)this);
          provider.SetCertificate(clientCertificate);
          provider.SetClientCertRequired(HasPlatformSsl());
          provider.SetSession(sslSession);
          provider.SetSessionCache(sessionCache);
          provider.SetProtocolFlags(this.sslEnabledProtocols);
          provider.SetServerName((clientMode) ? (GetRemoteHost()) : (this.GetLocalHost()));
          provider.SetAllowSessionResume(reuseSslSession);
          provider.SetResumed((useInternal ? internalIncludeCertChain : platformIncludeCertChain));
          provider.SetCipherFilter(this.sslProtocolList);
          provider.SetAllowRenegotiation(this.renegotiationEnabled);
          provider.SetCrlLocation(this.serverCaCerts);

          socketConnection.AttachStream(provider);

          // With a positive timeout, it waits through WaitForConnection until OnSslHandshakeDone
          // sets sslStartPhase 3 or the state changes; the timeout is multiplied by 1000 against
          // ArrayUtil.t(), so 20 adds 20000. If the state fell to 0, the provider's stored
          // exception is thrown when there is one, else error 32000; on success the negotiated
          // ALPN is saved. With timeout 0 the method returns at once and negotiatedAlpn stays
          // empty.
          if (timeout > 0)
          {
            long deadline = ArrayUtil.t() + (timeout * 1000);
            int startState = connectionState;
            while (timeout > 0 && sslStartPhase != 3 && connectionState == startState)
            {
              this.WaitForConnection((int)(deadline - ArrayUtil.t()));
            }

            if (connectionState == 0)
            {
              if (!useInternal)
              {
                PlatformSslProvider platformProvider = (PlatformSslProvider)provider;
                if (platformProvider.x() != null)
                  throw platformProvider.x();
              }
              else
              {
                TlsConnection tlsConnection = (TlsConnection)provider;
                if (tlsConnection.lastException != null)
                  throw tlsConnection.lastException;
              }

              throw new PgpException(32000, "Remote host disconnected during SSL negotiation.");
            }

            if (!useInternal)
            {
              negotiatedAlpn = ((PlatformSslProvider)provider).lM();
            }
            else
            {
              negotiatedAlpn = ((TlsConnection)provider).GetNegotiatedAlpn();
            }
          }

          return true;
        }
        finally
        {
          isNegotiatingSsl = false;
        }
      }
    }

    /// <summary>
    /// Checks a ';'-separated cipher list, and "*", even with spaces around it, skips the check.
    /// For the internal provider, each name must score above 0 in CipherSuiteComparer.A against
    /// ClientConstants.zt; for the platform one, it is upper-cased and must translate through
    /// CertLib. The first bad entry throws 202 and names that entry.
    /// </summary>
    public static void SetCipherSuites(bool useInternal, string suites)
    {
      String[] suiteList;
      int i;
      bool valid;
      uint cipherId;

      if (StringUtil.G(suites.Trim(), "*"))
        return;

      suiteList = StringUtil.R(suites, ";", true);
      for (i = 0; i < suiteList.Length; i++)
      {
        valid = true;

        if (useInternal)
        {
          valid = CipherSuiteComparer.A(suiteList[i], ClientConstants.zt) > 0;
        }
        else
        {
          cipherId = 0;
          valid = TranslateCipherName(suiteList[i].ToUpper(), ref cipherId);
        }

        if (!valid)
          throw new PgpException(202, "Invalid SSLEnabledCipherSuites Value: " + suiteList[i] + ".");
      }

    }

    /// <summary>
    /// Shared end of direct and proxied connects: MM runs, status events report the firewall and
    /// remote connection, and CompleteConnection then handles SSL and the Connected event.
    /// </summary>
    private void OnTunnelEstablished()
    {
      MM();

      if (IsFirewallConnection())
      {
        ReportStatus("Firewall connection complete.", null);
      }

      ReportStatus("Remote host connection complete.", null);

      CompleteConnection();
    }

    /// <summary>
    /// Reading is paused while SSL starts. The timeout is aay when aaz is nonzero, else 20, and a
    /// positive connectionTimeout overrides both.
    /// </summary>
    private void CompleteConnection()
    {
      try
      {
        socketConnection.SetReadEnabled(false);

        bool connected = true;

        int timeout = aaz != 0 ? aay : 20;

        if (GetConnectionTimeout() > 0)
        {
          timeout = GetConnectionTimeout();
        }

        switch (sslMode)
        {
          // SSLMode: 3 = Never
          case 3:
            break;

          // SSLMode: 1 = Implicit
          case 1:
            connected = this.NegotiateSsl(timeout);
            break;

          // SSLMode: 2 = Explicit
          case 2:
            switch (sslStartPhase)
            {
              // Send STARTTLS
              case 0:
                break;

              // Read STARTTLS +OK
              case 1:
                // For explicit SSL, the server's answer to the start request is read as a line
                // first: phase 2 is set, the delimiter changes and reading resumes, and the early
                // return leaves the Connected event for a later step.
                sslStartPhase = 2;
                socketConnection.SetDelimiter(ClientConstants.zm);
                socketConnection.SetReadEnabled(true);

                return;

              // Begin SSL negotiation
              case 2:
                connected = this.NegotiateSsl(timeout);
                break;
            }

            break;
        }

        // On success, the caller's line settings return before the Connected event and reading
        // resumes as readEnabled says. Any exception reports a failed connect and closes the
        // socket.
        if (connected)
        {
          RestoreLineSettings();

          OnConnected(null);

          socketConnection.SetReadEnabled(readEnabled);
          HashtableHelper.L(aaa);
        }
      }
      catch (Exception ex)
      {
        ((ClientConstants)this).t(ex);
        OnConnected(x());

        try
        {
          socketConnection.Disconnect(false, false);
        } catch (PgpException) { }
      }
    }

    /// <summary>
    /// Blocks the caller until eventForwarder.r() is true or base.X is set, calling
    /// HashtableHelper.t(aaa, 20) between checks after HashtableHelper.L(aaa).
    /// </summary>
    protected internal virtual void WaitEvents()
    {
      HashtableHelper.L(aaa);
      while (base.X == null && !eventForwarder.r())
      {
        HashtableHelper.t(aaa, 20);
      }
    }

    /// <summary>
    /// Splits buffered data into records of recordSize bytes and fires each with lineComplete
    /// false. A remainder shorter than recordSize stays in recordBuffer for the next call, so with
    /// recordSize 4, ten buffered bytes fire two records and keep two. isDispatchingRecords is true
    /// while this runs.
    /// </summary>
    private void DispatchRecords(byte[] data, int offset, int length, bool lineComplete)
    {
      isDispatchingRecords = true;
      try
      {
        byte[] record;
        if (!(data == null || length <= 0))
          recordBuffer.B(data, offset, offset + length);

        // loop through the buffered data.  Pull off rowsize until buffer is lt rowsize.
        while (recordBuffer.D() >= recordSize && recordBuffer.D() > 0)
        {
          if (recordSize > 0)
          {
            record = recordBuffer.X(0, recordSize);
            recordBuffer = recordBuffer.M(0, recordSize);

            if (this.reduceMemoryAllocation)
              reducedBufferSize = record.Length;

            this.FireData(record, false);
          }
          else
          {
            data = recordBuffer.t();
            recordBuffer.b();

            if (this.reduceMemoryAllocation)
              reducedBufferSize = data.Length;

            this.FireData(data, lineComplete);
          }
        }
      }
      finally
      {
        isDispatchingRecords = false;
      }
    }

    /// <summary>
    /// Closes under the lock, ignoring close errors, then calls MS.
    /// </summary>
    public override void OnReset()
    {
      lock (aaa)
      {
        try
        {
          ChangeConnection(false, false);
        }
        catch (PgpException)
        {
        }

        this.MS();
      }
    }

    internal void FireSslStatusInternal(string message)
    {
      FireSSLStatus(message);
    }

    public virtual void OnSettingsChanged()
    {
    }

    /// <summary>
    /// Delivered directly when abd is null or equals HashtableHelper.t(); otherwise it is queued on
    /// eventForwarder and the caller waits in WaitEvents. The SSL and connection event methods
    /// below use the same test.
    /// </summary>
    public virtual void FireSSLStatus(string message)
    {
      if (abd == null || HashtableHelper.t() == abd)
      {
        if (sslEvents != null)
        {
          sslEvents.FireSSLStatus(message);
        }
      }
      else
      {
        eventForwarder.A(message);

        WaitEvents();
      }
    }

    internal void ForwardServerAuth(byte[] certEncoded, string fingerprint, string issuer, string status, bool[] accept)
    {
      FireSSLServerAuthentication(certEncoded, fingerprint, issuer, status, accept);
    }

    /// <summary>
    /// Decides acceptance before the sink sees the certificate, and acceptAnyServerCert accepts
    /// outright. Otherwise, while accept[0] is false, GetSslCertificate() and then
    /// serverCertificate are tried: an encoding equal to SslConstants.E accepts, and any other
    /// non-empty one sets accept[0] to what StringUtil.T returns for it and the received encoding.
    /// The received certificate becomes peerCertificate, and the sink may still change accept[0].
    /// </summary>
    public virtual void FireSSLServerAuthentication(byte[] certEncoded, string fingerprint, string issuer, string status, bool[] accept)
    {
      if (abd != null ? HashtableHelper.t() == abd : true)
      {

        CsrResult trustedCert = this.GetSslCertificate();
        CsrResult receivedCert = new CsrResult(certEncoded);

        if (acceptAnyServerCert)
        {
          accept[0] = true;
        }
        else if (trustedCert != null)
        {
          byte[] trustedBytes = trustedCert.uL();
          if (!accept[0] && trustedBytes.Length > 0)
          {
            if (StringUtil.a(trustedBytes, SslConstants.E))
            {
              accept[0] = true;
            }
            else
            {
              accept[0] = StringUtil.T(trustedBytes, receivedCert.uL());
            }
          }
        }

        if (!accept[0] && this.serverCertificate != null)
        {
          byte[] trustedBytes = this.serverCertificate.uL();
          if (trustedBytes.Length > 0)
          {
            if (StringUtil.a(trustedBytes, SslConstants.E))
            {
              accept[0] = true;
            }
            else
            {
              accept[0] = StringUtil.T(trustedBytes, receivedCert.uL());
            }
          }
        }

        peerCertificate = receivedCert;

        if (sslEvents != null)
        {
          sslEvents.FireSSLServerAuthentication(certEncoded, fingerprint, issuer, status, accept);
        }
      }
      else
      {
        eventForwarder.L(certEncoded, fingerprint, issuer, status, accept);

        WaitEvents();
      }
    }

    /// <summary>
    /// Handshake result from the provider. On success the provider's session is saved in sslSession
    /// for reuse; a session that differs from the stored one first disposes previousSession and
    /// takes its place. On failure the error is stored and the connection is closed. OnConnected
    /// runs when connected or on error, and phase 3 releases the wait in NegotiateSsl.
    /// </summary>
    public virtual void OnSslHandshakeDone(PgpException error)
    {
      if (abd == null || HashtableHelper.t() == abd)
      {
        if (error == null)
        {
          ReportStatus("SSL handshake complete.", base.X);
          if (socketConnection.GetActiveStream() != null)
          {
            Object session = socketConnection.GetActiveStream().GetSession();

            if (session != null && !session.Equals(this.sslSession))
            {
              if (previousSession is System.IDisposable) { ((System.IDisposable) previousSession).Dispose(); }
              previousSession = session;
            }

            sslSession = session;
          }
        }
        else
        {
          ((ClientConstants)this).t(error);

          ReportStatus("SSL connection broken.", base.X);
          try
          {
            ChangeConnection(false, false);
          }
          catch (PgpException ) { }
        }

        if (connectionState == 2 || error != null)
        {
          OnConnected(error);
        }

        sslStartPhase = 3;
      }
      else
      {
        eventForwarder.G(error);

        WaitEvents();
      }
    }

    /// <summary>
    /// Reports the outcome as a status event, storing any error first, then completes through
    /// FinishSslNegotiation.
    /// </summary>
    internal void OnSslNegotiated(PgpException error, Object context, Object state)
    {
      if (error != null)
      {
        ((ClientConstants)this).t(error);

        ReportStatus("SSL connection broken.", base.X);
      }
      else
      {
        ReportStatus("SSL handshake complete.", base.X);
      }

      FinishSslNegotiation(error, context, state, true);
    }

    /// <summary>
    /// When base.X is null, the socket is marked as written and OnReadComplete runs; otherwise the
    /// connection is closed and any close error is only kept in a local. OnConnected then runs when
    /// connected or on error, and phase 3 is set.
    /// </summary>
    internal void FinishSslNegotiation(PgpException error, Object context, Object state, bool notify)
    {
      PgpException lastError;

      if (base.X == null)
      {
        socketConnection.SetHasWritten(true);
        socketConnection.OnReadComplete();
      }
      else
      {
        try
        {
          ChangeConnection(false, false);
        }
        catch (PgpException ex)
        {
          lastError = ex;
        }
      }

      if (base.X == null)
      {
        socketConnection.SetHasWritten(true);
        socketConnection.OnReadComplete();
      }
      else
      {
        try
        {
          ChangeConnection(false, false);
        }
        catch (PgpException ex)
        {
          lastError = ex;
        }
      }

      if (connectionState == 2 || error != null)
      {
        OnConnected(error);
      }

      sslStartPhase = 3;
    }

    /// <summary>
    /// Sets the flag that IsEnabledFlag reports, then raises the ready event.
    /// </summary>
    private void MarkSslReady()
    {
      isSslCloseRequested = true;
      FireReadyEvent();
    }

    /// <summary>
    /// Reports code 0 and "OK" on success, or the error's L() and A() values. It queues on
    /// eventForwarder only when syncConnectionStatus is on, unlike OnConnected, which queues
    /// whenever abd is set and differs from HashtableHelper.t().
    /// </summary>
    public void ReportStatus(string message, PgpException error)
    {
      if (syncConnectionStatus && abd != null && HashtableHelper.t() != abd)
      {
        eventForwarder.u(message, error);

        WaitEvents();
      }
      else
      {
        if (error == null)
        {
          this.FireStatus(message, 0, "OK", "");
        }
        else
        {
          this.FireStatus(message, error.L(), error.A(), "");
        }
      }
    }
        
    /// <summary>
    /// Sets connectionState to 2 on success or 0 on error, which ends the blocking loop in
    /// ChangeConnection, then fires Connected with 0 and "OK" or with the error's values. A
    /// successful proxied connection also fires the ready event here.
    /// </summary>
    public void OnConnected(PgpException error)
    {
      if (abd != null && HashtableHelper.t() != abd)
      {
        eventForwarder.u(error);

        WaitEvents();
      }
      else
      {
        connectionState = error == null ? (2) : (0);
        if (firewallSettings != null)
          firewallSettings.j(connectionState == 2);

        if (error != null)
        {
          FireConnected(error.L(), error.A());
        }
        else
        {
          FireConnected(0, "OK");

          if (IsFirewallConnection())
          {
            MarkSslReady();
          }
        }
      }
    }

    /// <summary>
    /// Returns to idle (state 0, phase 0), reports the status, and fires Disconnected with 0 and
    /// "OK" or with the error's values.
    /// </summary>
    public void OnDisconnectedInternal(PgpException error)
    {
      if (abd != null && HashtableHelper.t() != abd)
      {
        eventForwarder.n(error);

        WaitEvents();
      }
      else
      {
        sslStartPhase = 0;
        connectionState = 0;
        if (firewallSettings != null)
          firewallSettings.j(false);

        ReportStatus("Remote host disconnected.", error);

        if (error != null)
        {
          FireDisconnected(error.L(), error.A());
        }
        else
        {
          FireDisconnected(0, "OK");
        }
      }
    }

    public virtual void FireConnected(int code, string description)
    {
      if (clientEvents != null)
      {
        clientEvents.C(code, description);
      }
    }

    public virtual void FireStatus(string message, int code, string description, string details)
    {
      if (clientEvents != null)
      {
        clientEvents.o(message, code, description);
      }
    }

    public virtual void FireData(byte[] data, bool lineComplete)
    {
      if (clientEvents != null)
      {
        clientEvents.I(data, lineComplete);
      }
    }

    public virtual void FireSslData(int code, byte[] data)
    {
    }

    public override void FireError(int code, string description)
    {
      if (clientEvents != null) clientEvents.j(code, description);
    }

    /// <summary>
    /// Raised through MarkSslReady, which first sets isSslCloseRequested.
    /// </summary>
    public virtual void FireReadyEvent()
    {
      if (clientEvents != null)
      {
        clientEvents.C();
      }
    }

    public virtual void FireDisconnected(int code, string description)
    {
      if (clientEvents != null)
      {
        clientEvents.q(code, description);
      }
    }

    public virtual void FireLog(int level, string message, string type)
    {
    }
    #endregion
  }
}
