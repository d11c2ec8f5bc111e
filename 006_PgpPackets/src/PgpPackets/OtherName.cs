/*
 * Holds a type ObjectIdentifier and an Asn1ExplicitValue built with 0xA0. How the inner value is
 * decoded depends on which identifier was read.
 */
namespace PgpPackets
{
  internal sealed class OtherName : AsnValue { // Other Name
    internal ObjectIdentifier TypeId = new ObjectIdentifier();
    internal Asn1ExplicitValue Value = new Asn1ExplicitValue(0xA0);

    public OtherName() {
      G = 48;
    }

    public override void Encode(Asn1Builder output) {
      Asn1Builder body = new Asn1Builder();
      TypeId.Encode(body);
      Value.Encode(body);
      body.t(G);
      output.D(body.eh());
    }

    protected internal override int DecodeBody(byte[] data, int offset) {
      offset = TypeId.Decode(data, offset);
      if (TypeId.asn == false) return offset;
      // For the first identifier the value is read through f with an Asn1OctetString, and for the
      // second with an Asn1Primitive. Any other identifier skips Value entirely and goes straight
      // to j.
      if (TypeId.C.Equals("1.3.6.1.4.1.311.20.2.3")) { // UPN
  	    offset = Value.f(data, offset, new Asn1OctetString());
        if (Value.asn == false) return offset;
      } else if (TypeId.C.Equals("1.3.6.1.4.1.311.25.1")) {
        offset = Value.f(data, offset, new Asn1Primitive());
        if (Value.asn == false) return offset;
      }
      return j(data, offset);
    }
  }
}
