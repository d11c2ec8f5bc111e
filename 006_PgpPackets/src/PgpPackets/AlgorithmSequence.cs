/*
 * Holds a version number, algorithm parameters and an Asn1ContentInfo, and encodes and decodes
 * them in that fixed order.
 */
namespace PgpPackets {
  internal sealed class AlgorithmSequence : AsnValue {
    internal Asn1Number Version = new Asn1Number(); // version
    internal AlgorithmParameters Parameters = new AlgorithmParameters();
    internal Asn1ContentInfo Key = new Asn1ContentInfo(); // Content

    public AlgorithmSequence() {
      G = 48;
    }
    /// <summary>
    /// Only Key is built from the stream; Version and Parameters keep their default instances.
    /// </summary>
    public AlgorithmSequence(Asn1InputStream input) {
      G = 48;
      this.Key = new Asn1ContentInfo(input);
    }

    public override void Encode(Asn1Builder output) {
      Asn1Builder body = new Asn1Builder();
      Version.Encode(body);
      Parameters.Encode(body);
      this.Key.Encode(body);
      body.t(G);
      output.D(body.eh());
    }

    /// <summary>
    /// Each field starts where the prior one ended. A field whose asn stays false ends decoding
    /// there and returns its offset without calling j.
    /// </summary>
    protected internal override int DecodeBody(byte[] data, int offset) {
      offset = Version.Decode(data, offset);
      if (Version.asn == false) return offset;
      offset = Parameters.Decode(data, offset);
      if (Parameters.asn == false) return offset;
      offset = this.Key.Decode(data, offset);
      if (this.Key.asn == false) return offset;
      return j(data, offset);
    }
  }
}
