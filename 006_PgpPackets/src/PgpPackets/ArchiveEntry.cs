/*
 * Holds one archive entry's metadata: its name inside the archive, its full file-system path,
 * owner and group data, sizes, an eight-byte mode field and optional data sources. ArchiveEngine
 * fills entries through the setters and reads them back when filtering, totalling and processing.
 * The size pair decides where GetDataLength takes a length from, and GetCompressedSource decides
 * which source supplies data. Both constructors start with permissions "644".
 */
namespace PgpPackets
{
    using System;

    /// <summary>Class encapsulating file data.</summary>
    internal class ArchiveEntry : KeyBase
    {
        /// <summary>
        /// The layout is fixed at eight bytes: four constant bytes, the three digit bytes at
        /// positions 4 to 6, and a zero byte last. WriteModeField fills a caller's array the same
        /// way, so that array needs at least eight bytes.
        /// </summary>
        public static byte[] CreateModeField(byte[] digits)
        {
            byte[] field = new byte[8];
            WriteModeField(digits, field);
            return field;
        }

        public static void WriteModeField(byte[] digits, byte[] field)
        {
            field[0] = 48;
            field[1] = 49;
            field[2] = 48;
            field[3] = 48;
            field[4] = digits[0];
            field[5] = digits[1];
            field[6] = digits[2];
            field[7] = 0;
        }

        private bool isDirectory = false;
        private bool useLongName = false;
        /// <summary>
        /// ArchiveEngine also stores attribute bits here and tests them against its AttributeFlags.
        /// </summary>
        private int userId = 0;
        private int groupId = -1;
        private int entryType = 0;
        private string userName = "";
        private string fileName = "";
        private string fullPath = "";
        private string linkTarget = "";
        private string ownerName = "";
        private string groupName = "";
        private long size = 0L;
        /// <summary>
        /// -1 marks an unknown size. GetDataLength falls back to the file only while both this and
        /// dataLength are -1.
        /// </summary>
        private long compressedSize = -1L;
        private long lastModified = 0L;
        private long dataLength = -1L;
        private byte[] modeBytes = null;
        private byte[] extendedHeader = null;
        private ContentStream dataSource = null;
        /// <summary>
        /// Starts as ArmorConstants.EmptyBytes. GetCompressedSource wraps it only when it is
        /// non-empty.
        /// </summary>
        private byte[] compressedData = ArmorConstants.EmptyBytes;
        private ContentStream compressedSource = null;
        private bool streamed = false;
        private bool readable = true;
        private byte[] rawHeader = ArmorConstants.EmptyBytes;

        public ArchiveEntry(string path)
        {
            fullPath = path;
            // fileName becomes the part after the last '/' or '\', or the whole path when neither
            // occurs.
            fileName = ExtractFileName(path);
            SetPermissions("644");
        }

        /// <summary>Default constructor.</summary>
        public ArchiveEntry()
        {
            SetPermissions("644");
        }

        public bool IsReadable()
        {
            return readable;
        }

        public bool IsDirectory()
        {
            return isDirectory;
        }

        public int GetUserId()
        {
            return this.userId;
        }

        public string GetUserName()
        {
            return this.userName;
        }

        public long GetSize()
        {
            return size;
        }

        /// <summary>The name of the file in the archive.</summary>
        public string GetFileName()
        {
            return fileName;
        }

        public long GetCompressedSize()
        {
            return compressedSize;
        }

        public int GetGroupId()
        {
            return this.groupId;
        }

        public string GetFullPath()
        {
            return fullPath;
        }

        public long GetDataLength()
        {
            // A stored value is returned as soon as either size is known, even while dataLength
            // itself is -1. Only when both are -1 is a FileHandle for fullPath used: its h() when
            // u() holds, otherwise -1.
            if (dataLength != -1L || compressedSize != -1L)
                return dataLength;
            if (new FileHandle(fullPath).u())
                return new FileHandle(fullPath).h();
            return -1L;
        }

        public int GetEntryType()
        {
            return this.entryType;
        }

        public string GetLinkTarget()
        {
            return linkTarget;
        }

        public ContentStream GetDataSource()
        {
            return this.dataSource;
        }

        public string GetOwnerName()
        {
            return ownerName;
        }

        public byte[] GetModeBytes()
        {
            return modeBytes;
        }

        public byte[] GetExtendedHeader()
        {
            return extendedHeader;
        }

        public string GetGroupName()
        {
            return this.groupName;
        }

        public void SetStreamed(bool value)
        {
            streamed = value;
        }

        public void SetIsDirectory(bool value)
        {
            isDirectory = value;
        }

        public void SetUserId(int value)
        {
            this.userId = value;
        }

        public void SetUserName(string value)
        {
            this.userName = value;
        }

        public void SetSize(long value)
        {
            size = value;
        }

        /// <summary>The filename of the file in the archive.</summary>
        public void SetFileName(string value)
        {
            fileName = value;
        }

        public void SetCompressedSize(long value)
        {
            compressedSize = value;
        }

        public void SetGroupId(int value)
        {
            this.groupId = value;
        }

        public void SetLastModified(long value)
        {
            lastModified = value;
        }

        public void SetFullPath(string value)
        {
            fullPath = value;
        }

        public void SetDataLength(long value)
        {
            dataLength = value;
        }

        public void SetEntryType(int type)
        {
            this.entryType = type;
            // Types 1, 2 and 3 set isDirectory to false, true and true. Any other type leaves
            // isDirectory unchanged.
            if (type == 1)
                isDirectory = false;
            if (type == 2)
                isDirectory = true;
            if (type == 3)
                isDirectory = true;
        }

        public void SetLinkTarget(string value)
        {
            linkTarget = value;
        }

        public void SetOwnerName(string value)
        {
            // null is stored as "", so GetOwnerName never returns null.
            ownerName = object.Equals(value, null) ? "" : value;
        }

        public void SetUseLongName(bool value)
        {
            useLongName = value;
        }

        public void SetModeBytes(byte[] value)
        {
            modeBytes = value;
        }

        /// <summary>Sets the mock UNIX style octal permission value.</summary>
        public void SetPermissions(string permissions)
        {
            // StringUtil.DQ(permissions) must give exactly three bytes, each from 48 to 55, as the
            // message's "0 to 7" requires. Otherwise 129 is thrown and the previous mode bytes
            // stay.
            byte[] digits = StringUtil.DQ(permissions);
            if (digits.Length != 3)
                throw new PgpException(129, "Invalid tar permissions format. Must be three digits from 0 to 7.");
            for (int index = 0; index < 3; index++)
            {
                if (digits[index] < 48 || digits[index] > 55)
                    throw new PgpException(129, "Invalid tar permissions format. Must be three digits from 0 to 7.");
            }
            modeBytes = CreateModeField(digits);
        }

        public void SetExtendedHeader(byte[] value)
        {
            extendedHeader = value;
        }

        public void SetGroupName(string value)
        {
            this.groupName = value;
        }

        public void SetRawHeader(byte[] value)
        {
            // A null value is ignored and the previous header is kept.
            if (value != null)
            {
                rawHeader = value;
            }
        }

        public static string ExtractFileName(string path)
        {
            int index = LastSeparatorIndex(path);
            if (index == -1)
            {
                return path;
            }
            else
            {
                return StringUtil.L(path, index + 1);
            }
        }

        protected internal static int LastSeparatorIndex(string path)
        {
            int backslash = path.LastIndexOf('\\');
            int slash = path.LastIndexOf('/');
            // Whichever separator occurs last wins. For "a\b/c" the two indexes are 1 and 3,
            // giving 3; the result is -1 when neither occurs.
            return Math.Max(slash, backslash);
        }

        public string GetRawHeaderText()
        {
            return StringUtil.Dn(StringUtil.X(8, rawHeader));
        }

        public override object Clone()
        {
            // MemberwiseClone is shallow, so the copy shares its mode bytes, headers and streams
            // with the original.
            return MemberwiseClone();
        }

        internal ContentStream GetCompressedSource()
        {
            // Non-empty compressed data is wrapped in a ByteDataSource once, and that same source
            // is returned on later calls. Otherwise the data source is returned, which may be
            // null.
            if (compressedData != null && compressedData.Length > 0)
            {
                if (compressedSource == null)
                    compressedSource = new ByteDataSource(compressedData);
                return compressedSource;
            }
            return GetDataSource();
        }
    }
}
