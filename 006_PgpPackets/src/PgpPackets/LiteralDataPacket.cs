using System;

namespace PgpPackets {
  /// <summary>
  /// Tag 11 packet holding a format byte, a file name, a timestamp and data. The default format is
  /// 'b', and the timestamp is set when the packet is created.
  /// </summary>
  internal sealed class LiteralDataPacket : CompressionStreamBase {
    #region Packet Functions

    private ByteBuffer2 literalString = new ByteBuffer2();
    private ByteBuffer2 literal = new ByteBuffer2();
    private int msgMode;

    /// <summary>
    /// Maximum number of bytes requested from the input source on each buffer refill.
    /// </summary>
    private const int USE_EXTERN_DATA = 0x00020000;
    private long msgTime;

    internal static int[] sizeTable;

    #endregion

    #region C# Methods

    public LiteralDataPacket() {
      this.SetTag(11);
      this.msgMode = (int)'b';
      this.msgTime = ArmorUtil.A();
    }

    // Format
    public int GetTag() {
      this.Complete();
      return this.msgMode;
    }

    public void SetFormat(int mode) {
      if (this.msgMode == mode) return;

      this.msgMode = mode;
      base.StartBody();
    }

    // OriginalFileName
    public string IsReady() {
      this.Complete();
      return literalString.r();
    }

    public void SetFilename(String fileName) {
      // Skips the change only when the name is non-empty and equal to the current one; an empty
      // name always rewrites the body.
      if (!ArmorUtil.IsNullOrEmpty(fileName) && literalString.R(fileName)) {
        return;
      }

      this.literalString.W(fileName);
      base.StartBody();
    }

    // Date time (stamp) this message was last modified
    public long MarkIdle() {
      this.Complete();
      return this.msgTime;
    }

    public byte[] ResetReadPos() {
      this.Complete();
      return this.literal.m();
    }

    public int StartBody() {
      this.Complete();
      return this.literal.C();
    }

    public void Append(byte[] srcData, int length) {
      this.literal.X(srcData, length);
      base.StartBody();
    }

    #endregion

    #region Overrider

    public override int GetFormatVersion() {
      return 2;
    }


    /// <summary>
    /// The literal header after its format byte and the name-length byte at header[1] (the two
    /// bytes that callers add as GetFormatVersion): the name and 4 timestamp bytes. Example: a name
    /// length of 8 gives 12 bytes.
    /// </summary>
    public int GetHeaderLength(byte[] header) {
      return (header[1] & 0xFF) + 4;
    }

    protected internal override void WriteBody(ByteBuffer2 packet) {

      // Write packet type.
      PgpPacketBase.WriteNumber(packet, this.msgMode, 1);

      // Write name of source file.
      if (this.literalString.C() <= 0) {
        PgpPacketBase.WriteNumber(packet, 0, 1);
      }
      else {
        // The length byte counts the encoded bytes, not the characters, and is written as a single
        // byte, so names over 255 bytes do not fit in it.
        PgpPacketBase.WriteNumber(packet, StringUtil.Dt(this.literalString.r()).Length, 1);
        PgpPacketBase.WriteString(packet, this.literalString.r());
      }

      // Write time (stamp) this message was last modified.
      PgpPacketBase.WriteTimestamp(packet, this.msgTime);

      // Write data.
      packet.k(this.literal.m(), this.literal.C());
    }

    protected internal override void OnComplete() {

      // Read packet type.
      this.msgMode = this.ReadBytes(1);

      // Read the real file name.
      literalString.j();
      this.CopyBodyToStream(this.literalString, this.ReadBytes(1));

      // Read time (stamp) this message was last modified.
      this.msgTime = this.ReadTimestamp();

      // Read data.
      literal.j();
      // -1 copies everything that remains of the body as the literal data.
      this.CopyBody(literal, -1);
    }

    protected internal override void FillInputBuffer() {

      base.readPosition = 0;
      bufferedCount = 0;
      int ts = 0;
      ts = ReadFromSource(inputBuffer, USE_EXTERN_DATA);

      if (ts > 0) {
        bufferedCount = ts;
      }
    }

    protected internal override void CompressPendingBytes() {
      this.WritePacketData(inputBuffer, bufferedCount);
      bufferedCount = 0;
    }

    override public String ToString() {
      base.ToString();

      // format
      this.body.L("\r\n\tFormat: ");
      this.body.L(ArmorUtil.GetLiteralFormatName(GetTag()));
      // OriginalFileName
      this.body.L("\r\n\tFilename: ");
      this.body.L(IsReady());
      // ModifiationDateTime
      this.body.L("\r\n\tModification Date: ");
      ArmorUtil.C(this.MarkIdle(), "dd-MMM-yyyy HH:mm:ss", this.body);
      // Data length
      this.body.L("\r\n\tData: ");
      if (this.HasInputSource() || this.GetReadPos()) {
        this.body.L("[Dynamic Data]");
        if (this.HasInputSource()) {
          this.body.L(", len = ");
          this.body.f(this.GetDeclaredLength());
        }
      }
      else {
        // Formats 0x74 and 0x75 are shown as text; every other format is shown in hex.
        if (this.GetTag() == 0x74 || this.GetTag() == 0x75) {
          ArmorUtil.r(this.body, this.ResetReadPos(), 0, this.StartBody());
        }
        else {
          ArmorUtil.L(this.ResetReadPos(), this.StartBody(), this.body);
        }
      }

      return this.body.r();
    }
    #endregion
  }
}
