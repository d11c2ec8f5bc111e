/*
 * Builds and processes an archive's entry list. It gathers entries from the file system or from a
 * '|'-separated list of paths and wildcard patterns, selects which entries take part, totals their
 * sizes and runs a per-entry loop that subclasses fill in through ProcessEntry and the OnPrepare,
 * OnBeginRun and OnFinish hooks. ProcessFileList feeds ProcessPath, which hands a plain path to
 * CollectEntries and a pattern to ScanDirectory; CollectExistingPaths keeps files already listed
 * from being added twice. CalculateTotals or RunExtraction then fill EntryProcessed, which
 * parallels Entries by index, and ExtractEntries walks the entries and lets Prompt veto each one.
 * Exclusion works the same way on every path: AttributeFlags is tested against each entry's
 * GetUserId() bits, and IncludePattern is tested through MatchesEntry.
 */
namespace PgpPackets
{
    using System;
    using System.IO;

    internal abstract class ArchiveEngine : ArchiveOperation
    {
        /// <summary>
        /// Read by ScanDirectory to decide whether to descend into subdirectories, by ProcessPath
        /// as the recurse flag for CollectEntries, and by MatchesEntry to let wildcard patterns
        /// also match in subdirectories. It is set through IsBusy(bool) and read through
        /// IsOverwriting().
        /// </summary>
        protected internal bool OverwriteExisting;
        /// <summary>
        ///   Directory prefix used for the files that are written.
        /// </summary>
        protected internal string BasePath = "";
        /// <summary>
        ///   The data for the entire archive (all files in it).
        /// </summary>
        protected internal PacketList Entries = new PacketList();
        /// <summary>
        ///   Array specifying the files that will be extracted.
        /// </summary>
        protected internal bool[] EntryProcessed = new bool[0];
        /// <summary>
        /// Holds patterns separated by '|'. An entry that matches them is left out, both in
        /// ShouldSkipEntry and in RunExtraction's mask selection. An empty value yields no usable
        /// pattern in MatchesEntry, so it excludes nothing.
        /// </summary>
        protected internal string IncludePattern = "";
        /// <summary>
        /// A bit mask tested against each entry's GetUserId(). Any shared bit excludes the entry in
        /// ShouldSkipEntry and again in ExtractEntries. It is exposed as the "excludedattributes"
        /// setting in letter form.
        /// </summary>
        protected internal int AttributeFlags = 0;
        /// <summary>
        /// Exposed as the "ExtractFilesOnly" setting. When true, ExtractEntries cuts each entry's
        /// full path down to its file-name part before ProcessEntry runs.
        /// </summary>
        private bool finished = false;

        public ArchiveEngine(object owner) : base(owner)
        {
            // Both flags start true, the same values ResetState restores through SetEnabled(true)
            // and IsBusy(true).
            AskOverwrite = true;
            OverwriteExisting = true;
        }

        public override void SetArchiveName(string name)
        {
            if (IsBusy())
                ThrowError(125, "Component is busy.");
            try
            {
                // Sizes are reset before the name changes, so entries stop reporting lengths
                // recorded for the previous archive.
                this.ResetEntrySizes();
                StopOperation();
                base.SetArchiveName(name);
            }
            catch (IOException ex)
            {
                // An IOException from these steps is handed to ThrowException instead of leaving
                // the method as is.
                ThrowException(ex);
            }
        }

        /// <summary>
        /// Sets both compressed size and data length to -1 on each entry the loop visits. That pair
        /// makes ArchiveEntry.GetDataLength skip the stored length and fall back to its FileHandle
        /// lookup.
        /// </summary>
        protected internal void ResetEntrySizes()
        {
            for (int index = 0; index < this.Entries.r(); index++)
            {
                ((ArchiveEntry)this.Entries.b(index)).SetCompressedSize(-1L);
                ((ArchiveEntry)this.Entries.b(index)).SetDataLength(-1L);
            }
        }

        /// <summary>
        ///   A simple wildcard mask to restrict extraction to certain files only.
        /// </summary>
        public void SetIncludePattern(string pattern)
        {
            if (IsBusy())
                ThrowError(125, "Component is busy.");
            // The pattern is only stored here; it takes effect in ShouldSkipEntry and
            // RunExtraction, where a match excludes the entry.
            IncludePattern = pattern;
        }

        private void SetAttributeFlags(int flags)
        {
            if (IsBusy())
                ThrowError(125, "Component is busy.");
            AttributeFlags = flags;
        }

        private void ParseAttributeFlags(string value)
        {
            try
            {
                // The value is first given to FileAttributeMap.C. If anything throws there, the
                // exception is swallowed and the string is read as letters instead.
                SetAttributeFlags(FileAttributeMap.C(value));
                return;
            }
            catch (Exception)
            {
            }
            int flags = 0;
            // Letters are case-insensitive, and their order and repeats make no difference. For
            // example, "rh" becomes "RH" and yields 1 | 2 = 3. Unrecognized letters add nothing.
            value = value.ToUpper();
            if (value.IndexOf('H') != -1)
                flags |= 2;
            if (value.IndexOf('S') != -1)
                flags |= 4;
            if (value.IndexOf('A') != -1)
                flags |= 32;
            if (value.IndexOf('R') != -1)
                flags |= 1;
            SetAttributeFlags(flags);
        }

        public string GetAttributeFlags()
        {
            // Letters are produced in the fixed order H, S, A, R from bits 2, 4, 32 and 1. So 35
            // (32 | 2 | 1) reads back as "HAR", and any other bits do not appear.
            string flags = "";
            if ((AttributeFlags & 2) == 2)
                flags += "H";
            if ((AttributeFlags & 4) == 4)
                flags += "S";
            if ((AttributeFlags & 32) == 32)
                flags += "A";
            if ((AttributeFlags & 1) == 1)
                flags += "R";
            return flags;
        }

        public bool IsFinished()
        {
            return finished;
        }

        public void SetFinished(bool value)
        {
            finished = value;
        }

        public void SetEnabled(bool value)
        {
            // Only AskOverwrite changes, and no busy check is made.
            AskOverwrite = value;
        }

        /// <summary>
        ///   Specifies whether to extract files in archive subdirectories.
        /// </summary>
        public void IsBusy(bool value)
        {
            if (IsBusy())
                ThrowError(125, "Component is busy.");
            // This overload stores OverwriteExisting and does not touch any busy state. It throws
            // 125 first if a run is in progress.
            OverwriteExisting = value;
        }

        /// <summary>
        ///   Specifies whether to extract files in archive subdirectories.
        /// </summary>
        public bool IsOverwriting()
        {
            return OverwriteExisting;
        }

        public virtual void SetBaseDirectory(string path)
        {
            // ToArchivePath converts the path. A PathSeparator is then appended when the original
            // path is non-empty and ends in neither '/' nor '\'. For example, "out" becomes "out"
            // plus the separator. WriteFile puts this value in front of each written path.
            BasePath = base.ToArchivePath(path);
            if (!path.Equals("") && !EndsWithSeparator(path))
                BasePath = string.Concat(BasePath, ArchiveOperation.PathSeparator);
        }

        protected internal override string GetSetting(IPropertyReader setting)
        {
            // Each recognized name works in both directions. When setting.G() holds, the current
            // value is returned as text; otherwise the value carried by the setting is applied and
            // "" is returned.
            if (setting.e("excludedattributes"))
            {
                if (setting.G())
                    return this.GetAttributeFlags() ?? "";
                ParseAttributeFlags(setting.A());
                return "";
            }
            // Reading returns Ip() as text, while writing passes the flag to SuppressErrors.
            if (setting.e("GuiAvailable"))
            {
                if (setting.G())
                    return Convert.ToString(Ip());
                SuppressErrors(setting.f());
                return "";
            }
            if (setting.e("ExtractFilesOnly"))
            {
                if (setting.G())
                    return Convert.ToString(IsFinished());
                SetFinished(setting.f());
                return "";
            }
            // Any other setting name is left to the base class.
            return base.GetSetting(setting);
        }

        protected internal bool WriteFile(string path, string archivePath, ContentStream source, long modified, int index)
        {
            // BasePath is applied only when a non-empty path is written to a file. In every other
            // case the path reaches ExtractStream unchanged.
            if (!path.Equals("") && WriteToFile)
            {
                path = BasePath + path;
                base.CreateOutputDirectories(path);
                // An existing path is accepted only for an entry whose archivePath ends in '/'. In
                // that case its time is set when PreserveModifiedTime is on, and true is returned
                // without calling ExtractStream. Any other entry at that path throws 112.
                if (PathExists(path))
                {
                    if (!archivePath.EndsWith("/"))
                        throw new PgpException(112, "Can't write file " + path + ": a directory of that name already exists.");
                    if (PreserveModifiedTime)
                        new FileHandle(path).C(modified);
                    return true;
                }
            }
            try
            {
                // An IOException here becomes a ThrowException call followed by a false result.
                return this.ExtractStream(path, archivePath, source, modified, index, false);
            }
            catch (IOException ex)
            {
                ThrowException(ex);
                return false;
            }
        }

        /// <summary>
        /// Returns true when the entry at index is to be left out. The checks run in this order: an
        /// empty full path keeps the entry; a bit shared between AttributeFlags and GetUserId()
        /// drops it; an entry whose FileHandle t() form equals that of ArchiveName drops it;
        /// finally, a match against IncludePattern with paths resolved drops it.
        /// </summary>
        protected internal bool ShouldSkipEntry(int index)
        {
            if (((ArchiveEntry)this.Entries.b(index)).GetFullPath().Equals(""))
                return false;
            if ((AttributeFlags & ((ArchiveEntry)this.Entries.b(index)).GetUserId()) != 0)
                return true;
            if (!ArchiveName.Equals(""))
            {
                string entryPath = new FileHandle(((ArchiveEntry)this.Entries.b(index)).GetFullPath()).t();
                string archivePath = new FileHandle(ArchiveName).t();
                if (entryPath.Equals(archivePath))
                    return true;
            }
            return MatchesEntry(((ArchiveEntry)this.Entries.b(index)).GetFullPath(), IncludePattern, true);
        }

        /// <summary>
        /// Returns true for an empty path, and also when opening the file fails, after calling
        /// ReportError with code 111. Returns false for an entry with a compressed source, which
        /// must also have a file name or 124 is thrown. Also returns false when
        /// FileHandle(path).r() holds, and when the open succeeds.
        /// </summary>
        protected internal bool ValidateSource(string path, int index)
        {
            if (((ArchiveEntry)this.Entries.b(index)).GetCompressedSource() != null)
            {
                if (((ArchiveEntry)this.Entries.b(index)).GetFileName().Length == 0)
                    throw new PgpException(124, "Must specify a compressed name when using the InputStream functionality.");
                return false;
            }
            if (path.Equals(""))
                return true;
            if (new FileHandle(path).r())
                return false;
            try
            {
                // With CheckForFileLocks, a FileStream is opened with read sharing and closed at
                // once. Otherwise a FileDataSource is created and IY() is called on it. In both
                // cases only an IOException counts as failure.
                if (CheckForFileLocks)
                {
                    FileStream stream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read);
                    stream.Close();
                }
                else
                {
                    FileDataSource source = new FileDataSource(path);
                    source.IY();
                }
            }
            catch (IOException)
            {
                this.ReportError("Could not open file for read.", 111, index, path);
                return true;
            }
            return false;
        }

        protected internal bool CalculateTotals()
        {
            if (IsBusy())
                ThrowError(125, "Component is busy.");
            StopOperation();
            BytesProcessed = 0L;
            TotalBytes = 0L;
            // EntryProcessed is replaced only when it is too short, so it may be longer than the
            // entry list. Only indexes the loop reaches are rewritten.
            if (this.EntryProcessed.Length < this.Entries.r())
                this.EntryProcessed = new bool[this.Entries.r()];
            for (int index = 0; index < this.Entries.r(); index++)
            {
                ArchiveEntry entry = (ArchiveEntry)this.Entries.b(index);
                // An entry without an archive name takes GetFileName of its full path.
                if (entry.GetFileName().Equals(""))
                    entry.SetFileName(GetFileName(entry.GetFullPath()));
                bool skip = ShouldSkipEntry(index);
                // The selection flag is the inverse of ShouldSkipEntry.
                this.EntryProcessed[index] = !skip;
                if (!skip)
                {
                    // A selected entry with a compressed source adds that source's aau.Length. Any
                    // other selected entry adds GetDataLength(), which returns -1 when it finds no
                    // length.
                    if (entry.GetCompressedSource() != null)
                        TotalBytes += entry.GetCompressedSource().aau.Length;
                    else
                        TotalBytes += entry.GetDataLength();
                }
            }
            // The result is always true.
            return true;
        }

        protected internal override bool ProcessArchive()
        {
            if (IsBusy())
                ThrowError(125, "Component is busy.");
            StopOperation();
            // Totals are recomputed only after the base step succeeds; a false from the base is
            // passed straight back.
            if (!base.ProcessArchive())
                return false;
            return CalculateTotals();
        }

        private void ExtractEntries(bool useSelection)
        {
            // OperationState is 3 while entries are processed and 1 afterwards. A ProcessEntry
            // failure sets it to 1 just around ReportError.
            OperationState = 3;
            for (int index = 0; index < this.Entries.r(); index++)
            {
                if (IsCancelled)
                    break;
                // A one-element array lets Prompt change the skip decision. It starts true only
                // when selection is in use and the entry is not marked in EntryProcessed.
                bool[] skip = new bool[] { useSelection && !this.EntryProcessed[index] };
                Prompt(index, skip);
                if (skip[0])
                    continue;
                // Attribute exclusion is applied after Prompt, so Prompt cannot bring back an
                // entry whose GetUserId() bits overlap AttributeFlags.
                if ((((ArchiveEntry)this.Entries.b(index)).GetUserId() & AttributeFlags) != 0)
                    continue;
                OnEntryStarting(index);
                try
                {
                    // The shortened full path stays on the entry after this run.
                    if (IsFinished())
                        ((ArchiveEntry)this.Entries.b(index)).SetFullPath(GetFileName(((ArchiveEntry)this.Entries.b(index)).GetFullPath()));
                    ProcessEntry(index);
                }
                catch (PgpException ex)
                {
                    // A PgpException from one entry goes to ReportError with ex.A() and ex.L(),
                    // and the loop moves on to the next entry. Other exception types leave the
                    // loop.
                    OperationState = 1;
                    this.ReportError(ex.A(), ex.L(), index, ((ArchiveEntry)this.Entries.b(index)).GetFullPath());
                    OperationState = 3;
                }
                // NotifyPhase runs for each entry that got past Prompt and attribute filtering,
                // whether ProcessEntry succeeded or not.
                NotifyPhase(index);
            }
            OperationState = 1;
        }

        /// <summary>
        /// Called for each entry just before ProcessEntry. It does nothing here.
        /// </summary>
        protected internal virtual void OnEntryStarting(int index)
        {
        }

        private void RunExtraction(bool useMask, string mask)
        {
            try
            {
                // Cancellation is cleared before the busy check, so even a rejected run resets
                // IsCancelled.
                IsCancelled = false;
                if (IsBusy())
                    ThrowError(125, "Component is busy.");
                // OnPrepare is skipped when OperationState is already 1.
                if (OperationState != 1)
                    OnPrepare();
                OnBeginRun();
                BytesProcessed = 0L;
                TotalBytes = 0L;
                // With a mask, an entry is selected when its archive file name matches mask and
                // does not match IncludePattern, both tested without path resolution. Only
                // selected entries add to TotalBytes; for example, three selected entries of 10,
                // 20 and 30 bytes give 60.
                if (useMask)
                {
                    if (this.EntryProcessed.Length < this.Entries.r())
                        this.EntryProcessed = new bool[this.Entries.r()];
                    for (int index = 0; index < this.Entries.r(); index++)
                    {
                        string name = ((ArchiveEntry)this.Entries.b(index)).GetFileName();
                        this.EntryProcessed[index] = MatchesEntry(name, mask, false) && !MatchesEntry(name, IncludePattern, false);
                        if (this.EntryProcessed[index])
                            TotalBytes += ((ArchiveEntry)this.Entries.b(index)).GetDataLength();
                    }
                }
                else
                {
                    // Without a mask, every entry's data length is added, and ExtractEntries then
                    // ignores EntryProcessed.
                    for (int index = 0; index < this.Entries.r(); index++)
                        TotalBytes += ((ArchiveEntry)this.Entries.b(index)).GetDataLength();
                }
                ExtractEntries(useMask);
                OnFinish();
            }
            catch (Exception ex)
            {
                // Any failure clears the entry list and stops the operation before the exception
                // goes to ThrowException.
                this.Entries.Clear();
                StopOperation();
                ThrowException(ex);
            }
        }

        protected internal abstract void ProcessEntry(int index);

        public abstract void OnStart();

        /// <summary>
        /// Runs the extraction loop over all entries, with no mask.
        /// </summary>
        public virtual void GetArchiveName()
        {
            RunExtraction(false, "");
        }

        /// <summary>
        /// Runs the extraction loop with mask deciding which entries are selected.
        /// </summary>
        public virtual void ExecuteToDirectory(string mask)
        {
            RunExtraction(true, mask);
        }

        /// <summary>
        /// Adds path as an entry under archivePath. For a directory with recurse set, it also adds
        /// the directory's children under matching relative names. A null file means the path has
        /// not been checked yet, so the FileHandle is made here and isDirectory is taken from its
        /// r(). The path is dropped when its t() form equals that of ArchiveName or is already in
        /// existing.
        /// </summary>
        protected internal void CollectEntries(string path, string archivePath, PacketList existing, FileHandle file, bool isDirectory, bool recurse)
        {
            if (file == null)
            {
                file = new FileHandle(path);
                isDirectory = file.r();
            }
            string fullPath = file.t();
            if (!ArchiveName.Equals(""))
            {
                string archiveFullPath = new FileHandle(ArchiveName).t();
                if (fullPath.Equals(archiveFullPath))
                    return;
            }
            if (existing.Contains(fullPath))
                return;
            // A directory with an empty archivePath gets no entry of its own, only its children.
            // Any other path is appended through AddEntry and then filled in, with a trailing '/'
            // added to directory names.
            if (!isDirectory || archivePath.Length > 0)
            {
                AddEntry();
                if (isDirectory && !EndsWithSeparator(archivePath))
                    archivePath = string.Concat(archivePath, '/');
                ((ArchiveEntry)this.Entries.b(this.Entries.r() - 1)).SetFileName(archivePath);
                ((ArchiveEntry)this.Entries.b(this.Entries.r() - 1)).SetFullPath(path);
                // The entry's user id slot receives FileAttributeMap(attributes).u(), the value
                // AttributeFlags is later tested against.
                int attributes = GetAttributes(file, isDirectory);
                ((ArchiveEntry)this.Entries.b(this.Entries.r() - 1)).SetUserId(new FileAttributeMap(attributes).u());
            }
            if (isDirectory && recurse)
            {
                // Children come from file.C().Z(), and a null list ends the walk. Each child is
                // passed with a null file so its own type is checked. For ProcessPath("docs") on a
                // directory, this gives "docs/" and then "docs/a.txt" for a child named a.txt.
                FileHandle directory = file.C();
                string[] names = directory.Z();
                if (names == null)
                    return;
                for (int index = 0; index < names.Length; index++)
                {
                    string childPath = AppendSeparator(path) + names[index];
                    string childArchivePath = AppendSeparator(archivePath) + names[index];
                    CollectEntries(childPath, childArchivePath, existing, null, false, recurse);
                }
            }
        }

        /// <summary>
        /// CollectEntries expects this to append exactly one element at the end of Entries, which
        /// it then configures.
        /// </summary>
        protected internal virtual void AddEntry()
        {
            this.Entries.Add(new ArchiveEntry());
        }

        /// <summary>
        /// An empty path stays empty, so children of an empty base get no leading separator. A path
        /// ending in PathSeparator or '/' is returned as is. Any other path gets PathSeparator
        /// appended, so "docs" becomes "docs" plus the separator.
        /// </summary>
        private static string AppendSeparator(string path)
        {
            if (path.Length == 0)
                return "";
            char last = path[path.Length - 1];
            if (last == ArchiveOperation.PathSeparator || last == '/')
                return path;
            return string.Concat(path, ArchiveOperation.PathSeparator);
        }

        public abstract void OnPrepare();

        protected internal abstract void OnBeginRun();

        protected internal abstract void OnFinish();

        /// <summary>
        /// Matches the names in one directory against pattern and builds archive names from
        /// archivePrefix. When OverwriteExisting is set, it also descends into each subdirectory
        /// whatever its name. So a matching file src/a.cs becomes "a.cs", and a matching
        /// src/sub/b.cs becomes "sub/b.cs".
        /// </summary>
        protected internal void ScanDirectory(string pattern, string directory, string archivePrefix, PacketList existing)
        {
            // An empty directory becomes ".", which also keeps the last-character check below from
            // indexing an empty string.
            if (directory.Equals(""))
                directory = ".";
            FileHandle folder = new FileHandle(directory).C();
            string[] names = folder.Z();
            string path = "";
            if (names == null)
                return;
            for (int index = 0; index < names.Length; index++)
            {
                if (IsCancelled)
                    return;
                this.IB(0);
                path = directory;
                char last = directory[directory.Length - 1];
                if (last != ArchiveOperation.PathSeparator && last != '/')
                    path = string.Concat(path, ArchiveOperation.PathSeparator);
                path += names[index];
                FileHandle file = new FileHandle(path);
                bool isDirectory = file.r();
                if (isDirectory)
                {
                    // Directories are ignored entirely unless OverwriteExisting is set. A matching
                    // directory is added without recursing. The recursive ScanDirectory call then
                    // handles its contents whether or not the directory itself matched.
                    if (OverwriteExisting)
                    {
                        if (MatchPattern(names[index], pattern))
                            CollectEntries(path, string.Concat(archivePrefix, names[index], '/'), existing, file, isDirectory, false);
                        this.ScanDirectory(pattern, path, string.Concat(archivePrefix, names[index], '/'), existing);
                    }
                }
                else if (MatchPattern(names[index], pattern))
                {
                    CollectEntries(path, archivePrefix + names[index], existing, file, isDirectory, false);
                }
            }
        }

        protected internal void ProcessPath(string path, PacketList existing)
        {
            // A path without wildcards has its escaped brackets removed and is collected under its
            // file-name part, recursing as OverwriteExisting says. A wildcard path is split: its
            // directory part is scanned, and its file-name part is used as the pattern.
            if (!this.HasWildcards(path))
                CollectEntries(UnescapeBrackets(path), GetFileName(UnescapeBrackets(path)), existing, null, false, OverwriteExisting);
            else
                this.ScanDirectory(GetFileName(path), GetDirectoryPath(path), "", existing);
        }

        /// <summary>
        /// Uses the same FileHandle t() form that CollectEntries compares against. As a result, a
        /// file already in the list before the call is not added again.
        /// </summary>
        private PacketList CollectExistingPaths()
        {
            PacketList paths = new PacketList();
            for (int index = 0; index < this.Entries.r(); index++)
                paths.Add(new FileHandle(((ArchiveEntry)this.Entries.b(index)).GetFullPath()).t());
            return paths;
        }

        public void ProcessFileList(string fileList)
        {
            if (IsBusy())
                ThrowError(125, "Component is busy.");
            try
            {
                StopOperation();
                PacketList existing = CollectExistingPaths();
                DelimitedReader reader = new DelimitedReader(fileList, "|");
                while (reader.f() && !IsCancelled)
                    ProcessPath(reader.s().Trim(), existing);
                if (IsCancelled)
                    ResetState();
            }
            catch (IOException ex)
            {
                ThrowException(ex);
            }
        }

        protected internal static int DefaultBufferSize = 256;

        /// <summary>Resets all the properties to their default values.</summary>
        public virtual void ResetState()
        {
            // SetArchiveName("") also resets entry sizes and stops the operation. The setters that
            // check IsBusy throw 125 if called during a run.
            SetArchiveName("");
            this.Entries.Clear();
            SetAttributeFlags(0);
            this.SetSuppressErrors(false);
            SetStreaming(false);
            SetIncludePattern("");
            SetBaseDirectory("");
            SetEnabled(true);
            // IsBusy(true) sets OverwriteExisting back to true, matching the constructor.
            IsBusy(true);
            SetEncoding("");
            IsCancelled = false;
        }

        public override void Dispose(bool disposing)
        {
            ResetState();
            base.Dispose(disposing);
        }

        /// <summary>
        /// Tests name against each '|'-separated pattern and returns true at the first match, or
        /// false if none matches; blank patterns are skipped. A pattern can match in four ways,
        /// tried in order: equal paths, a directory prefix ending in a separator, a file-name match
        /// within the pattern's directory, or a wildcard file-name match anywhere.
        /// </summary>
        protected internal bool MatchesEntry(string name, string patterns, bool resolvePaths)
        {
            DelimitedReader reader = new DelimitedReader(patterns, "|");
            while (reader.f())
            {
                string pattern = reader.s().Trim();
                if (pattern.Length == 0)
                    continue;
                // With resolvePaths, the directory parts of both pattern and name are replaced by
                // their FileHandle t() form plus a separator, so both sides compare alike. An
                // IOException while doing this skips the current pattern.
                if (resolvePaths)
                {
                    if (!GetDirectoryPath(pattern).Equals(""))
                    {
                        try
                        {
                            string directory = new FileHandle(GetDirectoryPath(pattern)).t();
                            if (!EndsWithSeparator(directory))
                                directory = string.Concat(directory, ArchiveOperation.PathSeparator);
                            pattern = directory + GetFileName(pattern);
                        }
                        catch (IOException)
                        {
                            continue;
                        }
                    }
                    if (!GetDirectoryPath(name).Equals(""))
                    {
                        try
                        {
                            string directory = new FileHandle(GetDirectoryPath(name)).t();
                            if (!EndsWithSeparator(directory))
                                directory = string.Concat(directory, ArchiveOperation.PathSeparator);
                            name = directory + GetFileName(name);
                        }
                        catch (IOException)
                        {
                            continue;
                        }
                    }
                }
                if (PathsEqual(name, pattern))
                    return true;
                // A pattern ending in a separator covers names below it and the directory itself.
                // "docs/" matches "docs" because "docs" plus "/" equals the pattern. Names at
                // least as long as the pattern are compared through StringUtil.q(name, 0,
                // pattern.Length).
                if (EndsWithSeparator(pattern))
                {
                    if (pattern.Length <= name.Length)
                    {
                        if (PathsEqual(StringUtil.q(name, 0, pattern.Length), pattern))
                            return true;
                    }
                    else if (!EndsWithSeparator(name))
                    {
                        if (PathsEqual(name + "\\", pattern) || PathsEqual(name + "/", pattern))
                            return true;
                    }
                }
                // A pattern with no directory part and no wildcards can match only through the
                // equality test above. With wildcards, it is tested against the name's file part
                // wherever the name lies.
                string patternName = GetFileName(pattern);
                if (!patternName.Equals(pattern))
                {
                    // For a pattern with a directory part, the directories must be equal.
                    // Alternatively, when OverwriteExisting is set and the pattern has wildcards,
                    // the name's directory must start with the pattern's. After that, the name's
                    // file part must be non-empty and match the pattern's file part.
                    if (PathsEqual(GetDirectoryPath(pattern), GetDirectoryPath(name)) || (OverwriteExisting && PathStartsWith(GetDirectoryPath(name), GetDirectoryPath(pattern)) && this.HasWildcards(pattern)))
                    {
                        string fileName = GetFileName(name);
                        if (fileName.Length > 0 && MatchPattern(fileName, patternName))
                            return true;
                    }
                }
                else if (this.HasWildcards(pattern) && MatchPattern(GetFileName(name), pattern))
                {
                    return true;
                }
            }
            return false;
        }

        protected internal bool PathsEqual(string first, string second)
        {
            // Separators are turned into '/', and case is folded when IsUnixSeparator is false. So
            // "Docs\A.TXT" equals "docs/a.txt" when PathSeparator is '\'.
            first = first.Replace(ArchiveOperation.PathSeparator, '/');
            second = second.Replace(ArchiveOperation.PathSeparator, '/');
            if (!ArchiveOperation.IsUnixSeparator)
            {
                first = first.ToUpper();
                second = second.ToUpper();
            }
            return first.Equals(second);
        }

        protected internal bool PathStartsWith(string path, string prefix)
        {
            // Unlike PathsEqual, separators are not normalized here; only case is folded, and only
            // when IsUnixSeparator is false.
            if (!ArchiveOperation.IsUnixSeparator)
            {
                path = path.ToUpper();
                prefix = prefix.ToUpper();
            }
            return path.StartsWith(prefix);
        }

        protected internal bool MatchPattern(string name, string pattern)
        {
            // Case is folded the same way before WildcardMatcher.X is called.
            if (!ArchiveOperation.IsUnixSeparator)
            {
                name = name.ToUpper();
                pattern = pattern.ToUpper();
            }
            return WildcardMatcher.X(name, pattern);
        }

        protected internal bool HasWildcards(string path)
        {
            for (int index = 0; index < path.Length; index++)
            {
                char current = path[index];
                if (current == '?' || current == '*')
                    return true;
                // '?' and '*' always count. '[' counts unless the character before it is a
                // backslash, so "a[1].txt" has wildcards and "a\[1].txt" does not; ProcessPath's
                // UnescapeBrackets handles the escaped form.
                if (current == '[' && !(index != 0 && path[index - 1] == '\\'))
                    return true;
            }
            return false;
        }

        protected internal bool PathExists(string path)
        {
            return new FileHandle(path).r();
        }

        protected internal bool EndsWithSeparator(string path)
        {
            // Only '/' and '\' count, whatever PathSeparator is; an empty path gives false.
            if (path.Length == 0)
                return false;
            else
            {
                char last = path[path.Length - 1];
                return last == '/' || last == '\\';
            }
        }

        protected internal override bool CanReopenStream()
        {
            return true;
        }
    }
}
