/*
 * Forwards each sink call to target; Close also closes the inherited ZipFile first, and Commit
 * first drains a nonzero CentralDirectoryOffset through Reader, pending and target before passing
 * the entry on.
 */
namespace PgpPackets {
    internal sealed class PgpStreamForwarder : ZipFile, IPgpSink {
        public void SetArmor(bool b) 
		{
			target.SetArmor(b);
		}

        public void SetCompression(bool b)
		{
			target.SetCompression(b);
		}

		public override void Close() 
		{
            base.Close();
			target.Close();
		}

        public void Commit(ZipEntry b)
		{
            // Zero means nothing to drain, and resetting it to zero afterwards keeps a repeated
            // Commit from releasing or reporting the same offset twice.
            if (CentralDirectoryOffset != 0) {
                Reader.Release(CentralDirectoryOffset);
                pending.Remove(CentralDirectoryOffset);
                target.SetKeyId(CentralDirectoryOffset);
                target.Flush();
                CentralDirectoryOffset = 0;
            }

			// Runs after the flush, so target has already received the drained offset as its key
			// id.
			target.Commit(b);
		}

        public void Write(byte[] b, int d, int h) 
        {
            target.Write(b, d, h);
        }

        public void SetBufferSize(int b)
        {
            target.SetBufferSize(b);
        }

        public void SetLimit(int b) 
        {
            target.SetLimit(b);
        }

        public void Close2()
        {
            target.Close2();
        }

        public void Reset()
        {
            target.Reset();
        }

        public void SetUserId(string b)
        {
            target.SetUserId(b);
        }

		public void SetKeyId(long b)
		{
			target.SetKeyId(b);
		}
	}
}
