/*
 * Coordinates the file side of archive work: an archive is prepared before it is processed, and
 * each entry is then copied to disk and to the progress listener. ProcessArchive runs first for an
 * operation. It checks that output can go somewhere and checks or renames the target through
 * PrepareOutputFile. ExtractStream then copies each entry in fixed-size chunks, sending progress,
 * errors and overwrite questions through the optional Listener. Errors are passed to the listener
 * as a one-element bool array, which it may flip to suppress an error or refuse an overwrite.
 * OperationState, IsCancelled and the byte counters are shared by all of these steps, and setters
 * refuse changes while IsBusy is true.
 */
using System;

namespace PgpPackets
{
	abstract class ArchiveOperation:BaseSocketClient
	{
		public ArchiveOperation(Object context) : base(context)
		{
			this.SetTimeout(0);
		}

		protected internal abstract void TerminateOperation();

		/// <summary>
		/// Returns the attribute flags of a file whose directory status is known.
		/// </summary>
		protected internal int GetAttributes(FileHandle file, bool isDirectory)
		{
			// The caller already knows whether the file is a directory, so BuildAttributes skips
			// the IsDirectory lookup.
			return BuildAttributes(file, isDirectory, true);
		}

		/// <summary>
		/// Builds the attribute flags (directory, hidden, readonly, archive, system) of a file.
		/// </summary>
		protected internal int BuildAttributes(FileHandle file, bool isDirectory, bool isDirectoryKnown)
		{
			// The flag values match System.IO.FileAttributes (ReadOnly 1, Hidden 2, System 4,
			// Directory 16, Archive 32), so ApplyAttributes can cast them straight back. For
			// example, a hidden read-only directory gives 16|2|1 = 19.
			int attributes = 0;
			if (!isDirectoryKnown)
				isDirectory = file.IsDirectory();
			if (isDirectory)
				attributes |= 16;
			System.IO.FileAttributes fileAttributes = new System.IO.FileInfo(file.GetPath()).Attributes;
			if ((fileAttributes & System.IO.FileAttributes.Hidden) == System.IO.FileAttributes.Hidden)
				attributes |= 2;
			if ((fileAttributes & System.IO.FileAttributes.ReadOnly) == System.IO.FileAttributes.ReadOnly)
				attributes |= 1;
			if ((fileAttributes & System.IO.FileAttributes.Archive) == System.IO.FileAttributes.Archive)
				attributes |= 32;
			if ((fileAttributes & System.IO.FileAttributes.System) == System.IO.FileAttributes.System)
				attributes |= 4;
			return attributes;
		}

		protected internal void ApplyAttributes(FileHandle file, int attributes)
		{
			// The whole attribute set is replaced, not merged: any flag missing from the value is
			// cleared on the file.
			new System.IO.FileInfo(file.GetPath()).Attributes = (System.IO.FileAttributes)attributes;
		}

		public string GetHashAlgorithm()
		{
			return FileHashAlgorithm;
		}

		protected internal void ThrowError(int code, string description)
		{
			throw new PgpException(code, description);
		}

		protected internal void ThrowException(Exception e)
		{
			// A PgpException is rethrown unchanged so that its code survives. Any other exception
			// is wrapped.
			if (e is PgpException)
				throw e;
			throw new PgpException(e);
		}

		protected internal void ReportError(string description, int code, int index, string fileName)
		{
			ReportErrorOrRaise(description, code, index, fileName, false);
		}

		/// <summary>
		/// Passes an error to the listener and throws it unless it is ignored.
		/// </summary>
		protected internal void ReportErrorOrRaise(string description, int code, int index, string fileName, bool ignore)
		{
			// The one-element array acts as a by-reference flag that the listener may change. With
			// no listener it keeps its starting value, so the error is thrown unless
			// SuppressErrors or ignore was set.
			bool[] ignoreError = new bool[1];
			ignoreError[0] = SuppressErrors || ignore;
			RaiseError(description, code, index, fileName, ignoreError);
			if (!ignoreError[0])
				throw new PgpException(code, description);
		}

		protected internal void SetInputBytes(byte[] data)
		{
			if (IsBusy())
				ThrowError(125, "Component is busy.");
			// Any idle but unfinished operation is ended before the input source is replaced.
			// ArchiveName is cleared so that the next ProcessArchive takes its no-file branch.
			StopOperation();
			InputStream = new ByteDataSource(data);
			ArchiveName = "";
		}

		protected internal void StopOperation()
		{
			// TerminateOperation runs only when some state is recorded. IO errors while ending it
			// are dropped, so the state is still reset to 0.
			if (OperationState != 0)
			{
				try
				{
					TerminateOperation();
				}
				catch (System.IO.IOException)
				{
				}
			}
			OperationState = 0;
		}

		public override void Dispose(bool newValue)
		{

            if (newValue)
            {
                // Cleanup runs only on an explicit dispose that has not already happened. Any
                // exception from TerminateOperation is swallowed so that base.Dispose is always
                // reached.
                if (!IsDisposed)
                {
                    try
                    {
                        TerminateOperation();
                    }
                    catch (Exception)
                    {
                    }
                }
            }

            base.Dispose(newValue);
		}

		/// <returns><p>Current value of compression level</p></returns>
		public int GetCompressionLevel()
		{
			return CompressionLevel;
		}
		
		public virtual void  SetCompressionLevel(int newValue)
		{
			// The value is clamped to 0..6; for example, 9 becomes 6 and -1 becomes 0.
			CompressionLevel = newValue;
			if (CompressionLevel < 0)
			{
				CompressionLevel = 0;
			}
			if (CompressionLevel > 6)
			{
				CompressionLevel = 6;
			}
		}

		public  void  SetSuppressErrors(bool newValue)
		{
            this.SuppressErrors = newValue;
        }
		
		public void  SetStreaming(bool newValue)
		{
			if (IsBusy())
				ThrowError(125, "Component is busy.");
			EnableStreaming = newValue;
		}
		
		public bool IsStreaming()
		{
			return EnableStreaming;
		}

		protected internal void SetEncoding(string newValue)
		{
			TextEncoding = newValue;
		}
		
		virtual public void  SetArchiveName(System.String newValue)
		{
			if (IsBusy())
				ThrowError(125, "Component is busy.");
			ArchiveName = newValue;
		}
		
		public System.String GetArchiveName()
		{
			return ArchiveName;
		}
		
		virtual public void  Cancel()
		{
			IsCancelled = true;
		}
		
		protected internal bool IsBusy()
		{
			// Only states 2 and 3 count as busy. State 0 means idle, and other values are not
			// treated as busy.
			return (OperationState == 2 || OperationState == 3);
		}
		
		/// <summary>
		/// Parses/normalizes the user-specified file for writing.
		/// Also performs file-existence checks.
		/// </summary>
		internal bool PrepareOutputFile(string[] fileV, int index, bool force)
		{
			// fileV is in/out. The listener may rewrite fileV[0] to redirect the output, and the
			// caller must read the possibly renamed path back from the array.
			bool doWrite = false;
			string origPath = fileV[0];
			FileHandle file = new FileHandle(fileV[0]);
			if (!file.Exists())
				doWrite = true;
			else
			{
				bool[] doUpdate = new bool[1];
				// The default answer to "overwrite?" is AskOverwrite. With no listener an existing
				// file is therefore overwritten when AskOverwrite is true. A renamed path is
				// always written, even if the listener declined the overwrite.
				doUpdate[0] = AskOverwrite;
				ConfirmOverwrite(fileV, doUpdate);
				doWrite = !origPath.Equals(fileV[0]) || doUpdate[0];
			}
			
			// The handle is rebuilt because the listener may have changed the path.
			file = new FileHandle(fileV[0]);
			if (file.Exists() && doWrite)
			{
				// The file already exists; what should we do?
				System.IO.FileInfo f = new System.IO.FileInfo(fileV[0]);
				if ((f.Attributes & System.IO.FileAttributes.ReadOnly) == System.IO.FileAttributes.ReadOnly)
				{
					if (OverwriteReadOnlyFiles)
					{
						// The read-only flag must be cleared before the delete, or deleting the
						// file can fail.
						f.Attributes &= ~ System.IO.FileAttributes.ReadOnly;
						file.Delete(); // delete it
					}
					else
					{
						doWrite = false;
						this.ReportError("File " + fileV[0] + " exists and is readonly.", 112, index, fileV[0]);
					}
				}
			}
			
			// When force is set, directory creation and the probe open are skipped and only the
			// decision is returned.
			if (doWrite && !force)
			{
				CreateOutputDirectories(fileV[0]);
				// attempt to actually open it for writing
				try
				{
					// The file is opened and closed at once, only to prove it is writable before
					// any data is copied. A failure is reported as error 112 and the method
					// returns false.
					FileContentStream f = new FileContentStream(fileV[0]);
					f.Close();
				}
				catch (System.IO.IOException e)
				{
					this.ReportError("Unable to write file: " + PgpException.GetMessage(e), 112, index, fileV[0]);
					return false;
				}
			}
			return doWrite;
		}
		
		/// <summary>
		/// Does basic setup before starting extract.
		/// </summary>
		virtual protected internal bool ProcessArchive()
		{
			if (IsBusy())
				ThrowError(125, "Component is busy.");
            BytesProcessed = 0;
			IsCancelled = false;
			// With no archive name, the target-file checks are skipped. The call fails with 119
			// only when there is neither an OutputStream nor streaming.
			if (ArchiveName.Equals(""))
			{
				// Without a target file and without an output stream,
				// output can only be produced when streaming is enabled.
				if (OutputStream == null)
				{
					if (!EnableStreaming)
					{
						ThrowError(119, "No output would be produced. Specify an archive or enable streaming.");
					}
                }
                return true;
			}
			
			try
			{
                string[] fileArray = new string[1];
                fileArray[0] = ArchiveName;
				bool isOutFile=PrepareOutputFile(fileArray, 0, false);
                // The possibly renamed target from PrepareOutputFile is stored back as the archive
                // name.
                ArchiveName = fileArray[0];
				return isOutFile;
			}
			catch (System.IO.IOException e)
			{
				ThrowException(e);
                return false;
			}
		}
		
		/// <summary>
		/// Creates the directories that the given file path needs.
		/// </summary>
        protected internal void CreateOutputDirectories(System.String filename)
		{
			System.String dirpath = GetDirectoryPath(filename);
			// A bare file name has an empty directory part and needs no directories.
			if (dirpath == null || dirpath.Length == 0)
				return ;
			FileHandle dir = new FileHandle(dirpath);
			if (!dir.Exists())
			{
				bool ok = CreateDirectory(dirpath);
				if (!ok)
					ThrowError(113, "Failed to create necessary directories.");
			}
		}
		
        private bool CreateDirectory(System.String dirpath)
        {
            try
            {

                System.String path = new FileHandle(dirpath).GetPath();
                // Directory.CreateDirectory also creates any missing parent directories. Any
                // exception turns into false, which the caller reports as error 113.
                System.IO.Directory.CreateDirectory(System.IO.Path.GetFullPath(path));
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

		/// <summary>
		/// Copies the data of an entry to a file and/or to the progress listener.
		/// </summary>
		internal bool ExtractStream(string fileName, string entryName, ContentStream source, long modifiedTime, int index, bool force)
		{
			// With no file name and no streaming, the data would go nowhere, so the entry is
			// skipped and false is returned.
			if (fileName.Equals("") && !EnableStreaming)
				return false;
			ContentStream output = null;
			if (!fileName.Equals("") && WriteToFile)
			{
				// Normalized paths are compared so that an entry cannot replace the archive being
				// read.
				if (!ArchiveName.Equals("") && new FileHandle(fileName).GetPath().Equals(new FileHandle(ArchiveName).GetPath()))
					throw new System.IO.IOException("Archive may not be overwritten when decompressing.");
				string[] fileArray = new string[1];
				fileArray[0] = fileName;
				if (!PrepareOutputFile(fileArray, index, force))
					return false;
				fileName = fileArray[0];
				output = (ContentStream)(System.IO.Stream)new EncodingStream(new FileContentStream(fileName, force));
			}

			try
			{
				byte[] buffer = new byte[BufferSize];
				int count;
				int total = 0;
				int expected = 0;
				if (VerifySize)
					expected = source.GetSize();
				while ((count = source.Read(buffer, 0, buffer.Length)) > 0)
				{
					// After a cancel, the loop keeps reading to drain the source but neither
					// writes nor reports the data.
					if (IsCancelled)
						continue;
					// For a seekable source that cannot be reopened, progress is taken from the
					// absolute stream position instead of a running sum of chunk sizes.
					if (source is ISeekableStream && !CanReopenStream())
						BytesProcessed = ((ISeekableStream)source).GetPosition();
					else
						BytesProcessed += count;
					// Data bytes reach the listener only when streaming is on. Otherwise it gets
					// position updates with a null buffer.
					if (EnableStreaming)
						ReportProgress(buffer, 0, count, entryName, BytesProcessed);
					else
						ReportProgress(null, 0, 0, entryName, BytesProcessed);
					total += count;
					if (output != null)
						output.Write(buffer, 0, count);
					DoEvents(0);
				}
				// When no total size is known, percentages cannot be computed, so one event
				// reporting 100% is sent.
				if (TotalBytes == 0)
				{
					OnProgress(ClientConstants.EmptyBuffer, entryName, 0, 100);
				}
				// The check is made only when VerifySize was set. A short or long read raises 156,
				// which the listener may ignore.
				if (VerifySize && total != expected && !IsCancelled)
				{
					bool[] ignore = new bool[1];
					string message = "Unexpected EOF in archive.";
					RaiseError(message, 156, index, fileName, ignore);
					if (!ignore[0])
					{
						ThrowError(156, message);
					}
				}
			}
			catch (Exception e)
			{
				// The output file is closed before the error propagates so that its handle is
				// released. Errors during that close are dropped.
				try
				{
					if (output != null)
						output.Close();
				}
				catch (Exception)
				{
				}
				ThrowException(e);
			}

			try
			{
				// ArchiveReader and CompressedStream sources are left open, while other sources
				// are closed here. Closing may raise the checksum error handled below.
				if (!(source is ArchiveReader) && !(source is CompressedStream))
					source.Close();
			}
			catch (PgpException e)
			{
				try
				{
					if (output != null)
						output.Close();
				}
				catch (Exception)
				{
				}
				// Only a checksum failure (127) is turned into a report, and not while cancelled.
				// Every other PgpException is rethrown.
				if (e.GetCode() == 127)
				{
					if (!IsCancelled)
						this.ReportError("The CRC checksum is incorrect.", 127, index, fileName);
				}
				else
				{
					throw;
				}
			}

			if (!fileName.Equals("") && WriteToFile)
			{
				output.Close();
				// A cancelled extract deletes its partial file when DeleteOnAbort is set.
				// Otherwise the entry's modified time is applied, and a failure is reported as 128
				// rather than thrown.
				if (IsCancelled && DeleteOnAbort)
				{
					try
					{
						new FileHandle(fileName).Delete();
					}
					catch (Exception)
					{
					}
				}
				else if (PreserveModifiedTime)
				{
					try
					{
						if (!new FileHandle(fileName).SetLastModified(modifiedTime))
							this.ReportError("Unable to set file date.", 128, index, fileName);
					}
					catch (Exception)
					{
						this.ReportError("Unable to set file date.", 128, index, fileName);
					}
				}
			}
			return true;
		}
		
		protected internal override string GetSetting(IPropertyReader ctx)
		{
			// Each name branch reads the value when IsGet is true and otherwise stores it and
			// returns an empty string. Booleans come back as "True" or "False", and unmatched
			// names fall through to the base class.
			if (ctx.IsNamed("encoding"))
			{
				if (ctx.IsGet())
				{
					return TextEncoding;
				}
				SetEncoding(ctx.GetString());
				return "";
			}
			if (ctx.IsNamed("overwritereadonlyfiles"))
			{
				if (ctx.IsGet())
				{
					return OverwriteReadOnlyFiles.ToString();
				}
				OverwriteReadOnlyFiles = ctx.GetBool();
				return "";
			}
			if (ctx.IsNamed("DeleteOnAbort"))
			{
				if (ctx.IsGet())
				{
					return DeleteOnAbort.ToString();
				}
				DeleteOnAbort = ctx.GetBool();
				return "";
			}
            if (ctx.IsNamed("CloseStreamAfterCompress"))
            {
                if (ctx.IsGet())
                {
                    return CloseStreamAfterCompress.ToString();
                }
                CloseStreamAfterCompress = ctx.GetBool();
                return "";
            }
            if (ctx.IsNamed("CloseStreamAfterExtract"))
            {
                if (ctx.IsGet())
                {
                    return CloseStreamAfterExtract.ToString();
                }
                CloseStreamAfterExtract = ctx.GetBool();
                return "";
            }
			if (ctx.IsNamed("WriteToFile"))
			{
				if (ctx.IsGet())
				{
					return WriteToFile.ToString();
				}
				WriteToFile = ctx.GetBool();
				return "";
			}
			if (ctx.IsNamed("PreserveModifiedTime"))
			{
				if (ctx.IsGet())
				{
					return PreserveModifiedTime.ToString();
				}
				PreserveModifiedTime = ctx.GetBool();
				return "";
			}
			if (ctx.IsNamed("fileHashAlgorithm"))
			{
				if (ctx.IsGet())
				{
					return FileHashAlgorithm ?? "";
				}
				FileHashAlgorithm = ctx.GetValue();
				return "";
			}
			if (ctx.IsNamed("CheckForFileLocks"))
			{
				if (ctx.IsGet())
				{
					return CheckForFileLocks.ToString();
				}
				CheckForFileLocks = ctx.GetBool();
				return "";
			}
			return base.GetSetting(ctx);
		}
		
		public void  ReportProgress(byte[] data, int offset, int length, string destination, long position)
		{
            long p = 0;
            // The percentage is 0 when TotalBytes is unknown. For example, position 500 of 2000
            // gives 25.
            if (TotalBytes != 0)
                p = (100 * position) / TotalBytes;
            // A slice at an offset or a partly filled buffer is copied to an array of the exact
            // length, so listeners see only the bytes written.
            if (offset != 0 || (length != 0 && length < data.Length))
            {
                byte[] nwSrc = new byte[length];
                ArrayUtil.Copy(data, offset, nwSrc, 0, length);
                OnProgress(nwSrc, destination, position, (int) p);
            }
            else
                OnProgress(data, destination, position, (int) p);
		}
		
		virtual protected internal void OnProgress(byte[] archiveData, string filename, long filePosition, int percentDone)
		{
            // All the listener hooks do nothing without a listener, leaving any cancel array at
            // the value the caller put in it.
            if (Listener != null)
                Listener.Process(archiveData, filename, filePosition, percentDone);
		}

		public void  ConfirmOverwrite(string[] filenames, bool[] cancel)
		{
            if (Listener != null)
                Listener.ResolveFilenames(filenames, cancel);
		}
				
		public void  RaiseError(string description, int errorCode, int index, string fileName, bool[] cancel)
		{
            if (Listener != null)
                Listener.Error(description, errorCode, index, fileName, cancel);
		}
				
		public void  Prompt(int index, bool[] cancel)
		{
            if (Listener != null)
                Listener.FileOverwritten(index, cancel);
		}
				
		public void  NotifyPhase(int index)
		{
            if (Listener != null)
                Listener.FileCompleted(index);
		}
				
		/// <summary>
		/// Converts '/' separators to the local directory separator.
		/// </summary>
		protected internal System.String ToArchivePath(System.String name)
		{
			return name.Replace('/', PathSeparator);
		}
		
		/// <summary>
		/// Normalizes a file to remove the arch:///path portion.
		/// </summary>
		protected internal System.String FromArchivePath(System.String name)
		{
			// Only the text after the last ':' is kept, and local separators become '/'. For
			// example, on a backslash platform "x:dir\f" becomes "dir/f".
			int path = name.LastIndexOf(':');
			if (path != -1)
				name = StringUtil.Substring(name, path + 1);
			return name.Replace(PathSeparator, '/');
		}
		
		protected internal System.String GetDirectoryPath(System.String f)
		{
			// For example, "/a" gives "/", "f.txt" gives "", "C:\f.txt" keeps the separator as
			// "C:\", and "dir/sub/f" gives "dir/sub".
			int lastbackslash = LastSeparatorIndex(f);
			if (lastbackslash == 0)
				return StringUtil.Substring(f, 0, 1);
			// root
			if (lastbackslash == - 1)
				return "";
			// no path
			if (lastbackslash > 1 && f[lastbackslash - 1] == ':')
				return StringUtil.Substring(f, 0, lastbackslash + 1);
			return StringUtil.Substring(f, 0, lastbackslash);
		}

		protected internal System.String UnescapeBrackets(System.String src)
		{
			// For example, "\[x\]" becomes "[x]".
			return src.Replace("\\[", "[").Replace("\\]", "]");
		}

		protected internal System.String GetFileName(System.String f)
		{
			int lastback = LastSeparatorIndex(f);
			if (lastback == - 1)
			{
				return f;
			}
			// For example, "dir/f.txt" gives "f.txt".
			return StringUtil.Substring(f, lastback + 1);
		}

		protected internal int LastSeparatorIndex(System.String f)
		{
			// Both separators are accepted whatever the platform, and the later one wins. For
			// example, "a/b\c" gives 3; -1 means neither is present.
			int lastback = f.LastIndexOf('\\');
			int lastfront = f.LastIndexOf('/');
			if (lastback > lastfront)
				lastfront = lastback;
			return lastfront;
		}
		
		virtual protected internal bool CanReopenStream()
		{
			return false;
		}
        
        /// <summary>
        /// This is the chunk size for each read in ExtractStream.
        /// </summary>
        protected internal static int BufferSize = 4096;
        protected internal static char PathSeparator = FileHandle.GetSeparatorChar();
        /// <summary>
        /// This is true when the local separator is '/', in which case ToArchivePath and
        /// FromArchivePath leave separators unchanged.
        /// </summary>
        protected internal static bool IsUnixSeparator = '/' == PathSeparator;

		protected internal long StreamLength = 0L;

		protected internal int OperationState = 0;

		protected internal System.String TextEncoding = "";
		
		protected internal bool IsCancelled = false;
		
		/// <summary> Delete the output file when the operation is cancelled (default=true).</summary>
		protected internal bool DeleteOnAbort = true;
		
        protected internal bool CloseStreamAfterCompress = true;
		
        protected internal bool CloseStreamAfterExtract = true;

        protected internal bool WriteToFile = true;
		
        protected internal bool PreserveModifiedTime = true;
		
		protected internal ContentStream OutputStream = null;

		protected internal ContentStream InputStream = null;

		protected internal bool VerifySize = false;

		protected internal string FileHashAlgorithm = "";

        protected internal bool CheckForFileLocks = false;

		internal IProgressListener2 Listener = null;

		/// <summary>
		/// This is the starting overwrite answer given to the listener in PrepareOutputFile.
		/// </summary>
		protected internal bool AskOverwrite = true;

		protected internal bool SuppressErrors = false;
		
		protected internal bool OverwriteReadOnlyFiles = false;
		
		protected internal int CompressionLevel = 4;
		
		protected internal bool EnableStreaming = false;
		
		/// <summary>
		/// This counter is reset by ProcessArchive. Divided by TotalBytes, it gives the percentage
		/// in ReportProgress.
		/// </summary>
		protected internal long BytesProcessed = 0L;

		protected internal long TotalBytes = 0L;

		protected internal string ArchiveName = "";
	}
}
