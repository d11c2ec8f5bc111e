/*
 * Decompresses one archive entry taken from a caller-supplied stream, from the file named by
 * ArchiveName, or from an in-memory byte array, checked in that order. Decompress first calls
 * GetHashAlgorithm to read the entry header once and set the entry, output and comment names. It
 * then asks Prompt whether to skip the entry, and either extracts it to PathPrefix plus
 * outputFileName or drains it with ReadThrough. When compressionType is 1, the work goes instead
 * through UncompressZFile and LzwDecoder. The shared reader is created lazily by EnsureReader and
 * is closed and dropped on errors, on SetArchiveName and on TerminateOperation.
 */
using PgpPackets;
using System;
using System.IO;

namespace PgpPackets
{
	internal sealed class UncompressJob : ArchiveOperation, IArchiveWriter
	{
		/// <summary>
		/// Passed to Prompt and NotifyPhase and used in default output names. It is incremented
		/// after each completed Decompress and reset to 0 whenever a new reader is built.
		/// </summary>
		private int entryIndex = 0;
		/// <summary>
		/// Makes GetHashAlgorithm parse the header only once per entry. Decompress clears it when
		/// it finishes and EnsureReader clears it for a new reader; IsBusy also uses it to choose
		/// between the reader and the output file.
		/// </summary>
		private bool headerRead = false;
		private ArchiveReader reader = null;

		/// <summary>
		/// Concatenated directly with outputFileName with no separator added, so a directory prefix
		/// needs its own trailing separator, e.g. "out/" + "a.txt".
		/// </summary>
		protected internal string PathPrefix = "";
		private int compressionType = 0;

		/// <summary>
		/// The third input source, used only when InputStream is null and ArchiveName is empty;
		/// SetArchiveName clears it.
		/// </summary>
		private byte[] archiveBytes = null;

		/// <summary>
		/// Consulted only when the header has been read and StringUtil.Dz returns true for the
		/// header's entry name; GetSuggestedName then replaces that name.
		/// </summary>
		private bool suggestName = false;

		private string fileComment = "";
		private string entryFileName = "";
		private string outputFileName = ""; // output file name

		private long errorPosition = 0; // where the error occurred

		public UncompressJob(object listener, object settings) : base(settings)
		{
			// Listeners of any other type are ignored and Listener keeps its previous value.
			if (listener is ProgressSink) {
				Listener = (ProgressSink)listener;
			}
		}

		public void WriteInput(byte[] data, int offset, int count)
		{
			// Forwards the chunk to ReportProgress together with the archive name and the running
			// BytesProcessed count.
			this.ReportProgress(data, offset, count, ArchiveName, BytesProcessed);
		}

		public string GetOutputPath()
		{
			return outputFileName;
		}

		public void SetOutputPath(string path)
		{
			// Only OperationState 2 is rejected here; any other state lets the path through
			// ToArchivePath.
			if (OperationState == 2) ThrowError(125, "Component is busy.");
			outputFileName = ToArchivePath(path);
		}

		public long IsBusy()
		{
			FileHandle file;
			// The FileDecompressedSize setting reports this value. After the header is read it
			// comes from the reader; before that it comes from a FileHandle on the output path,
			// and -1 when that handle's check fails.
			bool cond = !headerRead;
			if (!cond) {
				// unzip path, so just return what the reader reports
				return reader.u();
			} else {
				file = new FileHandle(GetOutputPath());
				cond = !file.u();
				if (!cond) {
					return file.h();
				}
			}
			return -1;
		}

		private void EnsureReader()
		{
			// A reader is built only when none exists. The source priority is the stream, then the
			// named file, then archiveBytes; if none is set, reader stays null and no error is
			// raised.
			bool cond = !(reader == null);
			if (!cond) {
				try {
					cond = InputStream == null;
					if (!cond) {
						reader = new ArchiveReader(InputStream);
						// CloseStreamAfterExtract is passed on only for a caller-supplied stream;
						// file and byte sources get no such setting.
						reader.D(CloseStreamAfterExtract);
					} else {
						cond = ArchiveName.Length <= 0;
						if (!cond) {
							reader = new ArchiveReader(new FileDataSource(ArchiveName));
						} else {
							cond = archiveBytes == null || !(archiveBytes.Length > 0);
							if (!cond) {
								reader = new ArchiveReader(new ByteDataSource(archiveBytes));
							}
						}
					}
				} catch (System.IO.IOException ex) {
					// Any partially built reader is closed, a second IOException is ignored, and
					// the original error is rethrown wrapped in PgpException.
					try {
						cond = reader == null;
						if (!cond) {
							reader.IY();
						}
					} catch (System.IO.IOException) {
					}
					throw new PgpException(ex);
				}
				entryIndex = 0;
				headerRead = false;
			}
		}

		public bool IsStreaming()
		{
			try {
				// PgpException is swallowed so this method returns false rather than throwing when
				// no reader can be opened.
				EnsureReader();
			} catch (PgpException) {
			}
			return reader != null && !((InflateStream)reader).L() ? reader.L() : false;
		}

		protected internal override string GetSetting(IPropertyReader setting)
		{
			// Each named setting follows the same pattern: when G() is true the current value is
			// returned as a string, otherwise the value is stored and "" is returned. Unknown
			// names fall through to the base class.
			bool cond = !setting.e("writetoprogressevent");
			if (!cond) {
				cond = !setting.G();
				if (!cond) {
					// String concatenation of a bool yields "True" or "False".
					return "" + base.IsStreaming();
				}
				SetStreaming(setting.f());
				return "";
			}
			cond = !setting.e("FileComment");
			if (!cond) {
				cond = !setting.G();
				if (!cond) {
					return fileComment;
				}
				fileComment = setting.A();
				return "";
			}
			// FileDecompressedSize is read-only; a write attempt on it matches none of the
			// branches below and reaches the base class.
			cond = !setting.e("FileDecompressedSize") || !setting.G();
			if (!cond) {
				return "" + IsBusy();
			}
			cond = !setting.e("SuggestCompressedName");
			if (!cond) {
				cond = !setting.G();
				if (!cond) return "" + suggestName;
				suggestName = setting.f();
				return "";
			}
			return base.GetSetting(setting);
		}

		public override void SetArchiveName(string name)
		{
			base.SetArchiveName(name);
			// Clearing the bytes lets the new name take priority. Closing and nulling the reader
			// makes the next EnsureReader reopen from the new source; reader is nulled even if
			// closing throws.
			archiveBytes = null;
			if (reader != null)
			{
				try
				{
					try {
						reader.IY();
					} catch (System.IO.IOException ex) {
						throw new PgpException(ex);
					}
				} finally {
					reader = null;
				}
			}
		}

		public void SetInputStream(ContentStream stream)
		{
			InputStream = stream;
		}

		public void Decompress()
		{
			// Reset first so that a cancel from an earlier run does not stop this one.
			IsCancelled = false;

			bool cond = !base.IsBusy();
			if (!cond) {
				// An operation is already in progress.
				ThrowError(125, "Component is busy.");
			}

			// Input is valid when a stream is set, ArchiveName is non-empty, or archiveBytes holds
			// at least one byte.
			cond = !(InputStream == null && ArchiveName.Equals("")) || archiveBytes != null && archiveBytes.Length > 0;
			if (!cond) {
				// FilePath must be set before we decompress archive
				ThrowError(119, "A valid archive stream or filename must be specified.");
			}

			cond = compressionType != 1;
			if (!cond) {
				UncompressZFile();
			} else {
				
				try {
					BytesProcessed = 0;
					TotalBytes = new FileHandle(ArchiveName).h();

					EnsureReader();
					// Reads the header, if not already read, so that entryFileName and
					// outputFileName are set before Prompt and ExtractStream use them.
					GetHashAlgorithm();

					OperationState = 3;

					// The one-element array lets Prompt return a flag. When it is true, the entry
					// is read and discarded so that the reader still moves past it.
					bool[] skip = new bool[1];
					Prompt(entryIndex, skip);
					cond = !skip[0];
					if (!cond) {
						ReadThrough(reader, 0);
					} else {
						cond = PathPrefix.Equals("");
						if (!cond) new FileHandle(PathPrefix).x();

						String path = PathPrefix.Length > 0 ? PathPrefix + outputFileName : outputFileName;
						// When ExtractStream returns false, the rest of the entry is drained with
						// ReadThrough.
						cond = this.ExtractStream(path, entryFileName, reader, reader.v(), 0, false);
						if (!cond) {
							ReadThrough(reader, 0);
						}
					}

					// The finishing steps run only if the operation was not cancelled. NotifyPhase
					// receives the old entryIndex before it is incremented.
					cond = IsCancelled;
					if (!cond) {
						reader.Xd();
						reader.P();
						NotifyPhase(entryIndex++);
						this.IB(0);
					}

					OperationState = 1;
					// Cleared so that the next Decompress reads the following entry's header.
					headerRead = false;
				} catch (System.Exception ex) {
					// On any failure the reader is closed, with its errors ignored, and dropped
					// before the exception is rethrown. The finally block sets OperationState to 0
					// on every path, which replaces the 1 set above.
					try {
						cond = reader == null;
						if (!cond) reader.IY();
					} catch (System.Exception) {
					}
					reader = null;
					ThrowException(ex);
				} finally {
					OperationState = 0;
				}
			}
		}

		//used to decompress the archive in the stream to the output stream
		private void ReadThrough(ContentStream source, int offset)
		{
			byte[] buffer = new byte[BufferSize];
			// Stops when X returns zero or less, or on cancel. The cast means that source must be
			// an ArchiveReader, which both callers pass.
			while (source.X(buffer, 0, buffer.Length) > 0 && !IsCancelled)
			{
				BytesProcessed = ((ArchiveReader)source).XV();
				this.IB(0);
			}
		}

		public void GetHashAlgorithm()
		{	
			string name;

			// Applies the same busy and input checks as Decompress, because callers may invoke it
			// directly.
			bool cond = !base.IsBusy();
			if (!cond) {
				// An operation is already in progress.
				ThrowError(125, "Component is busy.");
			}
			cond = !(InputStream == null && ArchiveName.Equals("")) || archiveBytes != null && archiveBytes.Length > 0;
			if (!cond) {
				// FilePath must be set before we decompress archive
				ThrowError(119, "A valid archive filename must be specified.");
			}

			try {
				// we do not want to do this all the time
				cond = headerRead;
				if (!cond) {
					// take the ext out of the name of the file in the archive to make a temp file
					cond = compressionType != 1;
					if (!cond) {
						name = "";
						cond = !ArchiveName.Equals("");
						if (!cond) {
							cond = archiveBytes != null && archiveBytes.Length > 0;
							if (!cond) {
								return;
							}
							name = "temp.uncompressed";
						} else {
							name = GetFileName(ArchiveName);
							cond = !name.EndsWith(".Z");
							if (!cond) {
                                name = StringUtil.q(name, 0, name.LastIndexOf(".Z"));
							} else {
								name += ".uncompressed";
							}
						}
						entryFileName = name;
						outputFileName = name;
						headerRead = true;
						return;
					}

					EnsureReader();
					// If IsStreaming is false, headerRead is still set to true, and the names keep
					// their previous values.
					cond = !IsStreaming();
					if (!cond) {
						reader.q(TextEncoding);
						reader.A();
						fileComment = reader.f();
						entryFileName = reader.h();
						cond = !StringUtil.Dz(entryFileName) || !suggestName;
						if (!cond) {
							entryFileName = this.GetSuggestedName();
						}
						// Replaces any value set through SetOutputPath whenever the header is
						// parsed.
						outputFileName = GetDefaultOutputName();
						errorPosition = reader.v(); // records how far we got in the file (in the case on an error)
					}
					headerRead = true;
				}
			} catch (System.IO.IOException ex) {
				try {
					cond = reader == null;
					if (!cond) reader.IY();
				} catch (System.IO.IOException) {
				}
				reader = null;
				throw new PgpException(ex);
			}
		}

		private string GetSuggestedName()
		{
			// An existing outputFileName wins. Otherwise an ArchiveName longer than four
			// characters that ends in ".gz" (in any case) goes to StringUtil.q without its last
			// three characters. Any other name becomes ArchiveName + ".zipped", e.g. x.zip becomes
			// x.zip.zipped.
			String name = ArchiveName + ".zipped";
			String lower;

			bool cond = outputFileName.Equals("");
			if (!cond) name = outputFileName; else {
				cond = ArchiveName.Length <= 4;
				if (!cond) {
					lower = ArchiveName.ToLower();
					cond = !lower.EndsWith(".gz");
					if (!cond) name = StringUtil.q(ArchiveName, 0, ArchiveName.Length - 3);
				}
			}
		return GetFileName(name);
		}

		private string GetDefaultOutputName()
		{
			// The header's entry name wins. Otherwise a ".gz" archive name is trimmed, with
			// ".index" added for entries after the first. Otherwise the fallback is used, e.g.
			// a.bin at index 2 becomes a.bin.2.unzipped.
			String name = ArchiveName + "." + entryIndex + ".unzipped";

			String lower;

			bool cond = entryFileName.Equals("");
			if (!cond) name = entryFileName; else {
				cond = ArchiveName.Length <= 4;
				if (!cond) {
					lower = ArchiveName.ToLower();
					cond = !lower.EndsWith(".gz");
					if (!cond) name = StringUtil.q(ArchiveName, 0, ArchiveName.Length - 3) + (entryIndex > 0 ? "." + entryIndex : "");
				}
			}
			
        	name = GetFileName(name);
			return name;
		}

		private void UncompressZFile()
		{
			ContentStream source = null, target = null;
			bool closeSource = true;

			bool cond = !base.IsBusy();
			if (!cond) {
				// An operation is already in progress.
				ThrowError(125, "Component is busy.");
			}

			cond = ArchiveName.Equals("") && (archiveBytes == null || archiveBytes.Length == 0);
			if (cond) {
				ThrowError(119, "A valid archive filename must be specified.");
			}

			cond = OperationState != 1;
			if (cond) {
				//FilePath updated and unzip again if file path is changed after Unzip but before StartUnzip or UnzipToStream was executed
				this.GetHashAlgorithm();
			}

			try {
				cond = InputStream == null;
				if (!cond) {
					source = InputStream;
					// Only a caller-supplied stream honours CloseStreamAfterExtract; file and byte
					// sources are always closed in the finally block.
					closeSource = CloseStreamAfterExtract;
				} else {
					cond = ArchiveName.Equals("");
					if (!cond) {
						source = new FileDataSource(ArchiveName);
					} else {
						source = new ByteDataSource(archiveBytes);
					}
				}
				target = new FileContentStream(PathPrefix + outputFileName);
            } catch (System.IO.IOException) {
                // Any IOException while opening the source or the output file is reported as the
                // archive not being found.
                throw new PgpException(119, "Archive file " + ArchiveName + " was not found.");
            }

			try {
				try {
					try {
						TotalBytes = source.Id();
					} catch (System.Exception) {
						// When the source length is unavailable, TotalBytes is 0, and LzwDecoder
						// then reports 0 percent throughout.
						TotalBytes = 0;
					}
					LzwDecoder.Decode(source, target, Listener, TotalBytes);
				} catch (System.IO.IOException ex) {
					throw new PgpException(ex);
				}
			} finally {
				try {
					cond = !closeSource || source == null;
					if (!cond) {
						source.IY();
					}

					cond = target == null;
					if (!cond) {
						target.IY();
					}
				} catch (System.IO.IOException) {
				}
			}
		}

		protected internal override void TerminateOperation()
		{
			// Any close error is rethrown as PgpException, and the reader is nulled either way so
			// that a later EnsureReader starts afresh.
			if (reader != null)
			{
				try
				{
					reader.IY();
				}
				catch (Exception ex)
                {
					throw new PgpException(ex);
				} finally {
					reader = null;
				}
			}
		}
	}
}
