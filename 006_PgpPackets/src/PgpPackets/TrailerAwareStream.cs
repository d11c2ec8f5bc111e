/*
 * Yields each byte from the ByteReader's q(8), first calling i on the Bzip2InputStream whenever
 * the reader's Xw check holds.
 */
namespace PgpPackets {
internal sealed class TrailerAwareStream : ContentStream { 
  private ByteReader reader = null;
  private Bzip2InputStream decoder = null;
  public override int ReadByte() {
	if(reader.Xw()) { 
	  decoder.i(); 
	}
	return reader.q(8);
  }
	
	public TrailerAwareStream(ByteReader source, Bzip2InputStream bzipDecoder) { 
  	reader = source;
	decoder = bzipDecoder;
  }
}
}
