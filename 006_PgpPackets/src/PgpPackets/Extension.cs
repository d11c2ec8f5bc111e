/*
 * Holds an extension as an ObjectIdentifier, an optional Critical value and an Asn1Primitive
 * value. The constructor calls D(0x01) on Critical. During decoding, a one-time check sets
 * Critical's flag from whether m returns 0x01 just after the identifier.
 */
namespace PgpPackets
{
  internal sealed class Extension : AsnValue { // Extension
    internal ObjectIdentifier ExtensionId = new ObjectIdentifier();
    internal AsnValue Critical = new AsnValue();
    internal Asn1Primitive ExtensionValue = new Asn1Primitive();
    
    /// <summary>
    /// Guards CheckCritical so that it runs at most once per instance.
    /// </summary>
    private bool criticalChecked = false;
    public Extension() {
      this.G = 48;
      Critical.D(0x01);
    }
    
    public override void Encode(Asn1Builder output) {
      Asn1Builder body = new Asn1Builder();
      this.ExtensionId.Encode(body);
      if (Critical.t()) {
	      Critical.Encode(body);
      }
      this.ExtensionValue.Encode(body);
      body.t(G);
      output.D(body.eh());
    }

    protected internal override int DecodeBody(byte[] data, int offset) {
      offset = ExtensionId.Decode(data, offset);
      if (ExtensionId.asn == false) return offset;
      if (criticalChecked == false) {
        // With no bytes after the identifier, decoding returns without probing and criticalChecked
        // stays false.
        if (offset >= data.Length) return offset;
        CheckCritical(data, offset);
      }
      if (Critical.t()) {
        offset = Critical.Decode(data, offset);
      }
      offset = ExtensionValue.Decode(data, offset);
      if (ExtensionValue.asn == false) return offset;
      return j(data, offset);
    }
    /// <summary>
    /// This probe sets the flag both ways, so a value other than 0x01 explicitly turns Critical
    /// off.
    /// </summary>
    private void CheckCritical(byte[] data, int offset) {
      if (m(data, offset) == 0x01) {
        Critical.n(true);
      } else {
        Critical.n(false);
      }
      criticalChecked = true;
    }    
  }
}
