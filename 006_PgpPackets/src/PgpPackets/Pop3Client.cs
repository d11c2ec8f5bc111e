/*
 * Implements a POP3 client on top of a mail client base class. Each public operation maps to a
 * numeric action code that PerformAction runs under the lock `aaa`, one at a time, rejecting
 * overlap with a busy error. Single-line commands go through ExecuteCommand, which reads the reply
 * into `o` and throws unless it starts with "+". Multi-line replies (RETR/TOP, LIST, UIDL) are
 * pumped by ReceiveUntilComplete while FireData routes each line by `receiveState`: 1 for headers,
 * 2 for the body, 3 for LIST entries and 4 for UIDL entries. Parsed headers and body bytes are
 * kept per message, and progress and header events are forwarded to an optional IPop3Listener.
 */
using System;

namespace PgpPackets {
  internal class Pop3Client : MailClientBase {

           protected internal static byte[] OkPrefix = StringUtil.DG("+");
           protected internal static byte[] StartTlsCommand = StringUtil.DG("STLS\r\n");

    private long transferredBytes;
    private String apopTimestamp = "";
    private int currentAction = 0;
    private int receiveState = 0;
    private int messageCount = 0;
    private long mailboxSize = 0;
    private int messageNumber = 1;
    private int topLineCount = 0;
    private bool includeHeaders = false;
    private String rawCommand = "";
    private String userName = "";
    private String password = "";
    private String authorizationIdentity = "";
    private bool autoDecodeHeaders = true;
    private String lastHeaderName = "";
    private PacketList headers = new PacketList();
    private ByteBuffer messageBuffer = null;
    private int messageSize = 0;
    private String uniqueId = null;
    private bool atLineStart = false;
    private bool fetchMessageSize = false;
    private int maxHeaders = -1;
    private PacketList recipients = new PacketList();
    private int lastHeaderIndex = -1;
    private String lastHeaderValue = "";
    private String subject = "";
    private String fromAddress = "";
    private String date = "";
    private String cc = "";
    private String replyTo = "";
    private String to = "";
    private String charset = "";
    private bool allowTerminationOctetInBody = false;
    private IPop3Listener listener = null;
    private bool populateMessageText = true;

    /// <summary>
    /// The owner becomes the listener when it implements IPop3Listener. The default port is 110,
    /// and a PgpException from setting it is swallowed so construction still succeeds.
    /// </summary>
    public Pop3Client(Object owner, Object context) : base(owner, context) {
      if(owner is IPop3Listener) {
        listener = (IPop3Listener) owner;
      }
      SetCustomData(ClientConstants.zm);
      try { SetRemotePort(110); } catch(PgpException) { }
      afd = 110;
    }

    /// <summary>
    /// Re-checks the new sink so a listener supplied after construction replaces the one taken from
    /// the owner.
    /// </summary>
    public override void SetEventSinks(Object sink) {
      if(sink is IPop3Listener) {
        listener = (IPop3Listener) sink;
      }
      base.SetEventSinks(sink);
    }

    /// <summary>
    /// Status code 6 turns on `useSystemSspi` before the base class sees the code.
    /// </summary>
    public override void HandleStatusCode(int code) {
      if(code == 6) {
        useSystemSspi = true;
      }
      base.HandleStatusCode(code);
    }

    /// <summary>
    /// For each recognised name: when reader.G() is true the current value is returned as text;
    /// otherwise the field is assigned from the reader and "" is returned. Unrecognised names fall
    /// through to the base class.
    /// </summary>
    protected internal override String GetProperty(IPropertyReader reader) {
      bool skip = !reader.e("MaxHeaders");
      if(!skip) {
        skip = !reader.G();
        if(!skip) {
          return ""+maxHeaders;        
        }
        maxHeaders = reader.h();
      } else {
        skip = !reader.e("IncludeHeaders");
        if(!skip) {
          skip = !reader.G();
          if(!skip) {
            return ""+includeHeaders;        
          }
          includeHeaders = reader.f();
        } else {
          skip = !reader.e("GetMessageSize");
          if(!skip) {
            skip = !reader.G();
            if(!skip) {
              return ""+fetchMessageSize;        
            }
            fetchMessageSize = reader.f();
          } else {
            skip = !reader.e("AuthorizationIdentity");
            if(!skip) {
              skip = !reader.G();
              if(!skip) {
                return authorizationIdentity ?? "";        
              }
              authorizationIdentity = reader.n();
            } else {
              skip = !reader.e("AutoDecodeHeaders");
              if(!skip) {
                skip = !reader.G();
                if(!skip) {
                  return ""+autoDecodeHeaders;        
                }
                bool value = reader.f();
                autoDecodeHeaders = value;
              } else {
                skip = !reader.e("PopulateMessageText");
                if(!skip) {
                  skip = !reader.G();
                  if(!skip) {
                    return ""+populateMessageText;        
                  }
                  populateMessageText = reader.f();
                } else {
                  // Unlike the other names, "charset" and "encoding" are remembered locally when
                  // reader.G() is false, and are always passed on to the base as well.
                  // InitializeDecoder later applies the remembered charset.
                  skip = !reader.e("charset") && !reader.e("encoding");
                  if(!skip) {
                    skip = reader.G();
                    if(!skip) charset = reader.A();
                    return base.GetProperty(reader);
                  }
                  skip = !reader.e("AllowTerminationOctetInBody");
                  if(!skip) {
                    skip = !reader.G();
                    if(!skip) {
                      return ""+allowTerminationOctetInBody;        
                    }
                    allowTerminationOctetInBody = reader.f();
                  } else {
                    return base.GetProperty(reader);
                  }
                }
              }
            }
          }
        }
      }
      return "";
    }

        public void Login() {
          StartAction(1);
        }

        public void DeleteMessage() {
          StartAction(4);
        }

    public override void Disconnect() {
      StartAction(2);
    }

    /// <summary>
    /// RSET runs first, and charset is cleared only if that action does not throw.
    /// </summary>
    public override void ResetAll() {
      StartAction(5);
      charset = "";
    }

    /// <summary>
    /// Zeroing `receiveState` under the lock also makes a running ReceiveUntilComplete loop stop on
    /// its next check.
    /// </summary>
    public override void OnReset() {
      lock(aaa) {
        base.OnReset();
        receiveState = 0;
      }
    }

        public void RetrieveMessage() {
          // When enabled, the size from a `LIST n` request is stored in afc[1].l before retrieval.
          // FireData then reduces it for each header line.
          afc[1].l = fetchMessageSize ? GetMessageSize() : 0;
          StartAction(3);
        }

    /// <summary>
    /// Forces topLineCount to -1 so action 3 sends "TOP n 0" and fetches headers only. The finally
    /// block restores the caller's setting even if retrieval fails. SetTopLineCount never stores
    /// -1, so this is the only path that produces it.
    /// </summary>
    public void RetrieveHeaders() {
      int savedLines = topLineCount;
      topLineCount = -1;
      try {
        StartAction(3);
      } finally {
        topLineCount = savedLines;
      }
    }

        public void ListMessages() {
          StartAction(7);
        }

        public void ListUniqueIds() {
          StartAction(8);
        }

        public String DecodeText(String text) {
          return PgpPackets.DateFormatter.j(text);
        }

    public void ApplyConfiguration(ContentStream stream) {
      this.Iz(stream);
      if(aez != null) aex = "";
    }

    /// <summary>
    /// The reply is left in `o` for callers to parse. Any reply starting with "+" is accepted,
    /// which covers both "+OK" and the "+ " continuation lines that the SASL exchanges rely on.
    /// Anything else throws error 171 carrying the server text.
    /// </summary>
    private void ExecuteCommand(String command) {
      if(command != null) {
        lock(aaa) { OnTrace(0, MaskSecret(command)); }  
      }
      C(command, "\r\n");
      lock(aaa) { OnTrace(1, o); }
      if(!o.StartsWith("+")) {
        throw new PgpException(171, "POP protocol error. " + o + ".");
      }
    }

    /// <summary>
    /// Masks secrets only in the trace; the command actually sent is unchanged. For example, "PASS
    /// abc" is traced as "PASS ********". Commands without one of these three prefixes are traced
    /// exactly as sent.
    /// </summary>
    private static String MaskSecret(String command) {
      if(command.StartsWith("PASS ")) return "PASS ********";
      if(command.StartsWith("AUTH PLAIN ")) return "AUTH PLAIN ********";
      if(command.StartsWith("AUTH XOAUTH2 ")) return "AUTH XOAUTH2 ********";
      return command;
    }
    
    /// <summary>
    /// Headers are scanned in order, so when a name repeats, the last occurrence wins. Names that
    /// never appear keep the "" set by ClearMessageFields.
    /// </summary>
    private void ExtractCommonHeaders() {
      for(int i = 0; i < headers.r(); i++) {
        HeaderEntry entry = (HeaderEntry)headers.W(i);
        bool skip = !entry.j("subject");
        if(!skip) {
          subject = entry.s();
        } else {
          skip = !entry.j("from");
          if(!skip) {
            fromAddress = entry.s();
          } else {
            skip = !entry.j("date");
            if(!skip) {
              date = entry.s();
            } else {
              skip = !entry.j("cc");
              if(!skip) {
                cc = entry.s();
              } else {
                skip = !entry.j("reply-to");
                if(!skip) {
                  replyTo = entry.s();
                } else {
                  skip = !entry.j("to");
                  if(!skip) {
                    to = entry.s();
                  }
                }
              }
            }
          }
        }
      }
    }

    /// <summary>
    /// Replaces the buffer rather than clearing it, because SetMessageNumber may have set it to
    /// null and body lines are only stored when a buffer exists.
    /// </summary>
    private void ClearMessageFields() {
          to = replyTo = cc = date = fromAddress = subject = lastHeaderName = "";
          headers.Clear();
          messageBuffer = new ByteBuffer();
    }
    
    /// <summary>
    /// Keeps pumping MD() until FireData or OnReset sets `receiveState` back to 0. That happens on
    /// the body terminator, or on an unparsable LIST/UIDL line.
    /// </summary>
    private void ReceiveUntilComplete() {
      lock(aaa) {
        SetKeepAlive(true);
        while(receiveState != 0) {
          MD();
        }
      }  
      SetKeepAlive(false);
    }
    
    private void RefreshStat() {
      ExecuteCommand("STAT");
      // STAT replies look like "+OK 3 1200". The count starts at offset 4, and the search from
      // offset 5 finds the space after it. In that example the count parses as 3 and the size as
      // 1200. A malformed reply throws from Int32.Parse or Int64.Parse out of the running action.
      int space = o.IndexOf(' ', 5);
      String value = StringUtil.q(o, 4, space);
      messageCount = Int32.Parse(value);
      value = StringUtil.L(o, space + 1);
      mailboxSize = Int64.Parse(value);
    }

    /// <summary>
    /// Runs at the start of every action, so each command starts with fresh MimeEncoding state
    /// using the current charset.
    /// </summary>
    internal override void InitializeDecoder() {
      base.InitializeDecoder();
      MimeEncoding.f();
      MimeEncoding.W(charset);
    }

    public bool IsIdle() {
      return currentAction == 0;
    }

        public void StartAction(int action) {
          PerformAction(action);
        }
    
    /// <summary>
    /// Action 0 bypasses the busy check and the lock and just calls MS().
    /// </summary>
    private void PerformAction(int action) {
      if( action == 0) {
        MS();
      } else {
        lock(aaa) {
          // Only one action may run at a time; a second caller gets error 174 instead of waiting.
          if(currentAction != 0) {
            throw new PgpException(174, "Busy performing current action.");
          }
          InitializeDecoder();
          currentAction = action;
        }
        try {
          switch(action) {
            case 1: { // Connect
              // After authentication, RefreshStat fills the message count and mailbox size, so a
              // login with no messages still leaves count 0 set by the server.
              if(!IsConnectedState()) ConnectToServer();
              switch(afb) {
                case 0: { // USER / PASS
                  ExecuteCommand("USER " + userName);
                  ExecuteCommand("PASS " + password);
                } break;
                case 1: { // CRAM-MD5
                  ExecuteCommand("AUTH CRAM-MD5");
                  // The challenge is everything after the first space of the "+ " continuation
                  // reply.
                  String challenge = StringUtil.L(o, o.IndexOf(" ") + 1);
                  byte[] response = W(StringUtil.DQ(challenge), userName, password);
                  ExecuteCommand(StringUtil.DS(response));
                } break;
                case 2: { // NTLM
                  ExecuteCommand("AUTH NTLM");
                  // NTLM takes three round trips. The second command sends the first token, and
                  // the third sends a token built from the server challenge that the second reply
                  // returned.
                  ExecuteCommand(d("NTLM", userName, password, GetRemoteHost(), ""));
                  ExecuteCommand(d("NTLM", userName, password, GetRemoteHost(), StringUtil.L(o, o.IndexOf(" ") + 1)));
                } break;
                case 3: { // APOP
                  // Needs the timestamp captured from the greeting; ComputeApopDigest throws if
                  // the greeting had none.
                  ExecuteCommand("APOP " + userName + " " + ComputeApopDigest());
                } break;
                case 4: { // SASL PLAIN
                  PlainAuth plain = new PlainAuth();
                  plain.C(1);
                  ExecuteCommand("AUTH PLAIN " + plain.Q(userName, password, authorizationIdentity));
                } break;
                case 5: { // DIGEST-MD5
                  DigestMd5Authenticator digest = new DigestMd5Authenticator();
                  digest.C(1);
                  // GetLocalHost returns the remote host name, so the service becomes "pop/" plus
                  // the server name.
                  digest.L("pop/" + GetLocalHost());
                  ExecuteCommand("AUTH DIGEST-MD5");
                  digest.x(StringUtil.L(o, o.IndexOf(" ") + 1));
                  String reply = digest.Q(userName, password, authorizationIdentity);
                  // CRLF pairs are removed so the whole response goes out as one command line.
                  ExecuteCommand(reply.Replace("\r\n", ""));
                } break;
                case 6: { // GSSAPI
                  String servicePrincipal = ((SecureTcpClient)this).f();
                  // An empty or null principal falls back to "POP3/" plus the remote host.
                  if(servicePrincipal == null ||servicePrincipal.Length == 0) servicePrincipal = "POP3/" + GetRemoteHost();
                  ExecuteCommand("AUTH GSSAPI");
                  ExecuteCommand(d("Kerberos", userName, password, servicePrincipal, ""));
                  ExecuteCommand(s(StringUtil.L(o, o.IndexOf(" ") + 1), userName));
                } break;
                case 7: { // XOAUTH2
                  XOAuth2Auth oauth = new XOAuth2Auth();
                  oauth.C(1);
                  String command = "AUTH XOAUTH2";
                  String token = oauth.Q(userName, password, authorizationIdentity);
                  // A short token is sent inline. With the 12-character command, a 241-character
                  // token gives 12+241+2 = 255 and goes inline, while a 242-character token takes
                  // the two-step path of a bare command, then the token after a "+ " prompt.
                  if(command.Length + token.Length + 2 <= 255) {
                    ExecuteCommand(command + " " + token);
                  } else {
                    ExecuteCommand(command);
                    if(o.StartsWith("+ ")) {
                      // The token is written directly rather than through ExecuteCommand, so the
                      // trace shows asterisks instead of the token.
                      lock(aaa) { OnTrace(0, "********"); }
                      C(token, "\r\n");
                      lock(aaa) { OnTrace(1, o); }
                      if(!o.StartsWith("+")) {
                        throw new PgpException(171, "POP protocol error. " + o + ".");
                      }
                    }
                  }
                  // A reply still starting with "+ " after the token is a server error challenge.
                  // Its text after "+ " is decoded into the message, then an empty line is sent to
                  // end the exchange. If the server answers that line with a non-"+" reply,
                  // ExecuteCommand throws the generic error 171 before this detailed one.
                  if(o.StartsWith("+ ")) {
                    String error = StringUtil.L(o, 2);
                    error = error.Trim();
                    error = StringUtil.Dn(StringUtil.G(error));
                    ExecuteCommand("\r\n");
                    throw new PgpException(171, "POP protocol error.  Invalid SASL XOAUTH2 credentials. " + error + ".");
                  }
                } break;
              }
              RefreshStat();
            } break;
            case 2: { // Disconnect
                if(IsConnectedState()) {
                  try {
                    lock(aaa) {
                      OnTrace(2, "Forcing disconnection from POP server.");
                    }
                    // The finally block drops the connection even when QUIT fails or gets an error
                    // reply.
                    ExecuteCommand("QUIT");
                  } finally {
                    ConnectInternal(false);
                  }
                }
            } break;
            case 5: { // Reset
              ExecuteCommand("RSET");
            } break;
            case 4: { // Delete
              // STAT is re-read so the message count reflects the deletion, since POP3 servers
              // leave marked messages out of STAT.
              ExecuteCommand("DELE " + messageNumber);
              RefreshStat();
            } break;
            case 3: { // DownloadMessage
              recipients.Clear();
              String command;
              lock(aaa) {  
                ClearMessageFields();
                // topLineCount -1 means headers only, 0 means the full message via RETR, and a
                // positive value means that many body lines via TOP.
                switch(topLineCount) {
                  case -1: command = "TOP " + messageNumber + " 0"; break;
                  case 0:  command = "RETR " + messageNumber; break;
                  default: command = "TOP " + messageNumber + " " + topLineCount; break;
                }
              }
              ExecuteCommand(command);
              // State 1 is set before pumping so the first received lines are parsed as headers;
              // transferredBytes restarts at 0 for this message's progress events.
              receiveState = 1;
              transferredBytes = 0;
              if(includeHeaders) {
                if(aex.Length > 0) {
                  try {
                    VX(0);
                  } catch(PgpException ex) {
                    ((ClientConstants)this).t(ex);
                    IO(ex);
                  }
                }
                OnStartTransfer(1);       
              }
              ReceiveUntilComplete();

              // Runs after the whole reply has been consumed, so the subject and other fields come
              // from the complete header list.
              ExtractCommonHeaders();
            } break;
            case 7: { // ListMessages
              ExecuteCommand("LIST");
              // LIST and UIDL replies are consumed line by line in FireData states 3 and 4, which
              // raise one listener event per entry.
              receiveState = 3;
              ReceiveUntilComplete();
            } break;
            case 8: { // ListUniqueIds
              ExecuteCommand("UIDL");
              receiveState = 4;
              ReceiveUntilComplete();
            } break;
            case 9: { // GetMessageSize
              RefreshStat();
            } break;
            case 10: { // GetMessageSizeForMessage
              // Actions 10 and 11 leave the reply in `o`; GetMessageSize and GetUniqueId parse it.
              ExecuteCommand("LIST " + messageNumber);
            } break;
            case 11: { // GetUniqueIdForMessage
              ExecuteCommand("UIDL " + messageNumber);
            } break;
            case 6: { // SendCommand
              // An empty raw command sends nothing, but the action still runs the cleanup in the
              // finally block.
              if(rawCommand.Length > 0) {
                ExecuteCommand(rawCommand);
              }
            } break;
          }
        } finally {
          lock(aaa) {
          try{
            // Cleanup runs whether or not the action threw. Errors from u(false, true) are ignored
            // there.
            if(((ClientConstants)this).X != null) {
              if(((ClientConstants)this).X.L() == 201) {
                try {
                  u(false, true);
                } catch(PgpException) {
                }
              }
              ((ClientConstants)this).r();
            }
          } finally {
            // The inner finally clears the busy marker even if the cleanup itself throws, so a
            // failed action never blocks later ones.
            currentAction = 0;
            OnBeforeCheck();
          }
          }
        }
      }
    }

    internal override void UpdateSslMode() {
      sslMode = 3;
    }
    
    // Throws Exception on error
    private void ConnectToServer() {
      // Clears the counters and the APOP timestamp so nothing from a previous session survives.
      // SetMessageNumber(1) also drops per-message caches.
      messageCount = 0;
      mailboxSize = 0;
      apopTimestamp = null;
      OnTrace(2, "Connecting to mail server.");
      b();      
      SetMessageNumber(1);
      bool greetingRead = false;
      int mode = GetConnectionMode();
      // In mode 2, or mode 0 on port 110, the greeting is read in plain text, then STLS upgrades
      // the connection. Mode 0 on another port, and mode 1, start TLS before the greeting. Any
      // other mode reads the greeting without TLS.
      if(mode == 2 || (mode == 0 && GetRemotePort() == 110)) {
        ReadGreeting();
        greetingRead = true;
        ExecuteCommand("STLS");

        StartSslDefault();
      } else if(mode == 0 || mode == 1) {
        StartSslDefault();
      }
      
      if(!greetingRead) {
        ReadGreeting();
      }
    }

    private void ReadGreeting() {
      // Passing null sends no command and skips the command trace, so this only reads the server's
      // greeting.
      ExecuteCommand(null);
      // The timestamp runs from the first '<' to the end of the greeting. For example, "+OK ready
      // <123.456@host>" yields "<123.456@host>". Without a '<' it stays null and APOP later fails.
      int start = o.IndexOf("<");
      if(start > -1) {
        apopTimestamp = StringUtil.L(o, start);
      }
    }
    
    // Throws Exception on error
    private String ComputeApopDigest() {
      if(apopTimestamp == null) {
        throw new PgpException(10000, "APOP timestamp not found.");
      }
      // The APOP input is the timestamp followed by the password, passed through two StringUtil.o
      // steps.
      return StringUtil.o(8, StringUtil.o(6, apopTimestamp + password));
    }

    public void SetAutoDecodeHeaders(bool value) {
      autoDecodeHeaders = value;
    }

    public bool IsAutoDecodeEnabled() {
      return autoDecodeHeaders;
    }

    public PacketList GetRecipientList() {
      return recipients;
    }

    /// <summary>
    /// Returns the remote host name; the DIGEST-MD5 branch uses it for the service name.
    /// </summary>
    public String GetLocalHost() {
      return GetRemoteHost();
    }

    public void SetServerName(String host) {
      SetRemoteHost(host);
    }

    public int GetPort() {
      return GetRemotePort();
    }

    public void SetPort(int port) {
      SetRemotePort(port);	  
    }

    public String GetUserName() {
      return userName;
    }

    public void SetUserName(String value) {
      // Null is stored as "" so command strings never contain "null".
      userName = value != null ? value : "";
    }

    public String GetPassword() {
      return password;
    }

    public void SetPassword(String value) {
      password = value != null ? value : "";
    }

    /// <summary>
    /// Returns "" when disconnected. The ID is cached until SetMessageNumber clears it. For "+OK 2
    /// abc" the search from offset 4 finds the space after "2", and "abc" is returned. On failure
    /// the error is reported and "" is returned, leaving the cache empty so the next call retries.
    /// </summary>
    public String GetUniqueId() {
      if(!IsConnectedState()) {
        return "";
      }
      if(uniqueId == null) {
        try {
          PerformAction(11);
          uniqueId = StringUtil.L(o, o.IndexOf(' ', 4) + 1);
        } catch(Exception ex) {
          IO(new PgpException(ex));
          return "";
        }
      }
      return uniqueId;
    }

    public int GetMessageCount() {
      return messageCount;
    }

    /// <summary>
    /// Runs STAT on every call. On failure the error is reported and the last known size is
    /// returned.
    /// </summary>
    public long GetMailboxSize() {
      try {
        PerformAction(9);
      } catch(Exception ex) {
        IO(new PgpException(ex));
      }
      return mailboxSize;
    }

    public int GetMessageNumber() {
      return messageNumber;
    }

    /// <summary>
    /// Numbers below 1 become 1. Headers, body, cached size and cached unique ID are dropped
    /// because they belong to the previous message.
    /// </summary>
    public void SetMessageNumber(int number) {
      lock(aaa) {
        messageNumber = number < 1 ? 1 : number;
        headers.Clear();
        messageBuffer = null;
        messageSize = 0;
        uniqueId = null;      
      }
    }

    /// <summary>
    /// A size of 0 counts as not cached, so a zero-size message or a failed lookup repeats `LIST n`
    /// on each call. Failure is reported and 0 returned.
    /// </summary>
    public int GetMessageSize() {
      if(!IsConnectedState()) {
        return 0;
      }
      if(messageSize == 0) {
        try {
          PerformAction(10);
          messageSize = Int32.Parse(StringUtil.L(o, o.IndexOf(' ', 4) + 1));
        } catch(Exception ex) {
          IO(new PgpException(ex));
        }
      }
      return messageSize;
    }

    public int GetTopLineCount() {
      return topLineCount;
    }

    public void SetTopLineCount(int lines) {
      // Negative values become 0, which selects RETR for the whole message.
      topLineCount = lines > 0 ? lines : 0;      
    }

    public bool GetIncludeHeaders() {
      return includeHeaders;
    }

    public void SetIncludeHeaders(bool value) {
      includeHeaders = value;
    }

    public void SendRawCommand(String command) {
      rawCommand = command != null ? command : "";
      PerformAction(6);
    }

    /// <summary>
    /// Returns the live list, which the next retrieval clears and refills.
    /// </summary>
    public PacketList GetHeaders() {
      lock(aaa) {
        return headers;
      }
    }

    /// <summary>
    /// If buffer.P() throws a PgpException, the text from buffer.K() is returned instead. Before
    /// any retrieval, or after SetMessageNumber, the result is "".
    /// </summary>
    public String GetMessageText() {
      lock(aaa) {
        if(messageBuffer == null) {
          return "";
        }
        try {
          return messageBuffer.P();
        } catch(PgpException) {
          return messageBuffer.K();
        }
      }
    }

    /// <summary>
    /// Rebuilds header lines as "Name: value\r\n". For example, Subject with value "Hi" gives
    /// "Subject: Hi\r\n". An entry with an empty name contributes " value\r\n".
    /// </summary>
    public String GetHeaderText() {
      String text = "";
      for(int i = 0; i < headers.r(); i++) {
        if(((HeaderEntry)headers.b(i)).v().Length > 0)
          text += ((HeaderEntry)headers.b(i)).v() + ":";
        text += " " + ((HeaderEntry)headers.b(i)).s() + "\r\n";
      }
      return text;
    }

    internal void AppendMessageBytes(byte[] data) {
      if(messageBuffer == null) messageBuffer = new ByteBuffer();
      messageBuffer.s(data);
    }
    
    public byte[] GetMessageBytes() {
      return messageBuffer == null ? ClientConstants.zh : messageBuffer.t();
    }
    
    public String GetSubject() {
      return subject;
    }

    public String GetFrom() {
      return fromAddress;
    }

    public String GetDate() {
      return date;
    }

    public String GetCc() {
      return cc;
    }

    public String GetReplyTo() {
      return replyTo;
    }

    public String GetTo() {
      return to;
    }

    /// <summary>
    /// Only the event, code and description reach the listener; `extra` is dropped.
    /// </summary>
    public override void FireStatus(String connectionEvent, int statusCode, String description, String extra) {
      if(listener != null) {
        listener.FireConnectionStatus(connectionEvent, statusCode, description);
      }
    }

    /// <summary>
    /// A nonzero status is reported as error 172 instead of a trace message.
    /// </summary>
    public override void FireConnected(int statusCode, String description) {
      if(statusCode == 0) {
        OnTrace(2, "Connected.");
      } else {
        IO(new PgpException(172, "Error communicating with server."));
      }
    }

    public override void FireDisconnected(int statusCode, String description) {      
      if(statusCode == 0) {
        OnTrace(2, "Disconnected.");
      } else {
        IO(new PgpException(172, "Error communicating with server."));
      }
    }
    
    /// <summary>
    /// Switches the receive loop to body state. When headers were not included, the VX(0) call made
    /// at retrieval start is made here instead. atLineStart is set so the first body line is
    /// checked for the dot terminator.
    /// </summary>
    private void BeginBody() {
      if(!includeHeaders) {
        if(aex.Length > 0) {
          try {
            VX(0);
          } catch(PgpException ex) {
            ((ClientConstants)this).t(ex);
            IO(ex);
          }
        }
      }
      atLineStart = true;
      receiveState = 2;
      OnStartTransfer(1);
      lastHeaderIndex = -1;
      lastHeaderValue = "";            
    }

    public override void FireData(byte[] line, bool lineEnd) {
      // In header state, a lone "." line means the reply ended without a blank separator line.
      // BeginBody switches to state 2, and the switch below then treats that same "." as the
      // terminator.
      if(receiveState == 1 && lineEnd && line.Length == 1 && line[0] == 46) {
        BeginBody();
      }
      switch(receiveState) {		  
        case 0: {
          base.FireData(line, lineEnd);
        } break;
        case 1: {
          // With includeHeaders, header lines are passed to j and kept in the message buffer along
          // with body lines.
          if(includeHeaders) {	
            try {
              j(line, lineEnd ? ClientConstants.zm : ClientConstants.zh);
            } catch(PgpException ex) {
              ((ClientConstants)this).t(ex);
              IO(ex);
            }
            if(messageBuffer != null && populateMessageText) {
              messageBuffer.D(line).o(lineEnd ? ClientConstants.zm : ClientConstants.zh);
            }
          }
            
          // A partial line is not parsed as a header until its line end arrives.
          if(!lineEnd) break;

          // An empty line separates headers from body. The remaining-size counter is reduced only
          // when it would not go below zero.
          if(line.Length == 0){
            if(afc[1].l >= GetCustomData().Length) {
              afc[1].l -= GetCustomData().Length;
            }
            BeginBody();
          } else {
            if(this.afc[1].l >= (line.Length + GetCustomData().Length)) {
              afc[1].l -= line.Length + GetCustomData().Length;
            }
            String text = StringUtil.Dn(line);
            String name = HttpHeaderParser.K(text);
            String value = HttpHeaderParser.s(text);
            String rawValue = value;
            if(autoDecodeHeaders) {
              value = MimeEncoding.m(value);
            }
            ProcessHeader(name, value, rawValue);
            if(name.Length > 0) {
              // Addresses from To headers are added with kind 0 and from Cc headers with kind 1.
              if(StringUtil.G(name, "TO")) {
                HeaderAccessor.u(recipients, value, 0);
              } else if(StringUtil.G(name, "CC")) {
                HeaderAccessor.u(recipients, value, 1);
              }
            } else if(value.Length > 0 && lastHeaderIndex > -1) {
              try {
                HeaderEntry entry = (HeaderEntry)headers.b(lastHeaderIndex);
                if(StringUtil.G("TO", entry.v())) {
                  HeaderAccessor.u(recipients, entry.s(), 0);
                } else if(StringUtil.G("CC", entry.v())) {
                  HeaderAccessor.u(recipients, entry.s(), 1);
                }
              } catch(PgpException ex) {
                ((ClientConstants)this).t(ex);
                IO(ex);
              }
            }
            // lastHeaderName keeps the name across continuation lines, so a folded Content-Type
            // still updates MimeEncoding and the buffer.
            if(name.Length > 0) lastHeaderName = name;

            if(StringUtil.G(lastHeaderName, "Content-Type")) {
              MimeEncoding.h(value);
              if(messageBuffer != null) {
                messageBuffer.v(MimeEncoding.i());
              }
            }      
          }
        } break;
        case 2: {
          int length = line.Length;
          // POP3 prefixes body lines that start with "." with another dot. For example, "..abc"
          // arrives and ".abc" is kept, counting 4 bytes plus 2 for the line end.
          if( atLineStart && (length > 0) && (line[0] == 46)) {
            length--;
            // A bare "." ends the message, unless termination octets are allowed in the body and
            // socketConnection.NX() is true; in that case the "." is kept as body text.
            if(length == 0 && (!allowTerminationOctetInBody || !socketConnection.NX())) {
              base.n();
              OnEndTransfer(1);
              // Setting state 0 ends the ReceiveUntilComplete loop; HashtableHelper.L is then
              // called on the lock object.
              receiveState = 0;
              HashtableHelper.L(aaa);
              break;
            }
            
            if(!allowTerminationOctetInBody || (length > 0)) {
              byte[] original = line;
              line = new byte[length];
              ArrayUtil.u(original, 1, line, 0, length);
            }
          }
          
          atLineStart = lineEnd;
          transferredBytes += length;
          if(lineEnd) {
            transferredBytes += 2;
          }
          
          try {
            j(line, lineEnd ? ClientConstants.zm : ClientConstants.zh);
          } catch(PgpException ex) {
            ((ClientConstants)this).t(ex);
            IO(ex);
          }
          
          if(messageBuffer != null && populateMessageText) {
            messageBuffer.D(line).o(lineEnd ? ClientConstants.zm : ClientConstants.zh);
          }

          // Listeners receive the line converted through MimeEncoding when a charset is set, while
          // j and the buffer got the raw bytes.
          if(MimeEncoding.i().Length > 0) {
            line = StringUtil.DQ(MimeEncoding.L(line));
          }

          RaiseTransfer(1, transferredBytes, line, lineEnd);
        } break;
        case 3: {
          // LIST entries look like "1 120", giving message 1 of size 120. Any line that fails to
          // parse, such as the closing ".", sets state 0 and ends the loop.
          String text = MimeEncoding.L(line);
          int space = text.IndexOf(' ');
          try {
            int number = Int32.Parse(StringUtil.q(text, 0, space));
            int size = Int32.Parse(StringUtil.L(text, space + 1));
            OnMessageCount(number, size);            
          } catch(Exception) {
            receiveState = 0;
          }
        } break;
        case 4: {
          // UIDL entries look like "1 abc". Parsing failure, including the closing ".", ends the
          // loop the same way as for LIST.
          String text = MimeEncoding.L(line);
          int space = text.IndexOf(' ');
          try {
            int number = Int32.Parse(StringUtil.q(text, 0, space));
            String uid = StringUtil.L(text, space + 1);
            OnMessageListItem(number, uid);
          } catch(Exception) {
            receiveState = 0;
          }
        } break;
      }
    }

    public override void OnStartTransfer(int direction) {
      if(listener != null) {
        listener.FireStartTransfer(direction);
      }
    }

    public void RaiseTransfer(int direction, long bytesTransferred, byte[] data, bool lineEnd) {
      if(listener != null) {
        // The remaining value passed to the listener comes from afc[direction].IY for the running
        // byte count.
        listener.FireTransfer(direction, bytesTransferred, afc[direction].IY(bytesTransferred), data, lineEnd);
      }
    }

    public override void OnTransfer(int direction, long bytesTransferred, byte[] data) {
      if(listener != null) {
        listener.FireTransfer(direction, bytesTransferred, afc[direction].IY(bytesTransferred), data, false);
      }
    }

    public override void OnEndTransfer(int direction) {
      if(listener != null) {
        listener.FireEndTransfer(direction);
      }
    }

    public override void FireError(int errorCode, String description) {
      if(listener != null) {
        listener.FireError(errorCode, description);
      }
    }

    public virtual void OnMessageCount(int number, int size) {
      if(listener != null) {
        listener.FireMessageList(number, "", size);
      }
    }

    public virtual void OnMessageListItem(int number, String uid) {
      if(listener != null) {
        listener.FireMessageList(number, uid, 0);
      }
    }

    public override void OnTrace(int direction, String message) {
      if(listener != null) {
        listener.FirePITrail(direction, message);
      }
    }

    public virtual void ProcessHeader(String name, String value, String rawValue) {
      // Continuation lines join the last stored header only when that header was kept. A header
      // dropped at the limit clears lastHeaderIndex, so its continuation lines are dropped too.
      if(name.Length == 0 && (maxHeaders == -1 || lastHeaderIndex > -1)) {
        // The continuation is attached to whatever header is last in the list, as found by
        // headers.m().
        HeaderEntry last = (HeaderEntry)headers.m();
        rawValue = rawValue.Trim();
        // When auto-decoding, adjacent encoded words split across lines ("...?=" followed by
        // "=?...") are joined with no separator. Other continuations go to last.n.
        if(autoDecodeHeaders && lastHeaderValue.EndsWith("?=") && (rawValue.StartsWith("=?"))) {
          last.r(last.s() + value);
        } else {
          last.n(value);
        }				
      } else {
        // With maxHeaders 2, the third new header is not stored and lastHeaderIndex becomes -1. A
        // line with an empty name also lands here when the previous header was dropped.
        if(name.Length > 0 && (maxHeaders == -1 || headers.r() < maxHeaders)) {
          headers.y(new HeaderEntry(name, value));
          lastHeaderIndex = headers.r() - 1;
        } else {
          lastHeaderIndex = -1;
        }
      }	
      lastHeaderValue = rawValue;
      // The listener is told about every header line, including those dropped by the limit.
      if(listener != null) {
        listener.FireHeader(name, value);
      }
    }

  }
}
