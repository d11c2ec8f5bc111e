/*
 * A sequence of Extension elements. CreateElement yields a new Extension per decoded item, and
 * Encode writes each one in list order, throwing PgpException 222 on any non-Extension element.
 */
namespace PgpPackets {
  internal sealed class ExtensionSet : Asn1SetOf { // Extensions
    public ExtensionSet() {
      G = 48;
    }

    public override void Encode(Asn1Builder output) {
      Asn1Builder body = new Asn1Builder();
      for (int i = 0; i < S.r(); i++) {
        if (!(S.W(i) is Extension)) throw new PgpException(222, "Type validation error in Extensions.");
        ((Extension) S.W(i)).Encode(body);
      }
      body.t(G);
      output.D(body.eh());
    }

    protected internal override AsnValue CreateElement() {
      return new Extension();
    }
  }
}
