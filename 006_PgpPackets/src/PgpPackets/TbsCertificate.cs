/*
 * Holds the inner body used as Certificate.Tbs. It consists of an optional explicit Version, then
 * the serial number, signature algorithm, issuer, validity, subject and public key info. Three
 * optional Asn1ImplicitTagged members marked 161, 162 and 163 follow. Version is decoded only when
 * m returns 160; otherwise, if it has not yet succeeded, it is switched off through n(false). Each
 * optional trailer is decided by a one-time probe against its number, and only a match turns it
 * on, since the constructor starts all three off.
 */
namespace PgpPackets {
  internal sealed class TbsCertificate : AsnValue {
    internal Asn1ExplicitValue Version = new Asn1ExplicitValue(160);
    internal Asn1SerialNumber SerialNumber = new Asn1SerialNumber();
    internal Asn1Algorithm Signature = new Asn1Algorithm();
    internal Asn1Name Issuer = new Asn1Name();
    internal Asn1Validity Validity = new Asn1Validity();
    internal Asn1Name Subject = new Asn1Name();
    internal PublicKeyInfo SubjectPublicKeyInfo = new PublicKeyInfo();
    internal Asn1ImplicitTagged IssuerUniqueId = new Asn1ImplicitTagged(); // 161
    internal Asn1ImplicitTagged SubjectUniqueId = new Asn1ImplicitTagged(); // 162
    internal Asn1ImplicitTagged Extensions = new Asn1ImplicitTagged(); // 163

    private bool issuerUniqueIdChecked = false;
    private bool subjectUniqueIdChecked = false;
    private bool extensionsChecked = false;

    public TbsCertificate() {
      this.G = 48;
      IssuerUniqueId.D(161);
      SubjectUniqueId.D(162);
      Extensions.D(163);
      IssuerUniqueId.n(false);
      SubjectUniqueId.n(false);
      Extensions.n(false);
      // Version is given a new Asn1Number as o before any decode can use it.
      this.Version.o = new Asn1Number();
    }

    public override void Encode(Asn1Builder output) {
      Asn1Builder body = new Asn1Builder();
      if (this.Version.M) this.Version.Encode(body);
      this.SerialNumber.Encode(body);
      this.Signature.Encode(body);
      Issuer.Encode(body);
      Validity.Encode(body);
      Subject.Encode(body);
      SubjectPublicKeyInfo.Encode(body);
      // The optional members are written after body.t(G) is called, so in the builder they follow
      // that call.
      body.t(G);
      if (IssuerUniqueId.t()) { 
        IssuerUniqueId.D(161); IssuerUniqueId.Encode(body); 
      }
      if (SubjectUniqueId.t()) { 
        SubjectUniqueId.D(162); SubjectUniqueId.Encode(body); 
      }
      if (Extensions.t()) { 
        Extensions.D(163); Extensions.Encode(body); 
      }
      output.D(body.eh());
    }

    protected internal override int DecodeBody(byte[] data, int offset) {
      // An empty body returns at once, before Version is probed.
      if (offset >= data.Length) return offset;
      // When m returns 160 the explicit version is decoded. Any other value, with Version not yet
      // at asn true, switches Version off, and decoding starts at the serial number.
      if (m(data, offset) == 160) {
        offset = this.Version.Decode(data, offset);
      } else if (this.Version.asn == false) {
        this.Version.n(false);
      }
      offset = SerialNumber.Decode(data, offset);
      if (SerialNumber.asn == false) return offset;
      offset = Signature.Decode(data, offset);
      if (Signature.asn == false) return offset;
      offset = Issuer.Decode(data, offset);
      if (Issuer.asn == false) return offset;
      offset = Validity.Decode(data, offset);
      if (Validity.asn == false) return offset;
      offset = Subject.Decode(data, offset);
      if (Subject.asn == false) return offset;
      offset = SubjectPublicKeyInfo.Decode(data, offset);
      if (SubjectPublicKeyInfo.asn == false) return offset;
      if (issuerUniqueIdChecked == false) {
        // Each probe returns early when data is exhausted and leaves its flag false, so a later
        // call can still decide.
        if (offset >= data.Length) return offset;
        CheckIssuerUniqueId(data, offset);
      }
      if (IssuerUniqueId.t()) offset = IssuerUniqueId.Decode(data, offset);
      if (subjectUniqueIdChecked == false) {
        if (offset >= data.Length) return offset;
        CheckSubjectUniqueId(data, offset);
      }
      if (SubjectUniqueId.t()) offset = SubjectUniqueId.Decode(data, offset);
      if (extensionsChecked == false) {
        if (offset >= data.Length) return offset;
        CheckExtensions(data, offset);
      }
      if (Extensions.t()) offset = Extensions.Decode(data, offset);
      return j(data, offset);
    }

    /// <summary>
    /// These probes only switch members on; a non-matching value keeps the off setting from the
    /// constructor.
    /// </summary>
    private void CheckIssuerUniqueId(byte[] data, int offset) {
      if (m(data, offset) == 161)
        IssuerUniqueId.n(true);
      issuerUniqueIdChecked = true;
    }
    private void CheckSubjectUniqueId(byte[] data, int offset) {
      if (m(data, offset) == 162)
        SubjectUniqueId.n(true);
      subjectUniqueIdChecked = true;
    }
    private void CheckExtensions(byte[] data, int offset) {
      if (m(data, offset) == 163)
        Extensions.n(true);
      extensionsChecked = true;
    }
  }
}
