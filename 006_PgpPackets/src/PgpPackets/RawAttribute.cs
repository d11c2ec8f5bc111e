/*
 * Decodes an Asn1Number, an AlgorithmHeader and an EmptyValue, then an optional AttributeSet. Any
 * bytes left before offset plus p are kept as RawBytes, and Encode writes them back after the
 * known fields.
 */
namespace PgpPackets
{
  internal class RawAttribute : AsnValue { // Attribute
    internal Asn1Number FirstElement = new Asn1Number();
    internal AlgorithmHeader SecondElement = new AlgorithmHeader();
    internal EmptyValue ThirdElement = new EmptyValue();
    internal AttributeSet OptionalTagged = new AttributeSet();
    /// <summary>
    /// Holds the bytes left after the known fields; Encode passes them to body.q after
    /// OptionalTagged.
    /// </summary>
    internal byte[] RawBytes = null;
    
    private bool optionalChecked = false;
    public RawAttribute() {
      G = 48;
      OptionalTagged.n(false);
      OptionalTagged.G = 160;
    }

    public override void Encode(Asn1Builder output) {
      Asn1Builder body = new Asn1Builder();
      this.FirstElement.Encode(body);
      this.SecondElement.Encode(body);
      ThirdElement.Encode(body);
      if (OptionalTagged.t()) {
        OptionalTagged.D(160);
        OptionalTagged.Encode(body);
      }
      if (RawBytes != null) body.q(RawBytes);
      body.t(G);
      output.D(body.eh());
    }

    protected internal override int DecodeBody(byte[] data, int offset) {
      // end is the starting offset plus p; for example, an offset of 10 with p of 40 gives an end
      // of 50.
      int end = offset + p;
      offset = FirstElement.Decode(data, offset);
      if (FirstElement.asn == false) return offset;
      offset = SecondElement.Decode(data, offset);
      if (SecondElement.asn == false) return offset;
      offset = ThirdElement.Decode(data, offset);
      if (ThirdElement.asn == false) return offset;
      // Reaching end right after the third element skips both the optional probe and RawBytes.
      if (offset == end) return j(data, offset);

      if (optionalChecked == false) {
        // Running out of data returns without probing, so the probe can still happen on a later
        // call.
        if (offset >= data.Length) return offset;
        CheckOptional(data, offset);
      }
      if (OptionalTagged.t()) {
        offset = OptionalTagged.Decode(data, offset);
      }
      // Leftover bytes are copied only if end lies within data. With an offset of 45 and an end of
      // 50, those five bytes become RawBytes and offset jumps to 50.
      if (offset < end && end <= data.Length) {
        RawBytes = StringUtil.s(data, offset, end - offset);
        offset = end;
      }
      return j(data, offset);
    }
    private void CheckOptional(byte[] data, int offset) {
      // Only 160 turns OptionalTagged on; the constructor starts it off through n(false).
      if (m(data, offset) == 160) {
        OptionalTagged.n(true);
      }
      optionalChecked = true;
    }
  }
}
