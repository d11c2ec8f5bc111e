/*
 * Pairs an AlgorithmOid with an Asn1Primitive. Encode writes them in that order into a separate
 * builder, and DecodeBody reads them back in the same order.
 */
namespace PgpPackets {
  internal class AlgorithmIdentifier : AsnValue {
    internal AlgorithmOid Algorithm = new AlgorithmOid();
    internal Asn1Primitive Parameters = new Asn1Primitive();

    public AlgorithmIdentifier() {
      G = 48;
    }

    public override void Encode(Asn1Builder output) {
      Asn1Builder body = new Asn1Builder();
      Algorithm.Encode(body);
      Parameters.Encode(body);
      body.t(G);
      output.D(body.eh());
    }

    /// <summary>
    /// Decoding stops and returns the current offset as soon as a child's asn stays false, so
    /// Parameters is read only after Algorithm succeeds.
    /// </summary>
    protected internal override int DecodeBody(byte[] data, int offset) {
      offset = Algorithm.Decode(data, offset);
      if (Algorithm.asn == false) return offset;
      offset = Parameters.Decode(data, offset);
      if (Parameters.asn == false) return offset;
      return j(data, offset);
    }
  }
}
