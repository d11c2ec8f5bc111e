/*
 * Models a one-pass signature packet (tag 4) with version, signature type, hash and public-key
 * algorithms, key id and nested flag. Each getter calls Complete before returning its field; each
 * setter returns early when the value is unchanged and otherwise calls StartBody. WriteBody and
 * OnComplete handle the fields in the same order, one byte each except the key id, so they must
 * change together. The getter names do not match their fields; for example MarkIdle returns the
 * version and HasMoreBytes returns the signature type.
 */
using System;

namespace PgpPackets {

  internal sealed class OnePassSignaturePacket : PgpPacketBase {
    #region Public Methods.

    /// <summary>
    /// Parsing rejects any other version with 108; new packets start at version 3, signature type
    /// 0, public-key algorithm 1 and hash 2.
    /// </summary>
    private const int REQUIRED_VER = 3;
    private int ver;

    private int sigType;
    private int hashAlg;
    private int pkey;

    private ByteBuffer2 keyId = new ByteBuffer2();
    private bool nested;
    

    #endregion

    #region C# Methods

    public OnePassSignaturePacket() {
      this.SetTag(4);
      ver = REQUIRED_VER;
      sigType = 0;
      this.pkey = 1;
      hashAlg = 2;
      nested = false;
    }

    // Version
    public int MarkIdle() {
      this.Complete();
      return ver;
    }

    // SignatureType
    public int HasMoreBytes() {
      this.Complete();
      return sigType;
    }

    public void SetSignatureType(int value) {
      if (this.sigType == value) return;
      this.sigType = value;
      this.StartBody();
    }

    // PublicKeyAlgorithm
    public int GetTag() {
      // Returns the public-key algorithm; code holding the packet as PgpPacketBase, such as
      // PacketCodec, reaches the base GetTag instead, since this one is not an override.
      this.Complete();
      return this.pkey;
    }

    public void SetPublicKeyAlgorithm(int value) {
      if (this.pkey == value) return;
      this.pkey = value;
      this.StartBody();
    }

    // HashAlgorithm
    public int MarkBodyReady() {
      this.Complete();
      return hashAlg;
    }

    public void SetHashAlgorithm(int value) {
      if (this.hashAlg == value) return;
      this.hashAlg = value;
      this.StartBody();
    }

    // Key id
    public byte[] IsNewFormat() {
      this.Complete();
      return keyId.m();
    }

    public void Append(byte[] data, int length) {
      if (this.keyId.e(data, length)) return;
      this.keyId.X(data, length);
      this.StartBody();
    }

    // Nested
    public bool IsNested() {
      this.Complete();
      return nested;
    }

    public void SetNested(bool nested) {
      if (this.nested == nested) return;
      this.nested = nested;
      this.StartBody();
    }

    #endregion

    #region Overrides

    protected internal override void WriteBody(ByteBuffer2 packet) {

      // Write version number
      PgpPacketBase.WriteNumber(packet, ver, 1);

      // Write signature type
      PgpPacketBase.WriteNumber(packet, sigType, 1);

      // Write hash algorithm
      PgpPacketBase.WriteNumber(packet, hashAlg, 1);

      // Write public key algorithm
      PgpPacketBase.WriteNumber(packet, this.pkey, 1);

      // Write key id value
      if (keyId.C() <= 0) {
        // Writing a packet with no key id throws 114.
        throw new PgpException(114, ArmorUtil.GetErrorMessage(114));
      }

      // The nested flag that follows is stored inverted: true is written as 0x00 and false as
      // 0x01, matching OnComplete, which reads 0x00 as true.
      PgpPacketBase.WriteFingerprint(packet, keyId.m(), keyId.C());

      // Write nested flag
      PgpPacketBase.WriteNumber(packet, nested ? 0x00 : 0x01, 1);
    }

    protected internal override void OnComplete() {

      // Read version number.
      ver = this.ReadBytes(1);
      if (ver != REQUIRED_VER) throw new PgpException(108, "Unsupport version of One-Pass Signature Packet.");

      // Read signature type.
      sigType = this.ReadBytes(1);

      // Read hash algorithm.
      hashAlg = this.ReadBytes(1);

      // Read public key algorithm.
      this.pkey = this.ReadBytes(1);

      // Read key id value.
      this.keyId.j();
      this.ReadFingerprint(this.keyId);

      // Read nested.
      nested = this.ReadBytes(1) == 0x00;
    }

    override public String ToString() {
      base.ToString();

      // Version
      this.body.L("\r\n\tVersion: ");
      this.body.f(this.MarkIdle());

      // Signature Type
      this.body.L("\r\n\tSignature Type: ");
      this.body.f(this.HasMoreBytes());
      this.body.L(", ");
      this.body.L(ArmorUtil.GetSignatureTypeName(this.HasMoreBytes()));

      // HashAlgorithm
      this.body.L("\r\n\tHash Algorithm: ");
      this.body.L(ArmorUtil.GetHashAlgorithmName(this.MarkBodyReady()));

      // Public key Algorithm.
      this.body.L("\r\n\tPublic-key Algorithm: ");
      this.body.L(ArmorUtil.GetPublicKeyAlgorithmName(this.GetTag()));

      // Key Id
      this.body.L("\r\n\tKeyId: ");
      ArmorUtil.L(this.IsNewFormat(), 8, this.body);

      // Nested
      this.body.L("\r\n\tNested: ");
      this.body.L(this.IsNested() ? "True" : "False");
    
      return this.body.r();
    }

    #endregion
  }
}
