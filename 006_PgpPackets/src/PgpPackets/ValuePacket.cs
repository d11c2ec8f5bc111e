// The subclasses of this class store special information of
// a common PGP packet and provide a series of public
// functions to set/get these secondary information.

using System;

namespace PgpPackets {

  using System;

  /// <summary>
  /// Holds one typed value as the packet body. The dataType set by Configure or ConfigureWithHeader
  /// decides which accessors work: 1 string, 2 time, 3 key id, 4 bytes, 5 boolean, 6 seconds; any
  /// other accessor throws 111 from testType. Setters encode the value, pass it to Append, then
  /// call base.MarkIdle. For example TrustPacket uses type 4, so calling its SetString throws.
  /// </summary>
  internal class ValuePacket : PgpPacketBase {
    #region Public methods

    // The "Literal" variable stores the real data, and the following constants define
    // the data type.

    // The data type flag
    private int dataType;

    // The indentation level used by ToString
    protected internal int indent;

    // A buffer for the "Literal" variable.
    private ByteBuffer2 literalString = new ByteBuffer2();

    public ValuePacket() {
      dataType = 0;
      indent = 1;
    }

    public void Configure(int InitType, int DataType) {
      this.SetTag(InitType);
      dataType = DataType;
    }

    public void ConfigureWithHeader(int InitType, int DataType, bool critical) {
      SetTagCritical(InitType, critical);
      dataType = DataType;
    }

    /// <summary>
    /// Returns the body decoded as a string into literalString, not the packet tag; ToString uses
    /// it for type 1.
    /// </summary>
    public string GetTag() {
      testType(1);
      this.literalString.j();
      ArmorUtil.r(this.literalString, base.GetBytes(), 0, this.GetLength());
      return literalString.r();
    }

    public void SetString(string value) {
      ByteBuffer2 tmpData = new ByteBuffer2();

      testType(1);
      ArmorUtil.EU(tmpData, value);
      this.Append(tmpData.m(), tmpData.C());
      base.MarkIdle();
    }

    /// <summary>
    /// Rewinds the read position and reads a timestamp when bytes remain, otherwise returns
    /// ArmorUtil.A().
    /// </summary>
    public long IsReady() {
      testType(2);
      base.ResetReadPos();
      return this.HasMoreBytes() ? this.ReadTimestamp() : ArmorUtil.A();
    }

    public void SetTime(long value) {
      ByteBuffer2 tmpData = new ByteBuffer2();

      testType(2);
      PgpPacketBase.WriteTimestamp(tmpData, value);
      this.Append(tmpData.m(), tmpData.C());
      base.MarkIdle();
    }

    /// <summary>
    /// Rewinds and reads the first 4 body bytes as unsigned seconds; this is separate from the
    /// base.MarkIdle the setters call.
    /// </summary>
    public uint MarkIdle() {
      testType(6);
      base.ResetReadPos();
      return (uint)this.ReadBytes(4);
    }

    public void SetSeconds(uint value) {
      ByteBuffer2 tmpData = new ByteBuffer2();

      testType(6);
      PgpPacketBase.WriteNumber(tmpData, (int)value, 4);
      this.Append(tmpData.m(), tmpData.C());
      base.MarkIdle();
    }

    public byte[] ResetReadPos() {
      testType(3);
      return base.GetBytes();
    }

    public void SetKeyId(byte[] value, int length) {
      testType(3);
      this.Append(value, length);
      base.MarkIdle();
    }

    public byte[] StartBody() {
      testType(4);
      return base.GetBytes();
    }

    public int GetBytes() {
      this.testType(4);
      return this.GetLength();
    }

    public void SetBytes(byte[] value, int length) {
      this.testType(4);
      this.Append(value, length);
      base.MarkIdle();
    }

    /// <summary>
    /// True only when the body has at least one byte and the first is nonzero; an empty body gives
    /// false.
    /// </summary>
    public bool GetBool() {
      this.testType(5);
      return this.GetLength() >= 1 && base.GetBytes()[0] > 0;
    }

    public void SetBool(bool value) {
      ByteBuffer2 tmpData = new ByteBuffer2();

      tmpData.j(value ? (byte)0x01 : (byte)0x00);

      this.testType(5);
      this.Append(tmpData.m(), 1);
      base.MarkIdle();
    }

    #endregion

    #region Private methods

    private void testType(int requiredType) {
      if (requiredType != this.dataType) {
        throw new PgpException(111, "The value type is not match.");
      }
    }

    #endregion

    #region C# methods

    override public String ToString() {
      base.ToString();

      // Write data value.
      this.body.L("\r\n");

      // indent sets how many tabs precede the value line; subclasses can raise it.
      int tmp = indent;
      while (tmp-- > 0) this.body.T('\t');

      switch (this.dataType) {
        case 1: // String
          this.body.L("String: ");
          this.body.L(GetTag());
          break;
        case 2: // Time
          this.body.L("Time: ");
          ArmorUtil.C(IsReady(), "dd-MMM-yyyy HH:mm:ss", this.body);
          break;
        case 6: // Seconds
          this.body.L("Time(seconds): ");
          this.body.A((long)this.MarkIdle());
          break;
        case 3: // KeyID
          this.body.L("KeyId: ");
          ArmorUtil.L(this.ResetReadPos(), 8, this.body);
          break;
        case 4: // Bytes
          this.body.L("Bytes: ");
          ArmorUtil.L(StartBody(), GetBytes(), this.body);
          break;
        case 5: // Boolean
          this.body.L("Bool: ");
          this.body.L(GetBool() ? "True" : "False");
          break;
        default:
          this.body.L("Unknown value type!!!");
          break;
      }

      return this.body.r();
    }

    #endregion
  }
}
