/*
 * A sequence of ObjectIdentifier values. CreateElement supplies a new ObjectIdentifier per decoded
 * item, and Encode writes them in list order, aborting with PgpException 222 on any other element
 * type.
 */
namespace PgpPackets {
  internal sealed class KeyPurposeIdSet : Asn1SetOf { // ExtKeyUsage
    public KeyPurposeIdSet() {
      G = 48;
    }

    public override void Encode(Asn1Builder output) {
      Asn1Builder body = new Asn1Builder();
      for (int i = 0; i < S.r(); i++) {
        if (!(S.W(i) is ObjectIdentifier)) throw new PgpException(222, "Type validation error in ExtKeyUsage.");
        ((ObjectIdentifier) S.W(i)).Encode(body);
      }
      body.t(G);
      output.D(body.eh());
    }

    protected internal override AsnValue CreateElement() {
      return new ObjectIdentifier();
    }
  }
}
