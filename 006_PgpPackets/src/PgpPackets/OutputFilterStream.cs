/*
 * Base class for output filters that push written bytes into a TransformPipeline feeding an
 * OutputChannel, with WriteHeader and WriteFooter as subclass hooks. The header is written once,
 * either before the first data or at Close if nothing was written. Close then runs the pipeline's
 * XJ, the footer, and the channel's XR and Xw, in that order.
 */
using System;
using System.IO;

namespace PgpPackets {
internal class OutputFilterStream : ContentStream {

    protected internal TransformPipeline pipeline = null;
    protected internal OutputChannel output = null;
    protected internal bool headerWritten = false;
    /// <summary>
    /// Starts true, but both constructors set it false. Close sets it back, after which Write and
    /// Flush throw.
    /// </summary>
    internal bool closed = true;
    internal void SetFinished(bool finished) {
	  if(output != null) { 
		output.Xd(finished);
	  }
    }
    internal void SetBlockSize(int size) {
      pipeline.r(size); 
    }
    protected internal virtual void WriteHeader() {}
    protected internal virtual void WriteFooter() { }
    /// <summary>
    /// Routes through the virtual Write, so subclass overrides also apply to single bytes.
    /// </summary>
    public override void WriteByte(int value) {
	  byte[] single = new byte[1];
	  single[0] = (byte)value;
	  Write(single, 0, 1);
    }

    public override void WriteBytes(byte[] data) { 
	  Write(data, 0, data.Length);
    }

    public override void Write(byte[] data, int offset, int count) {
	  if(closed) {
		throw new IOException("Output stream was already closed.");
	  }
	  if(!(offset >= 0 && !(offset + count > data.Length))) {
		throw new Exception("Array index out of bounds.");
	  }

	  if(!headerWritten) {
		WriteHeader();
		headerWritten = true;
	  }
	  pipeline.IX(data, offset, count);
	}

    public override void Close() {
	  if(closed) {
		return;
	  }
  

	  if(!headerWritten) {
		WriteHeader();
	  }
	  pipeline.XJ();
	  WriteFooter();

	  output.XR();
	  output.Xw();

	  closed = true;
	}

    public override void Flush() {
	  if(closed) {
		throw new IOException("Output stream was already closed.");
	  }
  
	  pipeline.e();
	  output.XR();
	}
  
    protected internal void WriteRaw(int value) {
	  pipeline.q(value);
	}
  
    /// <summary>
    /// Leaves pipeline and output null for a subclass constructor to set.
    /// </summary>
    public OutputFilterStream() {
	  output = null;
	  pipeline = null;

	  closed = false;
	}

    public OutputFilterStream(ContentStream target) {
	  output = new ChainedStream(target, null); 
	  pipeline = new TransformPipeline(output);
	  headerWritten = false;

	  closed = false;
	}
  }
}
