/*
 * Runs mail message bodies, and optionally attachments, through a PgpProcessor held by each of
 * five processor classes, plus a filter that collects written chunks into a buffer. The three
 * sending classes hand the body to the processor as bytes, and each attachment as a file path or
 * stream. They then write the result back over the original, or add it as a new attachment. The
 * two receiving classes load headers and body into a MimeEntity, run PgpMessageHelper on it and
 * pass the output to their base class. Settings go through an IPropertyReader: a few are kept
 * locally, a fixed list goes to the processor and the rest go to the base class. Each processor
 * keeps its owner as listener only when the owner implements the matching listener type.
 */
using System;
using System.IO;

namespace PgpPackets {
	/// <summary>
	/// Starts with processAttachments false and clearSignature true, so only the body is processed
	/// until a setting turns attachments on.
	/// </summary>
	internal sealed class DetachedSignProcessor : MimeMessageSender, IPgpEventListener{
		private PgpProcessor processor;
		private bool processAttachments;
		private bool clearSignature;
		private ByteBuffer2 comment = new ByteBuffer2();
		private DetachedSignListener listener = null;

		public DetachedSignProcessor(Object owner, Object context) : base(owner, context) {
			processor = new PgpProcessor(this, context);
			// The listener stays null when the owner is not a DetachedSignListener, and every Fire
			// method checks for that before relaying.
			if (owner is DetachedSignListener) this.listener = (DetachedSignListener)owner;
			this.processAttachments = false;
			this.clearSignature = true;
			comment.j();
		}

		/// <summary>
		/// These accessors forward straight to the processor, so the values live there and apply to
		/// every later Process call.
		/// </summary>
		public  string SendSaml() {
			return processor.GetDefaultCompressionName();
		}

		public  void InputName(string compression) {
			processor.SetDefaultCompressionName(compression);
		}

		public  string GetHeaderList() {
			return processor.GetDefaultSymmetricName();
		}

		public  void OutputName(string algorithm) {
			processor.SetDefaultSymmetricName(algorithm);
		}

		public  string Armor() {
			return processor.GetHashAlgorithmName();
		}

		public  void Armor(string hashAlgorithm) {
			processor.SetHashAlgorithmName(hashAlgorithm);
		}

		public  PacketList Inputs() {
			return processor.GetSigningKeys();
		}

		public  PacketList SendSend() {
			return processor.GetEncryptionKeys();
		}

		/// <summary>
		/// The three entry points differ only in the mode code: 1 here, 0 for ProcessDetached and 2
		/// for ProcessCleartext. ProcessAttachments treats 0 as adding a separate .sig attachment,
		/// and 1 or 2 as replacing the attachment.
		/// </summary>
		public  void ProcessSignOnly() {
			this.Process(1);
		}

		public  void ProcessDetached() {
			this.Process(0);
		}

		public  void ProcessCleartext() {
			this.Process(2);
		}

		/// <summary>
		/// For a locally kept name, a reader whose G() is false gets the current value as text, for
		/// example "True" for ClearSignature after construction. Otherwise the new value from f()
		/// or n() is stored and an empty string is returned.
		/// </summary>
		protected internal  override string GetSetting(IPropertyReader ps) {
			if (ps.e("processAttachments")) {
				if (!ps.G()) return "" + processAttachments;
				processAttachments = ps.f();
			} else if (ps.e("Comment")) {
				if (!ps.G()) return comment.r() != null ? comment.r() : "";
				comment.W(ps.n());
			} else if (ps.e("ClearSignature")) {
				if (!ps.G()) return "" + clearSignature;
				clearSignature = ps.f();
			} else if (ps.e("CompressionLevel") || ps.e("") || ps.e("LogLevel") || ps.e("VersionHeader") || ps.e("AutoSelectDSASignatureHashAlgorithm") || ps.e("EnsureValidDSASignatureHashAlgorithm") || ps.e("KeySelectionMethod")) {
				return processor.SetConfigValue(ps);
			} else {
				return base.GetSetting(ps);
			}
			return "";
		}

		protected internal override bool UseTempFileByDefault() {
			return false;
		}

		/// <summary>
		/// The same buffer first holds the MIME-encoded body whose bytes become processor input,
		/// then serves as WriteMessage's output target, and is finally read back as text into the
		/// body.
		/// </summary>
		private void ProcessBody(int type) {
			ByteBuffer2 opgpMessage = new ByteBuffer2();

			opgpMessage.e(MimeEncoding.e(GetBodyText()));

			// Clearing the stream and zip path leaves the byte array as the only input, since
			// earlier attachment work on this shared processor may have left either one set.
			processor.SetInputStream(null);
			processor.SetPgpZipInputPath(null);
			processor.SetInputMessageBytes(opgpMessage.m());
			PgpMessageHelper.WriteMessage(processor, type, this.clearSignature, opgpMessage);

			SetBodyText(opgpMessage.r());
		}

		/// <summary>
		/// The body is processed first with the armored output set by Process. Armor is then turned
		/// off so attachment results are binary, and only mode 1 marks the processor as
		/// clear-signed.
		/// </summary>
		private void ProcessAttachments(int type) {
			ProcessBody(type);
			processor.SetArmorOutput(false);
			if (type == 1) {
				processor.SetIsClearSigned(true);
			} else {
				processor.SetIsClearSigned(false);
			}
			
			// The attachment count comes from the base class's SendSaml and is read once before
			// the loop.
			int taskCount = base.SendSaml();

			bool wasNull = false;
			long position = 0L;
			for (int index = 0; index < taskCount; index++) {
				// A non-empty display name is used as a file path input; otherwise the
				// attachment's data source is read as a stream.
				if (GetAttachment(index).GetDisplayName().Length > 0) {
					wasNull = false;
					processor.SetPgpZipInputPath(GetAttachment(index).GetDisplayName());
					processor.SetInputStream(null);
				} else {
					wasNull = true;
					try {
						// For stream input, the value from Id() is saved so it can later be passed
						// back, negated, to IV. An IOException from either call is rethrown as
						// PgpException.
						position = GetAttachment(index).GetHeader().Id();
					} catch (IOException exp1) {
						throw new PgpException(exp1);
					}
					// Keeps the processor from closing the attachment's stream after reading, so
					// the attachment can still use that stream.
					processor.G("CloseInputStreamAfterProcess=false");
					processor.SetInputStream(GetAttachment(index).GetHeader());
					processor.SetPgpZipInputPath(null);
				}
						
				processor.SetInputMessageBytes(ClientConstants.zh);
				// No output file is set, and both branches below take the result from
				// GetOutputMessageBytes.
				processor.SetOutputFilePath(null);

				// Modes 1 and 2 replace the attachment data with the processed bytes and append
				// .pgp to the name, so report.txt becomes report.txt.pgp. The content name follows
				// only when it equalled the old name.
				if (type == 1 || type == 2) {
					if (type == 1) {
						processor.EncodeMessage();
					} else {
						processor.EncodeSignedMessage();
					}
					String targetName = GetAttachment(index).b();
					GetAttachment(index).SetHeader(new ByteDataSource(processor.GetOutputMessageBytes()));
					GetAttachment(index).CP(targetName + ".pgp");

					if (GetAttachment(index).s().Equals(targetName)) GetAttachment(index).SetContentName(targetName + ".pgp");
				} else if (type == 0) {
					// Mode 0 leaves the attachment untouched and adds a new one, for example
					// report.txt.sig, that holds the signature bytes.
					processor.SetIsDetachedSignature(true);
					processor.EncodeDetachedSignature();
					ClearMessage().Add(new MailAttachment(GetAttachment(index).b() + ".sig", new ByteDataSource(processor.GetOutputMessageBytes())));
					// wasNull is true only for stream-fed attachments, the only ones whose saved
					// Id() value is current for this iteration.
					if (wasNull) {
						try {
							GetAttachment(index).GetHeader().IV(-position);
						} catch (IOException exp) {
							throw new PgpException(exp);
						}
					}
				}
			}
		}

		/// <summary>
		/// Armor, the comment and the W() value are set on the processor before any input is
		/// chosen, so the body and every attachment share these headers.
		/// </summary>
		private void Process(int type) {
			processor.SetArmorOutput(true);

			PgpMessageHelper.AddHeaders(processor, comment.r(), ((ClientConstants)this).W());

			if (processAttachments) {
				ProcessAttachments(type);
			} else {
				ProcessBody(type);
			}
		}

		/// <summary>
		/// Passphrase requests go only to the owner listener; with none, the call does nothing.
		/// </summary>
		public void FireKeyPassphrase(string identity, string description, string[] infoPairs) {
			if (listener != null) listener.FireKeyPassphrase(identity, description, infoPairs);
		}

		public void FireStatus(string status) {
			if (listener != null) listener.FireStatus(status);
		}

		/// <summary>
		/// Only the total and the percentage are relayed; eta and the cancel array are not passed
		/// on, so the listener cannot set cancel this way.
		/// </summary>
		public void FireProgress(long bytes_total, int percent_complete, int eta, bool[] cancel) {
			if (listener != null) listener.FireProgress(bytes_total, percent_complete);
		}

		/// <summary>
		/// Recipient, signature and verification callbacks are ignored by this class.
		/// </summary>
		public void FireRecipientInfo(string recipient, string algorithm) {
		}

		public void FireSignatureInfo(string algorithm, string keyID, string signerUserID) {
		}

		public void FireVerificationStatus(string hashAlgorithm, int verificationStatus) {
		}

	}
	/// <summary>
	/// Follows the same flow as DetachedSignProcessor on an MhtmlConverter base. The differences
	/// are in ProcessAttachments: armor stays on for mode 1, the count comes from
	/// GetAttachmentCount, and the content name is never changed.
	/// </summary>
	internal sealed class SignProcessor : MhtmlConverter, IPgpEventListener{
		private PgpProcessor processor;
		private bool processAttachments;
		private bool clearSignature;
		private ByteBuffer2 comment = new ByteBuffer2();
		private SignListener listener = null;

		public SignProcessor(Object owner, Object context) : base(owner, context) {
			processor = new PgpProcessor(this, context);
			if (owner is SignListener) listener = (SignListener)owner;
			processAttachments = false;
			clearSignature = true;
			comment.j();
		}

		public  String GetTempFilePath() {
			return processor.GetDefaultCompressionName();
		}

		public  void InputName(String compression) {
			processor.SetDefaultCompressionName(compression);
		}

		public  String GetAttachments() {
			return processor.GetDefaultSymmetricName();
		}

		public  void OutputName(String algorithm) {
			processor.SetDefaultSymmetricName(algorithm);
		}

		public  String Armor() {
			return processor.GetHashAlgorithmName();
		}

		public  void Armor(String hashAlgorithm) {
			processor.SetHashAlgorithmName(hashAlgorithm);
		}

		public  PacketList Connect() {
			return processor.GetSigningKeys();
		}

		public  PacketList GetHeaderList() {
			return processor.GetEncryptionKeys();
		}

		/// <summary>
		/// Sign passes mode 1, IsUsingTempFile passes mode 0 and SendSoml passes mode 2, the same
		/// codes DetachedSignProcessor uses.
		/// </summary>
		public  void Sign() {
			Process(1);
		}

		public  void IsUsingTempFile() {
			Process(0);
		}

		public  void SendSoml() {
			Process(2);
		}

		protected internal override String GetSetting(IPropertyReader ps) {
			if (ps.e("processAttachments")) {
				if (!ps.G()) return "" + processAttachments;
				processAttachments = ps.f();
			} else if (ps.e("Comment")) {
				if (!ps.G()) return comment.r() != null ? comment.r() : "";
				comment.W(ps.n());
			} else if (ps.e("ClearSignature")) {
				if (!ps.G()) return "" + clearSignature;
				clearSignature = ps.f();
			} else if (ps.e("CompressionLevel") || ps.e("") || ps.e("LogLevel") || ps.e("VersionHeader") || ps.e("AutoSelectDSASignatureHashAlgorithm") || ps.e("EnsureValidDSASignatureHashAlgorithm") || ps.e("KeySelectionMethod")) {
				return processor.SetConfigValue(ps);
			} else {
				return base.GetSetting(ps);
			}
			return "";
		}

		protected internal override bool UsesTempFile() {
			return false;
		}

		/// <summary>
		/// Stream and zip path are cleared so only the encoded body bytes reach the processor.
		/// </summary>
		private void ProcessBody(int type) {
			ByteBuffer2 opgpMessage = new ByteBuffer2();

			opgpMessage.e(MimeEncoding.e(GetBodyText()));

			processor.SetInputStream(null);
			processor.SetPgpZipInputPath(null);
			processor.SetInputMessageBytes(opgpMessage.m());
			PgpMessageHelper.WriteMessage(processor, type, this.clearSignature, opgpMessage);

			SetBodyText(opgpMessage.r());
		}

		private void ProcessAttachments(int type) {
			ProcessBody(type);
			// Mode 1 attachment output stays armored here, while modes 0 and 2 produce binary
			// output.
			if (type == 1) {
				processor.SetIsClearSigned(true);
				processor.SetArmorOutput(true);
			} else {
				processor.SetArmorOutput(false);
				processor.SetIsClearSigned(false);
			}
			
			int taskCount = GetAttachmentCount();

			bool wasNull = false;
			long position = 0L;
			for (int index = 0; index < taskCount; index++) {
				if (GetAttachment(index).GetDisplayName().Length > 0) {
					wasNull = false;
					processor.SetPgpZipInputPath(GetAttachment(index).GetDisplayName());
					processor.SetInputStream(null);
				} else {
					wasNull = true;
					try {
						position = GetAttachment(index).GetHeader().Id();
					} catch (IOException exp1) {
						throw new PgpException(exp1);
					}
					processor.G("CloseInputStreamAfterProcess=false");
					processor.SetInputStream(GetAttachment(index).GetHeader());
					processor.SetPgpZipInputPath(null);
				}
						
				processor.SetInputMessageBytes(ClientConstants.zh);
				processor.SetOutputFilePath(null);

				if (type == 1 || type == 2) {
					if (type == 1) {
						processor.EncodeMessage();
					} else {
						processor.EncodeSignedMessage();
					}
					GetAttachment(index).SetHeader(new ByteDataSource(processor.GetOutputMessageBytes()));
					// Only the attachment name gets the .pgp suffix; the content name is left as
					// it was.
					GetAttachment(index).CP(GetAttachment(index).b() + ".pgp");
				} else if (type == 0) {
					processor.SetIsDetachedSignature(true);
					processor.EncodeDetachedSignature();
					// The signature goes into the base class's GetAttachments list, not into this
					// class's own GetAttachments, which returns a symmetric algorithm name.
					base.GetAttachments().Add(new MailAttachment(GetAttachment(index).b() + ".sig", new ByteDataSource(processor.GetOutputMessageBytes())));
					if (wasNull) {
						try {
							GetAttachment(index).GetHeader().IV(-position);
						} catch (IOException exp) {
							throw new PgpException(exp);
						}
					}
				}
			}
	    }



		private void Process(int type) {
			processor.SetArmorOutput(true);
			PgpMessageHelper.AddHeaders(processor, comment.r(), ((ClientConstants)this).W());

			if (processAttachments) {
				ProcessAttachments(type);
			} else {
				ProcessBody(type);
			}
		}

		public void FireKeyPassphrase(string identity, string description, string[] infoPairs) {
			if (listener != null) listener.FireKeyPassphrase(identity, description, infoPairs);
		}

		public void FireStatus(string status) {
			if (listener != null) listener.FireStatus(status);
		}

		public void FireProgress(long bytes_total, int percent_complete, int eta, bool[] cancel) {
			if (listener != null) listener.FireProgress(bytes_total, percent_complete);
		}

		public void FireRecipientInfo(string recipient, string algorithm) {
		}

		public void FireSignatureInfo(string algorithm, string keyID, string signerUserID) {
		}

		public void FireVerificationStatus(string hashAlgorithm, int verificationStatus) {
		}
	}
	/// <summary>
	/// Works on received messages, so processAttachments defaults to true and every Fire callback,
	/// including recipient, signature and verification, is relayed.
	/// </summary>
	internal sealed class DecryptProcessor : DecryptActionBase, IPgpEventListener{
		private PgpProcessor processor;
		private MimeEntity mimeEntity;
		private bool processAttachments;
		private ByteBuffer2 comment = new ByteBuffer2();
		private DecryptListener listener = null;

		public DecryptProcessor(Object owner, Object context) : base(owner, context) {
			processor = new PgpProcessor(this, context);
			if (owner is DecryptListener) listener = (DecryptListener)owner;
			mimeEntity = new MimeEntity(owner, context);
			processAttachments = true;
			comment.j();
		}

		public  PacketList Inputs() {
			return processor.GetSigningKeys();
		}

		public  PacketList Outputs() {
			return processor.GetVerificationKeys();
		}

		/// <summary>
		/// Decrypt, DecryptStream and DecryptBytes all run the same ProcessMessage on whatever
		/// message the base class holds.
		/// </summary>
		public  void Decrypt() {
			ProcessMessage();
		}

		public  void DecryptStream() {
			ProcessMessage();
		}

		public  void DecryptBytes() {
			ProcessMessage();
		}

		/// <summary>
		/// Comment can only be read here: a set request falls through to return an empty string
		/// without storing anything.
		/// </summary>
		protected internal override string ReadOption(IPropertyReader ps) {
			if (ps.e("processAttachments")) {
				if (!ps.G()) return "" + processAttachments;
				processAttachments = ps.f();
			} else if (ps.e("Comment")) {
				if (!ps.G()) return comment.r() != null ? comment.r() : "";
			} else if (ps.e("LogLevel") || ps.e("RequireValidSignature") || ps.e("VersionHeader") || ps.e("") || ps.e("KeySelectionMethod")) {
				return processor.SetConfigValue(ps);
			} else {
				return base.ReadOption(ps);
			}
			return "";
		}

		/// <summary>
		/// The entity is loaded with headers from jq() and body from YC(), and u() runs before the
		/// helper check, so the check sees this message.
		/// </summary>
		private void ProcessMessage() {
			ByteBuffer2 opgpMessage = new ByteBuffer2();

			mimeEntity.m(jq());
			mimeEntity.P(this.YC());
			mimeEntity.u();

			// When the helper check fails, error 136 is thrown and the base class receives no
			// output.
			if (PgpMessageHelper.HasValidSignature(mimeEntity)) {
				PgpMessageHelper.WriteMimeMessage(mimeEntity, processor, processAttachments, MimeEncoding.i(), comment, opgpMessage);
				s(opgpMessage.m(), false);
			} else {
				throw new PgpException(136, "The required message of OpenPGP could not be found.");
			}
		}

		public void FireKeyPassphrase(string identity, string description, string[] infoPairs) {
			if (listener != null) listener.FireKeyPassphrase(identity, description, infoPairs);
		}

		public void FireStatus(string status) {
			if (listener != null) listener.FireStatus(status);
		}

		public void FireProgress(long bytes_total, int percent_complete, int eta, bool[] cancel) {
			if (listener != null) listener.FireProgress(bytes_total, percent_complete);
		}

		public void FireRecipientInfo(string recipient, string algorithm) {
			if (listener != null) listener.FireRecipientInfo(recipient, algorithm);
		}

		public void FireSignatureInfo(string algorithm, string keyID, string signerUserID) {
			if (listener != null) listener.FireSignatureInfo(algorithm, keyID, signerUserID);
		}

		public void FireVerificationStatus(string hashAlgorithm, int verificationStatus) {
			if (listener != null) listener.FireVerificationStatus(hashAlgorithm, verificationStatus);
		}
	}
	/// <summary>
	/// Follows the same flow as DecryptProcessor on a Pop3Client base: it reads input from
	/// GetHeaders and GetMessageBytes and passes output to AppendMessageBytes.
	/// </summary>
	internal sealed class VerifyProcessor : Pop3Client, IPgpEventListener{
		private PgpProcessor processor;
		private MimeEntity mimeEntity;
		private bool processAttachments;
		private ByteBuffer2 comment = new ByteBuffer2();
		private VerifyListener listener = null;

		public VerifyProcessor(Object owner, Object context) : base(owner, context) {
			processor = new PgpProcessor(this, context);
			if (owner is VerifyListener) this.listener = (VerifyListener)owner;
			mimeEntity = new MimeEntity(owner, context);
			processAttachments = true;
			comment.j();
		}

		public  PacketList Inputs() {
			return processor.GetSigningKeys();
		}

		public  PacketList Outputs() {
			return processor.GetVerificationKeys();
		}

		/// <summary>
		/// DeleteMessage, VerifyFile and VerifyStream all run the same ProcessMessage.
		/// </summary>
		public  void DeleteMessage() {
			ProcessMessage();
		}

		public  void VerifyFile() {
			ProcessMessage();
		}

		public  void VerifyStream() {
			ProcessMessage();
		}

		/// <summary>
		/// The processor-owned names are checked inside the else branch, so the base ReadOption
		/// only sees names not listed there. Comment is read-only, as in DecryptProcessor.
		/// </summary>
		protected internal override string ReadOption(IPropertyReader ps) {
			if (ps.e("processAttachments")) {
				if (!ps.G()) return "" + processAttachments;
				processAttachments = ps.f();
			} else if (ps.e("Comment")) {
				if (!ps.G()) return comment.r() != null ? comment.r() : "";
			} else {
				if (ps.e("LogLevel") || ps.e("RequireValidSignature") || ps.e("VersionHeader") || ps.e("") || ps.e("KeySelectionMethod")) {
					return processor.SetConfigValue(ps);
				}
				return base.ReadOption(ps);
			}
			return "";
		}

		private void ProcessMessage() {
			ByteBuffer2 opgpMessage = new ByteBuffer2();

			mimeEntity.m(GetHeaders());
			mimeEntity.P(GetMessageBytes());
			mimeEntity.u();

			// Without an entity that passes the helper check, error 136 is thrown before anything
			// is appended.
			if (PgpMessageHelper.HasValidSignature(mimeEntity)) {
				PgpMessageHelper.WriteMimeMessage(mimeEntity, processor, processAttachments, MimeEncoding.i(), comment, opgpMessage);
				AppendMessageBytes(opgpMessage.m());
			} else {
				throw new PgpException(136, "The required message of OpenPGP could not be found.");
			}
		}

		public void FireKeyPassphrase(string identity, string description, string[] infoPairs) {
			if (this.listener != null) this.listener.FireKeyPassphrase(identity, description, infoPairs);
		}

		public void FireStatus(string status) {
			if (this.listener != null) this.listener.FireStatus(status);
		}

		public void FireProgress(long bytes_total, int percent_complete, int eta, bool[] cancel) {
			if (this.listener != null) this.listener.FireProgress(bytes_total, percent_complete);
		}

		public void FireRecipientInfo(string recipient, string algorithm) {
			if (this.listener != null) this.listener.FireRecipientInfo(recipient, algorithm);
		}

		public void FireSignatureInfo(string algorithm, string keyID, string signerUserID) {
			if (this.listener != null) this.listener.FireSignatureInfo(algorithm, keyID, signerUserID);
		}

		public void FireVerificationStatus(string hashAlgorithm, int verificationStatus) {
			if (this.listener != null) this.listener.FireVerificationStatus(hashAlgorithm, verificationStatus);
		}
	}
	/// <summary>
	/// Works only on the message body as raw bytes: there is no processAttachments option, and
	/// armor is on from construction.
	/// </summary>
	internal sealed class EncryptProcessor : SmtpMailer, IPgpEventListener{
		private PgpProcessor processor;
		private bool clearSignature;
		private ByteBuffer2 comment = new ByteBuffer2();
		private EncryptListener listener = null;

		public EncryptProcessor(Object owner, Object context) : base(owner, context) {
			processor = new PgpProcessor(this, context);
			if (owner is EncryptListener) this.listener = (EncryptListener)owner;
			processor.SetArmorOutput(true);
			clearSignature = true;
			comment.j();
		}

		public  String InputName() {
			return processor.GetDefaultCompressionName();
		}

		public  void InputName(String compression) {
			processor.SetDefaultCompressionName(compression);
		}

		public  String OutputName() {
			return processor.GetDefaultSymmetricName();
		}

		public  void ExpandAddress(String algorithm) {
			processor.SetDefaultSymmetricName(algorithm);
		}

		public  String GetHeaders() {
			return processor.GetHashAlgorithmName();
		}

		public  void Armor(String hashAlgorithm) {
			processor.SetHashAlgorithmName(hashAlgorithm);
		}

		public  PacketList ClearMessage() {
			return processor.GetSigningKeys();
		}

		public  PacketList Outputs() {
			return processor.GetEncryptionKeys();
		}

		/// <summary>
		/// Encrypt passes mode 1, EncryptSymmetric passes mode 0 and Connect passes mode 2.
		/// </summary>
		public  void Encrypt() {
			Process(1);
		}

		public  void EncryptSymmetric() {
			Process(0);
		}

		public  void Connect() {
			Process(2);
		}

		protected internal override String GetSetting(IPropertyReader ps) {
			if (ps.e("Comment")) {
				if (!ps.G()) return comment.r() != null ? comment.r() : "";
				comment.W(ps.n());
			} else if (ps.e("ClearSignature")) {
				if (!ps.G()) return "" + clearSignature;
				clearSignature = ps.f();
			} else if (ps.e("") || ps.e("CompressionLevel") || ps.e("LogLevel") || ps.e("VersionHeader") || ps.e("AutoSelectDSASignatureHashAlgorithm") || ps.e("EnsureValidDSASignatureHashAlgorithm") || ps.e("KeySelectionMethod")) {
				return processor.SetConfigValue(ps);
			} else {
				return base.GetSetting(ps);
			}
			return "";
		}

		/// <summary>
		/// Unlike the signing classes, the body is read with GetBodyBytes and written back with
		/// SetBodyBytes, with no MIME encoding step. Stream and zip path are cleared so those bytes
		/// are the only input.
		/// </summary>
		private void Process(int type) {
			ByteBuffer2 opgpMessage = new ByteBuffer2();

			byte[] clearText = null;

			processor.SetArmorOutput(true);
			PgpMessageHelper.AddHeaders(processor, comment.r(), ((ClientConstants)this).W());
			processor.SetInputStream(null);
			clearText = GetBodyBytes();
			processor.SetPgpZipInputPath(null);
			processor.SetInputMessageBytes(clearText);
			PgpMessageHelper.WriteMessage(processor, type, clearSignature, opgpMessage);

			SetBodyBytes(opgpMessage.m());
		}

		public void FireKeyPassphrase(string identity, string description, string[] infoPairs) {
			if (this.listener != null) this.listener.FireKeyPassphrase(identity, description, infoPairs);
		}

		public void FireStatus(string status) {
			if (this.listener != null) this.listener.FireStatus(status);
		}

		public void FireProgress(long bytes_total, int percent_complete, int eta, bool[] cancel) {
			if (this.listener != null) this.listener.FireProgress(bytes_total, percent_complete);
		}

		/// <summary>
		/// Callbacks about recipients, signatures and verification are dropped.
		/// </summary>
		public void FireRecipientInfo(string recipient, string algorithm) {
		}

		public void FireSignatureInfo(string algorithm, string keyID, string signerUserID) {
		}

		public void FireVerificationStatus(string hashAlgorithm, int verificationStatus) {
		}


	}
	/// <summary>
	/// Collects every chunk the filter base writes into an optional ByteBuffer2; with no sink set,
	/// chunks are discarded.
	/// </summary>
	internal sealed class OutputBufferFilter : PgpOutputFilter{
		internal ByteBuffer2 sink;

		public OutputBufferFilter(Object owner, Object context) : base(owner, context) {
			this.sink = null;
		}

		public void SetSink(ByteBuffer2 buffer) {
			this.sink = buffer;
			// The base is told through L whether a sink is now present: true after a real buffer,
			// false after null.
			L(!(this.sink == null));
		}

		public void Finish() {
			// Xp is called while the sink is still attached; SetSink(null) then detaches it and
			// reports false to L.
			Xp();
			this.SetSink(null);
		}

		/// <summary>
		/// The whole data array is appended, and name, offset and length are not used.
		/// </summary>
		protected internal override void WriteChunk(byte[] data, String name, long offset, int length) {
			if (this.sink != null) {
				this.sink.P(data);
			}
		}


	}
}
