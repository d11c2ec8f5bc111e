/*
 * Converts HTML source into an e-mail body that carries an HTML copy, a plain-text rendering and
 * the local files it references. ParseSource feeds the source to a MarkupParser that calls back
 * into this object, and the callbacks fill htmlText and plainText, turning local image and link
 * references into cid: references collected in images and resources. SendSoml then sends either
 * plain text alone or a multipart MIME entity, built in memory or in a temporary file. DoAction
 * holds the single busy state under the aaa lock, builds the message if needed, runs the transfer
 * and then cleans up. The source setters parse at once, so parsing options must be set before the
 * source.
 */
using System;
using System.IO;

namespace PgpPackets
{
    /// <summary>
    /// Two body texts exist here: the overrides of GetBodyText and SetBodyText work on plainText,
    /// while base.SetBodyText writes the mailer's own body, which SendSoml fills with a preamble or
    /// the serialized MIME.
    /// </summary>
    internal class MhtmlConverter : SmtpMailer, IConversionListener
    {
        /// <summary>
        /// Holds 0 while idle and 1 while DoAction is sending; it is read and written only under
        /// the aaa lock, and a send that finds it non-zero throws error 166.
        /// </summary>
        private int state = 0;

        /// <summary>
        /// When true, SendSoml writes the MIME body into a file at tempFilePath and passes that
        /// file to VO; when false, the body is built in memory and appended to the base body text.
        /// </summary>
        private bool useTempFile = true;

        /// <summary>
        /// Set through the OverrideFilename setting; when true, each attachment has CP applied with
        /// its own s() value before it is placed in the message.
        /// </summary>
        private bool attachmentsInline = false;

        /// <summary>
        /// Decides where ParseSource sends source characters: true passes them through the parser
        /// callbacks, false copies them into htmlText unchanged.
        /// </summary>
        private bool rawTextMode = false;

        /// <summary>
        /// True between a PRE open tag and its close tag; there AppendText keeps every whitespace
        /// character in the plain text instead of collapsing runs.
        /// </summary>
        private bool inPre = false;

        /// <summary>
        /// True between Style open and close tags; combined with removeStyleContent it makes
        /// AppendText drop the text.
        /// </summary>
        private bool inStyle = false;

        /// <summary>
        /// Set once SendSoml completes; DoAction skips a second build when it is set and clears it
        /// after every send attempt.
        /// </summary>
        private bool messagePrepared = false;

        /// <summary>
        /// Value of the most recent BASE HREF; later relative attribute values are joined to it,
        /// and if it contains "://" they count as remote and are left unchanged.
        /// </summary>
        private string baseHref = "";

        /// <summary>
        /// ConvertImgData2CID setting: when true, data: URIs in IMG SRC become embedded image parts
        /// referenced by cid.
        /// </summary>
        private bool convertImageData = false;

        /// <summary>
        /// RemoveStyleContent setting: when true, text inside Style elements is dropped from both
        /// outputs.
        /// </summary>
        private bool removeStyleContent = false;

        /// <summary>
        /// Image parts collected during parsing; SendSoml adds each one as an inline part right
        /// after the text part.
        /// </summary>
        private PacketList images = new PacketList();

        /// <summary>
        /// Linked non-image files such as LINK HREF targets; SendSoml adds them after the
        /// attachments.
        /// </summary>
        private PacketList resources = new PacketList();

        /// <summary>
        /// Attachment slots, filled on demand by EnsureAttachment; ClearFields empties the list.
        /// </summary>
        private PacketList attachments = new PacketList();

        /// <summary>
        /// Temporary MIME body created by SendSoml; DoAction deletes it and sets it back to null
        /// after each send.
        /// </summary>
        protected internal FileHandle tempFile = null;

        /// <summary>
        /// Plain-text rendering built by the parser callbacks; it also backs GetBodyText and
        /// SetBodyText.
        /// </summary>
        private TextAccumulator plainText = null;

        /// <summary>
        /// HTML output with local references rewritten to cid: form; it is empty when the message
        /// is plain text only.
        /// </summary>
        private TextAccumulator htmlText = null;

        /// <summary>
        /// Headers of the outer MIME entity from the last build; GetOtherHeaders appends them to
        /// the base headers.
        /// </summary>
        private string mimeHeaders = "";

        /// <summary>
        /// Directory against which relative image and resource paths are resolved when the message
        /// is built.
        /// </summary>
        private string basePath = "";

        /// <summary>
        /// HTML file read by ParseSource after any string or stream source, so both can add to the
        /// output.
        /// </summary>
        private string sourcePath = "";

        /// <summary>
        /// Inline HTML source; when it is non-empty, ParseSource reads it instead of inputStream.
        /// </summary>
        private string sourceHtml = "";

        private string tempFilePath = "";

        /// <summary>
        /// Encoding value passed through L to each text part; read and written through the
        /// MessageTextEncoding setting.
        /// </summary>
        private int textEncoding = 1;

        /// <summary>
        /// If non-empty, it replaces the multipart/related or multipart/mixed content type chosen
        /// for the outer entity.
        /// </summary>
        private string outerMimeType = "";

        private ContentStream inputStream = null;

        private MarkupParser parser = null;

        private ConversionEventSource events = null;

        /// <summary>
        /// Events are forwarded only if the owner, or a sink given later, is a
        /// ConversionEventSource; until then the On and Fire overrides do nothing.
        /// </summary>
        public MhtmlConverter(object owner, object syncRoot) :
                base(owner, syncRoot)
        {
            if (owner is ConversionEventSource)
            {
                this.events = (ConversionEventSource)owner;
            }

            this.InitializeState();
        }

        /// <summary>
        /// Resets the fields to their defaults and builds new accumulators and a new parser.
        /// convertImageData is not assigned here, so it keeps its value across Reset.
        /// </summary>
        private void InitializeState()
        {
            this.state = 0;
            this.useTempFile = true;
            this.attachmentsInline = false;
            this.rawTextMode = false;
            this.inPre = false;
            this.inStyle = false;
            this.messagePrepared = false;
            this.baseHref = "";
            this.images = new PacketList();
            this.resources = new PacketList();
            this.attachments = new PacketList();
            this.tempFile = null;
            this.mimeHeaders = "";
            this.basePath = "";
            this.sourcePath = "";
            this.sourceHtml = "";
            this.tempFilePath = "";
            this.textEncoding = 1;
            this.removeStyleContent = false;
            this.outerMimeType = "";
            this.inputStream = null;
            this.plainText = new TextAccumulator();
            this.htmlText = new TextAccumulator();
            // The parser gets this object as its callback target and shares the aaa lock object;
            // its options are given as name=value strings.
            this.parser = new MarkupParser(this, this.aaa);
            this.parser.G("HTMLComments=true");
            this.parser.G("ValidateLessThanSign=false");
        }

        public override void Reset()
        {
            InitializeState();
        }

        /// <summary>
        /// Disposes the parser before the base class releases its own resources.
        /// </summary>
        public override void ReleaseResources(bool disposing)
        {
            if (this.parser != null)
            {
                this.parser.Dispose();
            }

            base.ReleaseResources(disposing);
        }

        public override void SetEventSink(object sink)
        {
            if (sink is ConversionEventSource)
            {
                this.events = (ConversionEventSource)sink;
            }

            base.SetEventSink(sink);
        }

        /// <summary>
        /// Sending and cancelling both go through DoAction, with 1 for send and 0 for cancel.
        /// </summary>
        public override void SendMessage()
        {
            this.DoAction(1);
        }

        public override void Cancel()
        {
            this.DoAction(0);
        }

        public override int GetState()
        {
            return this.state;
        }

        /// <summary>
        /// The MIME headers from the last build follow the base headers, so the outer content type
        /// travels with the mail headers.
        /// </summary>
        public override string GetOtherHeaders()
        {
            return base.GetOtherHeaders() + this.mimeHeaders;
        }

        public string GetTempFilePath()
        {
            return this.tempFilePath;
        }

        public void SetTempFilePath(string value)
        {
            this.tempFilePath = StringUtil.D(value);
        }

        public string GetOuterMimeType()
        {
            return this.outerMimeType;
        }

        public void SetOuterMimeType(string value)
        {
            this.outerMimeType = value;
        }

        public bool IsUsingTempFile()
        {
            return this.useTempFile;
        }

        public void SetUseTempFile(bool value)
        {
            this.useTempFile = value;
        }

        /// <summary>
        /// SendSoml asks this method rather than the field, so a subclass can override the choice.
        /// </summary>
        protected internal virtual bool UsesTempFile()
        {
            return this.useTempFile;
        }

        /// <summary>
        /// Chooses the output target, then picks one of three shapes: plain text alone, a
        /// multipart/alternative entity on its own, or an outer multipart entity holding the text
        /// or alternative part followed by images, attachments and resources. For multipart output
        /// the base body becomes a short preamble, and the MIME body goes either to the temporary
        /// file, whose path is passed to VO, or is appended to the body text from memory.
        /// </summary>
        protected internal void SendSoml()
        {
            ContentStream output = null;
            try
            {
                if (this.UsesTempFile())
                {
                    // The temporary file is kept in the field so that DoAction can delete it once
                    // the transfer ends.
                    this.tempFile = FileHandle.n(this.tempFilePath);
                    try
                    {
                        output = (ContentStream)(Stream)new EncodingStream((Stream)(ContentStream)new FileContentStream(this.tempFile));
                    }
                    catch (IOException)
                    {
                        // A failure to open the temporary file becomes error 306.
                        throw new PgpException(306, "Error creating temporary file.");
                    }
                }
                else
                {
                    output = new MemoryContentStream();
                }

                MimeEntity alternative = null;
                MimeEntity message = new MimeEntity(null, this.aaa);
                // Slot 0 holds the text; each image, attachment and resource adds one more. With 2
                // images, 1 attachment and no resources, partCount is 4: text at 0, images at 1
                // and 2, the attachment at 3.
                int partCount = 1 + this.images.r() + this.attachments.r() + this.resources.r();
                // With no extra parts and no HTML, no MIME is built: the plain text becomes the
                // base body and only the headers are stored.
                if (partCount == 1 && this.htmlText.j() == 0)
                {
                    // base.SetBodyText is used because this class's own SetBodyText override
                    // writes into plainText.
                    base.SetBodyText(this.plainText.r());
                    StoreOtherHeaders(this.GetOtherHeaders());
                }
                else
                {
                    message.G("MaxParts=" + partCount + 3);
                    // The part list is rebuilt with one empty body part per slot, so the later
                    // indexed writes have a target.
                    message.pV().Clear();
                    for (int i = 0; i < partCount; i++)
                    {
                        message.pV().Add(new MimeBodyPart());
                    }

                    // Any HTML output needs a two-part alternative entity, with text/plain at
                    // index 0 and text/html at index 1, both in textEncoding.
                    if (this.htmlText.j() > 0)
                    {
                        alternative = new MimeEntity(null, this.aaa);
                        alternative.pV().Add(new MimeBodyPart());
                        alternative.pV().Add(new MimeBodyPart());
                        alternative.a(base.s());
                        alternative.i("multipart/alternative");
                        alternative.x(0, MimeEncoding.e(this.plainText.r()));
                        alternative.y(0, "text/plain");
                        alternative.L(0, this.textEncoding);
                        alternative.x(1, MimeEncoding.e(this.htmlText.r()));
                        alternative.L(1, this.textEncoding);
                        alternative.y(1, "text/html");
                        string charset = MimeEncoding.v();
                        // A charset parameter is added only when MimeEncoding.v() is non-empty.
                        if (charset.Length > 0)
                        {
                            alternative.f(0, "charset=\"" + charset + "\"");
                            alternative.f(1, "charset=\"" + charset + "\"");
                        }

                        // When other parts exist, the alternative entity is built first and its
                        // body and headers are copied into slot 0 of the outer entity.
                        if (partCount > 1)
                        {
                            alternative.n();
                            message.x(0, alternative.pT());
                            message.L(0, 4);
                            message.w(0, alternative.pk());
                        }
                        else
                        {
                            // With no other parts, the alternative entity is the whole body; its
                            // headers become mimeHeaders and the base body gets only the MIME
                            // preamble.
                            alternative.n(output);
                            this.mimeHeaders = alternative.pk();
                            base.SetBodyText("\r\n" + "This is a message encoded in MIME format.\r\n" + "\r\n");
                            if (this.UsesTempFile())
                            {
                                this.VO(this.tempFile.A());
                            }
                        }
                    }
                    else
                    {
                        // Text-only content with extra parts: slot 0 becomes a text/plain part.
                        if (partCount > 1)
                        {
                            if (MimeEncoding.v().Length != 0)
                            {
                                message.f(0, "charset=\"" + MimeEncoding.v() + "\"");
                            }

                            message.x(0, this.plainText == null ? ClientConstants.zh : MimeEncoding.e(this.plainText.r()));
                            message.y(0, "text/plain");
                            message.L(0, this.textEncoding);
                        }
                        else
                        {
                            base.SetBodyText(this.plainText.r());
                        }
                    }

                    if (partCount > 1)
                    {
                        // The outer type comes from outerMimeType if set, otherwise
                        // multipart/related when images exist, otherwise multipart/mixed.
                        if (this.outerMimeType.Length > 0)
                        {
                            message.i(this.outerMimeType);
                        }
                        else if (this.images.r() > 0)
                        {
                            message.i("multipart/related");
                        }
                        else
                        {
                            message.i("multipart/mixed");
                        }

                        // One counter runs through all three loops, so the parts stay in the order
                        // images, attachments, resources after slot 0.
                        int part = 1;
                        for (int i = 0; i < this.images.r(); i++)
                        {
                            string imagePath = this.GetImage(i).s();
                            imagePath = this.ResolveLocalPath(imagePath);
                            byte[] data = this.GetImage(i).m();
                            // Image entries whose m() yields bytes are written from those bytes
                            // and labelled image/bmp; the others are read from their resolved
                            // path, which must exist or error 303 is thrown.
                            if (data != null && data.Length > 0)
                            {
                                message.x(part, ((MimeBinaryPart)this.images.b(i)).m());
                                message.y(part, "image/bmp");
                            }
                            else
                            {
                                this.CheckFileExists(imagePath);
                                message.a(part, imagePath);
                            }

                            string contentId = this.GetImage(i).b();
                            // The Content-ID in angle brackets matches the "cid:" references
                            // written into htmlText, and the inline disposition keeps images out
                            // of the attachment list.
                            message.s(part, "<" + contentId + ">");
                            message.P(part, "inline");
                            part++;
                        }

                        for (int i = 0; i < this.GetAttachmentCount(); i++)
                        {
                            PacketList parts = message.pV();
                            MailAttachment attachment = (MailAttachment)this.attachments.W(i);
                            if (this.attachmentsInline)
                            {
                                attachment.CP(attachment.s());
                            }

                            // Attachments are placed into their slot through Y.
                            parts.Y(attachment, part);
                            part++;
                        }

                        for (int i = 0; i < this.resources.r(); i++)
                        {
                            string resourcePath = this.GetResourcePath(i);
                            string contentId = this.GetResourceContentId(i, resourcePath);
                            resourcePath = this.ResolveLocalPath(resourcePath);
                            // A resource whose file is missing stops the build with error 303.
                            this.CheckFileExists(resourcePath);
                            message.a(part, resourcePath);
                            message.s(part, "<" + contentId + ">");
                            message.L(part, 2);
                            string extension = "";
                            // The extension is taken from the last dot, so "site/main.css" gives
                            // ".css"; a path without a dot keeps an empty extension.
                            if (resourcePath.LastIndexOf(".") >= 0)
                            {
                                extension = StringUtil.L(resourcePath, resourcePath.LastIndexOf("."));
                            }

                            // Stylesheets get text/css and L value 1; every other resource keeps
                            // its stored content type and L value 2.
                            if (extension.Equals(".css"))
                            {
                                message.L(part, 1);
                                message.y(part, "text/css");
                            }
                            else
                            {
                                message.L(part, 2);
                                message.y(part, this.GetResourceContentType(i));
                            }

                            part++;
                        }

                        // Serializes the outer entity into the output and keeps its headers for
                        // GetOtherHeaders.
                        message.n(output);
                        this.mimeHeaders = message.pk();
                        base.SetBodyText("\r\n" + "This is a message encoded in MIME format.\r\n" + "\r\n");
                        if (this.UsesTempFile())
                        {
                            this.VO(this.tempFile.A());
                        }
                    }
                }

                // In memory mode the serialized MIME is appended after the preamble, so the base
                // body holds the complete message body.
                if (!this.UsesTempFile())
                {
                    base.SetBodyText(base.GetBodyText() + StringUtil.DS(((MemoryContentStream)output).G()));
                }

                this.messagePrepared = true;
            }
            finally
            {
                // The output stream is closed whether or not the build succeeded; an IOException
                // on close is ignored so that it cannot hide an earlier error.
                if (output != null)
                {
                    try
                    {
                        output.IY();
                    }
                    catch (IOException)
                    {
                    }
                }
            }
        }

        /// <summary>
        /// Action 0 cancels at once without taking the lock. Action 1 claims the busy state, builds
        /// the message unless it is already built, runs transfer 3 and then always clears the build
        /// flag, deletes the temporary file and returns to idle. Any other value does nothing.
        /// </summary>
        private void DoAction(int action)
        {
            if (action == 0)
            {
                ((BaseSocketClient)this).MS();
                return;
            }

            if (action != 1)
            {
                return;
            }

            // The busy check, PrepareTransfer and the state change share one lock, so two
            // concurrent sends cannot both pass the check.
            lock (this.aaa)
            {
                if (this.state != 0)
                {
                    throw new PgpException(166, "Busy performing current action.");
                }

                PrepareTransfer();
                this.state = action;
            }

            try
            {
                // A message built earlier by a direct SendSoml call is sent as it is instead of
                // being built again.
                if (!this.messagePrepared)
                {
                    this.SendSoml();
                }

                RunAction(3);
            }
            finally
            {
                this.messagePrepared = false;
                if (this.tempFile != null)
                {
                    try
                    {
                        this.tempFile.j();
                    }
                    catch (Exception)
                    {
                        // A failed delete is passed to IO as error 304 instead of being thrown, so
                        // the state reset below still runs.
                        this.IO(new PgpException(304, "Could not delete temporary file \"" + this.tempFile.L() + "\"."));
                    }

                    this.tempFile = null;
                }

                // State goes back to 0 under the same lock that guards the busy check.
                lock (this.aaa)
                {
                    this.state = 0;
                    this.IT();
                    base.r();
                }
            }
        }

        /// <summary>
        /// Only attachments and the MIME headers are cleared here; parsed images, resources and
        /// text stay until the next parse.
        /// </summary>
        protected internal override void ClearFields()
        {
            if (this.attachments != null) this.attachments.Clear();
            base.ClearFields();
            this.mimeHeaders = "";
        }

        /// <summary>
        /// Handles the converter's named settings. setting.G() decides between returning the
        /// current value as a string and storing setting.n(); a store returns "". Any other name
        /// goes to the base class.
        /// </summary>
        protected internal override string GetSetting(IPropertyReader setting)
        {
            int index;
            if (setting.e("CurrentDirectory"))
            {
                if (setting.G())
                {
                    return GetBasePath();
                }

                this.SetBasePath(setting.n());
            }
            else if (setting.e("TempFilePath"))
            {
                if (setting.G())
                {
                    return this.GetTempFilePath();
                }

                this.SetTempFilePath(setting.n());
            }
            else if (setting.e("OuterMimeContentType"))
            {
                if (setting.G())
                {
                    return this.GetOuterMimeType();
                }

                this.SetOuterMimeType(setting.n());
            }
            else if (setting.e("OverrideFilename"))
            {
                if (setting.G())
                {
                    return this.GetAttachmentsInline() + "";
                }

                this.SetAttachmentsInline(setting.f());
            }
            else if (setting.e("AttachmentType"))
            {
                // The two per-attachment settings take the attachment index from setting.e().
                index = setting.e();
                if (setting.G())
                {
                    return ((MailAttachment)this.attachments.W(index)).A();
                }

                ((MailAttachment)this.attachments.W(index)).D(setting.n());
            }
            else if (setting.e("MessageTextEncoding"))
            {
                if (setting.G())
                {
                    return this.textEncoding + "";
                }

                this.textEncoding = setting.h();
            }
            else if (setting.e("HTMLComments"))
            {
                // HTMLComments is handled entirely by the parser, for both reading and writing.
                return this.parser.z(setting);
            }
            else if (setting.e("UseTempFile"))
            {
                if (setting.G())
                {
                    return this.IsUsingTempFile() + "";
                }

                this.SetUseTempFile(setting.f());
            }
            else if (setting.e("AttachmentEncoding"))
            {
                index = setting.e();
                if (setting.G())
                {
                    return ((MailAttachment)this.attachments.W(index)).W() + "";
                }

                ((MailAttachment)this.attachments.W(index)).CX(setting.h());
            }
            else if (setting.e("ConvertImgData2CID"))
            {
                if (setting.G())
                    return this.convertImageData + "";

                this.convertImageData = setting.f();
            }
            else if (setting.e("RemoveStyleContent"))
            {
                if (setting.G())
                    return this.removeStyleContent + "";

                this.removeStyleContent = setting.f();
            }
            else
            {
                return base.GetSetting(setting);
            }

            return "";
        }

        /// <summary>
        /// Parsing starts at once, so rawTextMode and the conversion options must be set before the
        /// stream is attached.
        /// </summary>
        public void AttachStream(ContentStream stream)
        {
            this.inputStream = stream;
            ParseSource();
        }

        private void CheckFileExists(string path)
        {
            if (!new FileHandle(path).u()) throw new PgpException(303, "File '" + path + "' does not exist.");
        }

        public PacketList GetAttachments()
        {
            return this.attachments;
        }

        /// <summary>
        /// The slot is range-checked and created if empty before it is returned, so callers never
        /// get a null entry.
        /// </summary>
        public MailAttachment GetAttachment(int index)
        {
            EnsureAttachment(index);
            return (MailAttachment)this.attachments.b(index);
        }

        internal void EnsureAttachment(int index)
        {
            // Valid indexes run from 0 up to one less than GetAttachmentCount; anything else is
            // error 202.
            if (!(index >= 0 && index < this.attachments.r()))
            {
                throw new PgpException(202, "Invalid AttachmentIndex.");
            }

            if (this.attachments.b(index) == null)
            {
                this.attachments.Y(new MailAttachment(), index);
            }
        }

        public int GetAttachmentCount()
        {
            return this.attachments.r();
        }

        private void SetAttachmentCount(int count)
        {
            // A negative count is ignored and leaves the list unchanged.
            if (count >= 0)
            {
                this.attachments.G(count);
            }
        }

        public bool GetAttachmentsInline()
        {
            return this.attachmentsInline;
        }

        public void SetAttachmentsInline(bool value)
        {
            this.attachmentsInline = value;
        }

        /// <summary>
        /// Grows the list by one and names the new last slot; with 2 attachments the count becomes
        /// 3 and index 2 gets the file name.
        /// </summary>
        public void AddAttachment(string fileName)
        {
            SetAttachmentCount(GetAttachmentCount() + 1);
            GetAttachment(GetAttachmentCount() - 1).SetFileName(fileName);
        }

        private void ClearLinkedResources()
        {
            this.images.Clear();
            this.resources.Clear();
        }

        /// <summary>
        /// Clears the previous results, prepares the parser, then reads sources in 4096-character
        /// chunks: first sourceHtml or, if that is empty, inputStream, and then the file at
        /// sourcePath. Each chunk goes to the parser or straight into htmlText, depending on
        /// rawTextMode. Any IOException becomes error 305.
        /// </summary>
        private void ParseSource()
        {
            // The images and resources from an earlier parse are dropped so that stale cid parts
            // are not embedded.
            ClearLinkedResources();
            this.plainText.t(0);
            this.htmlText.t(0);
            this.inPre = false;
            this.inStyle = false;
            this.baseHref = "";
            this.parser.CompleteParse();
            this.parser.i(base.W());
            char[] buffer = new char[4096];
            int count;
            TextReader reader;
            try
            {
                // A non-empty sourceHtml wins over inputStream; the stream is read only when no
                // string is set.
                if (this.sourceHtml.Length > 0 || this.inputStream != null)
                {
                    if (this.sourceHtml.Length > 0)
                    {
                        reader = new StringReader(this.sourceHtml);
                    }
                    else
                    {
                        reader = HashtableHelper.y(this.inputStream, MimeEncoding.v());
                    }

                    while ((count = reader.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        if (this.rawTextMode)
                        {
                            this.parser.AppendChars(buffer, 0, count);
                        }
                        else
                        {
                            this.htmlText.l(buffer, 0, count);
                        }
                    }
                }

                // The file is read in addition to any string or stream source, so its text follows
                // theirs.
                if (this.sourcePath.Length > 0)
                {
                    ContentStream fileStream = null;
                    try
                    {
                        fileStream = (ContentStream)(Stream)new DecodingStream((Stream)(ContentStream)new FileDataSource(this.sourcePath));
                        reader = HashtableHelper.y(fileStream, MimeEncoding.v());
                        while ((count = reader.Read(buffer, 0, buffer.Length)) > 0)
                        {
                            if (this.rawTextMode)
                            {
                                this.parser.AppendChars(buffer, 0, count);
                            }
                            else
                            {
                                this.htmlText.l(buffer, 0, count);
                            }
                        }
                    }
                    finally
                    {
                        try
                        {
                            // Errors on close are ignored so that they cannot hide a read failure.
                            if (fileStream != null) fileStream.IY();
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            }
            catch (IOException)
            {
                throw new PgpException(305, "Cannot read file.");
            }

            // Called after all sources are read, so text held by the parser is delivered to the
            // callbacks.
            this.parser.CloseDocument(false);
        }

        public MimeBinaryPart GetImage(int index)
        {
            EnsureImage(index);
            return (MimeBinaryPart)this.images.b(index);
        }

        /// <summary>
        /// Same range check and lazy creation as EnsureAttachment, applied to the images list.
        /// </summary>
        internal void EnsureImage(int index)
        {
            if (!(index >= 0 && index < this.images.r()))
            {
                throw new PgpException(202, "Inavlid ImageIndex.");
            }

            if (this.images.b(index) == null)
            {
                this.images.Y(new MimeBinaryPart(), index);
            }
        }

        public PacketList GetImages()
        {
            return this.images;
        }

        public string GetHtmlOutput()
        {
            return this.htmlText.r();
        }

        public void SetSourceHtml(string value)
        {
            this.sourceHtml = value;
            ParseSource();
        }

        public string GetBasePath()
        {
            return this.basePath;
        }

        /// <summary>
        /// An empty value becomes ".", so relative paths resolve against the current directory.
        /// </summary>
        public void SetBasePath(string value)
        {
            if (value.Equals(""))
            {
                value = ".";
            }

            this.basePath = value;
        }

        /// <summary>
        /// Trimmed rooted paths are returned as they are; relative ones are combined with basePath
        /// through FileHandle.
        /// </summary>
        private string ResolveLocalPath(string path)
        {
            path = path.Trim();
            if (Path.IsPathRooted(path))
            {
                return path;
            }

            return new FileHandle(this.basePath, path).A();
        }

        public string GetSourcePath()
        {
            return this.sourcePath;
        }

        /// <summary>
        /// Parses first, then sets basePath to the part of the given value up to and including the
        /// last FileHandle.D() separator, so images are found next to the source file.
        /// </summary>
        public void SetSourcePath(string value)
        {
            this.sourcePath = StringUtil.D(value);
            ParseSource();
            if (value.Length > 0)
            {
                this.SetBasePath(StringUtil.q(value, 0, value.LastIndexOf(FileHandle.D()) + 1));
            }
        }

        /// <summary>
        /// Builds an ID from letters and digits; every other character is passed to II as its
        /// integer code. For example, "a.gif" becomes "a" followed by the code 46 and then "gif".
        /// </summary>
        private string MakeContentId(string value)
        {
            TextAccumulator id = new TextAccumulator();
            for (int i = 0; i < value.Length; i++)
            {
                char c = value[i];
                if (char.IsLetterOrDigit(c))
                {
                    id.II(c);
                }
                else
                {
                    id.II((object)(int)c);
                }
            }

            return id.r();
        }

        /// <summary>
        /// Linear search on each entry's i() value; returns the first match, or -1.
        /// </summary>
        private int FindResourceIndex(string name, PacketList list)
        {
            for (int i = 0; i < list.r(); i++)
            {
                if (((LinkedResource)list.b(i)).i().Equals(name)) return i;
            }

            return -1;
        }

        /// <summary>
        /// Returns the content ID for a path, adding a part if none exists yet. An index of -1 or
        /// one beyond the list triggers a search by the normalized path. New parts get a MIME type
        /// from the extension after the first dot: GIF, JPG or JPEG, PNG, BMP, and otherwise
        /// application/binary. An entry with no ID gets one from MakeContentId.
        /// </summary>
        private string GetContentId(int index, PacketList list, string path)
        {
            path = StringUtil.M(3, path);
            string extension, contentId;
            if (!(index != -1 && index < list.r()))
            {
                index = FindResourceIndex(path, list);
            }

            if (index == -1)
            {
                extension = path.IndexOf(".") >= 0 ? StringUtil.L(path, path.IndexOf(".")) : "";
                if (StringUtil.G(extension, ".GIF"))
                {
                    list.Add(new MimeBinaryPart(path, this.MakeContentId(path), "image/gif"));
                }
                else if (StringUtil.G(extension, ".JPG") || StringUtil.G(extension, ".JPEG"))
                {
                    list.Add(new MimeBinaryPart(path, this.MakeContentId(path), "image/jpeg"));
                }
                else if (StringUtil.G(extension, ".PNG"))
                {
                    list.Add(new MimeBinaryPart(path, this.MakeContentId(path), "image/png"));
                }
                else if (StringUtil.G(extension, ".BMP"))
                {
                    list.Add(new MimeBinaryPart(path, this.MakeContentId(path), "image/bmp"));
                }
                else
                {
                    list.Add(new MimeBinaryPart(path, this.MakeContentId(path), "application/binary"));
                }

                // The new part is the last entry, so its index is the list size minus one.
                index = list.r() - 1;
            }

            contentId = ((MimeBinaryPart)list.b(index)).b();
            if (contentId == null) ((MimeBinaryPart)list.b(index)).C(contentId = this.MakeContentId(path));
            return contentId;
        }

        /// <summary>
        /// Accepts only "data:&lt;type&gt;;&lt;encoding&gt;,&lt;payload&gt;" with a base64 encoding
        /// and returns "" for any other shape. The ID combines the type and a hash of the decoded
        /// bytes, so the same image used twice is stored once. For "data:image/png;base64,...", the
        /// type is "image/png".
        /// </summary>
        private string ConvertDataUri(string uri)
        {
            if (!uri.StartsWith("data:")) return "";

            uri = StringUtil.L(uri, "data:".Length);
            int position = uri.IndexOf(";");
            if (position < 0) return "";

            string mimeType = StringUtil.q(uri, 0, position);
            uri = StringUtil.L(uri, position + 1).Trim();
            position = uri.IndexOf(",");
            if (position < 0) return "";

            string encoding = StringUtil.q(uri, 0, position).Trim();
            uri = StringUtil.L(uri, position + 1).Trim();
            if (!StringUtil.G(encoding, "base64")) return "";

            byte[] data = StringUtil.G(uri);
            string contentId = "data-" + this.MakeContentId(mimeType) + "-sha1-" + StringUtil.DB(HashHelper.G(data));
            int index = FindResourceIndex(contentId, this.images);
            // A matching ID already in images is reused instead of adding a duplicate part.
            if (index >= 0) return ((MimeBinaryPart)this.images.W(index)).b();

            this.images.Add(new MimeBinaryPart(data, contentId, mimeType));
            return contentId;
        }

        private string GetImageContentId(int index, string path)
        {
            return this.GetContentId(index, this.images, path);
        }

        private string GetResourceContentId(int index, string path)
        {
            return this.GetContentId(index, this.resources, path);
        }

        private string GetResourcePath(int index)
        {
            return ((LinkedResource)this.resources.b(index)).i();
        }

        private string GetResourceContentType(int index)
        {
            return ((LinkedResource)this.resources.b(index)).G();
        }

        /// <summary>
        /// Returns the plain-text rendering rather than the base mailer body.
        /// </summary>
        public override string GetBodyText()
        {
            return this.plainText.r();
        }

        public override void SetBodyText(string value)
        {
            // The buffer is emptied first, so a null value leaves an empty body.
            this.plainText.t(0);
            if (value != null) this.plainText.II(value);
        }

        public bool IsRawTextMode()
        {
            return this.rawTextMode;
        }

        public void SetRawTextMode(bool value)
        {
            this.rawTextMode = value;
        }

        /// <summary>
        /// Joins a BASE HREF with a relative reference. A blank side returns the other side, and a
        /// reference with ':' as its second character, as in "C:\x", is returned unchanged. A
        /// leading slash or backslash cuts basePart back to its first separator, and a separator is
        /// added between the two parts when needed, so "images" and "a.gif" become "images/a.gif".
        /// </summary>
        private static string CombinePath(string basePart, string relativePart)
        {
            int position;
            if (StringUtil.Dz(basePart)) return relativePart;
            if (StringUtil.Dz(relativePart)) return basePart;
            if (relativePart.Length > 1 && relativePart[1] == ':')
            {
                return relativePart;
            }

            if (relativePart.StartsWith("/") || relativePart.StartsWith("\\"))
            {
                position = basePart.IndexOf("/");
                if (position < 0) position = basePart.IndexOf("\\");
                if (position >= 0) basePart = StringUtil.q(basePart, 0, position + 1);
                relativePart = StringUtil.L(relativePart, 1);
            }

            if (!basePart.EndsWith("/") && !basePart.EndsWith("\\")) basePart = basePart + "/";
            return basePart + relativePart;
        }

        public override void OnConnectionStatus(string connectionEvent, int statusCode, string description, string extra)
        {
            if (this.events != null) this.events.FireConnectionStatus(connectionEvent, statusCode, description);
        }

        public override void OnTrace(int direction, string text)
        {
            if (this.events != null) this.events.FirePITrail(direction, text);
        }

        public override void OnStartTransfer(int direction)
        {
            if (this.events != null) this.events.FireStartTransfer(direction);
        }

        public override void OnTransfer(int direction, long bytesTransferred, byte[] text)
        {
            // The raw bytes are kept in receivedBytes before the event fires; the event receives
            // the value that afc[direction] gives for this byte count.
            this.receivedBytes = text;
            if (this.events != null) this.events.FireTransfer(direction, bytesTransferred, this.afc[direction].IY(bytesTransferred));
        }

        public override void OnEndTransfer(int direction)
        {
            if (this.events != null) this.events.FireEndTransfer(direction);
        }

        public override void FireError(int errorCode, string description)
        {
            if (this.events != null) this.events.FireError(errorCode, description);
        }

        /// <summary>
        /// Writes decoded text to both outputs. Outside PRE, each run of whitespace becomes one
        /// space in plainText, while htmlText keeps it unchanged. The placeholder characters from
        /// DecodeEntity become literal characters in plainText and entities in htmlText. For "a  \n
        /// b", plainText gets "a b".
        /// </summary>
        public void AppendText(string text)
        {
            bool lastWasSpace = false;
            // The last character already in plainText sets the starting state, so a whitespace run
            // split across two calls still collapses to one space.
            if (this.plainText.j() > 0)
            {
                char last = StringUtil.Y(this.plainText, this.plainText.j() - 1);
                if (last == ' ' || last == '\n')
                {
                    lastWasSpace = true;
                }
            }

            // Style text is dropped from both outputs, not only from the plain text.
            if (this.removeStyleContent && this.inStyle)
                return;

            for (int i = 0; i < text.Length; i++)
            {
                char c = text[i];
                switch (c)
                {
                    case '\t':
                    case '\n':
                    case '\r':
                    case ' ':
                        this.htmlText.II(c);
                        if (this.inPre)
                        {
                            this.plainText.II(c);
                        }
                        else
                        {
                            if (lastWasSpace)
                            {
                                // Leaves the switch without writing, so later whitespace in the
                                // run is skipped as well.
                                break;
                            }

                            this.plainText.II(' ');
                        }

                        lastWasSpace = true;
                        break;
                    case '\u0001':
                        this.plainText.II('<');
                        lastWasSpace = false;
                        this.htmlText.II("&lt;");
                        break;
                    case '\u0002':
                        this.plainText.II('>');
                        lastWasSpace = false;
                        this.htmlText.II("&gt;");
                        break;
                    case '\u0003':
                        this.plainText.II('&');
                        lastWasSpace = false;
                        this.htmlText.II("&amp;");
                        break;
                    // The non-breaking space placeholder becomes an ordinary space in plainText
                    // and counts as whitespace for collapsing.
                    case '\u0004':
                        this.plainText.II(' ');
                        lastWasSpace = true;
                        this.htmlText.II("");
                        break;
                    case '\u0005':
                        this.plainText.II('"');
                        lastWasSpace = false;
                        this.htmlText.II("&quot;");
                        break;
                    default:
                        this.plainText.II(c);
                        lastWasSpace = false;
                        this.htmlText.II(c);
                        break;
                }
            }
        }

        /// <summary>
        /// Parser warnings and CDATA sections are ignored, so CDATA content reaches neither output.
        /// </summary>
        public void OnParseWarning(string code, string message)
        {
        }

        public void OnCData(string text)
        {
        }

        /// <summary>
        /// Only adds a separating space to plainText when it does not already end in a space or
        /// newline; the word itself goes only to htmlText.
        /// </summary>
        public void AppendWord(string word)
        {
            if (this.plainText.j() > 0)
            {
                char last = StringUtil.Y(this.plainText, this.plainText.j() - 1);
                if (last != ' ' && last != '\n') this.plainText.II(' ');
            }

            this.htmlText.II(word);
        }

        /// <summary>
        /// Maps lt, gt, amp, nbsp and quot to the characters 1 to 5, which AppendText and
        /// AppendOpenTag turn back into output; any other entity leaves replacement[0] as the
        /// parser set it.
        /// </summary>
        public void DecodeEntity(string entityName, string[] replacement)
        {
            if (StringUtil.G(entityName, "lt"))
            {
                replacement[0] = "\u0001";
            }
            else if (StringUtil.G(entityName, "gt"))
            {
                replacement[0] = "\u0002";
            }
            else if (StringUtil.G(entityName, "amp"))
            {
                replacement[0] = "\u0003";
            }
            else if (StringUtil.G(entityName, "nbsp"))
            {
                replacement[0] = "\u0004";
            }
            else if (StringUtil.G(entityName, "quot"))
            {
                replacement[0] = "\u0005";
            }
        }

        /// <summary>
        /// Writes the tag back into htmlText, rewriting local IMG SRC, LINK HREF and BODY
        /// BACKGROUND values to "cid:" references, recording BASE HREF and turning placeholder
        /// characters back into entities. It then adds line breaks or indentation to plainText
        /// according to the tag.
        /// </summary>
        public void AppendOpenTag(string prefix, string namespaceUri, string tagName, bool isEmpty)
        {
            this.htmlText.II("<").II(tagName);
            bool isImage = StringUtil.G(tagName, "IMG");
            bool isLink = StringUtil.G(tagName, "LINK");
            bool isBody = StringUtil.G(tagName, "BODY");
            bool isBase = StringUtil.G(tagName, "BASE");
            if (StringUtil.G(tagName, "PRE")) this.inPre = true;
            if (StringUtil.G(tagName, "Style")) this.inStyle = true;
            for (int i = 0; i < this.parser.attributeList.r(); i++)
            {
                AttributeInfo attribute = (AttributeInfo)this.parser.attributeList.b(i);
                string name = attribute.i();
                string value = attribute.G();
                if (value.ToLower().StartsWith("file:///"))
                {
                    value = StringUtil.L(value, 8);
                }

                this.htmlText.II(" " + name);
                if (value.Length > 0)
                {
                    // A value counts as remote if it contains "://", or, when it is not a data:
                    // URI, if a BASE HREF containing "://" has been seen.
                    bool isRemote = value.IndexOf("://") >= 0;
                    if (!isRemote && !StringUtil.Dz(this.baseHref) && !value.StartsWith("data:")) isRemote = this.baseHref.IndexOf("://") >= 0;
                    // Single quotes are used when the value holds a double quote after its first
                    // character; otherwise double quotes are used.
                    char quote = value.IndexOf("\"") > 0 ? '\'' : '"';
                    this.htmlText.II("=" + quote);
                    if (isImage && !isRemote && StringUtil.G(name, "SRC"))
                    {
                        if (value.StartsWith("data:"))
                        {
                            if (this.convertImageData)
                            {
                                string contentId = this.ConvertDataUri(value);
                                // If the conversion fails, FireError reports the value with code 0
                                // and the attribute is left with an empty value.
                                if (StringUtil.Dz(contentId)) FireError(0, "Failed to convert IMG data to CID: " + value); else
                                    this.htmlText.II("cid:" + contentId);
                            }
                            else
                            {
                                this.htmlText.II(value);
                            }
                        }
                        else
                        {
                            // Passing -1 makes GetContentId look the path up and create the image
                            // part if it is new.
                            this.htmlText.II("cid:" + this.GetImageContentId(-1, CombinePath(this.baseHref, value)));
                        }
                    }
                    else if (isLink && !isRemote && StringUtil.G(name, "HREF") && value[0] != '/')
                    {
                        this.htmlText.II("cid:" + this.GetResourceContentId(-1, CombinePath(this.baseHref, value)));
                    }
                    else if (isBody && !isRemote && StringUtil.G(name, "BACKGROUND"))
                    {
                        // BODY BACKGROUND goes to images when IsImageFile accepts its extension,
                        // and to resources otherwise.
                        if (this.IsImageFile(value))
                        {
                            this.htmlText.II("cid:" + this.GetImageContentId(-1, CombinePath(this.baseHref, value)));
                        }
                        else
                        {
                            this.htmlText.II("cid:" + this.GetResourceContentId(-1, CombinePath(this.baseHref, value)));
                        }
                    }
                    else if (isBase && StringUtil.G(name, "HREF"))
                    {
                        // Only attributes written after this BASE tag are resolved against the new
                        // base.
                        this.baseHref = value;
                        this.htmlText.II(value);
                    }
                    else
                    {
                        char[] chars = value.ToCharArray();
                        for (int j = 0; j < chars.Length; j++)
                        {
                            switch (chars[j])
                            {
                                case '\u0001':
                                    this.htmlText.II("&lt;");
                                    break;
                                case '\u0002':
                                    this.htmlText.II("&gt;");
                                    break;
                                case '\u0003':
                                    this.htmlText.II("&amp;");
                                    break;
                                case '\u0004':
                                    this.htmlText.II("");
                                    break;
                                case '\u0005':
                                    this.htmlText.II("&quot;");
                                    break;
                                default:
                                    this.htmlText.II(chars[j]);
                                    break;
                            }
                        }
                    }

                    this.htmlText.II(quote);
                }
            }

            this.htmlText.II(">");
            // P starts a new paragraph with two line breaks; the listed block tags add one line
            // break.
            if (StringUtil.G(tagName, "P"))
            {
                this.plainText.II("\r\n\r\n");
            }
            else if (StringUtil.G(tagName, "BR") || StringUtil.G(tagName, "LI") || StringUtil.G(tagName, "DT") || StringUtil.G(tagName, "DD") || StringUtil.G(tagName, "UL") || StringUtil.G(tagName, "H1") || StringUtil.G(tagName, "H2") || StringUtil.G(tagName, "H3") || StringUtil.G(tagName, "H4") || StringUtil.G(tagName, "H5") || StringUtil.G(tagName, "H6") || StringUtil.G(tagName, "H7") || StringUtil.G(tagName, "H8") || StringUtil.G(tagName, "H9") || StringUtil.G(tagName, "DIV") || StringUtil.G(tagName, "OL") || StringUtil.G(tagName, "TR"))
            {
                this.plainText.II("\r\n");
            }

            // Cells and list items add a two-space indent; LI, DT and DD get both a line break and
            // the indent.
            if (StringUtil.G(tagName, "TD") || StringUtil.G(tagName, "TH") || StringUtil.G(tagName, "LI") || StringUtil.G(tagName, "DT") || StringUtil.G(tagName, "DD"))
            {
                this.plainText.II("  ");
            }
        }

        /// <summary>
        /// Clears the PRE and Style flags, and writes a closing tag only for elements that are not
        /// empty, so self-contained tags get no closing tag.
        /// </summary>
        public void AppendCloseTag(string prefix, string namespaceUri, string tagName, bool isEmpty)
        {
            if (StringUtil.G(tagName, "PRE"))
            {
                this.inPre = false;
            }

            if (StringUtil.G(tagName, "Style"))
            {
                this.inStyle = false;
            }

            if (!isEmpty)
            {
                this.htmlText.II("</" + tagName + ">");
            }
        }

        public void AppendProcessingInstruction(string text)
        {
            this.htmlText.II("<?" + text + ">");
        }

        public void AppendComment(string text)
        {
            this.htmlText.II("<!--" + text + "-->");
        }

        public void AppendConditionalComment(string condition, string content)
        {
            // Conditional comments starting with "if", or equal to "endif", are written as
            // "<![cond]>"; any other condition is written with its content in the bracketed form.
            if (condition.ToLower().StartsWith("if") || StringUtil.G(condition, "endif"))
            {
                this.htmlText.II("<![" + condition + "]>");
            }
            else
            {
                this.htmlText.II("<![ " + condition + " [" + content + "]]>");
            }
        }

        public void AppendDeclaration(string text)
        {
            this.htmlText.II("<!" + text + ">");
        }

        /// <summary>
        /// Compares a lower-cased, trimmed path against jpg, bmp, png, gif and jpeg, so "BG.JPG "
        /// counts as an image.
        /// </summary>
        private bool IsImageFile(string path)
        {
            path = path.ToLower().Trim();
            if (path.EndsWith(".jpg") || path.EndsWith(".bmp") || path.EndsWith(".png") || path.EndsWith(".gif") || path.EndsWith(".jpeg"))
            {
                return true;
            }

            return false;
        }
    }
}
