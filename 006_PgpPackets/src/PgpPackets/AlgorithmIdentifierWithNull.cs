/*
 * Has the same layout as AlgorithmIdentifier but uses a DigestAlgorithmIdentifier and a
 * NullAlgorithmParameter. Both children are encoded into a separate builder and decoded in
 * declaration order.
 */
namespace PgpPackets {
  internal sealed class AlgorithmIdentifierWithNull : AsnValue {
    internal DigestAlgorithmIdentifier Algorithm = new DigestAlgorithmIdentifier();
    internal NullAlgorithmParameter Parameters = new NullAlgorithmParameter();

    public AlgorithmIdentifierWithNull() {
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
    /// Each child is decoded from the offset the previous one returned. A false asn ends decoding
    /// early, and j is reached only after both children succeed.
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
