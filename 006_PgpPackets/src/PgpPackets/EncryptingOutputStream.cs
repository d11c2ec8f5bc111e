/*
 * Output filter that sends every write straight into a TransformPipeline built on a
 * CipherBlockProcessor over a ChainedStream. The header and footer hooks are empty and
 * headerWritten starts true, so the base class adds no bytes of its own.
 */
using System.IO;
using System.Security.Cryptography;

namespace PgpPackets {
 internal sealed class EncryptingOutputStream : OutputFilterStream, IArchiveWriter {
	public EncryptingOutputStream(ContentStream target, int blockSize, IArchiveWriter writer) {
	  output = new ChainedStream(target, writer);


	  CipherBlockProcessor processor = new CipherBlockProcessor(blockSize);
	  processor.XE(this);
	  pipeline = new TransformPipeline(output, processor);

	  headerWritten = true;
	}

	
	protected internal override void WriteHeader() { }

	/// <summary>
	/// Overrides the base Write, so the closed and bounds checks are skipped.
	/// </summary>
	public override void Write(byte[] data, int offset, int count) {
	  pipeline.IX(data, offset, count);
	}

      
    protected internal override void WriteFooter() {
    }


    /// <summary>
    /// IOException from the pipeline is reported to the caller as PgpException 116.
    /// </summary>
    public void TryWriteBlock(byte[] data, int offset, int count) {
	  try {
		pipeline.IX(data, offset, count);
	  }
	  catch(IOException) { throw new PgpException(116, "Error writing data."); }
	}
  };
}
