/*
 * Sends email over SMTP. It holds the message fields (sender, recipients, subject, body, extra
 * headers), builds a header block from them, and runs one protocol action at a time through
 * RunAction. RunAction marks the client busy under a lock on aaa and opens a session (greeting,
 * EHLO or HELO, optional vS step, authentication) when the action needs one. It dispatches the
 * action, and in its finally block closes the session unless the client was already connected or
 * the action was Connect, rethrows any stored error and returns state to idle. A send goes through
 * a FROM command, one RCPT TO per recipient, DATA, the headers, the body and a closing dot. The
 * same sequence can be written to a queue file instead of the socket (QueueMessage) and later
 * replayed from a directory (SendQueueDirectory). Events are forwarded to the EventSink given to
 * the constructor, if any.
 */
using System;

namespace PgpPackets
{

#pragma warning disable 1591, 0108, 0114, 0219, 0162, 109, 168, 1572

    class SmtpMailer : MailClientBase
    {
        /// <summary>
        /// Action codes stored in state; ActionNone (0) means idle, and RunAction refuses any new
        /// action while state holds another code.
        /// </summary>
        private const int ActionNone = 0;
        private const int ActionConnect = 1;
        private const int ActionDisconnect = 2;
        private const int ActionSend = 3;
        private const int ActionReset = 4;
        private const int ActionExpand = 5;
        private const int ActionVerify = 6;
        private const int ActionSaml = 7;
        private const int ActionSoml = 8;
        private const int ActionSendSend = 9;
        private const int ActionCommand = 10;

        /// <summary>
        /// Current action code, written under the aaa lock in RunAction and read by
        /// SendCommandAndReadReply to route EXPN reply lines to OnExpand.
        /// </summary>
        private int state = 0;
        /// <summary>
        /// Fold width handed to MimeEncoding when foldHeaders is true; SetMaxLineLength turns a
        /// negative value into 0.
        /// </summary>
        private int maxHeaderLength = 72;
        private bool useEhlo = true;
        /// <summary>
        /// When one of these three flags is false, a failed RCPT TO for a recipient of that kind (0
        /// To, 1 Cc, 2 Bcc) is passed to IO and sending goes on; when true the error aborts the
        /// send.
        /// </summary>
        private bool stopOnToErrors = true;
        private bool stopOnCcErrors = true;
        private bool stopOnBccErrors = false;
        private string fromAddress = "";
        private string replyTo = "";
        private string subject = "";
        private string otherHeaders = "";
        private string bodyText = "";
        private string helloDomain = "";
        private string customCommand = "";
        private string userName = "";
        private string password = "";
        private string returnPath = "";
        /// <summary>
        /// Non-null only while QueueMessage runs; SendMail then writes every command to this stream
        /// and reads no server replies.
        /// </summary>
        private ContentStream queueStream = null;
        private bool keepQueue = false;
        /// <summary>
        /// Null means the body must be derived again from bodyText on the next GetBodyBytes call;
        /// SetBodyText sets it to null.
        /// </summary>
        private byte[] bodyBytes = ClientConstants.zh;
        private string returnReceiptTo = "";
        private string dispositionNotificationTo = "";
        private int priority = 0;
        private int importance = 0;
        private int sensitivity = 0;
        private EventSink events = null;
        /// <summary>
        /// "*" asks BuildHeaders(true) to generate a Date and keep it in generatedDate; any other
        /// value is sent as given. messageId and generatedMessageId below work the same way.
        /// </summary>
        private string date = "*";
        private string generatedDate = "";
        private string messageId = "*";
        private string generatedMessageId = "";
        private bool allowEmptyTo = false;
        /// <summary>
        /// Recipient entries; the kind returned by P() selects To (0), Cc (1) or Bcc (2) in
        /// SendMail.
        /// </summary>
        private PacketList recipients = new PacketList();
        private PacketList headerList = new PacketList();
        private string headers = "";
        private bool foldHeaders = true;
        private bool sendRset = true;
        private string authorizationIdentity = "";
        private string messageIdAlgorithm = "SHA1";
        /// <summary>
        /// Last buffer handed to OnTransfer, returned as text by the TransferText setting.
        /// </summary>
        protected internal byte[] receivedBytes = ClientConstants.zh;

        /// <summary>
        /// When p0 implements EventSink it also receives the events; otherwise events stays null
        /// and every event override below does nothing.
        /// </summary>
        public SmtpMailer(object p0, object p1) : base(p0, p1)
        {
            if (p0 is EventSink)
                this.events = (EventSink)p0;
            ResetState();
        }
        public override void Reset() { ResetState(); }

        /// <summary>
        /// Puts every field back to its initial value and clears the recipient and header lists. A
        /// PgpException from JO or JC is swallowed so that a reset cannot fail.
        /// </summary>
        private void ResetState()
        {
            state = ActionNone;
            maxHeaderLength = 72;
            useEhlo = true;
            stopOnToErrors = true;
            stopOnCcErrors = true;
            stopOnBccErrors = false;
            fromAddress = "";
            replyTo = "";
            subject = "";
            otherHeaders = "";
            bodyText = "";
            helloDomain = "";

            customCommand = "";
            userName = "";
            password = "";
            returnPath = "";
            queueStream = null;
            keepQueue = false;
            bodyBytes = ClientConstants.zh;
            returnReceiptTo = "";
            dispositionNotificationTo = "";
            priority = 0;
            importance = 0;
            sensitivity = 0;
            date = "*";
            generatedDate = "";
            messageId = "*";
            generatedMessageId = "";
            allowEmptyTo = false;
            recipients = new PacketList();
            headerList = new PacketList();
            headers = "";
            foldHeaders = true;
            sendRset = true;
            authorizationIdentity = "";
            messageIdAlgorithm = "SHA1";
            Jb(ClientConstants.zm);
            try
            {
              this.JO(4096);
              this.JC(25);
            }
            catch (PgpException)
            {
            }
            // ClearFields runs after the reset so that the message fields and base.B are cleared
            // through the same path as ClearMessage.
            ClearFields();
            afd = 25;
        }

        public override void HandleStateChange(int action) { if (action == 6) acj = true; base.HandleStateChange(action); }

        /// <summary>
        /// Each recognised name returns the current value as a string when e.G() is true, and
        /// otherwise stores the value taken from e and falls through to return "".
        /// MessageHeadersString and TransferText can only be read; when e.G() is false for them, or
        /// for a name not matched here, the request goes to the base class.
        /// </summary>
        protected internal override string GetSetting(IPropertyReader e)
        {
            if (e.e("KeepQueue"))
            {
                if (e.G())
                    return Convert.ToString(keepQueue);
                keepQueue = e.f();
            }
            else if (e.e("MaxHeaderLength"))
            {
                if (e.G())
                    return Convert.ToString(GetMaxLineLength());
                // A negative value is stored as 0 by SetMaxLineLength.
                SetMaxLineLength(e.h());
            }
            else if (e.e("AllowEmptyTo"))
            {
                if (e.G())
                    return Convert.ToString(GetAllowEmptyTo());
                SetAllowEmptyTo(e.f());
            }
            else if (e.e("Hello"))
            {
                if (e.G())
                    return GetHelloDomain() ?? "";
                SetHelloDomain(e.n());
            }
            else if (e.e("StopOnBccErrors"))
            {
                if (e.G())
                    return Convert.ToString(stopOnBccErrors);
                stopOnBccErrors = e.f();
            }
            else if (e.e("StopOnToErrors"))
            {
                if (e.G())
                    return Convert.ToString(stopOnToErrors);
                stopOnToErrors = e.f();
            }
            else if (e.e("StopOnCcErrors"))
            {
                if (e.G())
                    return Convert.ToString(stopOnCcErrors);
                stopOnCcErrors = e.f();
            }
            else if (e.e("OtherHeaders"))
            {
                if (e.G())
                    return GetOtherHeaders();
                SetOtherHeaders(e.A());
            }
            else if (e.e("ReturnPath"))
            {
                if (e.G())
                    return GetReturnPath();
                SetReturnPath(e.A());
            }
            else if (e.e("FoldHeaders"))
            {
                if (e.G())
                    return Convert.ToString(foldHeaders);
                foldHeaders = e.f();
            }
            else if (e.e("AuthorizationIdentity"))
            {
                if (e.G())
                    return authorizationIdentity ?? "";
                authorizationIdentity = e.n();
            }
            else if (e.e("MessageIdAlgorithm"))
            {
                if (e.G())
                    return messageIdAlgorithm;
                messageIdAlgorithm = e.n();
            }
            else if (e.e("SendRSET"))
            {
                if (e.G())
                    return Convert.ToString(sendRset);
                sendRset = e.f();
            }
            else if (e.e("MessageHeadersString") && e.G())
                return GetHeaders();
            else if (e.e("TransferText") && e.G())
                return StringUtil.Dn(receivedBytes);
            else
                return base.GetSetting(e);
            return "";
        }

        public void Connect()
        {
            RunAction(ActionConnect);
        }
        public override void Disconnect()
        {
            RunAction(ActionDisconnect);
        }
        /// <summary>
        /// Drops every recipient already set and keeps only the given address, so the EXPN built
        /// from GetToHeader refers to it alone.
        /// </summary>
        public void ExpandAddress(string address)
        {
            recipients.Clear();
            recipients.Add(new Recipient("", address, "", 0));
            RunAction(ActionExpand);
        }
        /// <summary>
        /// Opens one session for all matching files and sends them in turn. A failure in one file
        /// ends the loop, and the remaining files are left untouched. The finally block closes the
        /// session even when a send throws. A missing directory throws 202, and an empty match
        /// returns without connecting.
        /// </summary>
        public void SendQueueDirectory(string queueDir)
        {
            FileHandle dir = new FileHandle(queueDir);
            queueDir = dir.A();
            if (!dir.u())
                throw new PgpException(202, "Could not find QueueDir \"" + queueDir + "\".");
            string[] files = dir.G(new QueuedFileFilter());
            if (files.Length == 0)
            {
                return;
            }
            try
            {
                OpenSession();
                for (int index = 0; index < files.Length; index++)
                {
                    SendQueuedFile(queueDir, files[index]);
                }
            }
            finally
            {
                CloseSession();
                ((ClientConstants)this).r();
            }
        }

        /// <summary>
        /// Renames the file to .sending first, then replays its command lines up to and including
        /// DATA, each one waiting for a reply. It streams the rest of the file as message data and
        /// reads the final reply. Example: "out/msg1.queued" gives baseName "out/msg1", so the file
        /// becomes "out/msg1.sending" and afterwards "out/msg1.sent", is deleted, or becomes
        /// "out/msg1.failed".
        /// </summary>
        private void SendQueuedFile(string queueDir, string fileName)
        {
            PrepareTransfer();

            FileHandle file = null;
            FileReader reader = null;
            if (!(queueDir.EndsWith(FileHandle.D())))
                queueDir += FileHandle.D();
            string path = queueDir + fileName;
            string baseName = StringUtil.q(path, 0, path.LastIndexOf("."));
            bool sent = false;
            try
            {
                file = new FileHandle(path);
                // If this rename fails, the finally block still sees sent == false and renames the
                // original file to .failed.
                if (!(file.i(new FileHandle(baseName + ".sending"))))
                    throw new PgpException(306, "Could not create file \"" + baseName + ".sending\".");
                file = new FileHandle(baseName + ".sending");
                reader = new FileReader(file.A(), "r");
                if (sendRset)
                    SendCommand("RSET");
                string line = "";
                // Stops at an empty line or right after DATA, so everything that follows in the
                // file is sent as message data.
                while ((line = reader.v()).Length > 0)
                {
                    SendCommand(line);
                    if (line.Equals("DATA"))
                        break;
                }
                // A zero result from qh() means a 64 KiB read buffer.
                byte[] buffer = new byte[qh() == 0 ? 65536 : qh()];
                int count;
                OnStartTransfer(0);
                while ((count = reader.J(buffer, 0, buffer.Length)) > 0)
                {
                    this.D(buffer, 0, count, 2);
                }
                OnEndTransfer(0);
                // The null command sends no new text of its own and reads the reply to the ended
                // message, which throws unless it begins with 1, 2 or 3.
                SendCommand(null);
                sent = true;
            }
            catch (System.IO.IOException)
            {
                throw new PgpException(305, "Could not read file.");
            }
            finally
            {
                try
                {
                    if (reader != null)
                        reader.G();
                }
                catch (System.IO.IOException) { }
                // On success the file becomes .sent when keepQueue is set and is deleted
                // otherwise.
                if (sent)
                {
                    if (keepQueue)
                    {
                        if (!(file.i(new FileHandle(baseName + ".sent"))))
                            throw new PgpException(306, "Could not create file \"" + baseName + ".sent\".");
                    }
                    else
                    {
                        if (!(file.j()))
                            throw new PgpException(304, "Could not delete file \"" + baseName + ".sending\".");
                    }
                }
                else
                {
                    if (!(file.i(new FileHandle(baseName + ".failed"))))
                        throw new PgpException(306, "Could not create file \"" + baseName + ".failed\".");
                }
            }
        }

        /// <summary>
        /// Runs a normal send while queueStream is open, so RunAction skips OpenSession and the
        /// whole exchange lands in the file. The file is then renamed to .queued. If that name is
        /// taken, it tries base_0, base_1 and so on, up to 10000 attempts. Example: "q/abc.tmp"
        /// tries "q/abc.queued", then "q/abc_0.queued".
        /// </summary>
        public string QueueMessage(string queueDir)
        {
            FileHandle file = null;
            file = FileHandle.n(queueDir);
            string path = file.A();
            try
            {
                OpenQueueStream(path);
                SendMessage();
            }
            finally
            {
                // Closing in finally clears queueStream even when the send throws, so later sends
                // talk to the server again.
                CloseQueueStream();
            }
            string baseName = StringUtil.q(path, 0, path.LastIndexOf("."));
            int attempt = 0;
            while (!(file.i(new FileHandle(baseName + ".queued"))) && attempt < 10000)
            {
                baseName = StringUtil.q(path, 0, path.LastIndexOf(".")) + "_" + (attempt++).ToString();
            }
            return file.A();
        }

        public void ClearMessage()
        {
            RunAction(ActionReset);
        }
        public virtual void SendMessage()
        {
            RunAction(ActionSend);
        }
        public void SendSaml()
        {
            RunAction(ActionSaml);
        }
        public void SendSend()
        {
            RunAction(ActionSendSend);
        }
        public void SendSoml()
        {
            RunAction(ActionSoml);
        }
        public void VerifyAddress(string address)
        {
            recipients.Clear();
            recipients.Add(new Recipient("", address, "", 0));
            RunAction(ActionVerify);
        }
        /// <summary>
        /// Whenever aew is non-null after VI, base.B is cleared. SendMail streams aew only when u()
        /// is zero, and passes base.B to L only when u() is non-zero.
        /// </summary>
        public void AttachStream(ContentStream stream)
        {
            VI(stream);
            if (aew != null)
                base.B = "";
        }

        /// <summary>
        /// Writes a line and traces o as the reply without checking its reply code.
        /// </summary>
        private void SendRawLine(string line)
        {
            OnTrace(0, line);
            C(line, "\r\n");
            OnTrace(1, o);
        }
        internal void SendCommand(string command)
        {
            SendCommandAndReadReply(command, null);
        }
        /// <summary>
        /// With a stream, the command plus CRLF is written to it and no reply is read, and an
        /// IOException becomes 304. Without one, the loop classifies each reply line by its first
        /// character. '1' keeps reading, and '3' returns. '2' returns unless its fourth character
        /// is '-', the SMTP mark of a continued multiline reply. For example, "250-SIZE" reads on
        /// and "250 OK" returns. An empty line or any other first character throws 161.
        /// </summary>
        internal void SendCommandAndReadReply(string command, ContentStream stream)
        {
            if (command != null)
                OnTrace(0, command);
            if (stream != null)
            {
                try
                {
                    stream.Il(StringUtil.DQ(command + "\r\n"));
                }
                catch (System.IO.IOException ex)
                {
                    throw new PgpException(304, ex.Message);
                }
            }
            else
            {
                C(command, "\r\n");
                while (true)
                {
                    OnTrace(1, o);
                    int length = o.Length;
                    bool failed = length == 0;
                    if (!failed)
                    {
                        switch (o[0])
                        {
                            case '1':
                                break;
                            case '2':
                                if (length > 3)
                                {
                                    // During an EXPN, the text of each 2xx line from index 4 on,
                                    // e.g. "user@host" from "250-user@host", is raised through
                                    // OnExpand.
                                    if (this.state == ActionExpand)
                                        OnExpand(StringUtil.L(o, 4));
                                    if (o[3] == '-')
                                        break;
                                }
                                return;
                            case '3':
                                return;
                            default:
                                failed = true;
                                break;
                        }
                    }
                    if (failed)
                        throw new PgpException(161, "SMTP protocol error. " + o + ".");
                    // Vk is called before each further pass of the loop, which then traces and
                    // checks o again.
                    Vk();
                }
            }
        }

        /// <summary>
        /// With useEhlo set, any exception from EHLO falls back to HELO with the same domain.
        /// </summary>
        private void SendHello(string domain)
        {
            if (useEhlo)
            {
                try
                {
                    SendCommand("EHLO " + domain);
                }
                catch (System.Exception)
                {
                    SendCommand("HELO " + domain);
                }
            }
            else
            {
                SendCommand("HELO " + domain);
            }
        }

        private string ExtractAddress(string address)
        {
            int start = address.IndexOf('<') + 1;
            int end = address.IndexOf('>');
            if (end == -1)
            {
                end = address.Length;
            }
            if (end - start > 256)
            {
                end = start + 256;
            }
            return StringUtil.q(address, start, end);
        }

        private PacketList ParseHeaders(string text)
        {
            PacketList list = new PacketList();
            HttpHeaderParser.o(list, text);
            return list;
        }

        public PacketList GetHeaderList()
        {
            BuildHeaders(false);
            return headerList;
        }
        public string GetHeaders()
        {
            BuildHeaders(false);
            return headers;
        }
        /// <summary>
        /// With foldHeaders false, Int32.MaxValue is passed as the width. When encode is true, name
        /// and value go separately to MimeEncoding.r; otherwise they are joined and passed to
        /// MimeEncoding.E.
        /// </summary>
        private string FormatHeader(string name, string value, bool encode)
        {
            int lineLength = foldHeaders ? maxHeaderLength : System.Int32.MaxValue;
            if (encode)
                return MimeEncoding.r(name, value, lineLength);
            else
                return MimeEncoding.E(name + value, lineLength);
        }
        /// <summary>
        /// Code 7 is used for any messageIdAlgorithm other than the md5 and sha256 names, including
        /// the default SHA1. The result, combined with fromAddress by HashHelper.c, is wrapped in
        /// angle brackets.
        /// </summary>
        private string CreateMessageId()
        {
            int algorithm = 7;
            if (StringUtil.G("md5", messageIdAlgorithm))
                algorithm = 6;
            else if (StringUtil.G("sha256", messageIdAlgorithm))
                algorithm = 15;
            return "<" + HashHelper.c(HashHelper.m(this, algorithm), fromAddress) + ">";
        }

        /// <summary>
        /// When OtherHeaders starts with CRLF, the rest of it becomes the whole header block and
        /// nothing is generated. Otherwise headers are added in this order: To, From, Content-Type,
        /// Subject, Reply-To, Date, Message-Id, Cc, receipt headers, Priority, Importance,
        /// Sensitivity, then OtherHeaders. Bcc is never written. With generate false, earlier
        /// generated values are reused, or left out if none exist.
        /// </summary>
        public void BuildHeaders(bool generate)
        {
            if (GetOtherHeaders().StartsWith("\r\n"))
            {
                headers = StringUtil.L(GetOtherHeaders(), 2);
                headerList = ParseHeaders(headers);
                return;
            }
            TextAccumulator builder = new TextAccumulator();
            string to;
            if ((to = GetToHeader()).Length > 0)
                builder.II(FormatHeader("To: ", to, true) + "\r\n");
            if (fromAddress.Length > 0)
                builder.II(FormatHeader("From: ", fromAddress, true) + "\r\n");
            if (MimeEncoding.v().Length > 0)
            {
                int position;
                // Content-Type is added unless OtherHeaders already has one at the start of a
                // line. For "X-A: 1\r\nContent-Type: x", position 8 is preceded by CRLF at 6 (6 +
                // 2 = 8), so none is added. For "X-Content-Type: y", position 2 has no CRLF before
                // it (-1 + 2 = 1), so one is added.
                if ((position = GetOtherHeaders().ToLower().IndexOf("content-type:")) == -1 ||
                    (position > 0 && GetOtherHeaders().LastIndexOf("\r\n", position) + 2 != position))
                {
                    builder.II(FormatHeader("Content-Type: ", "text/plain; charset=" + MimeEncoding.v(), false) + "\r\n");
                }
            }
            if (subject.Length > 0)
                builder.II(FormatHeader("Subject: ", subject, true) + "\r\n");
            if (replyTo.Length > 0)
                builder.II(FormatHeader("Reply-To: ", replyTo, true) + "\r\n");
            string dateValue = "";
            if (date.Equals("*"))
            {
                // generatedDate is replaced only on a generating build, which keeps Date stable
                // between BuildHeaders(true) and later GetHeaders calls.
                if (generate) generatedDate = DateFormatter.L();
                if (generatedDate.Length > 0)
                    dateValue = generatedDate;
            }
            else
            {
                dateValue = date;
            }
            if (dateValue.Length > 0)
                builder.II(FormatHeader("Date: ", dateValue, false) + "\r\n");

            string messageIdValue = "";
            if (messageId.Equals("*"))
            {
                if (generate) generatedMessageId = CreateMessageId();
                if (generatedMessageId.Length > 0)
                    messageIdValue = generatedMessageId;
            }
            else
            {
                messageIdValue = messageId;
            }
            if (messageIdValue.Length > 0)
                builder.II(FormatHeader("Message-Id: ", messageIdValue, false) + "\r\n");
            string cc;
            if ((cc = GetCcHeader()).Length > 0)
                builder.II(FormatHeader("Cc: ", cc, true) + "\r\n");
            // These two headers are appended as stored, without FormatHeader folding or encoding.
            if (returnReceiptTo.Length > 0)
                builder.II("Return-Receipt-To: " + returnReceiptTo + "\r\n");
            if (dispositionNotificationTo.Length > 0)
                builder.II("Disposition-Notification-To: " + dispositionNotificationTo + "\r\n");
            // Values 1 to 3 of priority, importance and sensitivity map to the header texts below;
            // any other value, including 0, writes no header.
            switch (priority)
            {
                case 1:
                    builder.II("Priority: Normal\r\n");
                    break;
                case 2:
                    builder.II("Priority: Urgent\r\n");
                    break;
                case 3:
                    builder.II("Priority: Non-Urgent\r\n");
                    break;
                default:
                    break;
            }
            switch (importance)
            {
                case 1:
                    builder.II("Importance: High\r\n");
                    break;
                case 2:
                    builder.II("Importance: Normal\r\n");
                    break;
                case 3:
                    builder.II("Importance: Low\r\n");
                    break;
                default:
                    break;
            }
            switch (sensitivity)
            {
                case 1:
                    builder.II("Sensitivity: Personal\r\n");
                    break;
                case 2:
                    builder.II("Sensitivity: Private\r\n");
                    break;
                case 3:
                    builder.II("Sensitivity: Company-Confidential\r\n");
                    break;
            }
            // OtherHeaders is appended as stored, with no CRLF added after it.
            if (GetOtherHeaders().Length > 0)
                builder.II(GetOtherHeaders());
            headers = builder.r();
            headerList = ParseHeaders(headers);
        }
        /// <summary>
        /// Requires a From address (164) and at least one To recipient unless allowEmptyTo is set
        /// (165). The envelope sender is taken from returnPath when set and from fromAddress
        /// otherwise. Recipients with an empty y() are skipped, and f() supplies optional RCPT
        /// parameters. After DATA come the headers, a blank line, the body, a CRLF and the
        /// terminating dot.
        /// </summary>
        private void SendMail(string command)
        {
            if (fromAddress.Length == 0)
            {
                throw new PgpException(164, "Please specify a sender (From).");
            }
            bool hasTo = false;
            for (int index = 0; index < recipients.r(); index++)
            {
                if (GetRecipient(index).P() == 0)
                {
                    hasTo = true;
                    break;
                }
            }
            if (!hasTo && !allowEmptyTo)
            {
                throw new PgpException(165, "Please specify a recepient (To).");
            }
            // RSET is sent only to a live server, never into a queue file.
            if (queueStream == null)
            {
                if (sendRset)
                    SendCommand("RSET");
            }
            this.SendCommandAndReadReply(command + " FROM:<" + ExtractAddress(returnPath.Length > 0 ? returnPath : fromAddress) + ">", queueStream);
            for (int index = 0; index < recipients.r(); index++)
            {
                Recipient recipient = GetRecipient(index);
                if (recipient.y().Length == 0)
                {
                    continue;
                }
                try
                {
                    string parameters = recipient.f().Length > 0 ? " " + recipient.f() : "";
                    SendCommandAndReadReply("RCPT TO:<" + recipient.y() + ">" + parameters, queueStream);
                }
                catch (PgpException err)
                {
                    if ((recipient.P() == 0 && !stopOnToErrors) ||
                        (recipient.P() == 1 && !stopOnCcErrors) ||
                        (recipient.P() == 2 && !stopOnBccErrors))
                    {
                        IO(err);
                    }
                    else
                    {
                        throw err;
                    }
                }
            }
            this.SendCommandAndReadReply("DATA", queueStream);

            q(GetHeaders() + "\r\n", queueStream);
            byte[] body = GetBodyBytes();
            // total counts u() plus the body bytes. For example, a 1000-byte body with u() at 0
            // and no readable attached stream gives total 1000. With an empty body, u() at 0 and
            // no stream, the transfer block is skipped and only CRLF and the dot follow the
            // headers.
            System.Int64 fileSize = u(), total = fileSize + body.Length;
            bool useAttachedStream = fileSize == 0 && aew != null && aew.aau != null && aew.aau.CanRead;

            if (total != 0 || useAttachedStream)
            {
                // The expected length is set on afc[0] and base.l is zeroed before
                // OnStartTransfer, so transfer events start from zero for this message.
                afc[0].l = total;
                base.l = 0L;
                OnStartTransfer(0);
                ByteBuffer buffer = new ByteBuffer().s(body);
                this.a(MimeWriter.n(buffer).t(), 2, queueStream);
                if (fileSize != 0)
                    L(base.B, 2, 1, false, queueStream);
                if (useAttachedStream)
                {
                    try
                    {
                        J(aew, 2, 1, false, queueStream);
                    }
                    catch (System.Exception)
                    {
                        throw;
                    }
                }
                OnEndTransfer(0);
            }
            q("\r\n", queueStream);
            this.SendCommandAndReadReply(".", queueStream);
        }

        /// <summary>
        /// BuildHeaders(true) runs once before sending so that Date and Message-Id are generated
        /// here, and the GetHeaders call inside SendMail reuses them.
        /// </summary>
        private void SendWithCommand(int action)
        {
            BuildHeaders(true);
            switch (action)
            {
                case ActionSoml:
                    SendMail("SOML");
                    break;
                case ActionSaml:
                    SendMail("SAML");
                    break;
                case ActionSendSend:
                    SendMail("SEND");
                    break;
                case ActionSend:
                    SendMail("MAIL");
                    break;
            }
        }

        /// <summary>
        /// Sends EXPN for the current To header. While state is ActionExpand, each 2xx line of the
        /// reply is raised through OnExpand.
        /// </summary>
        private void Expand()
        {
            SendCommand(MimeEncoding.r("EXPN ", GetToHeader(), maxHeaderLength));
        }

        /// <summary>
        /// After VRFY, the recipient list is replaced by one entry built from o.
        /// </summary>
        private void Verify()
        {
            SendCommand(MimeEncoding.r("VRFY ", GetToHeader(), maxHeaderLength));
            recipients.Clear();
            recipients.Add(new Recipient("", o, "", 0));
        }
        
        /// <summary>
        /// Clears only the message content, the recipients and base.B. Connection, authentication
        /// and behaviour flags such as keepQueue or foldHeaders stay as they are; Date and
        /// Message-Id go back to "*".
        /// </summary>
        protected internal virtual void ClearFields()
        {
            generatedMessageId = generatedDate = returnPath = returnReceiptTo = dispositionNotificationTo = base.B = bodyText = otherHeaders = subject = replyTo = fromAddress = "";
            messageId = date = "*";
            priority = importance = sensitivity = 0;
            recipients.Clear();
        }

        internal override void SetPendingState()
        {
            aee = 3;
        }

        /// <summary>
        /// Returns at once when vf() is true, so an existing session is reused. An empty
        /// helloDomain falls back to HashtableHelper.h(). Any PgpException during setup closes the
        /// session before it is rethrown.
        /// </summary>
        private void OpenSession()
        {
            if (vf())
            {
                return;
            }
            string hello;
            if ((hello = helloDomain).Length == 0)
            {
                hello = HashtableHelper.h();
            }
            this.OnTrace(2, "Connecting to mail server.");
            base.b();
            bool greeted = false;
            try
            {
                // A vv() result of 0 picks the mode from the port: 25 or 587 gives mode 2 and any
                // other port gives mode 1. Mode 1 runs vS before the greeting. Mode 2 reads the
                // greeting, says hello, sends an empty command and then runs vS, and the hello is
                // sent a second time after the switch. Other values run no vS.
                int sslMode = vv();
                if (sslMode == 0)
                    sslMode = (vu() == 25 || vu() == 587) ? 2 : 1;
                switch (sslMode)
                {
                    case 1:
                        vS();
                        break;
                    case 2:
                        SendCommand(null);
                        greeted = true;
                        SendHello(hello);
                        SendCommand("");
                        vS();
                        break;
                }
                if (!greeted)
                {
                    SendCommand(null);
                }
                SendHello(hello);
                ArmorWriter login = new ArmorWriter(null, aaa);
                login.e(1);
                login.pm(false);
                // The afb value picks the login: 0 is AUTH LOGIN, used only when both user name
                // and password are set, 1 is CRAM-MD5, 2 is NTLM, 6 is GSSAPI, 7 is XOAUTH2 and 4
                // is PLAIN; any other value sends no AUTH.
                switch (afb)
                {
                    case 0:
                        if (userName.Length > 0 && password.Length > 0)
                        {
                            SendCommand("AUTH LOGIN");
                            // User name and password each pass through the login ArmorWriter, and
                            // each output is sent as its own command line.
                            login.m(StringUtil.DQ(userName));
                            login.pu(2);
                            SendCommand(StringUtil.Dn(login.o()));
                            login.m(StringUtil.DQ(password));
                            login.pu(2);
                            SendCommand(StringUtil.Dn(login.o()));
                        }
                        break;
                    case 1:
                        SendCommand("AUTH CRAM-MD5");
                        // The challenge is the reply text after its first space, e.g. the part
                        // after "334 ".
                        string challenge = StringUtil.L(o, o.IndexOf(" ") + 1);
                        string response = StringUtil.Dn(W(StringUtil.DQ(challenge), userName, password));
                        SendCommand(response);
                        break;
                    case 2:
                        SendCommand("AUTH NTLM " + d("NTLM", userName, password, vy(), ""));
                        SendCommand(d("NTLM", userName, password, vy(), StringUtil.L(o, o.IndexOf(" "))));
                        break;
                    case 6:
                        string servicePrincipal = f();
                        // With no service principal given, "SMTP/" plus the local host name from
                        // vy() is used.
                        if (servicePrincipal == null || servicePrincipal.Length == 0) servicePrincipal = "SMTP/" + vy();
                        SendCommand("AUTH GSSAPI " + d("Kerberos", userName, password, servicePrincipal, ""));
                        SendCommand(base.s(StringUtil.L(o, o.IndexOf(" ") + 1), userName));
                        break;
                    case 7:
                        XOAuth2Auth xoauth = new XOAuth2Auth();
                        xoauth.C(1);
                        SendCommand("AUTH XOAUTH2 " + xoauth.Q(userName, password, authorizationIdentity));
                        // A 334 reply here means the credentials were refused. An empty line is
                        // sent to end the exchange, and then 161 is thrown with the detail text
                        // from after the code.
                        if (o.StartsWith("334 "))
                        {
                            string detail = StringUtil.L(o, 4);
                            detail = detail.Trim();
                            detail = StringUtil.Dn(StringUtil.G(detail));
                            SendRawLine("\r\n");
                            throw new PgpException(161, "SMTP protocol error.  Invalid SASL XOAUTH2 credentials. " + detail + ".");
                        }
                        break;
                    case 4:
                        PlainAuth plain = new PlainAuth();
                        plain.C(1);
                        SendCommand("AUTH PLAIN " + plain.Q(userName, password, authorizationIdentity));
                        break;
                }
            }
            catch (PgpException ex)
            {
                CloseSession();
                throw ex;
            }
        }

        /// <summary>
        /// Acts only while vf() is true. Errors from QUIT and from JL(false) are both swallowed, so
        /// closing never throws.
        /// </summary>
        private void CloseSession()
        {
            if (this.vf())
            {
                try
                {
                    OnTrace(2, "Forcing disconnection from SMTP server.");
                    SendCommand("QUIT");
                }
                catch (System.Exception) { }
                try
                {
                    JL(false);
                }
                catch (System.Exception) { }
            }
        }
        internal override void PrepareTransfer()
        {
            base.PrepareTransfer();
        }
        public virtual bool IsIdle()
        {
            return this.state == ActionNone;
        }
        /// <summary>
        /// ActionNone just calls MS and returns. For any other action, the busy check and state
        /// update share the aaa lock, so two callers cannot both start. stayConnected is fixed
        /// before the action runs: a send on a disconnected client connects and then disconnects
        /// again, while after Connect the session stays open across later sends.
        /// </summary>
        protected internal void RunAction(int action)
        {
            if (action == ActionNone)
            {
                ((BaseSocketClient)this).MS();
                return;
            }
            lock (aaa)
            {
                if (this.state != ActionNone)
                {
                    throw new PgpException(166, "Busy performing current action.");
                }
                PrepareTransfer();
                this.state = action;
            }
            bool stayConnected = this.vf() || action == ActionConnect;
            PgpException error = null;
            try
            {
                switch (action)
                {
                    case ActionSend:
                    case ActionSaml:
                    case ActionSoml:
                    case ActionSendSend:
                        if (queueStream == null)
                            OpenSession();
                        SendWithCommand(action);
                        break;
                    case ActionConnect:
                        OpenSession();
                        break;
                    case ActionDisconnect:
                        CloseSession();
                        break;
                    case ActionReset:
                        ClearFields();
                        break;
                    case ActionExpand:
                        OpenSession();
                        Expand();
                        break;
                    case ActionVerify:
                        OpenSession();
                        Verify();
                        break;
                    case ActionCommand:
                        OpenSession();
                        if (customCommand.Length > 0)
                        {
                            SendCommand(customCommand);
                        }
                        break;
                    default:
                        break;
                }
            }
            finally
            {
                // The PgpException read from X is thrown once the session is handled. Code 201
                // also calls JL(false) first, and the inner finally always puts state back to
                // ActionNone.
                error = ((ClientConstants)this).X;
                if (!stayConnected)
                    CloseSession();
                lock (aaa)
                {
                    try
                    {
                        if (error != null)
                        {
                            if (error.L() == 201)
                            {
                                JL(false);
                            }
                            throw error;
                        }
                    }
                    finally
                    {
                        this.state = ActionNone;
                    }
                }
                ((ClientConstants)this).r();
            }
        }
        public virtual int GetState()
        {
            return this.state;
        }
        
        /// <summary>
        /// An index outside the list throws 202. A null slot is filled with an empty Recipient, so
        /// a valid index never returns null.
        /// </summary>
        public Recipient GetRecipient(int index)
        {
            EnsureRecipient(index);
            return (Recipient)recipients.b(index);
        }
        internal void EnsureRecipient(int index)
        {
            if (index < 0 || index >= recipients.r())
            {
                throw new PgpException(202, "Invalid MessageRecipientIndex");
            }
            if (recipients.b(index) == null)
            {
                recipients.Y(new Recipient(), index);
            }
        }

        public PacketList GetRecipients() { return recipients; }

        public void SetUserName(string value)
        {
          this.userName = value != null ? value : "";
        }
        public string GetUserName()
        {
          return this.userName;
        }

        public void SetPassword(string value)
        {
          this.password = value != null ? value : "";
        }
        public string GetPassword()
        {
          return this.password;
        }

        public string GetLocalHostname()
        {
            return this.vy();
        }
        public void ConnectToHost(string host) { try { Jt(host); } catch (PgpException e) { throw e; } }

        public int GetPort()
        {
            return this.vu();
        }
        public void SetPort(int value)
        {
          this.JC(value);
        }

        public string GetFrom()
        {
          return this.fromAddress;
        }
        public void SetFrom(string value)
        {
          this.fromAddress = value != null ? value : "";
        }

        /// <summary>
        /// Null is taken as "". The To, Cc and Bcc setters and getters use kinds 0, 1 and 2 of the
        /// same recipient list.
        /// </summary>
        public void SetToHeader(string value)
        {
            HeaderAccessor.u(recipients, value != null ? value : "", 0);
        }

        public string GetToHeader()
        {
            return HeaderAccessor.M(recipients, 0);
        }

        public void SetCcHeader(string value)
        {
            HeaderAccessor.u(recipients, value != null ? value : "", 1);
        }
        public string GetCcHeader()
        {
            return HeaderAccessor.M(recipients, 1);
        }

        public void SetBccHeader(string value)
        {
            HeaderAccessor.u(recipients, value != null ? value : "", 2);
        }
        public string GetBccHeader()
        {
            return HeaderAccessor.M(recipients, 2);
        }

        public string GetReturnPath()
        {
          return this.returnPath;
        }
        public void SetReturnPath(string value)
        {
          this.returnPath = StringUtil.D(value);
        }

        public string GetReplyTo()
        {
          return this.replyTo;
        }
        public void SetReplyTo(string value)
        {
          this.replyTo = value != null ? value : "";
        }

        /// <summary>
        /// Returns generatedDate only when date is "*" and a value has been generated; otherwise
        /// returns date, which may be "*".
        /// </summary>
        public string GetDate()
        {
            if (!date.Equals("*") || generatedDate.Length <= 0)
                return date;
            else
                return generatedDate;
        }
        public void SetDate(string value)
        {
          this.date = value;
        }

        public string GetSubject()
        {
          return this.subject;
        }
        public void SetSubject(string value)
        {
          this.subject = value != null ? value : "";
        }

        public virtual string GetOtherHeaders()
        {
          return this.otherHeaders;
        }
        public void SetOtherHeaders(string value)
        {
            StoreOtherHeaders(value);
        }
        protected internal void StoreOtherHeaders(string value)
        {
          this.otherHeaders = MailClientBase.Vl(value);
        }

        /// <summary>
        /// The body bytes are derived from bodyText through MimeEncoding.e on first use and then
        /// cached. A PgpException from that call leaves ClientConstants.zh as the body.
        /// </summary>
        public byte[] GetBodyBytes()
        {
            if (bodyBytes == null)
            {
                try
                {
                    bodyBytes = MimeEncoding.e(bodyText);
                }
                catch (PgpException)
                {
                    bodyBytes = ClientConstants.zh;
                }
            }
            return bodyBytes;
        }
        public void SetBodyBytes(byte[] value) { bodyBytes = value; }
        
        /// <summary>
        /// When bytes exist, they are turned into text with the value from MimeEncoding.v(), the
        /// same value BuildHeaders writes as the charset. On a PgpException, StringUtil.Dn is used
        /// instead.
        /// </summary>
        public virtual string GetBodyText()
        {
            if (bodyBytes != null)
            {
                try
                {
                    return StringUtil.b(bodyBytes, MimeEncoding.v());
                }
                catch (PgpException)
                {
                    return StringUtil.Dn(bodyBytes);
                }
            }
            else
            {
                return bodyText;
            }
        }

        /// <summary>
        /// Nulling bodyBytes makes the next GetBodyBytes rebuild the bytes from this text.
        /// </summary>
        public virtual void SetBodyText(string value)
        {
            bodyText = value != null ? value : "";
            bodyBytes = null;
        }
        public string GetHelloDomain()
        {
            return this.helloDomain;
        }
        public void SetHelloDomain(string value)
        {
            this.helloDomain = (value) != null ? value : "";
        }
        public bool GetAllowEmptyTo()
        {
          return this.allowEmptyTo;
        }
        public void SetAllowEmptyTo(bool value)
        {
          this.allowEmptyTo = value;
        }

        public int GetMaxLineLength()
        {
          return this.maxHeaderLength;
        }
        public void SetMaxLineLength(int value)
        {
          this.maxHeaderLength = value > 0 ? value : 0;
        }

        /// <summary>
        /// An empty command still opens a session through RunAction but sends nothing.
        /// </summary>
        public void SendCustomCommand(string command)
        {
          this.customCommand = (command) != null ? command : "";
          RunAction(ActionCommand);
        }

        public bool GetUseEhlo()
        {
          return this.useEhlo;
        }
        public void SetUseEhlo(bool value)
        {
          this.useEhlo = value;
        }

        /// <summary>
        /// Any earlier queue stream is closed first. The file stream is wrapped in an
        /// EncodingStream, and an IOException while opening becomes 303.
        /// </summary>
        private void OpenQueueStream(string path)
        {
            lock (aaa)
            {
                CloseQueueStream();
                try
                {
                    queueStream = new EncodingStream(new FileContentStream(path));
                }
                catch (System.IO.IOException ex)
                {
                    throw new PgpException(303, ex.Message);
                }
            }
        }

        /// <summary>
        /// An IOException from closing is ignored, and the field is nulled in finally so the next
        /// SendMail talks to the server again.
        /// </summary>
        private void CloseQueueStream()
        {
            lock (aaa)
            {
                if (queueStream == null)
                    return;
                try
                {
                    queueStream.IY();
                }
                catch (System.IO.IOException)
                {
                }
                finally
                {
                    queueStream = null;
                }
            }
        }

        public void SetPriority(int value)
        {
          this.priority = value;
        }
        public int GetPriority()
        {
          return this.priority;
        }

        public void SetSensitivity(int value)
        {
          this.sensitivity = value;
        }
        public int GetSensitivity()
        {
          return this.sensitivity;
        }

        public string GetReturnReceiptTo()
        {
          return this.returnReceiptTo;
        }
        public void SetReturnReceiptTo(string value)
        {
          this.returnReceiptTo = StringUtil.D(value);
        }

        public int GetImportance()
        {
          return this.importance;
        }
        public void SetImportance(int value)
        {
          this.importance = value;
        }

        public string GetMessageId()
        {
            if (!messageId.Equals("*") || generatedMessageId.Length <= 0)
                return messageId;
            else
                return generatedMessageId;
        }
        /// <summary>
        /// For any value other than null, "" or "*", leading '&lt;' and trailing '&gt;' are
        /// stripped. The rest is passed to HashHelper.c with the current fromAddress and wrapped
        /// again, so "&lt;&lt;abc&gt;&gt;" becomes "&lt;" + c("abc", from) + "&gt;". Null, "" and
        /// "*" are stored unchanged.
        /// </summary>
        public void SetMessageId(string value)
        {
            if (value != null && value.Length > 0 && !value.Equals("*"))
            {
                int start = 0, end = value.Length;
                while (start < value.Length && value[start] == '<')
                    start++;
                while (end > start && value[end - 1] == '>')
                    end--;
                value = StringUtil.q(value, start, end);
                value = "<" + HashHelper.c(value, fromAddress) + ">";
            }
            messageId = value;
        }

        public string GetDispositionNotificationTo()
        {
          return this.dispositionNotificationTo;
        }
        public void SetDispositionNotificationToValue(string value)
        {
          this.dispositionNotificationTo = StringUtil.D(value);
        }

        /// <summary>
        /// Only the event name, p0 and p1 are forwarded; p2 is not passed on.
        /// </summary>
        public override void OnConnectionStatus(string connectionEvent, int p0, string p1, string p2)
        {
            if (this.events != null)
            {
                this.events.FireConnectionStatus(connectionEvent, p0, p1);
            }
        }
        /// <summary>
        /// A non-zero p0 is reported as error 162 through IO instead of being traced; OnDisconnect
        /// below does the same.
        /// </summary>
        public override void OnConnect(int p0, string p1)
        {
            if (p0 == 0)
            {
                OnTrace(2, "Connected.");
            }
            else
            {
                IO(new PgpException(162, "Error communicating with server."));
            }
        }
        public override void OnDisconnect(int p0, string p1)
        {
            if (p0 == 0)
            {
                OnTrace(2, "Disconnected.");
            }
            else
            {
                IO(new PgpException(162, "Error communicating with server."));
            }
        }
        public override void OnStartTransfer(int direction)
        {
            if (this.events != null)
            {
                this.events.FireStartTransfer(direction);
            }
        }
        /// <summary>
        /// receivedBytes is updated even when no event sink is attached, so TransferText always
        /// reflects the last transfer.
        /// </summary>
        public override void OnTransfer(int p0, System.Int64 p1, byte[] p2)
        {
            receivedBytes = p2;
            if (this.events != null)
            {
                this.events.FireTransfer(p0, p1, afc[p0].IY(p1));
            }
        }
        public override void OnEndTransfer(int direction)
        {
            if (this.events != null)
            {
                this.events.FireEndTransfer(direction);
            }
        }
        public override void FireError(int p0, string p1)
        {
            if (this.events != null)
            {
                this.events.FireError(p0, p1);
            }
        }
        /// <summary>
        /// As used in this class, direction 0 marks text sent, 1 text received and 2 status
        /// messages.
        /// </summary>
        public override void OnTrace(int direction, string message)
        {
            if (this.events != null)
            {
                this.events.FirePITrail(direction, message);
            }
        }
        public virtual void OnExpand(string p0)
        {
            if (this.events != null)
            {
                this.events.FireExpand(p0);
            }
        }

        protected internal static byte[] greetingReply = StringUtil.DG("220");
        protected internal static byte[] okReply = StringUtil.DG("250");
        protected internal static byte[] emptyReply = StringUtil.DG("");
    }

#pragma warning restore 1591, 0108, 0114, 0219, 0162, 109, 168, 1572

}
