/*
 * Holds the body of signed data: a version, a digest algorithm set, an Asn1ContentInfo, optional
 * certificates and CRLs, then the signer infos. Decoding probes once for each optional part,
 * checking whether m returns 160 or 161 at the current offset. Each answer is stored through that
 * member's n and read back through t on both encode and decode.
 */
namespace PgpPackets {
  internal sealed class SignedDataContent : AsnValue {
    internal Asn1Number Version = new Asn1Number(); // version
    internal DigestAlgorithmSet DigestAlgorithms = new DigestAlgorithmSet(); // DigestAlgorithmIdentifiers
    internal Asn1ContentInfo ContentInfo = new Asn1ContentInfo(); // ContentInfo
    internal CertificateSet Certificates = new CertificateSet(); // ExtendedCertificatesAndCertificates [0]
    internal Asn1ImplicitTagged Crls = new Asn1ImplicitTagged(); // CRL [1]
    internal SignerInfoSet SignerInfos = new SignerInfoSet(); // SignerInfos

    /// <summary>
    /// Once a presence decision is made it stays fixed, so later DecodeBody calls do not test the
    /// byte again.
    /// </summary>
    private bool certificatesChecked = false;
    private bool crlsChecked = false;
    public SignedDataContent() {
      G = 48;
      Certificates.G = 160;
      Crls.n(false);
    }

    /// <summary>
    /// Only ContentInfo comes from the stream. The other members start as defaults with the same G
    /// and n settings as the parameterless constructor.
    /// </summary>
    public SignedDataContent(Asn1InputStream input) {
      ContentInfo = new Asn1ContentInfo(input);
      G = 48;
      Certificates.G = 160;
      Crls.n(false);
    }

    public override void Encode(Asn1Builder output) {
      Asn1Builder body = new Asn1Builder();
      // Encode sets Version.r to 1 on every call, replacing any value that a decode stored.
      this.Version.r = 1;
      this.Version.Encode(body);
      DigestAlgorithms.Encode(body);
      ContentInfo.Encode(body);
      // Optional parts are written only when t is true, with D called on 160 or 161 just before
      // each Encode.
      if (Certificates.t()) {
        Certificates.D(160);
        Certificates.Encode(body);
      }
      if (Crls.t()) {
        Crls.D(161);
        Crls.Encode(body);
      }
      SignerInfos.Encode(body);
      body.t(G);
      output.D(body.eh());
    }

    protected internal override int DecodeBody(byte[] data, int offset) {
      offset = Version.Decode(data, offset);
      if (Version.asn == false) return offset;
      offset = DigestAlgorithms.Decode(data, offset);
      if (DigestAlgorithms.asn == false) return offset;
      offset = ContentInfo.Decode(data, offset);
      if (ContentInfo.asn == false) return offset;
      if (certificatesChecked == false) {
        // If data ends after ContentInfo, decoding returns without probing and certificatesChecked
        // stays false.
        if (offset >= data.Length) return offset;
        CheckCertificates(data, offset);
      }
      if (Certificates.t()) {
        offset = Certificates.Decode(data, offset);
        // If a certificates or CRL decode leaves asn false, the walk stops before SignerInfos.
        if (Certificates.asn == false) return offset;
      }
      if (crlsChecked == false) {
        if (offset >= data.Length) return offset;
        CheckCrls(data, offset);
      }
      if (Crls.t()) {
        offset = Crls.Decode(data, offset);
        if (Crls.asn == false) return offset;
      }
      offset = SignerInfos.Decode(data, offset);
      if (SignerInfos.asn == false) return offset;
      return j(data, offset);
    }
    /// <summary>
    /// Both probes set the flag either way, so any value other than 160 explicitly turns
    /// Certificates off.
    /// </summary>
    private void CheckCertificates(byte[] data, int offset) {
      if (m(data, offset) == 160) {
        Certificates.n(true);
      } else {
        Certificates.n(false);
      }
      certificatesChecked = true;
    }
    private void CheckCrls(byte[] data, int offset) {
      if (m(data, offset) == 161) {
        Crls.n(true);
      } else {
        Crls.n(false);
      }
      crlsChecked = true;
    }
  }
}
