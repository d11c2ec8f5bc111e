/*
 * Reads ZIP archives held in a file, a byte array or a ContentStream. The constructors call
 * ReadCentralDirectory, which finds the end record, follows the Zip64 locator when counts or
 * offsets hit their sentinel values, and fills Entries from the central directory. OpenEntry
 * checks an entry's local header against its central record and then builds a stack of streams.
 * RawEntryStream limits reading to the entry's bytes, an optional decryption stream sits on top of
 * it, and a decompressing stream that can check the CRC sits on top of that. Reader, Entries and
 * CurrentExtra are shared state, so parsing must finish before OpenEntry. AesEncryptStream is the
 * writing counterpart: it emits salt, verifier, encrypted blocks and a 10-byte trailer.
 */
using System;
using System.IO;

namespace PgpPackets {
  internal class ZipFile {
    /// <summary>
    /// The one reader used by every parse step here and handed to each RawEntryStream that
    /// OpenEntry builds, so entry streams and directory reads share it; Reload replaces it.
    /// </summary>
    internal ArchiveReader2 Reader;
    /// <summary>
    /// Filled in central directory order, so index i here is the index OpenEntry and ReportError
    /// receive; Close sets it to null, and so does Reload when the file's q() value changed, after
    /// which OpenEntry throws.
    /// </summary>
    internal ZipEntry[] Entries;
    private IProgressListener2 listener;

    public virtual void SetPassword(byte[] password) {
      Password = password;
    }
    /// <summary>
    /// Becomes true when the file is larger than 4294967295 bytes, when the end record holds a
    /// sentinel, or when any central header holds one. Once it is true, every later entry with
    /// extra data is searched for the Zip64 field, header id 1.
    /// </summary>
    protected internal bool IsZip64 = false;
    /// <summary>
    /// When true, ReadZip64Directory skips the total-disk-count check and the version-needed check.
    /// </summary>
    private bool lenient = false;
    /// <summary>
    /// Created during ReadCentralDirectory the first time an entry with extra data reports
    /// entry.u(), then passed to every AesDecryptionStream that OpenEntry builds.
    /// </summary>
    internal KeyMaterialCache CryptoKeys = null;
    /// <summary>
    /// Offset where central headers start; ReadCentralDirectory may replace it with a rescanned
    /// position if the first header signature does not match.
    /// </summary>
    internal long CentralDirectoryOffset = 0;
    internal string ArchiveEncodingName = "";
    internal string Comment = "";
    internal string FilePath = "";
    private bool leaveOpen = false;
    protected internal byte[] Password = new byte[0];
    /// <summary>
    /// Stays -1 until the end record or Zip64 end record is read; it sizes Entries.
    /// </summary>
    public int EntryCount = -1;
    /// <summary>
    /// Working buffer for FindExtraField when remove is set: it receives the extra data with the
    /// found field cut out, and ApplyZip64Extra reads it back.
    /// </summary>
    internal byte[] CurrentExtra = null;
    /// <summary>
    /// Holds FileHandle(FilePath).q() taken at Suspend; Reload compares it with a fresh value to
    /// decide whether to re-parse the directory.
    /// </summary>
    private long suspendedTimestamp = 0;
    /// <summary>
    /// While true, Close leaves the reader alone, because Suspend already called Xa on it.
    /// </summary>
    private bool suspended = false;

    public ZipFile(IProgressListener2 listener) {
      this.listener = listener;
    }

    public ZipFile(string path, string encodingName, IProgressListener2 listener, bool lenient) : this(listener) {
      this.lenient = lenient;
      ArchiveEncodingName = encodingName;
      FilePath = path;

      FileHandle file = new FileHandle(path);
      // 4294967295 is the largest value a 32-bit ZIP field holds, so a larger file is treated as
      // Zip64 before any parsing.
      if (file.h() > 4294967295L) {
        IsZip64 = true;
      }
      this.Reader = new ArchiveReader2(file, "r");
      // If parsing fails, Reader.Xa is called before the exception is rethrown; the byte-array and
      // stream constructors have no such step.
      try {
        this.ReadCentralDirectory();
      }
      catch (Exception ex) {
        this.Reader.Xa();
        throw ex;
      }
    }

    public ZipFile(byte[] data, string encodingName, IProgressListener2 listener, bool lenient) : this(listener) {
      this.lenient = lenient;
      ArchiveEncodingName = encodingName;
      FilePath = "";
      this.Reader = new ArchiveReader2(data);
      this.ReadCentralDirectory();
    }

    public ZipFile(ContentStream stream, string encodingName, IProgressListener2 listener, bool lenient) : this(listener) {
      this.lenient = lenient;
      ArchiveEncodingName = encodingName;
      FilePath = "";
      this.Reader = new ArchiveReader2(stream);
      this.ReadCentralDirectory();
    }

    public void SetLeaveOpen(bool value) {
      leaveOpen = value;
    }

    /// <summary>
    /// Builds the value from the highest byte down. For bytes 34 12 at offset 0 with count 2, index
    /// 1 gives 0x12, then index 0 gives 0x1234.
    /// </summary>
    private static long ParseLittleEndian(byte[] data, int offset, int count) {
      long value;
      int index;
      bool inBounds = offset <= (data.Length - (count - 1));
      if (!inBounds) {
        throw new IOException("Internal out of bounds error in ParseLeShort.");
      }
      value = 0;
      for (index = count - 1; index >= 0; index--) {
        value = ((value << 8) | (data[offset + index] & 255));
      }
      return value;
    }

    public static int ReadLeShort(byte[] data, int offset) {
      return (int) ParseLittleEndian(data, offset, 2);
    }

    public static long ReadLeLong(byte[] data, int offset) {
      return ParseLittleEndian(data, offset, 8);
    }

    internal int ReadByte() {
      return ((this.Reader.Xz() & 255));
    }

    /// <summary>
    /// Low byte first. Bytes 0x34 then 0x12 give 0x1234.
    /// </summary>
    internal int ReadUInt16() {
      return ((this.ReadByte() | (this.ReadByte() << 8)));
    }

    /// <summary>
    /// The result is a signed int, so values of 0x80000000 and above come back negative; callers
    /// mask with 4294967295L to get unsigned values.
    /// </summary>
    internal int ReadUInt32() {
      return ((this.ReadUInt16() | (this.ReadUInt16() << 16)));
    }

    /// <summary>
    /// Both halves are masked before combining so the sign bit of an int does not spread. For
    /// example, a low half of -1 becomes 4294967295 instead of filling the upper 32 bits.
    /// </summary>
    internal long ReadUInt64() {
      return (((ReadUInt32() & 4294967295L) | ((ReadUInt32() & 4294967295L) << 32)));
    }

    /// <summary>
    /// When utf8 is true, which comes from flag bit 2048, ArchiveEncodingName is ignored. An empty
    /// name selects StringUtil.DS; any other name is passed to StringUtil.b.
    /// </summary>
    internal string ReadString(int length, bool utf8) {
      byte[] bytes = new byte[length];
      this.Reader.v(bytes, 0, bytes.Length);
      if (utf8) {
        return StringUtil.DK(bytes);
      }
      return (ArchiveEncodingName.Equals("") ? StringUtil.DS(bytes) : StringUtil.b(bytes, ArchiveEncodingName));
    }

    /// <summary>
    /// Called with the offset of the end record once it shows Zip64 sentinels. It finds the Zip64
    /// locator and checks single-disk use. It then reads the Zip64 end record that the locator
    /// points to, and stores EntryCount and CentralDirectoryOffset from it.
    /// </summary>
    internal void ReadZip64Directory(long endRecordOffset) {
      // The locator is 20 bytes long and sits right before the end record. The start is one byte
      // higher than that because the loop decrements before its first read, and each miss moves
      // one byte lower.
      long locatorOffset = endRecordOffset - 20 + 1;

      bool invalid = false;
      do {
        locatorOffset--;
        // 65557 is 65535 bytes of maximum comment plus the 22-byte end record, which limits how
        // far back from the end the search can go.
        invalid = (locatorOffset < 0 || ((this.Reader.Xw() - locatorOffset) > 65557));
        if (invalid) {
          throw new PgpException(101, "The central directory was not found.");
        }
        this.Reader.K(locatorOffset);
        invalid = (ReadUInt32() != 117853008);
      }
      while (invalid);

      invalid = (ReadUInt32() != 0);
      if (invalid) {
        throw new PgpException(101, "Archives spanning multiple disks are not supported.");
      }
      // This is the offset of the Zip64 end record. The total disk count follows it and must be 1
      // unless lenient is set.
      long directoryRecordOffset = ReadUInt64();

      invalid = (!lenient && (ReadUInt32() != 1));
      if (invalid) {
        throw new PgpException(101, "Archives spanning multiple disks are not supported.");
      }
      this.Reader.K(directoryRecordOffset);

      int signature = ReadUInt32();
      invalid = (signature != 101075792);
      if (invalid) {
        throw new PgpException(101, "The Zip64 central directory was not found.");
      }
      // Skips the record size and the version-made-by field; only version needed is checked, and
      // it must be at most 45 unless lenient is set.
      ReadUInt64();
      this.ReadUInt16();
      int versionNeeded = this.ReadUInt16();
      invalid = (!lenient && (versionNeeded > 45));
      if (invalid) {
        throw new PgpException(101, "The archive was created using an unsupported version of Zip.");
      }

      // Reads this disk's number and the number of the disk holding the directory as a single
      // 8-byte value, so it is 0 only when both are 0.
      long diskNumbers = ReadUInt64();
      invalid = (diskNumbers != 0);
      if (invalid) {
        throw new PgpException(101, "Archives spanning multiple disks are not supported.");
      }
      ReadUInt64();
      long totalEntries = ReadUInt64();
      // Each central header is at least 46 bytes, so a 4600-byte source allows at most 100
      // entries; a larger count is rejected before it sizes Entries.
      invalid = (totalEntries < 0 || totalEntries > (this.Reader.Xw() / 46));
      if (invalid) {
        throw new PgpException(101, "The Zip64 central directory has an invalid number of entries.");
      }
      EntryCount = (int) totalEntries;
      // Skips the central directory size; the offset that follows is all that is needed to start
      // reading headers.
      ReadUInt64();

      CentralDirectoryOffset = ReadUInt64();
    }

    private byte[] ExtractZip64Extra() {
      return FindExtraField(CurrentExtra, 1, true);
    }

    /// <summary>
    /// Walks 4-byte id and size headers until headerId is found. Empty extra data, or reaching the
    /// end exactly, returns an empty array. Data that is too short to hold a header throws.
    /// </summary>
    private byte[] FindExtraField(byte[] extra, int headerId, bool remove) {
      bool check = (extra.Length == 0);
      if (check) {
        return new byte[0];
      }
      check = (extra.Length >= 4);
      if (!check) {
        throw new PgpException(101, "Invalid format for extra data.");
      }
      int position = 0;
      while (true) {
        check = (position == extra.Length);
        if (check) {
          return new byte[0];
        }
        check = (extra.Length >= (position + 4));
        if (!check) {
          throw new PgpException(101, "Invalid format for extra data.");
        }
        int id = ReadLeShort(extra, position);
        int size = ReadLeShort(extra, position + 2);
        check = (id != headerId);
        if (check) {
          // A field with another id is skipped by its header plus its declared size; a size that
          // runs past the end throws on the next pass.
          position += (4 + size);
        }
        else {
          byte[] field = new byte[size];
          check = ((position + 4 + size) <= extra.Length);
          if (!check) {
            throw new PgpException(101, "Unexpected end to extra data.");
          }
          ArrayUtil.u(extra, position + 4, field, 0, field.Length);
          check = remove;
          if (!check) {
            return field;
          }
          // Cuts out the 4-byte header and the field. For a 28-byte extra holding a 16-byte id-1
          // field at position 0, CurrentExtra becomes the last 8 bytes.
          CurrentExtra = new byte[extra.Length - (field.Length + 4)];
          ArrayUtil.u(extra, 0, CurrentExtra, 0, position);
          ArrayUtil.u(extra, position + 4 + field.Length, CurrentExtra, position, CurrentExtra.Length - position);
          return field;
        }
      }
    }

    /// <summary>
    /// Removes the Zip64 field from the entry's extra data and stores what is left back with Lf. It
    /// then reads 8-byte values from the field in order, only for each of t(), K() and vC() that
    /// equals the 4294967295 sentinel. For example, if only vC() is a sentinel, the value is read
    /// from offset 0.
    /// </summary>
    private void ApplyZip64Extra(ZipEntry entry) {
      byte[] extra = entry.vh();
      CurrentExtra = extra;
      byte[] zip64 = ExtractZip64Extra();
      extra = CurrentExtra;
      entry.Lf(extra);
      int position;
      bool check = (zip64.Length > 0);
      if (check) {
        entry.L(true);
      }
      position = 0;
      check = (entry.t() == 4294967295L);
      if (check) {
        entry.e(ReadLeLong(zip64, position));
        position += 8;
      }
      check = (entry.K() == 4294967295L);
      if (check) {
        entry.j(ReadLeLong(zip64, position));
        position += 8;
      }
      check = (entry.vC() == 4294967295L);
      if (check) {
        entry.LA(ReadLeLong(zip64, position));
        position += 8;
      }
    }

    /// <summary>
    /// The local Zip64 field must be exactly 16 bytes: two 8-byte values passed to e and then j,
    /// the same setters ReadCentralDirectory uses for uncompressed and compressed size. An absent
    /// field yields an empty array and fails the first ReadLeLong.
    /// </summary>
    private ZipEntry ParseZip64LocalExtra(byte[] extra) {
      ZipEntry sizes = new ZipEntry("dummy");
      CurrentExtra = extra;
      byte[] zip64 = ExtractZip64Extra();
      int position = 0;
      sizes.e(ReadLeLong(zip64, position));
      position += 8;
      sizes.j(ReadLeLong(zip64, position));
      position += 8;
      if (position != zip64.Length) {
        throw new PgpException(101, "Invalid Zip64 Local Extra Data Header. [" + position + "]");
      }
      return sizes;
    }

    /// <summary>
    /// Tests every offset from the start offset downward for the central header signature, and
    /// returns the first match found going down, or -1.
    /// </summary>
    internal long FindPrevCentralHeader(long offset) {
      while (offset >= 0) {
        this.Reader.K(offset);
        bool notHeader = (ReadUInt32() != 33639248);
        if (!notHeader) {
          return offset;
        }
        offset--;
      }
      return -1;
    }

    /// <summary>
    /// Counts local header signatures from offset 0 and returns the offset of the index-th one,
    /// counting from zero; index 2 returns the third signature. After a match it jumps 4 bytes so
    /// the same signature is not counted twice.
    /// </summary>
    internal long FindLocalHeader(int index) {
      long limit = this.Reader.XR();
      int found = -1;
      long position = 0;
      while (position < (limit - 4)) {
        this.Reader.K(position);
        bool notHeader = (ReadUInt32() != 67324752);
        if (!notHeader) {
          found++;
          notHeader = (found != index);
          if (!notHeader) {
            return position;
          }
          position += 4;
        }
        position++;
      }
      return -1;
    }

    /// <summary>
    /// Finds the end record and, if needed, the Zip64 records. It reads the archive comment, then
    /// walks EntryCount central headers starting at CentralDirectoryOffset. Each header becomes a
    /// ZipEntry with its sizes, flags, local header offset, extra-data fields and comment.
    /// </summary>
    internal void ReadCentralDirectory() {
      bool invalid;
      // 22 bytes is the size of an end record with no comment, so the search starts at the latest
      // offset where one could begin and moves back a byte at a time.
      long searchOffset = this.Reader.Xw() - 22;
      do {
        invalid = (searchOffset < 0 || ((this.Reader.Xw() - searchOffset) > 65557));
        if (invalid) {
          throw new PgpException(101, "The central directory was not found.");
        }
        this.Reader.K(searchOffset--);
        invalid = (ReadUInt32() != 101010256);
      } while (invalid);

      // The signature just matched is 4 bytes long, so this is the record's own start. The fields
      // used below are the entry total at +10, the directory offset at +16 and the comment length
      // at +20.
      long endRecordOffset = (this.Reader.XR() - 4);

      invalid = (this.ReadUInt16() != 0);
      if (invalid) {
        throw new PgpException(101, "Archives spanning multiple disks are not supported.");
      }
      this.Reader.K(endRecordOffset + 10);
      EntryCount = this.ReadUInt16();
      this.Reader.K(endRecordOffset + 16);
      this.CentralDirectoryOffset = (ReadUInt32() & 4294967295L);

      // Either field at its maximum, 4294967295 for the offset or 65535 for the count, means the
      // real values are in the Zip64 records.
      invalid = !((this.CentralDirectoryOffset != 4294967295L) && (EntryCount != 65535));
      if (invalid) {
        this.IsZip64 = true;
        this.ReadZip64Directory(endRecordOffset);
      }
      this.Reader.K(endRecordOffset + 20);

      int commentLength = this.ReadUInt16();
      invalid = (commentLength > 0);
      if (invalid) {
        this.Comment = this.ReadString(commentLength, false);
      }
      this.Reader.K(CentralDirectoryOffset);
      this.Entries = new ZipEntry[EntryCount];
      bool rescanned = false;
      int index = 0;
      for (index = 0; index < EntryCount; index++) {
        long headerOffset = this.Reader.XR();
        invalid = ((ReadUInt32() != 33639248));
        if (invalid) {
          // Only one recovery is tried. The backward scan starts at searchOffset, just below the
          // matched end record. On a hit, index-- cancels the loop's index++ so the same slot is
          // read again from the new offset.
          if (!rescanned) {
            rescanned = true;
            long previousHeader = this.FindPrevCentralHeader(searchOffset);
            if (previousHeader >= 0) {
              this.CentralDirectoryOffset = previousHeader;
              this.Reader.K(CentralDirectoryOffset);
              index--;
              continue;
            }
          }
          throw new PgpException(101, "Wrong central directory signature.");
        }
        // Field offsets inside a central header: +4 version made by, +8 flags, then method, time,
        // CRC, both sizes, three lengths, two skipped fields, external attributes, and +42 the
        // local header offset. The name starts at +46.
        this.Reader.K(headerOffset + 4);
        int versionMadeBy = this.ReadUInt16();
        this.Reader.K(headerOffset + 8);
        int flags = this.ReadUInt16();
        // Flag bit 1 marks encryption, and bit 2048 marks names and comments stored as UTF-8.
        bool encrypted = (1 == (flags & 1));
        bool utf8 = (2048 == (flags & 2048));
        int method = this.ReadUInt16();
        int dosTime = ReadUInt32();
        int crc = ReadUInt32();
        long compressedSize = (ReadUInt32() & 4294967295L);
        long uncompressedSize = (ReadUInt32() & 4294967295L);
        int nameLength = this.ReadUInt16();
        int extraLength = this.ReadUInt16();
        int entryCommentLength = this.ReadUInt16();
        this.ReadUInt16();
        this.ReadUInt16();
        int externalAttributes = ReadUInt32();
        this.Reader.K(headerOffset + 42);
        long localHeaderOffset = (ReadUInt32() & 4294967295L);
        // Any of these three at the sentinel marks the archive as Zip64, so ApplyZip64Extra runs
        // on this entry's extra data and on the extra data of every later entry.
        invalid = !((localHeaderOffset != 4294967295L) && (compressedSize != 4294967295L) && (uncompressedSize != 4294967295L));
        if (invalid) {
          this.IsZip64 = true;
        }
        // A local offset of 0 is accepted only for the first entry when no rescan happened.
        // Otherwise FindLocalHeader(index) searches for it, and the saved position is restored so
        // the name is read from the right place.
        invalid = !((localHeaderOffset != 0) || (!rescanned && (index <= 0)));
        if (invalid) {
          long savedPosition = this.Reader.XR();
          long located = this.FindLocalHeader(index);
          invalid = (located < 0);
          if (!invalid) {
            localHeaderOffset = located;
          }
          this.Reader.K(savedPosition);
        }
        string name = this.ReadString(nameLength, utf8);
        ZipEntry entry = new ZipEntry(name);
        // Method 99 is not passed to P; D(true) is called instead.
        invalid = (method != 99);
        if (invalid) {
          entry.P(method);
        }
        else {
          entry.D(true);
        }
        entry.v((crc & 4294967295L));
        entry.e(uncompressedSize);
        entry.j(compressedSize);
        entry.Lb(dosTime);
        entry.b(encrypted);
        entry.LP(flags);
        entry.LU(versionMadeBy);
        entry.Lv(externalAttributes);
        entry.Lk(index);
        entry.LA(localHeaderOffset);
        // Extra data follows the name and comes before the entry comment. That order is why the
        // comment is read only after this block.
        bool hasExtra = extraLength > 0;
        byte[] extra;
        if (hasExtra) {
          extra = new byte[extraLength];
          this.Reader.v(extra, 0, extraLength);
          entry.Lf(extra);
          bool check = this.IsZip64;
          if (check) {
            this.ApplyZip64Extra(entry);
          }
          // Flag bit 64 marks strong encryption; its header is taken from the extra field with id
          // 23 without being removed.
          bool strongEncryption = ((flags & 64) != 0);
          check = !strongEncryption;
          if (!check) {
            byte[] strongHeader = FindExtraField(extra, 23, false);
            check = ((strongHeader != null) && (strongHeader.Length > 0));
            if (check) {
              entry.LH(strongHeader);
            }
          }
          // For entries reporting u(), the field with id 39169 is passed to LT without being
          // removed.
          check = !entry.u();
          if (!check) {
            entry.LT(FindExtraField(extra, 39169, false));
            check = (CryptoKeys == null);
            if (check) {
              CryptoKeys = new KeyMaterialCache();
            }
          }
        }

        invalid = (entryCommentLength <= 0);
        if (!invalid) {
          entry.LW(this.ReadString(entryCommentLength, utf8));
        }
        this.Entries[index] = entry;
      }
    }

    public ZipEntry GetEntry(int index) {
      return this.Entries[index];
    }

    /// <summary>
    /// The listener receives a one-element array starting at recoverable and may change it. The
    /// error is thrown only if it ends up false, so callers continue after a call that returns.
    /// </summary>
    protected internal void ReportError(bool recoverable, PgpException error, int index) {
      bool[] proceed = new bool[1];
      proceed[0] = recoverable;
      listener.U(error.A(), 0, index, FilePath, proceed);
      if (!proceed[0]) {
        throw error;
      }
    }

    /// <summary>
    /// Compares the local header at the entry's vC() offset with the central record and returns
    /// where the entry's data starts. Local fields sit at +6 flags, +8 method, +10 time, +14 CRC,
    /// +18 sizes and +26 lengths.
    /// </summary>
    private long VerifyLocalHeader(ZipEntry entry, int index) {
      long headerOffset = entry.vC();
      this.Reader.K(headerOffset);
      bool mismatch = (ReadUInt32() != 67324752);
      if (mismatch) {
        this.ReportError(false, new PgpException(101, "Wrong local header signature"), index);
      }
      this.Reader.K(6 + headerOffset);
      int flags = this.ReadUInt16();
      mismatch = (entry.y() != ((1 == (flags & 1))));
      if (mismatch) {
        this.ReportError(false, new PgpException(101, "Encryption bit mismatch"), index);
      }
      mismatch = (entry.h() != this.ReadUInt16());
      if (mismatch) {
        this.ReportError(false, new PgpException(101, "Compression method mismatch"), index);
      }
      long dosTime = ReadUInt32();
      // A time of 0 in the local header is accepted. Any other difference is reported as
      // recoverable, unlike the other mismatches.
      mismatch = (dosTime == 0 || entry.vB() == dosTime);
      if (!mismatch) {
        this.ReportError(true, new PgpException(101, "Dos time mismatch"), index);
      }
      this.Reader.K(26 + headerOffset);

      int nameLength = this.ReadUInt16();
      int extraLength = this.ReadUInt16();
      // The header is 30 fixed bytes plus the name and extra data. A header at 1000 with an 8-byte
      // name and no extra data gives 1038.
      long dataOffset = 30 + headerOffset + nameLength + extraLength;
      long uncompressedSize = 0;
      long compressedSize = 0;
      // Flag bit 8 means CRC and sizes follow the data instead of sitting in the header, so they
      // are not compared here.
      mismatch = (8 == (flags & 8));
      if (mismatch) {
        return dataOffset;
      }
      else {
        this.Reader.K(14 + headerOffset);
        mismatch = (entry.W() != (ReadUInt32() & 4294967295L));
        if (mismatch) {
          this.ReportError(false, new PgpException(101, "CRC mismatch"), index);
        }
        long compressed = (ReadUInt32() & 4294967295L);
        long uncompressed = (ReadUInt32() & 4294967295L);
        mismatch = (compressed != 4294967295L);
        if (mismatch) {
          compressedSize = compressed;
        }
        mismatch = (uncompressed != 4294967295L);
        if (mismatch) {
          uncompressedSize = uncompressed;
        }
        // If either local size is the sentinel, both sizes are taken from the local Zip64 field.
        // This replaces any value already read from the 32-bit fields.
        mismatch = ((compressed == 4294967295L) || (uncompressed == 4294967295L));
        if (mismatch) {
          this.Reader.K(30 + headerOffset + nameLength);
          byte[] extra = new byte[extraLength];
          int position = 0;
          while (position < extraLength) {
            extra[position] = this.Reader.Xz();
            position++;
          }
          ZipEntry sizes = this.ParseZip64LocalExtra(extra);
          compressedSize = sizes.K();
          uncompressedSize = sizes.t();
        }
        mismatch = (uncompressedSize != entry.t());
        if (mismatch) {
          this.ReportError(false, new PgpException(101, "Decompressed size mismatch in local header"), index);
        }
        mismatch = (compressedSize != entry.K());
        if (mismatch) {
          this.ReportError(false, new PgpException(101, "Compressed size mismatch in local header"), index);
        }
        return dataOffset;
      }
    }

    /// <summary>
    /// Each call builds a new stack of streams for one entry. RawEntryStream covers entry.K() bytes
    /// from the data offset. A decryption stream is added when y() is set. Then a decompressor is
    /// picked by q(), with its CRC check turned off when f() is set.
    /// </summary>
    public ContentStream OpenEntry(int index) {
      bool check;
      ZipEntry entry;
      long dataOffset;
      int method;
      ContentStream stream;
      bool checkCrc;

      check = (this.Entries == null);
      if (check) {
        throw new PgpException(199, "Zip file has closed");
      }
      entry = this.GetEntry(index);
      dataOffset = this.VerifyLocalHeader(entry, index);
      method = entry.q();
      stream = new RawEntryStream(this.Reader, dataOffset, entry.K());
      check = entry.y();
      // Encrypted entries need a non-empty Password. u() selects AES, vv() selects strong
      // encryption, and anything else falls back to ZipCryptoStream, which checks the password
      // against the CRC and DOS time.
      if (check) {

        check = (Password.Length == 0);
        if (check) {
          throw new PgpException(105, "A password is required, but was not supplied.");
        }
        check = entry.u();
        if (check) {
          stream = new AesDecryptionStream(stream, Password, entry.vq(), entry.K(), CryptoKeys);
        }
        else {
          check = entry.vv();
          if (check) {
            stream = new StrongEncryptionStream(stream, Password, entry.K());
          }
          else {
            stream = new ZipCryptoStream(stream, Password, entry.W(), entry.vB());
          }
        }
      }
      checkCrc = !entry.f();
      // 0 is read without decompression, 8 and 9 use InflateStream with different decoders, and 12
      // uses Bzip2InputStream. The CRC is passed as an int after masking to 32 bits.
      switch (method) {
      case 0:
        return new StoredStream(stream, (int) (entry.W() & 4294967295L), checkCrc);
      case 8:
        return new InflateStream(stream, new Inflater(), 4096, (int) (entry.W() & 4294967295L), checkCrc);
      case 9:
        return new InflateStream(stream, new Deflate64Decoder(), 4096, (int) (entry.W() & 4294967295L), checkCrc);
      case 98:
        return new InflateStream(stream, new AesDecoder(entry.K()), 4096, (int) (entry.W() & 4294967295L), checkCrc);
      case 12:
        return new Bzip2InputStream(stream, new Bzip2Crc(), 4096, (int) (entry.W() & 4294967295L), checkCrc);

      default:
        throw new PgpException(199, "Unsupported compression method");
      }
    }

    /// <summary>
    /// Setting Entries to null is what makes later OpenEntry calls throw; the reader is not touched
    /// again if Suspend already called Xa on it.
    /// </summary>
    public virtual void Close() {
      if (!suspended) {
        this.Reader.Xa();
      }
      this.Entries = null;
    }

    /// <summary>
    /// Calls Reader.Xa and marks the instance suspended; the file's q() value is recorded only when
    /// Reader.XM() is true, which Reload checks as well.
    /// </summary>
    public void Suspend() {
      this.Reader.Xa();
      suspended = true;
      if (!this.Reader.XM()) return;
      suspendedTimestamp = new FileHandle(FilePath).q();
    }

    /// <summary>
    /// Clears the suspended flag and the recorded value, which makes Reload's comparison fail
    /// unless q() returns 0; Xa is called only when not suspended.
    /// </summary>
    public void Resume() {
      if (suspended) {
        suspended = false;
      } else {
        this.Reader.Xa();
      }
      suspendedTimestamp = 0;
    }

    /// <summary>
    /// Does nothing unless Reader.XM() is true. Otherwise it opens a new reader on FilePath and
    /// re-parses the central directory only when q() differs from the value saved by Suspend. An
    /// IOException during parsing calls Xa on the new reader before it is rethrown.
    /// </summary>
    public void Reload() {
      FileHandle file;
      bool check = this.Reader.XM();
      if (!check) return;

      suspended = false;
      file = new FileHandle(FilePath);
      this.Reader = new ArchiveReader2(file, "r");
      check = (suspendedTimestamp == new FileHandle(FilePath).q());
      if (!check) {
        this.Entries = null;
        try {
          this.ReadCentralDirectory();
        }
        catch (IOException ex) {
          this.Reader.Xa();
          throw ex;
        }
      }
    }
  }

  /// <summary>
  /// Decrypts a ZipCrypto entry byte by byte. Each ciphertext byte is XORed with Keys.u(), and the
  /// plaintext byte is then passed to Keys.t, so bytes must be read in order, starting after the
  /// 12-byte header.
  /// </summary>
  internal sealed class ZipCryptoStream : ContentStream {
    internal ContentStream Inner;
    internal ZipCryptoKeys Keys;
    internal long Crc;
    internal long DosTime;
    public ZipCryptoStream(ContentStream inner, byte[] password, long crc, long dosTime) {
      this.Inner = inner;
      this.Keys = new ZipCryptoKeys(password);
      this.Crc = crc;
      DosTime = dosTime;
      ReadEncryptionHeader();
    }
    /// <summary>
    /// The 12 header bytes go through the keys like data. The decrypted last byte must equal either
    /// the top byte of the CRC or bits 8 to 15 of the DOS time, or the password is rejected.
    /// </summary>
    private void ReadEncryptionHeader() {
      for (int index = 0; index < 12; index++) {
        int value = this.Inner.ReadByte();

        if (index == 11) {
          byte check = (byte) (value ^ this.Keys.u());
          byte crcHigh = (byte) (this.Crc >> 24);
          byte timeHigh = (byte) (DosTime >> 8);
          bool valid = ((check == crcHigh) || (check == timeHigh));
          if (!valid) {
            throw new PgpException(105, "The password supplied is incorrect.");
          }
        }
        this.Keys.t((byte) (value ^ this.Keys.u()));
      }
    }

    public override int ReadByte() {
      int value = this.Inner.ReadByte();
      if (value == -1) {
        return -1;
      }
      // value is -1 only at end of input; otherwise the low 8 bits are decrypted and the plaintext
      // byte is passed to Keys.t.
      int plain = ((value & 255) ^ this.Keys.u());
      this.Keys.t((byte) plain);
      return plain & 255;
    }

    public override int Read(byte[] buffer, int offset, int count) {
      int read = this.Inner.Read(buffer, offset, count);
      for (int index = 0; index < read; index++) {
        // Decrypts in place and passes each plaintext byte to Keys.t, so a byte read here and one
        // read through ReadByte continue the same key state.
        buffer[offset + index] = (byte) ((buffer[offset + index] & 255) ^ this.Keys.u());
        this.Keys.t(buffer[offset + index]);
      }
      return read;
    }
  }

  /// <summary>
  /// Passes stored bytes through unchanged and, when checking is enabled, feeds every byte read or
  /// skipped to CrcCalculator. Close does the comparison, so a wrong CRC shows up only on Close.
  /// </summary>
  internal sealed class StoredStream : ContentStream {
    internal ContentStream Inner;
    internal Crc32 CrcCalculator = null;
    internal int ExpectedCrc = 0;
    public StoredStream(ContentStream inner, int expectedCrc, bool checkCrc) {
      this.Inner = inner;
      if (checkCrc) {
        this.CrcCalculator = new Crc32();
        this.ExpectedCrc = expectedCrc;
      }
    }
    public override int Remaining() {
      throw new IOException("Method not supported");
    }
    public override int ReadByte() {
      throw new IOException("Method not supported");
    }
    /// <summary>
    /// With CRC checking on, skipped bytes are read in 4096-byte chunks so they still reach the
    /// checksum. It stops early when the inner stream returns 0 or less.
    /// </summary>
    public override long Skip(long count) {
      if (this.CrcCalculator == null) {
        return this.Inner.Skip(count);
      }
      byte[] skipBuffer = new byte[4096];
      long skipped = 0;
      while (skipped < count) {
        int chunkRead = this.Inner.Read(skipBuffer, 0, (int) Math.Min(skipBuffer.Length, count - skipped));
        if (chunkRead <= 0) {
          break;
        }
        this.CrcCalculator.c(skipBuffer, 0, chunkRead);
        skipped += chunkRead;
      }
      return skipped;
    }
    public override int Read(byte[] buffer, int offset, int count) {
      int read = this.Inner.Read(buffer, offset, count);
      if (this.CrcCalculator != null) {
        this.CrcCalculator.c(buffer, offset, read);
      }
      return read;
    }
    public override void Close() {
      this.Inner.Close();
      bool valid = (this.CrcCalculator == null);
      if (!valid) {
        // ExpectedCrc is masked to an unsigned value before being compared with
        // CrcCalculator.Iz().
        valid = ((this.ExpectedCrc & 4294967295L) == this.CrcCalculator.Iz());
        if (!valid) {
          throw new PgpException(127, "The CRC checksum is incorrect.");
        }
      }
    }
  }

  /// <summary>
  /// Exposes the bytes from start up to, but not including, start + length of the shared reader. It
  /// calls Reader.K with its own Position on every read, so several streams can use one reader in
  /// turn.
  /// </summary>
  internal sealed class RawEntryStream : ContentStream {
    internal ArchiveReader2 Reader;
    internal long Position;
    internal long End;
    public RawEntryStream(ArchiveReader2 reader, long start, long length) {
      this.Reader = reader;
      this.Position = start;
      this.End = (start + length);
    }
    public override int Remaining() {
      return ((int) (this.End - this.Position));
    }
    public override int ReadByte() {
      if (this.Position == this.End) {
        return -1;
      }
      ArchiveReader2 reader = this.Reader;
      long current = this.Position;
      this.Position = current + 1;
      reader.K(current);
      return ((this.Reader.Xz() & 255));
    }
    public override int Read(byte[] buffer, int offset, int count) {
      int read;
      bool fits = count <= (End - this.Position);
      if (!fits) {
        // A request past End is cut down to the bytes left. When none are left it returns -1;
        // Position moves forward by count only when the read returned more than 0.
        count = (int) (End - this.Position);
        fits = (0 != count);
        if (!fits) {
          return -1;
        }
      }
      this.Reader.K(this.Position);
      read = this.Reader.v(buffer, offset, count);
      fits = (read <= 0);
      if (!fits) {
        this.Position += count;
      }
      return read;
    }
    /// <summary>
    /// Negative counts skip nothing, and larger counts are capped at the bytes left, so Position
    /// never passes End.
    /// </summary>
    public override long Skip(long count) {
      bool valid = (count >= 0);
      if (!valid) {
        return 0;
      }
      valid = (count <= (this.End - this.Position));
      if (!valid) {
        count = (this.End - this.Position);
      }
      this.Position += count;
      return count;
    }
  }

  /// <summary>
  /// Writes AES-encrypted entry data. The header is salt then password verifier. Data is encrypted
  /// in 16-byte blocks and each encrypted block is fed to Authenticator. The trailer is the first
  /// 10 bytes of the final MAC. TotalBytes counts every byte written.
  /// </summary>
  internal sealed class AesEncryptStream : OutputChannel {
    internal OutputChannel Inner = null;
    internal byte[] EncryptionKey = null;
    internal byte[] AuthKey = null;
    internal byte[] Salt = null;
    internal byte[] PasswordVerifier = null;
    internal AesCtrTransform Cipher = null;
    internal System.Security.Cryptography.KeyedHashAlgorithm Authenticator = null;
    internal int TotalBytes = 0;
    internal bool finished = false;
    internal byte[] Block = new byte[16];
    internal int PendingCount = 0;
    public AesEncryptStream(OutputChannel inner, int strength, byte[] password, KeyMaterialCache keys) {
      this.Inner = inner;
      try {
        this.InitKeys(strength, password, keys);
      }
      catch (Exception ex) {
        throw new IOException(PgpException.b(ex));
      }
      inner.Write(this.Salt, 0, this.Salt.Length);
      inner.Write(this.PasswordVerifier, 0, this.PasswordVerifier.Length);
      this.TotalBytes = (this.TotalBytes + this.Salt.Length + this.PasswordVerifier.Length);
    }

    /// <summary>
    /// The salt, keys and verifier come from keys after DeriveKeysWithSalt, so each instance takes
    /// whatever that call leaves in the shared cache.
    /// </summary>
    private void InitKeys(int strength, byte[] password, KeyMaterialCache keys) {
      AesKeyStrength keyStrength = new AesKeyStrength(strength);
      keys.DeriveKeysWithSalt(password, keyStrength);
      this.Salt = keys.GetSalt();
      this.EncryptionKey = keys.GetEncryptionKey();
      this.AuthKey = keys.GetAuthKey();
      this.PasswordVerifier = keys.GetPasswordVerifier();
      try {
        this.Cipher = new AesCtrTransform(this.EncryptionKey);
        this.Authenticator = CryptoHelper.L("hmacsha1");
        CryptoHelper.U(this.Authenticator, this.AuthKey);
        this.Authenticator.Initialize();
      }
      catch (Exception ex) {
        throw new IOException(PgpException.b(ex));
      }
    }

    public int GetBytesWritten() {
      return this.TotalBytes;
    }
    public void SetAutoFlush(bool value) {
    }
    /// <summary>
    /// Keeps up to 15 leftover bytes in Block. For example, with 10 bytes pending and 20 new ones,
    /// 6 complete the block and it is written, then 14 wait. With nothing pending and 40 new bytes,
    /// 32 are written at once and 8 wait.
    /// </summary>
    public void Write(byte[] buffer, int offset, int count) {
      int fill;
      byte[] output;
      int whole;
      byte[] chunk;
      bool check = !this.finished;
      if (!check) throw new IOException("Zip AES output was already finished.");
      try {
        check = (this.PendingCount > 0);
        if (check) {
          fill = 16 - this.PendingCount;
          check = (count >= fill);
          if (!check) fill = count;
          ArrayUtil.u(buffer, offset, this.Block, this.PendingCount, fill);
          this.PendingCount += fill;
          check = (this.PendingCount == 16);
          if (check) {
            this.Cipher.TransformData(this.Block);
            output = new byte[this.Block.Length];
            // The block passed to TransformData is what gets hashed and written, so the MAC covers
            // the bytes as they reach Inner.
            this.Authenticator.TransformBlock(this.Block, 0, this.Block.Length, output, 0);
            this.Inner.Write(this.Block, 0, 16);
            this.TotalBytes += 16;
            this.PendingCount = 0;
          }
          offset += fill;
          count -= fill;
        }
        check = (count > 0);
        if (check) {
          // Only whole 16-byte blocks are processed here; count % 16 bytes are copied into Block
          // to wait for the next Write or for the trailer.
          whole = (count - count % 16);
          check = (whole > 0);
          if (check) {
            chunk = StringUtil.s(buffer, offset, whole);
            this.Cipher.TransformData(chunk);
            this.Authenticator.TransformBlock(chunk, 0, chunk.Length, chunk, 0);
            this.Inner.Write(chunk, 0, chunk.Length);
            this.TotalBytes += chunk.Length;
          }
          ArrayUtil.u(buffer, (offset + whole), this.Block, 0, count % 16);
          this.PendingCount = count % 16;
        }
      }
      catch (Exception ex) {
        throw new IOException(PgpException.b(ex));
      }
    }
    public void WriteByte(int value) {
      byte[] data = new byte[1];
      data[0] = (byte) value;
      this.Write(data, 0, 1);
    }
    /// <summary>
    /// Writes the trailer at most once and returns Inner so the caller can keep writing after the
    /// encrypted part.
    /// </summary>
    public OutputChannel Finish() {
      if (!this.finished) WriteTrailer();
      return this.Inner;
    }
    /// <summary>
    /// A partial last block is transformed as 16 bytes, but only PendingCount bytes are hashed and
    /// written. The hash is then finalized and 10 MAC bytes are appended, which adds 10 to
    /// TotalBytes.
    /// </summary>
    private void WriteTrailer() {
      try {
        if (this.PendingCount > 0) {
          this.Cipher.TransformData(this.Block);
          this.Authenticator.TransformBlock(this.Block, 0, this.PendingCount, this.Block, 0);
          this.Inner.Write(this.Block, 0, this.PendingCount);
          this.TotalBytes += this.PendingCount;
        }
        this.Authenticator.TransformFinalBlock(ClientConstants.zh, 0, 0);
        byte[] mac = CryptoHelper.p(this.Authenticator);
        this.Inner.Write(mac, 0, 10);
        this.TotalBytes = (this.TotalBytes + 10);
        this.finished = true;
      }
      catch (Exception ex) {
        throw new IOException(PgpException.b(ex));
      }
    }
    /// <summary>
    /// Unlike Finish, a second call throws instead of being ignored.
    /// </summary>
    public void Complete() {
      if (!this.finished) WriteTrailer(); else throw new IOException("Zip AES output was already finished.");
    }
    public void Flush() {
      this.Inner.Flush();
    }
    public void SetComment(string comment) {
      throw new IOException("Not supported.");
    }
    public bool ContainsEntry(string name) {
      throw new IOException("Not supported.");
    }
    public void Abort() {
      throw new IOException("Not supported.");
    }
    public bool CanRead() {
      return false;
    }
  }
}
