/*
 * A sequence of GeneralName items. CreateElement yields a new GeneralName per decoded entry, and
 * Encode writes each one in order, throwing PgpException 222 for any element of another type.
 */
namespace PgpPackets
{
  internal sealed class GeneralNameSet : Asn1SetOf { // SubjectAltName
    public GeneralNameSet() {
      G = 48;
    }

    public override void Encode(Asn1Builder output) {
      Asn1Builder body = new Asn1Builder();
      for (int i = 0; i < S.r(); i++) {
        if (!(S.W(i) is GeneralName)) throw new PgpException(222, "Type validation error in Extensions.");
        ((GeneralName) S.W(i)).Encode(body);
      }
      body.t(G);
      output.D(body.eh());
    }

    protected internal override AsnValue CreateElement() {
      return new GeneralName();
    }
  }
}
