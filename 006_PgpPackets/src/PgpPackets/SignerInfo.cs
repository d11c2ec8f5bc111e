/*
 * Holds one signer entry whose identifier form depends on Version.r. A value of 1 selects Sid, 3
 * selects SubjectKeyIdentifier with G set to 128, and decoding throws for any other version. After
 * the digest algorithm come optional authenticated attributes, the encryption algorithm with a
 * NullParameter, and optional unauthenticated attributes. Each optional part is decided by a
 * one-time probe that compares the value m returns with 160 or, under a mask, with 160 again.
 */
namespace PgpPackets {
  internal sealed class SignerInfo : AsnValue { // SignerInfo
    internal Asn1Number Version = new Asn1Number(); // version
    internal Asn1IssuerSerial Sid = new Asn1IssuerSerial(); // IssuerAndSerialNumber
    internal Asn1ImplicitString SubjectKeyIdentifier = new Asn1ImplicitString(); // SubjectKeyIdentifier
    internal DigestAlgorithmIdentifier DigestAlgorithm = new DigestAlgorithmIdentifier(); // AlgorithmIdentifier
    internal AttributeSet AuthenticatedAttributes = new AttributeSet(); // AttributesSet
    /// <summary>
    /// Declared as Asn1Algorithm but created as a DigestAlgorithmIdentifier.
    /// </summary>
    internal Asn1Algorithm DigestEncryptionAlgorithm = new DigestAlgorithmIdentifier();
    internal NullParameter Null = new NullParameter();
    internal Asn1ImplicitTagged UnauthenticatedAttributes = new Asn1ImplicitTagged(); // UnattributesSet

    /// <summary>
    /// One flag per probe, so each presence decision is made once per instance.
    /// </summary>
    private bool authenticatedChecked = false;
    private bool unauthenticatedChecked = false;
    public SignerInfo() {
      G = 48;
      AuthenticatedAttributes.n(false);
      UnauthenticatedAttributes.n(false);
      AuthenticatedAttributes.G = 160;
      UnauthenticatedAttributes.G = 161;
    }

    public override void Encode(Asn1Builder output) {
      Asn1Builder body = new Asn1Builder();
      this.Version.Encode(body);
      // When Version.r is neither 1 nor 3, Encode writes no identifier, whereas DecodeBody throws
      // for those values.
      if (this.Version.r == 1) {
        Sid.Encode(body);
      } else if (this.Version.r == 3) {
        // G is set to 128 right before use both here and in DecodeBody, so any G a caller puts on
        // SubjectKeyIdentifier is overwritten.
        SubjectKeyIdentifier.G = 128;
        SubjectKeyIdentifier.Encode(body);
      }
      DigestAlgorithm.Encode(body);
      if (AuthenticatedAttributes.t()) {
        AuthenticatedAttributes.D(160);
        AuthenticatedAttributes.Encode(body);
      }
      DigestEncryptionAlgorithm.Encode(body);
      Null.Encode(body);
      if (UnauthenticatedAttributes.t()) {
        UnauthenticatedAttributes.D(161);
        UnauthenticatedAttributes.Encode(body);
      }
      body.t(this.G);
      output.D(body.eh());
    }

    protected internal override int DecodeBody(byte[] data, int offset) {
      offset = Version.Decode(data, offset);
      if (Version.asn == false) return offset;
      if (Version.r == 1) {
        offset = Sid.Decode(data, offset);
        if (Sid.asn == false) return offset;
      } else if (Version.r == 3) {
        SubjectKeyIdentifier.G = 128;
        offset = SubjectKeyIdentifier.Decode(data, offset);
        if (SubjectKeyIdentifier.asn == false) return offset;
      } else {
        throw new PgpException(446, "not supported version number");
      }

      offset = DigestAlgorithm.Decode(data, offset);
      if (DigestAlgorithm.asn == false) return offset;
      if (authenticatedChecked == false) {
        // With no bytes after the digest algorithm, decoding returns before the authenticated
        // probe and the flag stays unset.
        if (offset >= data.Length) return offset;
        ReadAuthenticatedFlag(data, offset);
      }
      if (AuthenticatedAttributes.t()) offset = AuthenticatedAttributes.Decode(data, offset);
      offset = DigestEncryptionAlgorithm.Decode(data, offset);
      if (DigestEncryptionAlgorithm.asn == false) return offset;
      offset = Null.Decode(data, offset);
      if (Null.asn == false) return offset;
      // The trailing probe runs only while bytes remain; at the end of data the unauthenticated
      // attributes are skipped and j is reached directly.
      if (offset < data.Length) {
        if (unauthenticatedChecked == false) ReadUnauthenticatedFlag(data, offset);
        if (UnauthenticatedAttributes.t()) offset = UnauthenticatedAttributes.Decode(data, offset);
      }
      return j(data, offset);
    }

    /// <summary>
    /// Requires exactly 160; any other value turns AuthenticatedAttributes off.
    /// </summary>
    protected internal void ReadAuthenticatedFlag(byte[] data, int offset) {
      if (m(data, offset) == 160)
        AuthenticatedAttributes.n(true);
      else
        AuthenticatedAttributes.n(false);
      authenticatedChecked = true;
    }
    /// <summary>
    /// This test masks with 160, so any value with both 0x80 and 0x20 set passes. That means 160,
    /// 161 and 0xA5 match, while 0x81 does not.
    /// </summary>
    protected internal void ReadUnauthenticatedFlag(byte[] data, int offset) {
      if ((m(data, offset) & 160) == 160)
        UnauthenticatedAttributes.n(true);
      else
        UnauthenticatedAttributes.n(false);
      unauthenticatedChecked = true;
    }
  }
}
