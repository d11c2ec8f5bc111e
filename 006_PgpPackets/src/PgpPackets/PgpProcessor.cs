using System;
using System.IO;
using System.Security.Cryptography;
namespace PgpPackets
{
	internal sealed partial class PgpProcessor : PassphraseProvider, IProgressListener, PacketChannel
	{
		private bool isDetachedSignature;
		private bool isClearSigned;
		private bool armorOutput;
		private bool overwrite;
		private bool closeInputStreamAfterProcess;
		private bool closeOutputStreamAfterProcess;
		private int logLevel;
		private bool requireValidSignature;
		private bool requireEncryption;
		private bool requireSignature;
		private bool signatureVerified;
		private bool messageDecrypted;
		private int currentOperation;
		private int compressionLevel;
		private bool useMemoryMode;
		private long totalBytes;
		private long processedBytes;
		private int progressEventThreshold;
		private long bytesSinceLastProgress;
		private bool autoSelectDsaHash;
		private int modeFlags;
		private bool autoSelectCompression;
		private bool autoSelectEncryption;
		private bool autoSelectHash;
#if PGPZIP
		private OutputBufferFilter zipEngine;
#endif
		private bool readFromProgressEvent;
		private bool writeToProgressEvent;
		private bool inputEnded;
		private bool allowEmptyInput;
		private bool splitHeaders;
		private bool recursiveDecode;
		private int recursiveDecryptMode;
		private bool allowOldPacketType;
		private bool forceV3Signature;
		private bool useIntegrityProtection;
		private bool requireIntegrityProtected;
		private bool deleteOutputFileOnError;
		private int keySelectionMethod;
		private PacketList signingKeys = new PacketList();
		private PacketList encryptionKeys = new PacketList();
		private PacketList verificationKeys = new PacketList();
		private PacketList messageHeaders = new PacketList();
		private ByteBuffer2 hashAlgorithmName = new ByteBuffer2();
		private ByteBuffer2 passphrase = new ByteBuffer2();
		private ByteBuffer2 symmetricAlgorithmName = new ByteBuffer2();
		private ByteBuffer2 compressionName = new ByteBuffer2();
		private ByteBuffer2 inputMessage = new ByteBuffer2();
		private ByteBuffer2 outputMessage = new ByteBuffer2();
		private ByteBuffer2 inputFile = new ByteBuffer2();
		private ByteBuffer2 outputFile = new ByteBuffer2();
		private bool closeInput = false;
		private bool closeOutput = false;
		private ContentStream inputStream = null;
		private ContentStream outputStream = null;
		private ByteBuffer2 detachedSignatureData = new ByteBuffer2();
		private ByteBuffer2 publicKeyringFile = new ByteBuffer2();
		private ByteBuffer2 secretKeyringFile = new ByteBuffer2();
		private ByteBuffer2 selectedHash = new ByteBuffer2();
		private ByteBuffer2 selectedSymmetric = new ByteBuffer2();
		private ByteBuffer2 selectedCompression = new ByteBuffer2();
		private ByteBuffer2 pgpZipDir = new ByteBuffer2();
		private ByteBuffer2 filename = new ByteBuffer2();
		private IPgpEventListener listener = null;
		public PgpProcessor(Object obj0, Object obj1) : base(obj1)
		{
			if (obj0 is IPgpEventListener)
			{
				this.listener = (IPgpEventListener)obj0;
			}
#if PGPZIP
			this.zipEngine = new OutputBufferFilter(obj0, obj1);
#endif
			this.useMemoryMode = false;
			this.allowOldPacketType = false;
			this.forceV3Signature = false;
			this.recursiveDecode = false;
			this.requireEncryption = false;
			this.requireSignature = false;
			this.requireIntegrityProtected = false;
			this.deleteOutputFileOnError = false;
			this.keySelectionMethod = 2;
			this.closeInputStreamAfterProcess = true;
			this.closeOutputStreamAfterProcess = true;
			this.recursiveDecryptMode = 0;
			this.progressEventThreshold = 0;
			this.bytesSinceLastProgress = (long)0;
			this.InitializeDefaults();
		}
		public bool GetArmorOutput()
		{
			return this.armorOutput;
		}
		public void SetArmorOutput(bool flag)
		{
			this.armorOutput = flag;
		}
		public bool GetIsClearSigned()
		{
			return this.isClearSigned;
		}
		public void SetIsClearSigned(bool flag)
		{
			this.isClearSigned = flag;
		}
		public String GetCompressionName()
		{
			if (this.selectedCompression.C() > 0)
			{
				return this.selectedCompression.r();
			}
			return this.GetDefaultCompressionName();
		}
		public String GetDefaultCompressionName()
		{
			return this.compressionName.r();
		}
		public void SetDefaultCompressionName(String value)
		{
			this.compressionName.W(value);
		}
		public bool GetIsDetachedSignature()
		{
			return this.isDetachedSignature;
		}
		public void SetIsDetachedSignature(bool flag)
		{
			this.isDetachedSignature = flag;
		}
		public String GetRecipientKeyId()
		{
			return this.passphrase.r();
		}
		public void SetRecipientKeyId(String value)
		{
			this.passphrase.W(value);
		}
		public String GetEncryptionName()
		{
			if (this.selectedSymmetric.C() > 0)
			{
				return this.selectedSymmetric.r();
			}
			return this.GetDefaultSymmetricName();
		}
		public String GetDefaultSymmetricName()
		{
			return this.symmetricAlgorithmName.r();
		}
		public void SetDefaultSymmetricName(String value)
		{
			this.symmetricAlgorithmName.W(value);
		}
		public bool GetOverwrite()
		{
			return this.overwrite;
		}
		public void SetOverwrite(bool flag)
		{
			this.overwrite = flag;
		}
		public void SetModeFlags(int num)
		{
			this.modeFlags = num;
			this.ApplyModeFlags(this.modeFlags);
		}
		public int GetModeFlags()
		{
			return this.modeFlags;
		}
		public bool GetAllowOldPacketType()
		{
			return this.allowOldPacketType;
		}
		public void SetAllowOldPacketType(bool flag)
		{
			this.allowOldPacketType = flag;
		}
		public bool GetForceV3Signature()
		{
			return this.forceV3Signature;
		}
		public void SetForceV3Signature(bool flag)
		{
			this.forceV3Signature = flag;
		}
		public bool GetRequireIntegrityProtected()
		{
			return this.requireIntegrityProtected;
		}
		public void SetRequireIntegrityProtected(bool flag)
		{
			this.requireIntegrityProtected = flag;
		}
		public bool GetRequireEncryption()
		{
			return this.requireEncryption;
		}
		public void SetRequireEncryption(bool flag)
		{
			this.requireEncryption = flag;
		}
		public bool GetRequireSignature()
		{
			return this.requireSignature;
		}
		public void SetRequireSignature(bool flag)
		{
			this.requireSignature = flag;
		}
		public int GetKeySelectionMethod()
		{
			return this.keySelectionMethod;
		}
		public void SetKeySelectionMethod(int num)
		{
			this.keySelectionMethod = num;
		}
		public PacketList GetSigningKeys()
		{
			return this.signingKeys;
		}
		public PacketList GetMessageHeaders()
		{
			return this.messageHeaders;
		}
		public PacketList GetEncryptionKeys()
		{
			return this.encryptionKeys;
		}
		public PacketList GetVerificationKeys()
		{
			return this.verificationKeys;
		}
		public byte[] GetInputMessageBytes()
		{
			return this.inputMessage.m();
		}
		public void SetInputMessageBytes(byte[] data)
		{
			this.inputMessage.e(data);
		}
		public byte[] GetOutputMessageBytes()
		{
			return this.outputMessage.m();
		}
		public void SetOutputMessageBytes(byte[] data)
		{
			this.outputMessage.e(data);
		}
		public String GetPgpZipInputPath()
		{
			return this.inputFile.r();
		}
		public void SetPgpZipInputPath(String value)
		{
			this.inputFile.W(value);
		}
		public String GetOutputFilePath()
		{
			return this.outputFile.r();
		}
		public void SetOutputFilePath(String value)
		{
			this.outputFile.W(value);
		}
		public String GetHashAlgorithmName()
		{
			return this.hashAlgorithmName.r();
		}
		public void SetHashAlgorithmName(String value)
		{
			this.hashAlgorithmName.W(value);
		}
		public String GetSigningAlgorithmName()
		{
			if (this.selectedHash.C() > 0)
			{
				return this.selectedHash.r();
			}
			return this.GetHashAlgorithmName();
		}
		public void AppendDetachedSignatureData(String value)
		{
			this.detachedSignatureData.W(value);
			if (this.detachedSignatureData.C() >= 2 && ArmorUtil.IsAlphanumeric(this.detachedSignatureData.Lv(0)) && ArmorUtil.IsAlphanumeric(this.detachedSignatureData.Lv(1)) && !ArmorUtil.Eg(this.detachedSignatureData.r()))
			{
				this.detachedSignatureData.j();
				ArmorUtil.EC(value, this.detachedSignatureData);
			}
		}
		public void DecodeSignedMessage()
		{
			this.Execute(5);
		}
		public void DecodeEncryptedMessage()
		{
			this.Execute(7);
		}
		public void EncodeMessage()
		{
			this.Execute(2);
		}
		public void DecodeRecursively()
		{
			this.Execute(8);
		}
		public void ResetState()
		{
			this.Execute(1);
		}
		public void SetInputStream(ContentStream stream)
		{
			this.inputStream = stream;
		}
		public void SetOutputStream(ContentStream stream)
		{
			this.outputStream = stream;
		}
		public void EncodeDetachedSignature()
		{
			this.Execute(3);
		}
		public void EncodeSignedMessage()
		{
			this.Execute(4);
		}
		public void VerifyDetachedSignature()
		{
			this.Execute(6);
		}
		public String SetConfigValue(IPropertyReader setting)
		{
			return this.z(setting);
		}
		protected internal override String z(IPropertyReader setting)
		{
			if (setting.e("DetachedSignatureData") && !setting.G())
			{
				this.AppendDetachedSignatureData(setting.n());
			}
			else if (setting.e("VersionHeader"))
			{
				if (setting.G())
				{
					return ArmorUtil.y();
				}
				ArmorUtil.y(setting.n());
			}
			else if (setting.e("KeyIdLength"))
			{
				if (setting.G())
				{
					return "" + ArmorUtil.bsl;
				}
				ArmorUtil.bsl = ((setting.h() == 8) ? 8 : 4);
			}
			else if (setting.e("CloseInputStreamAfterProcess"))
			{
				if (setting.G())
				{
					return "" + this.closeInputStreamAfterProcess;
				}
				this.closeInputStreamAfterProcess = setting.f();
			}
			else if (setting.e("CloseOutputStreamAfterProcess"))
			{
				if (setting.G())
				{
					return "" + this.closeOutputStreamAfterProcess;
				}
				this.closeOutputStreamAfterProcess = setting.f();
			}
			else if (setting.e("RequireValidSignature"))
			{
				if (setting.G())
				{
					return "" + this.requireValidSignature;
				}
				this.requireValidSignature = setting.f();
			}
			else if (setting.e(""))
			{
				if (setting.G())
				{
					return this.GetRecipientKeyId();
				}
				this.SetRecipientKeyId(setting.n());
			}
			else if (setting.e("LogLevel"))
			{
				if (setting.G())
				{
					return "" + this.logLevel;
				}
				this.logLevel = setting.h();
			}
			else if (setting.e("CompressionLevel"))
			{
				if (setting.G())
				{
					return "" + this.compressionLevel;
				}
				this.compressionLevel = setting.h();
			}
			else if (setting.e("UseMemoryMode"))
			{
				if (setting.G())
				{
					return "" + this.useMemoryMode;
				}
				this.useMemoryMode = setting.f();
			}
			else if (setting.e("PublicKeyringFile"))
			{
				if (setting.G())
				{
					return this.publicKeyringFile.r();
				}
				this.publicKeyringFile.W(setting.n());
			}
			else if (setting.e("SecretKeyringFile"))
			{
				if (setting.G())
				{
					return this.secretKeyringFile.r();
				}
				this.secretKeyringFile.W(setting.n());
			}
			else if (setting.e("AutoSelectDSASignatureHashAlgorithm") || setting.e("EnsureValidDSASignatureHashAlgorithm"))
			{
				if (setting.G())
				{
					return "" + this.autoSelectDsaHash;
				}
				this.autoSelectDsaHash = setting.f();
			}
			else if (setting.e("PGPZipDir"))
			{
				if (setting.G())
				{
					return this.pgpZipDir.r();
				}
				this.pgpZipDir.W(setting.n());
			}
			else if (setting.e("ReadFromProgressEvent"))
			{
				if (setting.G())
				{
					return "" + this.readFromProgressEvent;
				}
				this.readFromProgressEvent = setting.f();
			}
			else if (setting.e("WriteToProgressEvent"))
			{
				if (setting.G())
				{
					return "" + this.writeToProgressEvent;
				}
				this.writeToProgressEvent = setting.f();
			}
			else if (setting.e("ProgressEventThreshold"))
			{
				if (setting.G())
				{
					return "" + this.progressEventThreshold;
				}
				this.progressEventThreshold = setting.h();
			}
			else if (setting.e("AllowEmptyInput"))
			{
				if (setting.G())
				{
					return "" + this.allowEmptyInput;
				}
				this.allowEmptyInput = setting.f();
			}
			else if (setting.e("UseFipsCompliantAlgorithms"))
			{
				if (setting.G())
				{
					return "" + ArmorUtil.i();
				}
				ArmorUtil.f(setting.f());
			}
			else if (setting.e("RecursiveDecryptMode"))
			{
				if (setting.G())
				{
					return "" + this.recursiveDecryptMode;
				}
				this.recursiveDecryptMode = setting.h();
			}
			else if (setting.e("SplitHeaders"))
			{
				if (setting.G())
				{
					return "" + this.splitHeaders;
				}
				this.splitHeaders = setting.f();
			}
			else if (setting.e("AllowOldPacketType"))
			{
				if (setting.G())
				{
					return "" + this.GetAllowOldPacketType();
				}
				this.SetAllowOldPacketType(setting.f());
			}
			else if (setting.e("ForceV3Signature"))
			{
				if (setting.G())
				{
					return "" + this.GetForceV3Signature();
				}
				this.SetForceV3Signature(setting.f());
			}
			else if (setting.e("RequireIntegrityProtectedPacket"))
			{
				if (setting.G())
				{
					return "" + this.GetRequireIntegrityProtected();
				}
				this.SetRequireIntegrityProtected(setting.f());
			}
			else if (setting.e("DeleteOutputFileOnError"))
			{
				if (setting.G())
				{
					return "" + this.deleteOutputFileOnError;
				}
				this.deleteOutputFileOnError = setting.f();
			}
			else if (setting.e("RequireEncryption"))
			{
				if (setting.G())
				{
					return "" + this.GetRequireEncryption();
				}
				this.SetRequireEncryption(setting.f());
			}
			else if (setting.e("RequireSignature"))
			{
				if (setting.G())
				{
					return "" + this.GetRequireSignature();
				}
				this.SetRequireSignature(setting.f());
			}
			else if (setting.e("Filename"))
			{
				if (setting.G())
				{
					return this.filename.r() ?? "";
				}
				this.filename.W(setting.n());
			}
			else if (setting.e("KeySelectionMethod"))
			{
				if (setting.G())
				{
					return "" + this.GetKeySelectionMethod();
				}
				this.SetKeySelectionMethod(setting.h());
			}
			else if (setting.e("UsePlatformAES"))
			{
				if (setting.G())
				{
					return "" + ArmorUtil.K();
				}
				ArmorUtil.s(setting.f());
			}
			else
			{
				return base.z(setting);
			}
			return "";
		}
		private void Execute(int operation)
		{
			PgpException error = null;
			if (this.currentOperation != 0)
			{
				throw new PgpException(129, ArmorUtil.GetErrorMessage(129));
			}
			try
			{
				this.currentOperation = operation;
				if (this.currentOperation != 0 && this.currentOperation != 1)
				{
					this.PrepareStreams();
				}
				switch (this.currentOperation)
				{
				case 0:
				case 1:
				{
					this.InitializeDefaults();
					break;
				}
				case 2:
				case 3:
				case 4:
				{
					this.LogInfo("Starting PGP message encoding");
					this.SelectAlgorithms();
					if (this.useMemoryMode)
					{
						this.EncodeInMemory();
					}
					else
					{
						this.EncodeStreaming();
					}
					this.LogInfo("Finished PGP message encoding");
					break;
				}
				case 5:
				case 6:
				case 7:
				case 8:
				{
					this.LogInfo("Starting PGP message decoding");
					if (this.recursiveDecryptMode == 2)
					{
						this.recursiveDecode = false;
					}
					else if (this.recursiveDecryptMode == 1)
					{
						this.recursiveDecode = true;
					}
					this.signatureVerified = false;
					this.messageDecrypted = false;
					if (this.useMemoryMode)
					{
						this.DecodeInMemory();
					}
					else
					{
						this.DecodeStreaming();
					}
					this.CheckRequirements(this.currentOperation);
					this.LogInfo("Finished PGP message decoding");
					break;
				}
				}
			}
			catch (PgpException ex)
			{
				error = ex;
			}
			finally
			{
				if (error != null)
				{
					this.ReportError(error.L(), error.A());
				}
				if (this.currentOperation != 0 && this.currentOperation != 1)
				{
					this.CloseStreams(error != null);
				}
				this.currentOperation = 0;
			}
			if (error != null)
			{
				throw error;
			}
		}
		private void InitializeDefaults()
		{
			this.currentOperation = 0;
			this.isDetachedSignature = false;
			this.isClearSigned = false;
			this.hashAlgorithmName.W("SHA256");
			this.passphrase.j();
			this.symmetricAlgorithmName.W("AES128");
			this.compressionName.W("zip");
			this.inputMessage.j();
			this.outputMessage.j();
			this.inputFile.j();
			this.outputFile.j();
			this.publicKeyringFile.W("pubring.gpg");
			this.secretKeyringFile.W("secring.gpg");
			this.selectedHash.j();
			this.selectedSymmetric.j();
			this.selectedCompression.j();
			this.pgpZipDir.j();
#if PGPZIP
			this.zipEngine.Finish();
#endif
			this.filename.j();
			this.armorOutput = false;
			this.overwrite = false;
			this.encryptionKeys.Clear();
			this.signingKeys.Clear();
			this.verificationKeys.Clear();
			this.messageHeaders.Clear();
			this.closeInput = false;
			this.closeOutput = false;
			this.logLevel = 1;
			this.requireValidSignature = true;
			this.compressionLevel = 4;
			this.totalBytes = (long)0;
			this.processedBytes = (long)0;
			this.bytesSinceLastProgress = (long)0;
			this.autoSelectDsaHash = true;
			this.modeFlags = 0;
			this.autoSelectCompression = false;
			this.autoSelectEncryption = false;
			this.autoSelectHash = false;
			this.readFromProgressEvent = false;
			this.writeToProgressEvent = false;
			this.inputEnded = false;
			this.allowEmptyInput = false;
			this.splitHeaders = true;
			this.useIntegrityProtection = true;
			this.signatureVerified = false;
			this.messageDecrypted = false;
		}
		private void PrepareStreams()
		{
			ByteBuffer2 message = new ByteBuffer2();
			this.totalBytes = (this.processedBytes = (long)0);
			this.bytesSinceLastProgress = (long)0;
			this.inputEnded = false;
			if (!this.writeToProgressEvent && this.outputStream == null && this.outputFile.C() > 0 && !this.overwrite && ArmorUtil.Eg(this.outputFile.r()))
			{
				throw new PgpException(135, "OutputFile already exists and Overwrite is False.");
			}
			if (this.pgpZipDir.C() > 0 && (this.currentOperation == 2 || this.currentOperation == 3 || this.currentOperation == 4))
			{
#if PGPZIP
				if (this.inputFile.C() > 0 && !this.overwrite && ArmorUtil.Eg(this.inputFile.r()))
				{
					throw new PgpException(135, "PGPZip temp file already exists and Overwrite is False.");
				}
				this.zipEngine.Finish();
				this.zipEngine.SetEnabled(this.overwrite);
				message.W("Starting to compress PGPZip files \"");
				message.L(this.pgpZipDir.r());
				message.L("\" to ");
				if (this.inputFile.C() > 0)
				{
					this.zipEngine.SetArchiveName(this.inputFile.r());
					message.L("\"");
					message.L(this.inputFile.r());
					message.L("\"");
				}
				else
				{
					this.inputMessage.j();
					this.zipEngine.SetSink(this.inputMessage);
					message.L("memory");
				}
				this.LogInfo(message.r());
				this.zipEngine.ProcessFileList(this.pgpZipDir.r());
				this.zipEngine.OnStart();
				this.LogInfo("Finished compressing PGPZip files");
#else
				throw new PgpException(112, "PGPZipDir is not supported: the PGPZip archive code is not part of this build.");
#endif
			}
			this.closeInput = this.closeOutput = false;
			if (this.readFromProgressEvent)
			{
				this.LogDetail("Starting to read data from Progress event");
				this.inputStream = new PgpReadStream(this);
				this.closeInput = true;
			}
			else if (this.inputStream == null)
			{
				if (this.inputFile.C() > 0)
				{
					try
					{
						this.LogInfo("Starting to read data from \"" + this.inputFile.r() + "\"");
						this.inputStream = new FileDataSource(this.inputFile.r());
					}
					catch (FileNotFoundException ex)
					{
						throw new PgpException(115, "An I/O exception has occurred: " + PgpException.b(ex));
					}
				}
				else
				{
					this.LogDetail("Starting to read data from InputMessage property");
					this.inputStream = new ByteDataSource(this.inputMessage.m());
				}
				this.closeInput = true;
			}
			else
			{
				this.LogDetail("Starting to read data from InputStream property");
				this.closeInput = this.closeInputStreamAfterProcess;
			}
			try
			{
				this.totalBytes = this.inputStream.Id();
			}
			catch (Exception)
			{
				this.totalBytes = (long)-1;
			}
			if (this.writeToProgressEvent)
			{
				this.LogDetail("Starting to write data to Progress event");
				this.outputStream = new PgpWriteStream(this);
				this.closeOutput = true;
			}
			else if (this.outputStream == null)
			{
				if (this.outputFile.C() > 0)
				{
					try
					{
						this.LogInfo("Starting to write data to \"" + this.outputFile.r() + "\"");
						this.outputStream = new FileContentStream(this.outputFile.r());
					}
					catch (FileNotFoundException ex)
					{
						throw new PgpException(116, "An I/O exception has occurred: " + PgpException.b(ex));
					}
				}
				else
				{
					this.LogDetail("Starting to write data to OutputMessage property");
					this.outputStream = new MemoryContentStream();
				}
				this.closeOutput = true;
			}
			else
			{
				this.LogDetail("Starting to write data to OutputStream property");
				this.closeOutput = this.closeOutputStreamAfterProcess;
			}
		}
		private void CloseStreams(bool failed)
		{
			ByteBuffer2 message = new ByteBuffer2();
			if (this.inputFile.C() > 0)
			{
				message.W("Finished reading data from file \"");
				message.L(this.inputFile.r());
				message.L("\"");
				this.LogInfo(message.r());
			}
			else
			{
				this.LogDetail("Finished reading data");
			}
			if (this.outputFile.C() > 0)
			{
				message.W("Finished writing data to file \"");
				message.L(this.outputFile.r());
				message.L("\"");
				this.LogInfo(message.r());
			}
			else
			{
				this.LogDetail("Finished writing data");
			}
			try
			{
				if (this.closeInput && this.inputStream != null)
				{
					this.LogDebug("Closing input stream");
					this.inputStream.IY();
					this.inputStream = null;
				}
				if (this.closeOutput && this.outputStream != null)
				{
					this.LogDebug("Closing output stream");
					if (this.outputStream is MemoryContentStream)
					{
						this.outputMessage.e(((MemoryContentStream)this.outputStream).G());
					}
					this.outputStream.IY();
					try
					{
						if (this.deleteOutputFileOnError && failed && !this.writeToProgressEvent && this.outputStream is FileContentStream && this.outputFile.C() > 0)
						{
							ArmorUtil.EV(this.outputFile.r());
						}
					}
					catch (Exception)
					{
					}
					this.outputStream = null;
				}
			}
			catch (IOException)
			{
				throw new PgpException(116, "Error writing data.");
			}
			if (this.pgpZipDir.C() > 0 && (this.currentOperation == 5 || this.currentOperation == 6 || this.currentOperation == 7))
			{
#if PGPZIP
				this.zipEngine.Finish();
				this.zipEngine.SetEnabled(this.overwrite);
				this.zipEngine.SetBaseDirectory(this.pgpZipDir.r());
				message.W("Starting to extract PGPZip files from ");
				if (this.outputFile.C() > 0)
				{
					this.zipEngine.SetArchiveName(this.outputFile.r());
					message.L("\"");
					message.L(this.outputFile.r());
					message.L("\"");
				}
				else
				{
					this.zipEngine.MM(this.outputMessage.m());
					message.L("memory");
				}
				message.L(" to \"");
				message.L(this.pgpZipDir.r());
				message.L("\"");
				bool prepared = false;
				try
				{
					this.zipEngine.OnPrepare();
					prepared = true;
				}
				catch (PgpException)
				{
					throw;
				}
				if (prepared)
				{
					this.LogInfo(message.r());
					((ArchiveEngine)this.zipEngine).GetArchiveName();
					this.LogInfo("Finished extracting PGPZip files");
				}
#else
				throw new PgpException(112, "PGPZipDir is not supported: the PGPZip archive code is not part of this build.");
#endif
			}
		}
		private void SelectAlgorithms()
		{
			this.selectedHash.LP(this.hashAlgorithmName);
			this.selectedCompression.LP(this.compressionName);
			this.selectedSymmetric.LP(this.symmetricAlgorithmName);
			ByteBuffer2 message = new ByteBuffer2();
			byte compression = ArmorUtil.ParseCompressionAlgorithm(this.GetDefaultCompressionName());
			bool signing = this.currentOperation == 3 || this.currentOperation == 4;
			bool encrypting = this.currentOperation == 2 || this.currentOperation == 4;
			if (encrypting && ArmorUtil.ParseSymmetricAlgorithm(this.GetDefaultSymmetricName()) == 0)
			{
				encrypting = false;
			}
			if (signing && (this.autoSelectDsaHash || this.autoSelectHash || this.autoSelectCompression))
			{
				byte hash = 0;
				bool found = false;
				PacketList keys = this.signingKeys;
				for (int i = 0; i < keys.r(); i++)
				{
					PgpKey key = (PgpKey)keys.W(i);
					if (!key.HasSecretKeyPart())
					{
						continue;
					}
					found = true;
					if (this.autoSelectHash)
					{
						message.j();
						key.WriteSubkeyData(message);
						hash = (byte)message.Lv(0);
					}
					if (!encrypting && this.autoSelectCompression)
					{
						message.j();
						key.WriteHeaders(message);
						compression = (byte)message.Lv(0);
					}
					if (this.autoSelectDsaHash)
					{
						if (hash == 0)
						{
							hash = ArmorUtil.ParseHashAlgorithm(this.GetHashAlgorithmName());
						}
						hash = ArmorUtil.o(key.GetFingerprint(), key.GetKeyCreationTime(), hash);
					}
				}
				if ((this.autoSelectDsaHash || this.autoSelectHash) && found)
				{
					this.selectedHash.W(ArmorUtil.GetHashAlgorithmName(hash));
					message.W("Automatically selected signature hash algorithm: \"");
					message.L(this.selectedHash.r());
					message.L("\"");
					this.LogInfo(message.r());
				}
			}
			if (encrypting)
			{
				byte symmetric = 0;
				PacketList keys = this.encryptionKeys;
				for (int i = 0; i < keys.r(); i++)
				{
					PgpKey key = (PgpKey)keys.W(i);
					if (!key.HasPublicKeyPart() && !key.HasSecretKeyPart())
					{
						continue;
					}
					if (this.autoSelectEncryption)
					{
						message.j();
						key.WriteKeyMaterial(message);
						symmetric = (byte)message.Lv(0);
					}
					if (this.autoSelectCompression)
					{
						message.j();
						key.WriteHeaders(message);
						compression = (byte)message.Lv(0);
					}
					if (this.allowOldPacketType)
					{
						if (key.GetSubkeyCount() == 0)
						{
							this.useIntegrityProtection = false;
						}
					}
				}
				if (this.autoSelectEncryption)
				{
					this.selectedSymmetric.W(ArmorUtil.GetSymmetricAlgorithmName(symmetric));
					message.W("Automatically selected encryption algorithm: \"");
					message.L(this.selectedSymmetric.r());
					message.L("\"");
					this.LogInfo(message.r());
				}
			}
			if (this.autoSelectCompression)
			{
				this.selectedCompression.W(ArmorUtil.GetCompressionName(compression));
				message.W("Automatically selected compression method: \"");
				message.L(this.selectedCompression.r());
				message.L("\"");
				this.LogInfo(message.r());
			}
		}
		private void DecodeStreaming()
		{
			bool detached = false;
			bool clearSigned = false;
			ArmorStream armor = new ArmorStream();
			this.messageHeaders.Clear();
			if (this.detachedSignatureData != null && this.detachedSignatureData.C() > 0 && (this.currentOperation == 6 || this.currentOperation == 7))
			{
				detached = true;
				this.LogInfo("Detached signature specified.");
				if (ArmorUtil.Eg(this.detachedSignatureData.r()))
				{
					ByteBuffer2 message = new ByteBuffer2();
					message.W("Read deatched signature data from: \"");
					message.L(this.detachedSignatureData.r(), this.detachedSignatureData.C());
					message.L("\"");
					this.LogInfo(message.r());
					message.j();
					ArmorUtil.K(this.detachedSignatureData.r(), message);
					this.detachedSignatureData.LP(message);
				}
				this.LogDetail("Checking if detached signature is ASCII armored or not");
				if (ArmorUtil.EC(this.detachedSignatureData.m()[0]))
				{
					this.LogDetail("Detached signature is ASCII armored, starting to decode");
					armor.ParseArmor(this.detachedSignatureData, false);
					this.LogDetail("ASCII armored decoding complete");
					if (armor.GetArmorType() != 5)
					{
						throw new PgpException(119, "Not a signature message.");
					}
					this.VerifyDetached(armor.GetBinaryData(), armor.GetBinaryLength());
				}
				else
				{
					this.LogDetail("Detached signature is not ASCII armored");
					this.VerifyDetached(this.detachedSignatureData.m(), this.detachedSignatureData.C());
				}
				this.detachedSignatureData.j();
			}
			else
			{
				armor.SetProgressListener(this);
				armor.ReadArmor(this.inputStream, this.allowEmptyInput);
			}
			if (armor.GetArmorType() != 99)
			{
				this.LogDetail("Starting to read message headers");
				for (int i = 0; i < armor.GetHeaderCount(); i++)
				{
					this.messageHeaders.Add(new HeaderEntry(armor.GetHeaderName(i), armor.GetHeaderValue(i)));
				}
				this.LogDetail("Finished reading message headers");
			}
			if (this.recursiveDecryptMode == 0)
			{
				this.recursiveDecode = false;
				int count = armor.GetHeaderCount();
				for (int i = 0; i < count; i++)
				{
					ByteBuffer2 value = new ByteBuffer2();
					value.W(armor.GetHeaderValue(i));
					if (value.Lc("PGP Command Line") >= 0)
					{
						this.recursiveDecode = true;
						this.LogDetail("Found special version header, will recursive decode the message.");
						break;
					}
				}
			}
			if (!detached)
			{
				if (armor.GetArmorType() != 99)
				{
					this.LogDetail("Message is ASCII armored, starting to decode");
					if (armor.GetArmorType() == 6)
					{
						clearSigned = true;
						this.DecodeClearSigned(armor);
					}
					else if (armor.GetArmorType() == 5)
					{
						this.LogInfo("Warning: Not a signed message.");
					}
				}
			}
			if (!detached && !clearSigned)
			{
				Worker state = new Worker();
				this.LogInfo("Starting to read packets");
				this.DecodePacketStream((IArmorReader)armor, this.currentOperation == 8, this.currentOperation == 5 || this.currentOperation == 7, this.currentOperation == 6 || this.currentOperation == 7, state);
				this.LogInfo("Finished reading packets");
			}
		}
		private void DecodePacketStream(IArmorReader source, bool infoOnly, bool decrypt, bool verify, Worker state)
		{
			int mode = 0;
			PacketList packets = new PacketList();
			PacketList signatures = new PacketList();
			byte[] buffer = new byte[131072];
			int count = 0;
			while (true)
			{
				count = packets.r();
				this.LogDetail("Reading next packet");
				PacketCodec.ReadPacketsFromStream(source, packets);
				if (packets.r() <= count)
				{
					this.LogDetail("No more packets");
					break;
				}
				PgpPacketBase packet = (PgpPacketBase)packets.W(count);
				this.LogPacket(packet);
				int tag = packet.GetTag();
				if (mode == 0)
				{
					if (tag == 1 || tag == 3 || tag == 9 || tag == 18)
					{
						mode = 1;
						this.LogInfo("Found encrypted packet");
					}
					else if (tag == 2)
					{
						mode = 2;
						this.LogInfo("Found signed packet");
					}
					else if (tag == 4)
					{
						mode = 5;
						this.LogInfo("Found one-pass signature packet");
					}
					else if (tag == 8)
					{
						mode = 3;
						this.LogInfo("Found compressed packet");
					}
					else if (tag == 11)
					{
						mode = 4;
						this.LogInfo("Found literal packet");
					}
					else if (tag == 10)
					{
						this.LogInfo("Skip marker packet");
					}
					else
					{
						throw new PgpException(123, "Unknown PGP message type");
					}
				}
				switch (mode)
				{
				case 1:
				{
					ByteBuffer2 keyId = new ByteBuffer2();
					if (tag == 1)
					{
						PublicKeyEncryptedSessionPacket session = (PublicKeyEncryptedSessionPacket)packet;
						keyId.j();
						ArmorUtil.L(session.IsReady(), 8, keyId);
						this.OnRecipientFound(keyId.r(), ArmorUtil.GetPublicKeyAlgorithmName(session.MarkIdle()));
					}
					else if (tag == 9 || tag == 18)
					{
						if (infoOnly)
						{
							return;
						}
						this.DecryptEncryptedPacket(packet, packets, infoOnly, decrypt, verify, state);
					}
					break;
				}
				case 2:
				case 4:
				{
					if (tag == 11)
					{
						this.LogInfo("Starting to output message");
						LiteralDataPacket literal = (LiteralDataPacket)packet;
						if (this.recursiveDecode)
						{
							try
							{
								this.LogInfo("trying to recursive decode.");
								Worker nested = new Worker();
								this.DecodePacketStream((IArmorReader)literal, infoOnly, decrypt, verify, nested);
							}
							catch (Exception)
							{
								this.LogInfo("Rrecursive decode fail, rolling back.");
								literal.ResetReadPosition();
							}
						}
						try
						{
							int read = 0;
							do
							{
								read = literal.ReadBytes(buffer, 131072);
								if (read > 0)
								{
									if (verify)
									{
										if (state.Pending.r() <= 0)
										{
											for (int i = 0; i < 7; i++)
											{
												state.Journal.j(AlgorithmTables.PreferredCiphers[i]);
												HashAlgorithm hash = ArmorUtil.o((int)AlgorithmTables.PreferredCiphers[i]);
												state.Pending.Add(hash);
											}
										}
										try
										{
											for (int i = 0; i < state.Pending.r(); i++)
											{
												HashAlgorithm hash = (HashAlgorithm)state.Pending.W(i);
												ArmorUtil.D(hash, buffer, 0, read);
											}
										}
										catch (CryptographicException ex)
										{
											throw new PgpException(ex);
										}
									}
									this.outputStream.B(buffer, 0, read);
								}
							}
							while (read >= 0);
						}
						catch (IOException ex)
						{
							throw new PgpException(ex, 116, "Error writing data.");
						}
						this.filename.W(literal.IsReady());
						this.LogInfo("Finished outputting message");
						for (int i = 0; i < signatures.r(); i++)
						{
							this.LogInfo("Starting to verify message");
							SignaturePacket signature = (SignaturePacket)signatures.W(i);
							this.VerifyWithHashes(signature, state.Journal, state.Pending);
							this.LogInfo("Finished verifying message");
						}
						signatures.Clear();
					}
					else if (tag == 2)
					{
						if (verify)
						{
							if (state.Index <= 0)
							{
								SignaturePacket signature = (SignaturePacket)packet;
								int hashAlgorithm = signature.IsCritical();
								signatures.Add(packet);
								state.Journal.j((byte)(hashAlgorithm & 255));
								HashAlgorithm hash = ArmorUtil.o(hashAlgorithm);
								state.Pending.Add(hash);
							}
							else
							{
								this.LogInfo("Starting to verify message");
								state.Index--;
								this.VerifyWithHashes((SignaturePacket)packet, state.Journal, state.Pending);
								this.LogInfo("Finished verifying message");
							}
						}
						else
						{
							this.ReportError(119, "A signature was detected, but not verified.");
						}
					}
					break;
				}
				case 3:
				{
					if (tag == 8)
					{
						this.LogInfo("Starting to decompress message");
						this.DecodePacketStream((IArmorReader)packet, infoOnly, decrypt, verify, state);
						this.LogInfo("Finished decompressing message");
					}
					break;
				}
				case 5:
				{
					this.LogInfo("Found One-pass signature, starting to compute hash");
					if (verify)
					{
						state.Index++;
						OnePassSignaturePacket onePass = (OnePassSignaturePacket)packet;
						state.Journal.j((byte)(onePass.MarkBodyReady() & 255));
						HashAlgorithm hash = ArmorUtil.o(onePass.MarkBodyReady());
						state.Pending.Add(hash);
					}
					mode = 0;
					break;
				}
				}
			}
			if (state.Index > 0 || signatures.r() > 0)
			{
				throw new PgpException(134, "Unsupported signature structure.");
			}
		}
		private void DecryptEncryptedPacket(PgpPacketBase encrypted, PacketList packets, bool infoOnly, bool decrypt, bool verify, Worker state)
		{
			ByteBuffer2 keyId = new ByteBuffer2();
			ByteBuffer2 sessionKey = new ByteBuffer2();
			byte algorithm = 0;
			for (int i = 0; sessionKey.C() <= 0 && i < packets.r(); i++)
			{
				PgpPacketBase packet = (PgpPacketBase)packets.W(i);
				if (packet.GetTag() == 1)
				{
					PublicKeyEncryptedSessionPacket session = (PublicKeyEncryptedSessionPacket)packet;
					keyId.j();
					ArmorUtil.L(session.IsReady(), 8, keyId);
					PgpKey key = this.FindDecryptionKey(keyId.r(), false);
					if (key != null)
					{
						key.SetPassphraseProvider(this);
						key.ApplyCertification(session);
						sessionKey.X(session.IsCritical(), session.GetSessionKeyLength());
						algorithm = session.Complete();
					}
				}
				else if (packet.GetTag() == 3)
				{
					if (!ArmorUtil.IsNullOrEmpty(this.GetRecipientKeyId()))
					{
						SymmetricKeyEncryptedSessionKeyPacket symmetricSession = (SymmetricKeyEncryptedSessionKeyPacket)packet;
						symmetricSession.Decrypt(this.GetRecipientKeyId(), sessionKey);
						algorithm = symmetricSession.IsSubpacket();
					}
				}
			}
			ByteBuffer2 message = new ByteBuffer2();
			message.W("Symmetric algorithm is: ");
			message.L(ArmorUtil.GetSymmetricAlgorithmName(algorithm));
			this.LogInfo(message.r());
			for (int i = 0; sessionKey.C() <= 0 && i < packets.r(); i++)
			{
				PgpPacketBase packet = (PgpPacketBase)packets.W(i);
				if (packet.GetTag() == 1)
				{
					PublicKeyEncryptedSessionPacket session = (PublicKeyEncryptedSessionPacket)packet;
					keyId.j();
					ArmorUtil.L(session.IsReady(), 8, keyId);
					PgpKey key = this.FindDecryptionKey(keyId.r(), true);
					if (key != null)
					{
						key.SetPassphraseProvider(this);
						key.ApplyCertification(session);
						sessionKey.X(session.IsCritical(), session.GetSessionKeyLength());
						algorithm = session.Complete();
					}
				}
			}
			if (sessionKey.C() <= 0)
			{
				throw new PgpException(130, "The required decryption key was not specified.");
			}
			if (!ArmorUtil.K(AlgorithmTables.PreferredHashes, 8, algorithm))
			{
				ByteBuffer2 error = new ByteBuffer2();
				error.W("Unsupported symmetric algorithm: ");
				error.L(ArmorUtil.GetSymmetricAlgorithmName(algorithm));
				error.L(".");
				throw new PgpException(125, error.r());
			}
			this.LogDetail("Decrypted packets:");
			if (encrypted.GetTag() == 9)
			{
				if (this.requireIntegrityProtected)
				{
					throw new PgpException(146, "Found data that is not encrypted with Symmetrically Encrypted Integrity Protected Data packet.");
				}
				SymmetricDataPacket data = (SymmetricDataPacket)encrypted;
				data.StartDecryption(sessionKey.m(), sessionKey.C(), algorithm);
				this.DecodePacketStream((IArmorReader)data, infoOnly, decrypt, verify, state);
			}
			else if (encrypted.GetTag() == 18)
			{
				IntegrityProtectedDataPacket data = (IntegrityProtectedDataPacket)encrypted;
				data.InitDecryptor(sessionKey.m(), sessionKey.C(), algorithm);
				this.DecodePacketStream((IArmorReader)data, infoOnly, decrypt, verify, state);
				data.GetLength();
			}
			this.messageDecrypted = true;
		}
		private void DecodeClearSigned(ArmorStream armor)
		{
			ByteBuffer2 message = new ByteBuffer2();
			ByteBuffer2 hashNames = new ByteBuffer2();
			hashNames.W(armor.GetHashLines());
			PacketList hashes = new PacketList();
			ByteBuffer2 hashIds = new ByteBuffer2();
			if (hashNames.C() > 0)
			{
				int end = 0;
				int start = 0;
				ByteBuffer2 name = new ByteBuffer2();
				do
				{
					start = end;
					end = hashNames.W(",", start);
					end = ((end < 0) ? hashNames.C() : end);
					name.S(hashNames.Lk(start), end - start);
					name.q();
					hashIds.j(ArmorUtil.ParseHashAlgorithm(name.r()));
					HashAlgorithm hash = ArmorUtil.o((int)ArmorUtil.ParseHashAlgorithm(name.r()));
					hashes.Add(hash);
					end++;
				}
				while (end <= hashNames.C());
			}
			else
			{
				for (int i = 0; i < 7; i++)
				{
					hashIds.j(AlgorithmTables.PreferredCiphers[i]);
					HashAlgorithm hash = ArmorUtil.o((int)AlgorithmTables.PreferredCiphers[i]);
					hashes.Add(hash);
				}
			}
			byte[] buffer = new byte[131072];
			ByteBuffer2 line = new ByteBuffer2();
			ByteBuffer2 pending = new ByteBuffer2();
			int read = 0;
			do
			{
				try
				{
					read = armor.ReadBuffer(buffer, 131072, true);
					if (read > 0)
					{
						line.j();
						ArmorUtil.f(buffer, read, false, line, pending);
						for (int i = 0; i < hashes.r(); i++)
						{
							HashAlgorithm hash = (HashAlgorithm)hashes.W(i);
							ArmorUtil.D(hash, line.m(), 0, line.C());
						}
						this.outputStream.B(buffer, 0, read);
					}
					else
					{
						ByteBuffer2 tail = new ByteBuffer2();
						ArmorUtil.A(pending, tail);
						if (tail.C() > 0)
						{
							for (int i = 0; i < hashes.r(); i++)
							{
								HashAlgorithm hash = (HashAlgorithm)hashes.W(i);
								ArmorUtil.t(hash, tail.m(), tail.C());
							}
						}
					}
				}
				catch (IOException ex)
				{
					throw new PgpException(ex, 116, "Error writing data.");
				}
				catch (CryptographicException ex)
				{
					throw new PgpException(ex);
				}
			}
			while (read >= 0);
			ByteBuffer2 signatureData = new ByteBuffer2();
			do
			{
				read = armor.ReadBuffer(buffer, 131072, false);
				if (read > 0)
				{
					signatureData.k(buffer, read);
				}
			}
			while (read >= 0);
			PacketList packets = new PacketList();
			PacketCodec.ReadPackets(packets, signatureData.m(), signatureData.C());
			message.W("Packets in clear signature: count = ");
			message.f(packets.r());
			this.LogDetail(message.r());
			this.LogPackets(packets);
			for (int i = 0; i < packets.r(); i++)
			{
				PgpPacketBase packet = (PgpPacketBase)packets.W(i);
				if (packet.GetTag() == 2)
				{
					this.VerifyWithHashes((SignaturePacket)packet, hashIds, hashes);
				}
			}
		}
		private void CheckSignature(SignaturePacket signature, HashAlgorithm hash)
		{
			ByteBuffer2 keyId = new ByteBuffer2();
			ArmorUtil.L(signature.GetIssuerKeyId(), 8, keyId);
			this.OnSignatureFound(keyId.r(), ArmorUtil.GetHashAlgorithmName(signature.IsCritical()), ArmorUtil.GetPublicKeyAlgorithmName(signature.Complete()));
			int status = 2;
			PgpKey key = this.FindVerificationKey(keyId.r());
			if (key != null)
			{
				bool valid = key.VerifySignature(signature, keyId.r(), hash);
				status = (valid ? 0 : 1);
				if (valid && key.GetOrCreatePublicKey().o(keyId.r()))
				{
					status = 3;
				}
			}
			if (this.requireValidSignature)
			{
				if (status == 2)
				{
					throw new PgpException(114, "The required signer key could not be found.");
				}
				if (status == 1)
				{
					throw new PgpException(119, "The signature could not be verified.");
				}
			}
			this.ReportSignatureResult(keyId.r(), status);
		}
		private void VerifyDetached(byte[] data, int length)
		{
			PacketList packets = new PacketList();
			ByteBuffer2 message = new ByteBuffer2();
			PacketCodec.ReadPackets(packets, data, length);
			message.W("Packets in detached signature: count = ");
			message.f(packets.r());
			this.LogDetail(message.r());
			this.LogPackets(packets);
			PacketList hashes = new PacketList();
			for (int i = 0; i < packets.r(); i++)
			{
				PgpPacketBase packet = (PgpPacketBase)packets.W(i);
				if (packet.GetTag() == 2)
				{
					SignaturePacket signature = (SignaturePacket)packet;
					HashAlgorithm hash = ArmorUtil.o(signature.IsCritical());
					hashes.Add(hash);
				}
			}
			try
			{
				byte[] buffer = new byte[131072];
				bool hasData = false;
				int read = 0;
				while ((read = this.inputStream.IN(buffer)) > 0)
				{
					hasData = true;
					for (int i = 0; i < hashes.r(); i++)
					{
						HashAlgorithm hash = (HashAlgorithm)hashes.W(i);
						ArmorUtil.D(hash, buffer, 0, read);
					}
					this.outputStream.B(buffer, 0, read);
					this.ReportBytes(read);
				}
				if (!this.allowEmptyInput && !hasData)
				{
					throw new PgpException(141, ArmorUtil.GetErrorMessage(141));
				}
			}
			catch (IOException ex)
			{
				throw new PgpException(115, "An I/O exception has occurred: " + PgpException.b(ex));
			}
			catch (CryptographicException ex)
			{
				throw new PgpException(ex);
			}
			int index = 0;
			for (int i = 0; i < packets.r(); i++)
			{
				PgpPacketBase packet = (PgpPacketBase)packets.W(i);
				if (packet.GetTag() == 2)
				{
					SignaturePacket signature = (SignaturePacket)packet;
					HashAlgorithm hash = (HashAlgorithm)hashes.W(index++);
					this.CheckSignature(signature, hash);
				}
			}
		}
		private void DecodeInMemory()
		{
			ByteBuffer2 data = new ByteBuffer2();
			bool detached = false;
			if (this.detachedSignatureData != null && this.detachedSignatureData.C() > 0 && (this.currentOperation == 6 || this.currentOperation == 7))
			{
				detached = true;
				this.LogInfo("Detached signature specified, starting to verify detached signature");
				if (ArmorUtil.Eg(this.detachedSignatureData.r()))
				{
					ByteBuffer2 message = new ByteBuffer2();
					message.W("Read deatched signature data from: \"");
					message.L(this.detachedSignatureData.r(), this.detachedSignatureData.C());
					message.L("\"");
					this.LogInfo(message.r());
					message.j();
					ArmorUtil.K(this.detachedSignatureData.r(), message);
					this.detachedSignatureData.LP(message);
				}
				data.LP(this.detachedSignatureData);
				this.detachedSignatureData.j();
			}
			else
			{
				ReadAll(this.inputStream, data);
				if (!this.allowEmptyInput && data.C() <= 0)
				{
					throw new PgpException(141, ArmorUtil.GetErrorMessage(141));
				}
			}
			if (data.C() <= 0)
			{
				return;
			}
			this.messageHeaders.Clear();
			if (ArmorUtil.EC(data.m()[0]))
			{
				ArmorStream armor = new ArmorStream();
				this.LogInfo("Message is ASCII armored, starting to decode ASCII armor");
				armor.ParseArmor(data, false);
				data.X(armor.GetBinaryData(), armor.GetBinaryLength());
				for (int i = 0; i < armor.GetHeaderCount(); i++)
				{
					this.messageHeaders.Add(new HeaderEntry(armor.GetHeaderName(i), armor.GetHeaderValue(i)));
				}
				if (armor.GetArmorType() == 6)
				{
					this.VerifyClearSigned(armor.GetTextLines(), armor.GetBinaryData(), armor.GetBinaryLength());
					return;
				}
				if (armor.GetArmorType() == 5)
				{
					if (detached)
					{
						this.VerifyDetached(armor.GetBinaryData(), armor.GetBinaryLength());
						return;
					}
					this.LogInfo("Warning: Not a signed message.");
				}
				if (this.recursiveDecryptMode == 0)
				{
					this.recursiveDecode = false;
					int count = armor.GetHeaderCount();
					for (int i = 0; i < count; i++)
					{
						ByteBuffer2 value = new ByteBuffer2();
						value.W(armor.GetHeaderValue(i));
						if (value.Lc("PGP Command Line") >= 0)
						{
							this.recursiveDecode = true;
							this.LogDetail("Found special Version header, will recursive decode the message.");
							break;
						}
					}
				}
			}
			else if (detached)
			{
				this.VerifyDetached(data.m(), data.C());
			}
			PacketList packets = new PacketList();
			PacketCodec.ReadPackets(packets, data.m(), data.C());
			this.LogInfo("Starting to decode packets");
			this.LogPackets(packets);
			this.DecodePacketList(packets, this.currentOperation == 8, this.currentOperation == 5 || this.currentOperation == 7, this.currentOperation == 6 || this.currentOperation == 7);
			this.LogInfo("Finished decoding packets");
		}
		private void DecodePacketList(PacketList packets, bool infoOnly, bool decrypt, bool verify)
		{
			if (packets == null || packets.r() <= 0)
			{
				return;
			}
			int mode = 0;
			int start = 0;
			ByteBuffer2 message = new ByteBuffer2();
			for (int i = 0; i <= packets.r(); i++)
			{
				PgpPacketBase packet = ((i < packets.r()) ? ((PgpPacketBase)packets.W(i)) : null);
				switch (mode)
				{
				case 0:
				{
					if (packet == null)
					{
						return;
					}
					int tag = packet.GetTag();
					if (tag == 1 || tag == 3 || tag == 9 || tag == 18)
					{
						mode = 1;
						this.LogInfo("Found encrypted packet");
					}
					else if (tag == 2 || tag == 4)
					{
						mode = 2;
						this.LogInfo("Found signed packet");
					}
					else if (tag == 8)
					{
						mode = 3;
						this.LogInfo("Found compressed packet");
					}
					else if (tag == 11)
					{
						mode = 4;
						this.LogInfo("Found literal packet");
					}
					else if (tag == 10)
					{
						this.LogInfo("Skip marker packet");
					}
					else
					{
						throw new PgpException(123, "Unknown PGP message type");
					}
					if (mode != 0)
					{
						start = i;
						i--;
					}
					break;
				}
				case 1:
				{
					if (packet != null && (packet.GetTag() == 1 || packet.GetTag() == 3 || packet.GetTag() == 9 || packet.GetTag() == 18))
					{
						break;
					}
					if (infoOnly || decrypt)
					{
						PacketList decrypted = new PacketList();
						this.LogInfo("Starting to decrypt message");
						this.DecryptPacketRange(packets, start, i, infoOnly, decrypted);
						while (i > start)
						{
							packets.n(start);
							i--;
						}
						for (int j = 0; j < decrypted.r(); j++)
						{
							packets.M(decrypted.W(j), i + j);
						}
						this.LogInfo("Finished decrypting message");
					}
					mode = 0;
					i--;
					break;
				}
				case 2:
				{
					if (packet == null)
					{
						break;
					}
					this.LogInfo("Starting to verify message");
					if (packet.GetTag() == 4)
					{
						if (verify)
						{
							LiteralDataPacket literal = null;
							int depth = 0;
							int j = i;
							for (; j < packets.r(); j++)
							{
								PgpPacketBase next = (PgpPacketBase)packets.W(j);
								if (next.GetTag() == 4)
								{
									depth++;
								}
								else if (next.GetTag() == 11)
								{
									literal = (LiteralDataPacket)next;
								}
								else if (next.GetTag() == 2)
								{
									depth--;
									if (depth == 0)
									{
										break;
									}
								}
							}
							if (literal == null || j >= packets.r())
							{
								throw new PgpException(134, "Unsupported signature structure.");
							}
							this.VerifyLiteral((SignaturePacket)packets.W(j), literal);
							packets.n(j);
							packets.n(i);
							mode = 0;
							i--;
						}
					}
					else if (packet.GetTag() == 2)
					{
						if (verify)
						{
							if (i + 1 < packets.r())
							{
								PgpPacketBase next = (PgpPacketBase)packets.W(i + 1);
								if (next.GetTag() == 11)
								{
									this.VerifyLiteral((SignaturePacket)packet, (LiteralDataPacket)next);
									packets.n(i);
									mode = 0;
									i--;
								}
							}
						}
						else
						{
							this.ReportError(119, "A signature was detected, but not verified.");
						}
					}
					this.LogInfo("Finished verifying message");
					break;
				}
				case 3:
				{
					if (packet == null || packet.GetTag() != 8)
					{
						break;
					}
					PacketList inner = new PacketList();
					ByteBuffer2 data = new ByteBuffer2();
					this.LogInfo("Starting to decompress message");
					((CompressedDataPacket)packet).Decompress(data);
					PacketCodec.ReadPackets(inner, data.m(), data.C());
					message.W("Decompressed packets: count = ");
					message.f(inner.r());
					this.LogDetail(message.r());
					this.LogPackets(inner);
					packets.n(i);
					for (int j = 0; j < inner.r(); j++)
					{
						packets.M(inner.W(j), i + j);
					}
					mode = 0;
					i--;
					this.LogInfo("Finished decompressing message");
					break;
				}
				case 4:
				{
					if (packet == null || packet.GetTag() != 11)
					{
						break;
					}
					this.LogInfo("Starting to output message");
					LiteralDataPacket literal = (LiteralDataPacket)packet;
					if (this.recursiveDecode)
					{
						bool decoded = false;
						try
						{
							this.LogInfo("trying to recursive decode.");
							PacketList inner = new PacketList();
							PacketCodec.ReadPackets(inner, literal.ResetReadPos(), literal.StartBody());
							this.LogInfo("Starting to decode packets");
							this.LogPackets(packets);
							this.DecodePacketList(inner, infoOnly, decrypt, verify);
							decoded = true;
						}
						catch (Exception)
						{
							this.LogInfo("Rrecursive decode finished.");
						}
						if (decoded)
						{
							break;
						}
					}
					try
					{
						this.outputStream.B(literal.ResetReadPos(), 0, literal.StartBody());
					}
					catch (IOException ex)
					{
						throw new PgpException(ex, 116, "Error writing data.");
					}
					this.filename.W(literal.IsReady());
					this.LogInfo("Finished outputing message");
					break;
				}
				}
			}
		}
		private void VerifyWithHashes(SignaturePacket signature, ByteBuffer2 hashIds, PacketList hashes)
		{
			for (int i = 0; i < hashIds.C(); i++)
			{
				if (signature.IsCritical() == (hashIds.Lv(i) & 255))
				{
					HashAlgorithm hash = (HashAlgorithm)hashes.W(i);
					HashAlgorithm copy = ArmorUtil.i(hash);
					this.CheckSignature(signature, copy);
					return;
				}
			}
			throw new PgpException(119, "Cannot find hash value.");
		}
		private void VerifyLiteral(SignaturePacket signature, LiteralDataPacket literal)
		{
			HashAlgorithm hash = ArmorUtil.o(signature.IsCritical());
			try
			{
				ArmorUtil.t(hash, literal.ResetReadPos(), literal.StartBody());
			}
			catch (CryptographicException ex)
			{
				throw new PgpException(ex);
			}
			this.CheckSignature(signature, hash);
		}
		private void VerifyClearSigned(string text, byte[] data, int length)
		{
			ByteBuffer2 textData = new ByteBuffer2();
			ByteBuffer2 message = new ByteBuffer2();
			ArmorUtil.EU(textData, text);
			try
			{
				this.outputStream.B(textData.m(), 0, textData.C());
			}
			catch (IOException ex)
			{
				throw new PgpException(ex, 116, "Error writing data.");
			}
			PacketList packets = new PacketList();
			PacketCodec.ReadPackets(packets, data, length);
			message.W("Packets in clear signature: count = ");
			message.f(packets.r());
			this.LogDetail(message.r());
			this.LogPackets(packets);
			ByteBuffer2 canonical = new ByteBuffer2();
			LiteralDataPacket literal = new LiteralDataPacket();
			ArmorUtil.A(textData, canonical);
			literal.Append(canonical.m(), canonical.C());
			literal.SetFormat(116);
			for (int i = 0; i < packets.r(); i++)
			{
				PgpPacketBase packet = (PgpPacketBase)packets.W(i);
				if (packet.GetTag() == 2)
				{
					this.VerifyLiteral((SignaturePacket)packet, literal);
				}
			}
		}
		private void DecryptPacketRange(PacketList packets, int start, int end, bool infoOnly, PacketList output)
		{
			ByteBuffer2 keyId = new ByteBuffer2();
			for (int i = start; i < end; i++)
			{
				PgpPacketBase packet = (PgpPacketBase)packets.W(i);
				if (packet.GetTag() == 1)
				{
					PublicKeyEncryptedSessionPacket session = (PublicKeyEncryptedSessionPacket)packet;
					keyId.j();
					ArmorUtil.L(session.IsReady(), 8, keyId);
					this.OnRecipientFound(keyId.r(), ArmorUtil.GetPublicKeyAlgorithmName(session.MarkIdle()));
				}
			}
			if (infoOnly)
			{
				return;
			}
			ByteBuffer2 sessionKey = new ByteBuffer2();
			byte algorithm = 0;
			for (int i = start; sessionKey.C() <= 0 && i < end; i++)
			{
				PgpPacketBase packet = (PgpPacketBase)packets.W(i);
				if (packet.GetTag() == 1)
				{
					PublicKeyEncryptedSessionPacket session = (PublicKeyEncryptedSessionPacket)packet;
					keyId.j();
					ArmorUtil.L(session.IsReady(), 8, keyId);
					PgpKey key = this.FindDecryptionKey(keyId.r(), false);
					if (key != null)
					{
						key.SetPassphraseProvider(this);
						key.ApplyCertification(session);
						sessionKey.X(session.IsCritical(), session.GetSessionKeyLength());
						algorithm = session.Complete();
					}
				}
				else if (packet.GetTag() == 3)
				{
					if (!ArmorUtil.IsNullOrEmpty(this.GetRecipientKeyId()))
					{
						SymmetricKeyEncryptedSessionKeyPacket symmetricSession = (SymmetricKeyEncryptedSessionKeyPacket)packet;
						symmetricSession.Decrypt(this.GetRecipientKeyId(), sessionKey);
						algorithm = symmetricSession.IsSubpacket();
					}
				}
			}
			ByteBuffer2 message = new ByteBuffer2();
			message.W("Symmetric algorithm is: ");
			message.L(ArmorUtil.GetSymmetricAlgorithmName(algorithm));
			this.LogInfo(message.r());
			for (int i = start; sessionKey.C() <= 0 && i < end; i++)
			{
				PgpPacketBase packet = (PgpPacketBase)packets.W(i);
				if (packet.GetTag() == 1)
				{
					PublicKeyEncryptedSessionPacket session = (PublicKeyEncryptedSessionPacket)packet;
					keyId.j();
					ArmorUtil.L(session.IsReady(), 8, keyId);
					PgpKey key = this.FindDecryptionKey(keyId.r(), true);
					if (key != null)
					{
						key.SetPassphraseProvider(this);
						key.ApplyCertification(session);
						sessionKey.X(session.IsCritical(), session.GetSessionKeyLength());
						algorithm = session.Complete();
					}
				}
			}
			if (sessionKey.C() <= 0)
			{
				throw new PgpException(130, "The required decryption key was not specified.");
			}
			if (!ArmorUtil.K(AlgorithmTables.PreferredHashes, 8, algorithm))
			{
				ByteBuffer2 error = new ByteBuffer2();
				error.W("Unsupported symmetric algorithm: ");
				error.L(ArmorUtil.GetSymmetricAlgorithmName(algorithm));
				error.L(".");
				throw new PgpException(125, error.r());
			}
			this.LogDetail("Decrypted packets:");
			ByteBuffer2 plain = new ByteBuffer2();
			for (int i = start; i < end; i++)
			{
				PgpPacketBase packet = (PgpPacketBase)packets.W(i);
				plain.j();
				if (packet.GetTag() == 9)
				{
					if (this.requireIntegrityProtected)
					{
						throw new PgpException(146, "Found data that is not encrypted with Symmetrically Encrypted Integrity Protected Data packet.");
					}
					SymmetricDataPacket data = (SymmetricDataPacket)packet;
					data.Decrypt(sessionKey.m(), sessionKey.C(), algorithm, plain);
				}
				else if (packet.GetTag() == 18)
				{
					IntegrityProtectedDataPacket data = (IntegrityProtectedDataPacket)packet;
					data.Decrypt(sessionKey.m(), sessionKey.C(), algorithm, plain);
					data.GetLength();
				}
				if (plain.C() > 0)
				{
					PacketCodec.ReadPackets(output, plain.m(), plain.C());
				}
			}
			this.messageDecrypted = true;
			this.LogPackets(output);
		}
		private void EncodeStreaming()
		{
			bool signing = this.currentOperation == 3 || this.currentOperation == 4;
			if (signing && this.isClearSigned)
			{
				this.LogInfo("Clear signature selected, encryption and compression will be ignored");
				this.EncodeClearSignedStreaming();
			}
			else if (signing && this.isDetachedSignature)
			{
				this.EncodeInMemory();
			}
			else
			{
				ArmorStream armor = new ArmorStream();
				this.CopyHeaders(armor);
				armor.SetWrapLines(this.splitHeaders);
				armor.SetArmorType(this.GetArmorOutput() ? 0 : 99);
				armor.StartWriting(this.outputStream);
				bool compress = ArmorUtil.ParseCompressionAlgorithm(this.GetCompressionName()) != 0;
				bool encrypt = this.currentOperation == 2 || this.currentOperation == 4;
				if (encrypt && ArmorUtil.ParseSymmetricAlgorithm(this.GetDefaultSymmetricName()) == 0)
				{
					encrypt = false;
				}
				IArmorWriter writer = armor;
				ByteBuffer2 message = new ByteBuffer2();
				SymmetricDataPacket symmetricData = new SymmetricDataPacket();
				IntegrityProtectedDataPacket protectedData = new IntegrityProtectedDataPacket();
				CompressedDataPacket compressed = new CompressedDataPacket();
				if (encrypt)
				{
					message.W("Starting to encrypt, encryption algorithm is ");
					message.L(this.GetEncryptionName());
					this.LogInfo(message.r());
					if (this.useIntegrityProtection)
					{
						protectedData.SetOutputSink(writer);
						this.StartEncryption(writer, protectedData);
						writer = protectedData;
					}
					else
					{
						symmetricData.SetOutputSink(writer);
						this.StartEncryption(writer, symmetricData);
						writer = symmetricData;
					}
				}
				if (compress)
				{
					message.W("Starting to compress, compression algorithm is ");
					message.L(this.GetCompressionName());
					this.LogInfo(message.r());
					compressed.SetOutputSink(writer);
					compressed.SetCompressionLevel(this.compressionLevel);
					compressed.SetAlgorithm(ArmorUtil.ParseCompressionAlgorithm(this.GetCompressionName()));
					this.LogPacket(compressed);
					writer = compressed;
				}
				PacketList keys = this.signingKeys;
				HashAlgorithm hash = null;
				if (signing)
				{
					message.W("Starting one pass signature, signing algorithm is ");
					message.L(this.GetSigningAlgorithmName());
					this.LogInfo(message.r());
					byte hashId = ArmorUtil.ParseHashAlgorithm(this.GetSigningAlgorithmName());
					if (!ArmorUtil.K(AlgorithmTables.PreferredCiphers, 7, hashId))
					{
						ByteBuffer2 error = new ByteBuffer2();
						error.W("Unsupported signing algorithm: ");
						error.L(this.GetSigningAlgorithmName());
						error.L(".");
						throw new PgpException(126, error.r());
					}
					ByteBuffer2 encoded = new ByteBuffer2();
					PacketList signaturePackets = new PacketList();
					hash = ArmorUtil.o((int)hashId);
					this.CreateSignaturePackets(hash, keys, signaturePackets, true, false);
					this.LogPackets(signaturePackets);
					PacketCodec.WritePackets(signaturePackets, encoded);
					writer.WriteBytes(encoded.m(), encoded.C());
				}
				this.LogInfo("Starting to write PGPLiteralDataPacket");
				LiteralDataPacket literal = new LiteralDataPacket();
				if (this.filename.C() > 0)
				{
					literal.SetFilename(this.filename.r());
				}
				else if (this.inputFile.C() > 0)
				{
					ArmorUtil.EE(this.inputFile.r(), this.filename);
					literal.SetFilename(this.filename.r());
				}
				literal.SetOutputSink(writer);
				this.LogPacket(literal);
				int read = 0;
				byte[] buffer = new byte[131072];
				bool hasData = false;
				do
				{
					try
					{
						read = this.inputStream.X(buffer, 0, 131072);
					}
					catch (IOException ex)
					{
						throw new PgpException(115, "An I/O exception has occurred: " + PgpException.b(ex));
					}
					if (read > 0)
					{
						hasData = true;
						literal.WriteBytes(buffer, read);
						if (signing)
						{
							try
							{
								ArmorUtil.t(hash, buffer, read);
							}
							catch (CryptographicException ex)
							{
								throw new PgpException(ex);
							}
						}
					}
					this.ReportBytes(read);
				}
				while (read >= 0);
				if (!this.allowEmptyInput && !hasData)
				{
					throw new PgpException(141, ArmorUtil.GetErrorMessage(141));
				}
				literal.FinishStream(false);
				this.LogInfo("Finished writing PGPLiteralDataPacket");
				if (signing)
				{
					message.W("Starting signing, signing algorithm is ");
					message.L(this.GetSigningAlgorithmName());
					this.LogInfo(message.r());
					ByteBuffer2 encoded = new ByteBuffer2();
					PacketList signaturePackets = new PacketList();
					this.CreateSignaturePackets(hash, keys, signaturePackets, false, true);
					this.LogPackets(signaturePackets);
					PacketCodec.WritePackets(signaturePackets, encoded);
					writer.WriteBytes(encoded.m(), encoded.C());
					this.LogInfo("Finished signing");
				}
				writer.FinishStream(true);
				if (compress)
				{
					this.LogInfo("Finished compressing data");
				}
				if (encrypt)
				{
					this.LogInfo("Finished encrypting data");
				}
			}
		}
		private void StartEncryption(IArmorWriter writer, CompressionStreamBase stream)
		{
			byte algorithm = ArmorUtil.ParseSymmetricAlgorithm(this.GetEncryptionName());
			if (algorithm != 0)
			{
				if (!ArmorUtil.K(AlgorithmTables.PreferredHashes, 8, algorithm))
				{
					ByteBuffer2 error = new ByteBuffer2();
					error.W("Unsupported symmetric algorithm: ");
					error.L(this.GetEncryptionName());
					error.L(".");
					throw new PgpException(125, error.r());
				}
				ByteBuffer2 sessionKey = new ByteBuffer2();
				PacketList packets = new PacketList();
				this.CreateSessionKeyPackets(packets, sessionKey);
				this.LogPackets(packets);
				ByteBuffer2 encoded = new ByteBuffer2();
				PacketCodec.WritePackets(packets, encoded);
				writer.WriteBytes(encoded.m(), encoded.C());
				if (this.useIntegrityProtection)
				{
					((IntegrityProtectedDataPacket)stream).InitEncryptor(sessionKey.m(), sessionKey.C(), algorithm);
				}
				else
				{
					((SymmetricDataPacket)stream).StartEncryption(sessionKey.m(), sessionKey.C(), algorithm);
				}
			}
		}
		private void EncodeClearSignedStreaming()
		{
			byte hashId = ArmorUtil.ParseHashAlgorithm(this.GetSigningAlgorithmName());
			if (!ArmorUtil.K(AlgorithmTables.PreferredCiphers, 7, hashId))
			{
				ByteBuffer2 error = new ByteBuffer2();
				error.W("Unsupported signing algorithm: ");
				error.L(this.GetSigningAlgorithmName());
				error.L(".");
				throw new PgpException(126, error.r());
			}
			ArmorStream armor = new ArmorStream();
			this.CopyHeaders(armor);
			armor.SetArmorType(6);
			armor.SetHashLines(this.GetSigningAlgorithmName());
			HashAlgorithm hash = ArmorUtil.o((int)hashId);
			armor.StartWriting(this.outputStream);
			this.LogInfo("Starting to write message");
			int read = 0;
			byte[] buffer = new byte[131072];
			bool hasData = false;
			ByteBuffer2 canonical = new ByteBuffer2();
			ByteBuffer2 text = new ByteBuffer2();
			ByteBuffer2 pending = new ByteBuffer2();
			do
			{
				try
				{
					read = this.inputStream.X(buffer, 0, 131072);
				}
				catch (IOException ex)
				{
					throw new PgpException(115, "An I/O exception has occurred: " + PgpException.b(ex));
				}
				if (read > 0)
				{
					hasData = true;
					armor.WriteBuffer(buffer, read, true);
					try
					{
						canonical.j();
						text.j();
						ArmorUtil.u(buffer, read, text);
						ArmorUtil.f(text.m(), text.C(), false, canonical, pending);
						ArmorUtil.t(hash, canonical.m(), canonical.C());
					}
					catch (CryptographicException ex)
					{
						throw new PgpException(ex);
					}
				}
				else
				{
					ByteBuffer2 tail = new ByteBuffer2();
					text.j();
					ArmorUtil.u(pending.m(), pending.C(), text);
					ArmorUtil.A(text, tail);
					if (tail.C() > 0)
					{
						try
						{
							ArmorUtil.t(hash, tail.m(), tail.C());
						}
						catch (CryptographicException ex)
						{
							throw new PgpException(ex);
						}
					}
				}
				this.ReportBytes(read);
			}
			while (read >= 0);
			if (!this.allowEmptyInput && !hasData)
			{
				throw new PgpException(141, ArmorUtil.GetErrorMessage(141));
			}
			this.LogInfo("Finished writing message");
			ByteBuffer2 message = new ByteBuffer2();
			message.W("Starting signing, signing algorithm is ");
			message.L(this.GetSigningAlgorithmName());
			this.LogInfo(message.r());
			PacketList keys = this.signingKeys;
			PacketList signatures = new PacketList();
			this.CreateSignaturePackets(hash, keys, signatures, false, true);
			this.LogInfo("Finished signing");
			ByteBuffer2 encoded = new ByteBuffer2();
			PacketCodec.WritePackets(signatures, encoded);
			armor.WriteBytes(encoded.m(), encoded.C());
			armor.FinishWriting(true);
		}
		private void CreateSignaturePackets(HashAlgorithm hash, PacketList keys, PacketList output, bool onePass, bool final)
		{
			if (!onePass && !final)
			{
				return;
			}
			if (onePass && final)
			{
				throw new PgpException(508, "Should not happen!");
			}
			byte hashId = ArmorUtil.ParseHashAlgorithm(this.GetSigningAlgorithmName());
			int signers = 0;
			for (int i = 0; i < keys.r(); i++)
			{
				PgpKey key = (PgpKey)keys.W(i);
				if (!key.HasSecretKeyPart())
				{
					continue;
				}
				signers++;
				if (onePass)
				{
					for (int j = 0; j < output.r(); j++)
					{
						PgpPacketBase packet = (PgpPacketBase)output.W(j);
						if (packet.GetTag() == 4)
						{
							((OnePassSignaturePacket)packet).SetNested(true);
						}
					}
					OnePassSignaturePacket onePassPacket = new OnePassSignaturePacket();
					key.SetSymmetricAlgorithm(hashId, onePassPacket, this.keySelectionMethod);
					output.Add(onePassPacket);
				}
				if (final)
				{
					SignaturePacket signature = new SignaturePacket();
					HashAlgorithm copy = ArmorUtil.i(hash);
					key.SetPassphraseProvider(this);
					key.SignKeyWithHash(copy, hashId, signature, this.keySelectionMethod, this.forceV3Signature);
					output.Add(signature);
				}
			}
			if (signers == 0)
			{
				throw new PgpException(120, "A signing key was not specified.");
			}
		}
		private void EncodeInMemory()
		{
			bool signing = this.currentOperation == 3 || this.currentOperation == 4;
			if (signing && this.isClearSigned)
			{
				this.LogInfo("Clear signature selected, encryption and compression will be ignored");
				this.EncodeClearSignedInMemory();
				return;
			}
			PacketList packets = new PacketList();
			if (signing && this.isDetachedSignature)
			{
				this.LogInfo("Detached signature selected, encryption and compression will be ignored");
				this.CreateDetachedSignature(packets);
			}
			else
			{
				bool compress = ArmorUtil.ParseCompressionAlgorithm(this.GetCompressionName()) != 0;
				bool encrypt = this.currentOperation == 2 || this.currentOperation == 4;
				if (encrypt && ArmorUtil.ParseSymmetricAlgorithm(this.GetDefaultSymmetricName()) == 0)
				{
					encrypt = false;
				}
				LiteralDataPacket literal = new LiteralDataPacket();
				ByteBuffer2 data = new ByteBuffer2();
				this.LogInfo("Starting to build PGPLiteralDataPacket");
				ReadAll(this.inputStream, data);
				if (!this.allowEmptyInput && data.C() <= 0)
				{
					throw new PgpException(141, ArmorUtil.GetErrorMessage(141));
				}
				if (this.filename.C() > 0)
				{
					literal.SetFilename(this.filename.r());
				}
				else if (this.inputFile.C() > 0)
				{
					ArmorUtil.EE(this.inputFile.r(), this.filename);
					literal.SetFilename(this.filename.r());
				}
				literal.Append(data.m(), data.C());
				this.LogPacket(literal);
				this.LogInfo("Finished building PGPLiteralDataPacket");
				ByteBuffer2 message = new ByteBuffer2();
				if (signing)
				{
					message.W("Starting signing, signing algorithm is ");
					message.L(this.GetSigningAlgorithmName());
					this.LogInfo(message.r());
					packets.Clear();
					this.SignLiteral(literal, packets);
					this.LogPackets(packets);
					this.LogInfo("Finished signing");
				}
				else
				{
					packets.Add(literal);
				}
				if (compress)
				{
					message.W("Starting to compress, compression algorithm is ");
					message.L(this.GetCompressionName());
					this.LogInfo(message.r());
					CompressedDataPacket compressed = new CompressedDataPacket();
					ByteBuffer2 encoded = new ByteBuffer2();
					compressed.SetCompressionLevel(this.compressionLevel);
					compressed.SetAlgorithm(ArmorUtil.ParseCompressionAlgorithm(this.GetCompressionName()));
					PacketCodec.WritePackets(packets, encoded);
					compressed.Compress(encoded.m(), encoded.C());
					packets.Clear();
					packets.Add(compressed);
					this.LogPackets(packets);
					this.LogInfo("Finished compressing data");
				}
				if (encrypt)
				{
					message.W("Starting to encrypt, encryption algorithm is ");
					message.L(this.GetEncryptionName());
					this.LogInfo(message.r());
					this.EncryptPackets(packets);
					this.LogPackets(packets);
					this.LogInfo("Finished encrypting data");
				}
			}
			this.LogInfo("Starting to write output");
			this.LogPackets(packets);
			ByteBuffer2 output = new ByteBuffer2();
			PacketCodec.WritePackets(packets, output);
			packets.Clear();
			if (this.GetArmorOutput())
			{
				ArmorStream armor = new ArmorStream();
				this.CopyHeaders(armor);
				armor.SetWrapLines(this.splitHeaders);
				armor.SetArmorType(signing && this.isDetachedSignature ? 5 : 0);
				armor.SetBinaryData(output.m(), output.C());
				output.j();
				armor.WriteArmor(output);
			}
			try
			{
				this.outputStream.B(output.m(), 0, output.C());
			}
			catch (IOException ex)
			{
				ByteBuffer2 error = new ByteBuffer2();
				error.W("An I/O exception has occurred: ");
				error.L(PgpException.b(ex));
				throw new PgpException(116, error.r());
			}
			this.LogInfo("Finished writing output");
		}
		private void CopyHeaders(ArmorStream armor)
		{
			for (int i = 0; i < this.messageHeaders.r(); i++)
			{
				HeaderEngine header = (HeaderEngine)this.messageHeaders.W(i);
				string name = header.v();
				string value = header.s();
				if (armor.IndexOfHeader(name) < 0)
				{
					int count = armor.GetHeaderCount();
					armor.RemoveHeader(count + 1);
					armor.SetHeaderName(count, name);
					armor.SetHeaderValue(count, value);
				}
			}
		}
		private void CreateDetachedSignature(PacketList output)
		{
			byte hashId = ArmorUtil.ParseHashAlgorithm(this.GetSigningAlgorithmName());
			if (!ArmorUtil.K(AlgorithmTables.PreferredCiphers, 7, hashId))
			{
				ByteBuffer2 error = new ByteBuffer2();
				error.W("Unsupported signing algorithm: ");
				error.L(this.GetSigningAlgorithmName());
				error.L(".");
				throw new PgpException(126, error.r());
			}
			PacketList keys = this.signingKeys;
			int signers = 0;
			PacketList hashes = new PacketList();
			ByteBuffer2 flags = new ByteBuffer2();
			for (int i = 0; i < keys.r(); i++)
			{
				PgpKey key = (PgpKey)keys.W(i);
				if (key.HasSecretKeyPart())
				{
					HashAlgorithm hash = ArmorUtil.o((int)hashId);
					flags.j((byte)1);
					hashes.Add(hash);
					signers++;
				}
				else
				{
					hashes.Add(null);
					flags.j((byte)0);
				}
			}
			if (signers == 0)
			{
				throw new PgpException(120, "A signing key was not specified.");
			}
			try
			{
				byte[] buffer = new byte[131072];
				bool hasData = false;
				int read = 0;
				while ((read = this.inputStream.IN(buffer)) > 0)
				{
					hasData = true;
					for (int i = 0; i < hashes.r(); i++)
					{
						if (flags.Lv(i) != 0 && hashes.W(i) != null)
						{
							HashAlgorithm hash = (HashAlgorithm)hashes.W(i);
							ArmorUtil.D(hash, buffer, 0, read);
						}
					}
					this.ReportBytes(read);
				}
				if (!this.allowEmptyInput && !hasData)
				{
					throw new PgpException(141, ArmorUtil.GetErrorMessage(141));
				}
			}
			catch (IOException ex)
			{
				throw new PgpException(115, "An I/O exception has occurred: " + PgpException.b(ex));
			}
			catch (CryptographicException ex)
			{
				throw new PgpException(ex);
			}
			for (int i = 0; i < keys.r(); i++)
			{
				PgpKey key = (PgpKey)keys.W(i);
				if (key.HasSecretKeyPart())
				{
					SignaturePacket signature = new SignaturePacket();
					key.SetPassphraseProvider(this);
					key.SignKeyWithHash((HashAlgorithm)hashes.W(i), hashId, signature, this.keySelectionMethod, this.forceV3Signature);
					output.Add(signature);
				}
			}
		}
		private void EncodeClearSignedInMemory()
		{
			ByteBuffer2 data = new ByteBuffer2();
			ByteBuffer2 canonical = new ByteBuffer2();
			ByteBuffer2 text = new ByteBuffer2();
			LiteralDataPacket literal = new LiteralDataPacket();
			ReadAll(this.inputStream, data);
			ArmorUtil.u(data.m(), data.C(), text);
			ArmorUtil.A(text, canonical);
			if (!this.allowEmptyInput && canonical.C() <= 0)
			{
				throw new PgpException(141, ArmorUtil.GetErrorMessage(141));
			}
			literal.Append(canonical.m(), canonical.C());
			literal.SetFormat(116);
			PacketList signatures = new PacketList();
			PacketList signed = new PacketList();
			this.SignLiteral(literal, signed);
			for (int i = 0; i < signed.r(); i++)
			{
				PgpPacketBase packet = (PgpPacketBase)signed.W(i);
				if (packet.GetTag() == 2)
				{
					signatures.Add(packet);
				}
			}
			ArmorStream armor = new ArmorStream();
			ByteBuffer2 textLines = new ByteBuffer2();
			ByteBuffer2 output = new ByteBuffer2();
			this.CopyHeaders(armor);
			armor.SetArmorType(6);
			ArmorUtil.r(textLines, data.m(), 0, data.C());
			armor.SetTextLines(textLines.r());
			armor.SetHashLines(this.GetSigningAlgorithmName());
			text.j();
			PacketCodec.WritePackets(signatures, text);
			armor.SetBinaryData(text.m(), text.C());
			armor.WriteArmor(output);
			try
			{
				this.outputStream.B(output.m(), 0, output.C());
			}
			catch (IOException ex)
			{
				ByteBuffer2 error = new ByteBuffer2();
				error.W("An I/O exception has occurred: ");
				error.L(PgpException.b(ex));
				throw new PgpException(ex, 116, error.r());
			}
		}
		private void SignLiteral(LiteralDataPacket literal, PacketList packets)
		{
			byte hashId = ArmorUtil.ParseHashAlgorithm(this.GetSigningAlgorithmName());
			if (!ArmorUtil.K(AlgorithmTables.PreferredCiphers, 7, hashId))
			{
				ByteBuffer2 error = new ByteBuffer2();
				error.W("Unsupported signing algorithm: ");
				error.L(this.GetSigningAlgorithmName());
				error.L(".");
				throw new PgpException(126, error.r());
			}
			PacketList keys = this.signingKeys;
			int signers = 0;
			packets.Add(literal);
			for (int i = 0; i < keys.r(); i++)
			{
				PgpKey key = (PgpKey)keys.W(i);
				if (!key.HasSecretKeyPart())
				{
					continue;
				}
				OnePassSignaturePacket onePass = new OnePassSignaturePacket();
				key.SetSymmetricAlgorithm(hashId, onePass, this.keySelectionMethod);
				HashAlgorithm hash = ArmorUtil.o((int)hashId);
				try
				{
					ArmorUtil.t(hash, literal.ResetReadPos(), literal.StartBody());
				}
				catch (CryptographicException ex)
				{
					throw new PgpException(ex);
				}
				SignaturePacket signature = new SignaturePacket();
				key.SetPassphraseProvider(this);
				key.SignKeyWithHash(hash, hashId, signature, this.keySelectionMethod, this.forceV3Signature);
				signers++;
				for (int j = 0; j < packets.r(); j++)
				{
					PgpPacketBase packet = (PgpPacketBase)packets.W(j);
					if (packet.GetTag() == 4)
					{
						((OnePassSignaturePacket)packet).SetNested(true);
					}
					else if (packet.GetTag() == 11)
					{
						packets.M(signature, j + 1);
						packets.M(onePass, j);
						break;
					}
				}
			}
			if (signers == 0)
			{
				throw new PgpException(120, "A signing key was not specified.");
			}
		}
		private void EncryptPackets(PacketList packets)
		{
			byte algorithm = ArmorUtil.ParseSymmetricAlgorithm(this.GetEncryptionName());
			if (algorithm != 0)
			{
				if (!ArmorUtil.K(AlgorithmTables.PreferredHashes, 8, algorithm))
				{
					ByteBuffer2 error = new ByteBuffer2();
					error.W("Unsupported symmetric algorithm: ");
					error.L(this.GetEncryptionName());
					error.L(".");
					throw new PgpException(125, error.r());
				}
				ByteBuffer2 plain = new ByteBuffer2();
				PacketCodec.WritePackets(packets, plain);
				packets.Clear();
				ByteBuffer2 sessionKey = new ByteBuffer2();
				this.CreateSessionKeyPackets(packets, sessionKey);
				if (this.useIntegrityProtection)
				{
					IntegrityProtectedDataPacket data = new IntegrityProtectedDataPacket();
					data.Encrypt(sessionKey.m(), sessionKey.C(), algorithm, plain.m(), plain.C());
					packets.Add(data);
				}
				else
				{
					SymmetricDataPacket data = new SymmetricDataPacket();
					data.Encrypt(sessionKey.m(), sessionKey.C(), algorithm, plain.m(), plain.C());
					packets.Add(data);
				}
			}
		}
		private void CreateSessionKeyPackets(PacketList packets, ByteBuffer2 sessionKey)
		{
			byte algorithm = ArmorUtil.ParseSymmetricAlgorithm(this.GetEncryptionName());
			if (!ArmorUtil.IsNullOrEmpty(this.GetRecipientKeyId()))
			{
				SymmetricKeyEncryptedSessionKeyPacket symmetricSession = new SymmetricKeyEncryptedSessionKeyPacket();
				symmetricSession.SetAlgorithm(algorithm);
				symmetricSession.Decrypt(this.GetRecipientKeyId(), sessionKey);
				packets.Add(symmetricSession);
			}
			else
			{
				int keyLength = ArmorUtil.GetSymmetricKeySize(algorithm) / 8;
				sessionKey.j();
				ArmorUtil.o(sessionKey, keyLength);
				PacketList keys = this.encryptionKeys;
				int recipients = 0;
				for (int i = 0; i < keys.r(); i++)
				{
					PgpKey key = (PgpKey)keys.W(i);
					if (key.HasPublicKeyPart() || key.HasSecretKeyPart())
					{
						recipients++;
						PublicKeyEncryptedSessionPacket session = new PublicKeyEncryptedSessionPacket();
						session.SetSymmetricAlgorithm(algorithm);
						session.SetSessionKey(sessionKey.m(), sessionKey.C());
						key.CertifyKeyWithTrust(session, this.keySelectionMethod);
						packets.Add(session);
					}
				}
				if (recipients == 0)
				{
					throw new PgpException(123, "An encryption key was not specified.");
				}
			}
		}
		private PgpKey FindVerificationKey(string keyId)
		{
			PacketList keys = this.verificationKeys;
			for (int i = 0; i < keys.r(); i++)
			{
				PgpKey key = (PgpKey)keys.W(i);
				if (key.CanRevoke(keyId) && key.GetOrCreatePublicKey() != null)
				{
					return key;
				}
			}
			ByteBuffer2 search = new ByteBuffer2();
			for (int i = 0; i < keys.r(); i++)
			{
				PgpKey key = (PgpKey)keys.W(i);
				search.W(key.GetSearchText());
				if (search.R("*"))
				{
					PgpKey found = key.FindSigningKey(keyId);
					if (found != null && found.GetOrCreatePublicKey() != null)
					{
						return found;
					}
				}
			}
			return null;
		}
		private PgpKey FindDecryptionKey(string keyId, bool useWildcards)
		{
			PacketList keys = this.signingKeys;
			for (int i = 0; i < keys.r(); i++)
			{
				PgpKey key = (PgpKey)keys.W(i);
				if (key.CanRevoke(keyId) && key.HasSecretKeyPart())
				{
					return key;
				}
			}
			if (!useWildcards)
			{
				return null;
			}
			ByteBuffer2 search = new ByteBuffer2();
			for (int i = 0; i < keys.r(); i++)
			{
				PgpKey key = (PgpKey)keys.W(i);
				search.W(key.GetSearchText());
				if (search.R("*"))
				{
					PgpKey found = key.FindSigningKey(keyId);
					if (found != null && found.HasSecretKeyPart())
					{
						return found;
					}
				}
			}
			return null;
		}
		private void LogInfo(string message)
		{
			if (this.logLevel >= 1)
			{
				this.ForwardStatus(message);
			}
		}
		private void LogDetail(string message)
		{
			if (this.logLevel >= 2)
			{
				this.ForwardStatus(message);
			}
		}
		private void LogDebug(string message)
		{
			if (this.logLevel >= 3)
			{
				this.ForwardStatus(message);
			}
		}
		private void LogPackets(PacketList packets)
		{
			if (this.logLevel >= 2)
			{
				ByteBuffer2 message = new ByteBuffer2();
				PgpPacketBase.WriteLines(message, packets, this.logLevel >= 3);
				this.ForwardStatus(message.r());
			}
		}
		private void LogPacket(PgpPacketBase packet)
		{
			if (this.logLevel >= 2)
			{
				this.ForwardStatus((this.logLevel >= 3) ? packet.ToString() : packet.Describe());
			}
		}
		private int AddProgress(long count)
		{
			this.processedBytes += count;
			int percent = -1;
			if (this.totalBytes > (long)0)
			{
				percent = (int)(this.processedBytes * (long)100 / this.totalBytes);
				if (100 < percent)
				{
					percent = 100;
				}
			}
			return percent;
		}
		private void ApplyModeFlags(int mode)
		{
			this.autoSelectCompression = ((mode & 1) == 1);
			this.autoSelectEncryption = ((mode & 2) == 2);
			this.autoSelectHash = ((mode & 4) == 4);
		}
		private void CheckRequirements(int operation)
		{
			if (operation == 5 || operation == 7)
			{
				if (this.requireEncryption && !this.messageDecrypted)
				{
					throw new PgpException(143, "The message is not encrypted.");
				}
			}
			if (operation == 6 || operation == 7)
			{
				if (this.requireSignature && !this.signatureVerified)
				{
					throw new PgpException(142, "The message is not signed.");
				}
			}
		}
		public override void DecryptKey(string user, string keyId, string[] passphrase)
		{
			this.OnKeyPassphrase(user, keyId, passphrase);
		}
		public void OnProgressRead(ByteBuffer2 buffer)
		{
			if (this.inputEnded)
			{
				return;
			}
			if (!this.readFromProgressEvent)
			{
				throw new PgpException(508, "ReadFromProgressEvent is false, should not happen");
			}
			bool[] flags = new bool[]
			{
				this.inputEnded
			};
			int percent = this.AddProgress((long)0);
			this.ForwardProgress(this.processedBytes, percent, 1, flags);
			buffer.LP(this.inputMessage);
			this.inputMessage.j();
		}
		public void OnProgressWrite(ByteBuffer2 buffer)
		{
			if (!this.writeToProgressEvent)
			{
				throw new PgpException(508, "WriteToProgressEvent is false, should not happen");
			}
			this.outputMessage.k(buffer.m(), buffer.C());
			bool[] flags = new bool[]
			{
				buffer.C() <= 0
			};
			int percent = this.AddProgress((long)0);
			if (this.ShouldReportProgress((long)this.outputMessage.C(), this.processedBytes, percent, 2, flags))
			{
				this.outputMessage.j();
			}
		}
		private static void ReadAll(ContentStream source, ByteBuffer2 target)
		{
			int read = 0;
			byte[] buffer = new byte[131072];
			try
			{
				while ((read = source.IN(buffer)) > 0)
				{
					target.k(buffer, read);
				}
			}
			catch (IOException ex)
			{
				throw new PgpException(115, "An I/O exception has occurred: " + PgpException.b(ex));
			}
		}
		public void OnKeyPassphrase(string user, string keyId, string[] passphrase)
		{
			ByteBuffer2 id = new ByteBuffer2();
			ByteBuffer2 message = new ByteBuffer2();
			message.W("Trying passphrase for key(");
			message.L(user);
			message.L(", id=");
			message.L(keyId);
			message.L(")");
			this.LogDetail(message.r());
			id.W(keyId);
			ArmorUtil.C(id);
			this.ForwardKeyPassphrase(user, id.r(), passphrase);
		}
		public void OnRecipientFound(string keyId, string algorithm)
		{
			ByteBuffer2 id = new ByteBuffer2();
			ByteBuffer2 message = new ByteBuffer2();
			message.W("Found recipient info. Key id is \"");
			message.L(keyId);
			message.L("\", public key algorithm is \"");
			message.L(algorithm);
			message.L("\"");
			this.LogDetail(message.r());
			id.W(keyId);
			ArmorUtil.C(id);
			this.ForwardRecipientInfo(id.r(), algorithm);
		}
		public void OnSignatureFound(string keyId, string signingAlgorithm, string publicKeyAlgorithm)
		{
			ByteBuffer2 id = new ByteBuffer2();
			ByteBuffer2 message = new ByteBuffer2();
			message.W("Found signature info. Key id is \"");
			message.L(keyId);
			message.L("\", signing algorithm is \"");
			message.L(signingAlgorithm);
			message.L("\", public key algorithm is \"");
			message.L(publicKeyAlgorithm);
			message.L("\"");
			this.LogDetail(message.r());
			id.W(keyId);
			ArmorUtil.C(id);
			this.ForwardSignatureInfo(id.r(), signingAlgorithm, publicKeyAlgorithm);
		}
		public void ReportSignatureResult(string keyId, int status)
		{
			ByteBuffer2 id = new ByteBuffer2();
			ByteBuffer2 message = new ByteBuffer2();
			message.W("The signature of key(id=");
			message.L(keyId);
			message.L(") ");
			switch (status)
			{
			case 0:
			{
				message.L("verification succeeded");
				this.signatureVerified = true;
				break;
			}
			case 1:
			{
				message.L("verification failed");
				break;
			}
			case 2:
			{
				message.L("required key could not be found");
				break;
			}
			}
			this.LogDetail(message.r());
			id.W(keyId);
			ArmorUtil.C(id);
			this.ForwardVerificationStatus(id.r(), status);
		}
		public void ReportError(int code, string description)
		{
			ByteBuffer2 message = new ByteBuffer2();
			message.W("Error[");
			message.f(code);
			message.L("]: ");
			message.L(description);
			this.LogInfo(message.r());
			this.FireError(code, description);
		}
		private bool ShouldReportProgress(long count, long processed, int percentDone, int direction, bool[] flags)
		{
			this.bytesSinceLastProgress += count;
			bool skip;
			if (this.bytesSinceLastProgress < this.progressEventThreshold && percentDone < 100)
			{
				skip = !flags[0];
			}
			else
			{
				skip = false;
			}
			if (!skip)
			{
				this.ForwardProgress(processed, percentDone, direction, flags);
				this.bytesSinceLastProgress = (long)0;
				return true;
			}
			return false;
		}
		public void ReportBytes(long bytesProcessed)
		{
			if (bytesProcessed <= (long)0)
			{
				return;
			}
			bool[] flags = new bool[1];
			int percent = this.AddProgress(bytesProcessed);
			this.ShouldReportProgress(bytesProcessed, this.processedBytes, percent, 0, flags);
		}
		public override void FireError(int code, string description)
		{
			if (this.listener != null)
			{
				this.listener.FireError(code, description);
			}
		}
		public void ForwardKeyPassphrase(string user, string keyId, string[] passphrase)
		{
			if (this.listener != null)
			{
				this.listener.FireKeyPassphrase(user, keyId, passphrase);
			}
		}
		public void ForwardRecipientInfo(string keyId, string algorithm)
		{
			if (this.listener != null)
			{
				this.listener.FireRecipientInfo(keyId, algorithm);
			}
		}
		public void ForwardSignatureInfo(string keyId, string signingAlgorithm, string publicKeyAlgorithm)
		{
			if (this.listener != null)
			{
				this.listener.FireSignatureInfo(keyId, signingAlgorithm, publicKeyAlgorithm);
			}
		}
		public void ForwardVerificationStatus(string keyId, int status)
		{
			if (this.listener != null)
			{
				this.listener.FireVerificationStatus(keyId, status);
			}
		}
		public void ForwardStatus(string message)
		{
			if (this.listener != null)
			{
				this.listener.FireStatus(message);
			}
		}
		public void ForwardProgress(long bytesProcessed, int percentDone, int direction, bool[] flags)
		{
			if (this.listener != null)
			{
				this.listener.FireProgress(bytesProcessed, percentDone, direction, flags);
			}
		}
	}
}
