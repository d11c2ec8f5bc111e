/*
 * A set of SignerInfo entries. CreateElement yields a new SignerInfo per decoded item, and Encode
 * writes every entry in list order into one builder, throwing PgpException 222 on any other type.
 */
namespace PgpPackets {
  internal sealed class SignerInfoSet : Asn1SetOf { // SignerInfos
    public SignerInfoSet() {
      G = 49;
    }

    public override void Encode(Asn1Builder output) {
      Asn1Builder body = new Asn1Builder();
      for (int i = 0; i < S.r(); i++) {
        if (!(S.W(i) is SignerInfo)) throw new PgpException(222, "Type validation error in SignerInfos.");
        ((SignerInfo) S.W(i)).Encode(body);
      }
      body.t(G);
      output.D(body.eh());
    }

    protected internal override AsnValue CreateElement() {
      return new SignerInfo();
    }
  }
}
