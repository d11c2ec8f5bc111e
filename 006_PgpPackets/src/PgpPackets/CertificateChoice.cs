/*
 * Holds one of two alternatives, a Certificate or an ExtendedCertificate, and picks which by the
 * value m returns at the first offset. After decoding the chosen child it copies that child's ask,
 * p and asn onto itself. Every Decode call hands its start and end offsets to EncodingBuffer.B.
 * GetEncoded returns the buffer's result once asn is true and falls back to h otherwise.
 */
namespace PgpPackets {
  internal sealed class CertificateChoice : Asn1Choice { // ExtendedCertificateOrCertificate
    internal Certificate CertificateValue = null; // Certificate
    internal ExtendedCertificate ExtendedCertificateValue = null; // ExtendedCertificate

    internal ByteBuffer EncodingBuffer = new ByteBuffer(0);

    /// <summary>
    /// Set once a branch is picked, so later Decode calls keep feeding the same alternative instead
    /// of testing the byte again.
    /// </summary>
    private bool choiceMade = false;

    public CertificateChoice() {
    }

    public override void Encode(Asn1Builder output) {
      // Encode throws when neither alternative is set; when both are set, CertificateValue wins.
      if (CertificateValue == null && ExtendedCertificateValue == null) // no chosen returned
        throw new PgpException(226, "None of the choices were specified in ExtendedCertificateOrCertificate.");
      if (CertificateValue != null) {
        CertificateValue.Encode(output);
      } else if (ExtendedCertificateValue != null) {
        ExtendedCertificateValue.Encode(output);
      }
    }

    public override int Decode(byte[] data, int offset) {
      int start;
      if (asn) return offset;

      start = offset;
      if (CertificateValue != null && CertificateValue.asn) CertificateValue = null;
      if (ExtendedCertificateValue != null && ExtendedCertificateValue.asn) ExtendedCertificateValue = null;
      if (choiceMade == false) {
        // With no bytes left, no branch is chosen and EncodingBuffer.B is still called, with start
        // equal to offset.
        if (offset >= data.Length) {
          EncodingBuffer.B(data, start, offset);
          return offset;
        }
        // A value of 160 picks ExtendedCertificate and 48 picks Certificate; any other value
        // throws PgpException 222.
        if (m(data, offset) == 160) {
          ExtendedCertificateValue = new ExtendedCertificate();
          choiceMade = true;
        } else if (m(data, offset) == 48) {
          CertificateValue = new Certificate();
          choiceMade = true;
        } else {
          throw new PgpException(222, "Unrecognized ASN type found in ExtendedCertificateOrCertificate.");
        }
      }
      if (ExtendedCertificateValue != null) {
        offset = ExtendedCertificateValue.Decode(data, offset);
        ask = ExtendedCertificateValue.ask;
        p = ExtendedCertificateValue.p;
        asn = ExtendedCertificateValue.asn;
      } else if (CertificateValue != null) {
        offset = CertificateValue.Decode(data, offset);
        ask = CertificateValue.ask;
        p = CertificateValue.p;
        asn = CertificateValue.asn;
      }
      EncodingBuffer.B(data, start, offset);
      return offset;
    }

    public byte[] GetEncoded() {
      // Buffered bytes are used only when decoding ended with asn true and EncodingBuffer.D
      // returns more than zero.
      if (asn && EncodingBuffer.D() > 0) return EncodingBuffer.t();
      return h();
    }
  }
}
