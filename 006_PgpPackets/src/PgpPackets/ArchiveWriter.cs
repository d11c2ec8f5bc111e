/*
 * Extracts data from an archive given as a stream or a file name through one CompressedStream,
 * handling one entry per call. EnsureArchiveOpen opens the source, then OpenForWriting calls
 * ExtractCurrentEntry. That method names the output with BuildEntryName, lets Prompt skip or
 * rename it, hands the stream to ExtractStream and advances entryIndex. These steps share
 * compressedStream, entryIndex and isOpen; OpenArchiveStream creates the stream only when none
 * exists and resets entryIndex when it does. Changing the archive name or stream drops the current
 * stream through TerminateOperation.
 */
namespace PgpPackets
{
    using System;
    using System.IO;

    internal sealed class ArchiveWriter : ArchiveOperation, IArchiveWriter
    {
        private int entryIndex = 0;
        /// <summary>
        /// Starts at 9 and is read and written here only through the "BlockSize" setting.
        /// </summary>
        private int blockSize = 9;
        private bool isOpen = false;
        /// <summary>
        /// When set, entries after the first reach ExtractStream with its last flag true, and
        /// BuildEntryName adds no index prefix.
        /// </summary>
        private bool mergeEntries = false;
        private string entryName = "";
        private string entryPrefix = "";
        private ContentStream pendingStream = null;
        private CompressedStream compressedStream = null;
        private byte[] blockBuffer = ClientConstants.zh;

        public ArchiveWriter(object handler, object owner) : base(owner)
        {
            // The handler becomes Listener only when it is a ProgressHandler; any other object is
            // ignored.
            if (handler is ProgressHandler)
            {
                Listener = (ProgressHandler)handler;
            }
        }

        protected internal override string GetSetting(IPropertyReader setting)
        {
            if (setting.e("writetoprogressevent"))
            {
                // Each name works both ways: when setting.G() holds, the value is returned as
                // text; otherwise the value is stored and "" is returned.
                if (setting.G())
                    return IsStreaming().ToString();
                SetStreaming(setting.f());
                return "";
            }
            if (setting.e("BlockSize"))
            {
                if (setting.G())
                    return blockSize.ToString();
                blockSize = setting.h();
                return "";
            }
            if (setting.e("MergeExtractedData"))
            {
                if (setting.G())
                    return mergeEntries.ToString();
                mergeEntries = setting.f();
                return "";
            }
            return base.GetSetting(setting);
        }

        public void FromArchivePath(string name)
        {
            // Only OperationState 2 blocks the change here, rather than the full IsBusy() check.
            if (OperationState == 2)
                ThrowError(125, "Component is busy.");
            entryName = ToArchivePath(name);
        }

        public override void SetArchiveName(string name)
        {
            base.SetArchiveName(name);
            // Dropping the open stream makes the next OpenArchiveStream start over on the new
            // source, with entryIndex back at 0.
            TerminateOperation();
        }

        public void SetArchiveStream(ContentStream stream)
        {
            InputStream = stream;
            TerminateOperation();
        }

        public void OpenForWriting()
        {
            if (IsBusy())
                ThrowError(125, "Component is busy.");
            IsCancelled = false;
            // The archive is opened first and one entry extracted. Then GetArchiveName() decides
            // the state: true leaves OperationState at 0, false sets 1 and has the stream closed
            // with IY() and dropped.
            EnsureArchiveOpen();
            ExtractCurrentEntry();
            if (this.GetArchiveName())
            {
                OperationState = 0;
            }
            else
            {
                OperationState = 1;
                if (this.compressedStream != null)
                {
                    this.compressedStream.IY();
                    this.compressedStream = null;
                }
            }
        }

        protected internal override void TerminateOperation()
        {
            if (this.compressedStream != null)
            {
                try
                {
                    // Any exception from IY() is wrapped in a PgpException. The finally block
                    // clears the field either way.
                    this.compressedStream.IY();
                }
                catch (Exception ex)
                {
                    throw new PgpException(ex);
                }
                finally
                {
                    this.compressedStream = null;
                }
            }
        }

        /// <summary>
        /// Opens the stream if needed and swallows a PgpException from doing so. The result is
        /// compressedStream.q(), or false when there is no stream.
        /// </summary>
        public bool GetArchiveName()
        {
            try
            {
                OpenArchiveStream();
            }
            catch (PgpException)
            {
            }
            return this.compressedStream != null ? this.compressedStream.q() : false;
        }

        public void EnsureArchiveOpen()
        {
            if (IsBusy())
                ThrowError(125, "Component is busy.");
            // Either InputStream or ArchiveName is required; otherwise error 119 is raised.
            if (InputStream == null && ArchiveName.Equals(""))
                ThrowError(119, "A valid archive filename must be specified.");
            // isOpen keeps this block from repeating until ExtractCurrentEntry or a new
            // OpenArchiveStream clears it.
            if (!isOpen)
            {
                try
                {
                    OpenArchiveStream();
                    if (this.GetArchiveName())
                        this.compressedStream.b();
                    isOpen = true;
                }
                catch (PgpException ex)
                {
                    // On failure, IY() is called on a stream built from ArchiveName but not on one
                    // wrapping a caller's InputStream. In both cases the field is cleared and the
                    // exception rethrown.
                    if (this.compressedStream != null)
                    {
                        if (InputStream == null)
                            this.compressedStream.IY();
                        this.compressedStream = null;
                    }
                    throw ex;
                }
            }
        }

        public void WriteBytes(byte[] buffer, int offset, int length)
        {
            // Forwards to ReportProgress with ArchiveName and the current BytesProcessed.
            this.ReportProgress(buffer, offset, length, ArchiveName, BytesProcessed);
        }

        private void ExtractCurrentEntry()
        {
            if (InputStream == null && ArchiveName.Equals(""))
                ThrowError(119, "A valid archive stream or filename must be specified.");
            // entryName holds the built name while Prompt runs. The finally block restores the
            // saved name, sets OperationState to 1 and clears isOpen.
            string savedName = entryName;
            string outputName = this.BuildEntryName();
            entryName = outputName;
            try
            {
                try
                {
                    BytesProcessed = 0L;
                    OpenArchiveStream();
                    // TotalBytes is set from compressedStream.y().
                    TotalBytes = this.compressedStream.y();
                    if (this.GetArchiveName())
                        this.compressedStream.s(false);
                    OperationState = 3;
                    bool[] skip = new bool[1];
                    string promptedName = entryName;
                    Prompt(this.entryIndex, skip);
                    // Unless StringUtil.G(entryName, promptedName) holds after Prompt, the output
                    // name is rebuilt from the current entryName.
                    if (!StringUtil.G(entryName, promptedName))
                        outputName = this.BuildEntryName();
                    bool skipped = skip[0];
                    // A skipped entry goes to DrainStream instead of ExtractStream; so does an
                    // entry for which ExtractStream returns false.
                    if (skipped)
                    {
                        DrainStream();
                    }
                    else
                    {
                        long modified = TimeUtils.t(DateTime.Now.Ticks);
                        // The last argument is true only for entries after the first when
                        // mergeEntries is set. The time given is TimeUtils.t of
                        // DateTime.Now.Ticks.
                        if (!this.ExtractStream(outputName, outputName, this.compressedStream, modified, 0, this.entryIndex != 0 && mergeEntries))
                            DrainStream();
                    }
                    if (!IsCancelled && !skipped)
                    {
                        NotifyPhase(this.entryIndex);
                        this.IB(0);
                    }
                    // entryIndex advances for skipped entries too, and BuildEntryName uses it for
                    // its numeric prefix.
                    this.entryIndex++;
                }
                catch (Exception ex)
                {
                    // On failure the stream is closed and dropped, errors from that cleanup are
                    // ignored, and the original exception goes to ThrowException.
                    try
                    {
                        if (this.compressedStream != null)
                            this.compressedStream.IY();
                        this.compressedStream = null;
                    }
                    catch (Exception)
                    {
                    }
                    ThrowException(ex);
                }
            }
            finally
            {
                entryName = savedName;
                OperationState = 1;
                isOpen = false;
            }
        }

        private void DrainStream()
        {
            if (this.compressedStream != null)
            {
                // Calls IH() repeatedly until it returns -1.
                while (this.compressedStream.IH() != -1)
                {
                }
            }
        }

        private void OpenArchiveStream()
        {
            // Runs only when no stream exists. InputStream takes priority over ArchiveName, and if
            // neither is set the field stays null.
            if (this.compressedStream == null)
            {
                try
                {
                    if (InputStream != null)
                    {
                        this.compressedStream = new CompressedStream(InputStream);
                        // A caller's stream gets CloseStreamAfterExtract through r(). A named file
                        // is opened as a FileDataSource, with FileHandle(ArchiveName).h() passed
                        // alongside.
                        this.compressedStream.r(CloseStreamAfterExtract);
                    }
                    else if (ArchiveName.Length > 0)
                    {
                        FileHandle file = new FileHandle(ArchiveName);
                        this.compressedStream = new CompressedStream(new FileDataSource(ArchiveName), file.h());
                    }
                }
                catch (IOException ex)
                {
                    try
                    {
                        if (this.compressedStream != null)
                            this.compressedStream.IY();
                    }
                    catch (Exception)
                    {
                    }
                    throw new PgpException(ex);
                }
                // These resets happen only when a new stream was created.
                this.entryIndex = 0;
                isOpen = false;
            }
        }

        /// <summary>
        /// Returns "" when both prefix and entryName are empty, and entryName alone when there is
        /// no prefix. Otherwise the name is built from the prefix, then an index and '_' after the
        /// first entry unless merging, then the file part of entryName (if it has no directory) or
        /// of ArchiveName. A file part ending in ".bz2" in any case goes through
        /// StringUtil.q(fileName, 0, Length - 4). Example: prefix "out/", empty entryName,
        /// ArchiveName "data.tar" and entryIndex 2 give "out/2_data.tar".
        /// </summary>
        private string BuildEntryName()
        {
            if (entryPrefix.Length == 0 && entryName.Length == 0)
                return "";
            string result = "";
            if (entryPrefix.Length > 0)
            {
                // A non-empty prefix also has CreateOutputDirectories called on it.
                CreateOutputDirectories(entryPrefix);
                result = entryPrefix;
            }
            string directory = GetDirectoryPath(entryName);
            if (entryPrefix.Length == 0 && entryName.Length > 0)
            {
                result += entryName;
            }
            else
            {
                bool useEntryName = directory.Length == 0 && entryName.Length > 0;
                string fileName = GetFileName(useEntryName ? entryName : ArchiveName);
                if (fileName.ToLower().EndsWith(".bz2"))
                    fileName = StringUtil.q(fileName, 0, fileName.Length - 4);
                if (this.entryIndex > 0 && !useEntryName && !mergeEntries)
                    result = string.Concat(result, this.entryIndex, "_");
                result += fileName;
            }
            if (result.Length == 0)
                result = "noname";
            return result;
        }
    }
}
