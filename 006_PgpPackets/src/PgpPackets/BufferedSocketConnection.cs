/*
 * Buffers received socket bytes in a ring array and splits them into chunks for the owning client.
 * A chunk is a whole line when the secure flag is set, a piece ending at a delimiter, or a raw
 * block capped by the buffer size and max chunk. Bytes enter through ReadInto or CommitRead, which
 * advance writePos and call CheckReceive; ProcessReceived then consumes from readStart, hands each
 * chunk to ForwardData and reacts to phase, where 2 means no more data is expected. Outgoing data
 * passes through WriteInternal either to an attached ISslProvider stream or to the subclass
 * OnSend. While a stream is attached, committed bytes are fed to it instead of the ring until
 * DetachHandler or ReleaseStream sets swapPending; most shared state is guarded by syncRoot.
 */
namespace PgpPackets {
	// INTERNAL CLASS!
	abstract internal class BufferedSocketConnection : ClientConstants, ApplicationCallback {
		protected SecureTcpClient owner = null;
		protected System.Net.Sockets.Socket socket = null;
		protected System.Net.Sockets.Socket pendingSocket = null;
		/// <summary>
		/// A non-blocking write is refused with error 135 unless this is true; WriteInternal clears
		/// it after each accepted write.
		/// </summary>
		protected bool writePending = false;
		protected bool blocking = true;
		/// <summary>
		/// Stored by WriteWithCode and handed back by ReplyWith.
		/// </summary>
		protected int replyCode = 0;
		
		/// <summary>
		/// 0 when Disconnect was asked to wait, 1 otherwise; in mode 0 CloseConnection wakes
		/// waiters on syncRoot and FailWith records the first error on the owner.
		/// </summary>
		private int connectMode;
		protected bool readEnabled = true;
		/* Buffering */
		protected byte[] receiveBuffer = null;
		/// <summary>
		/// When non-null, the read routines return this one shared array instead of a new one and
		/// report the real length through owner.reducedBufferSize, so consumers must use that
		/// length rather than the array length.
		/// </summary>
		protected byte[] directBuffer = null;
		/// <summary>
		/// Ring indices into receiveBuffer: bytes from readStart up to writePos are unread, and
		/// scanPos marks how far the current search has got, so an unfinished line or delimiter is
		/// not rescanned from the start.
		/// </summary>
		protected int readStart = 0;
		protected int scanPos = 0;
		protected int writePos = 0;
		/// <summary>
		/// 0 makes notified processing do nothing, 1 makes IsPhaseReady true and ProcessReceived
		/// call OnReadComplete, 2 makes ProcessReceived reset and report pendingError once the ring
		/// is empty.
		/// </summary>
		protected int phase = 0;
		/// <summary>
		/// Set by the first commit of bytes; AttachStream uses it to choose between feeding from
		/// the ring and calling OnReadComplete at once.
		/// </summary>
		protected bool hasWritten = false;
		protected bool flushPending = false;
		private bool keepAlive;
		protected System.Threading.Thread workerThread = null;
		protected PgpException pendingError = null;

		protected bool closeRequested = false;
		protected bool closeFlag = false;
		protected bool fastPath = false;
		protected bool flushOnWrite = true;

		private bool ignoreErrors = false;
		private bool keepOpen = false;
		private bool secureFlag = false;
		/// <summary>
		/// Largest chunk ReadAvailable and ReadUntilSequence hand out; a positive maxChunk lowers
		/// the cap further.
		/// </summary>
		private int bufferSize = 2048;
		private int maxChunk = 0;
		/// <summary>
		/// Holds 13 or 10 after ReadLine cut a line, or -1; after a 13, ProcessReceived skips one
		/// directly following 10 so a CR LF pair ends only one line.
		/// </summary>
		private int lastTerminator = -1;
		/* Event info. */
		// Variables to calculate bps and delay
		protected long bytesWindow = 0;
		protected long totalBytes = 0;
		/// <summary>
		/// DrainBytes waits until the measured bytes per second fall to this value; zero or less
		/// turns throttling off.
		/// </summary>
		private long bandwidthLimit = 0;
		private long windowStart = 0;
		protected long lastWindowTick = 0;
		/// <summary>
		/// Guards ProcessReceived against reentry from handlers it calls.
		/// </summary>
		private bool processing = false;
		private byte[] delimiter = ClientConstants.EmptyBytes;
		private bool autoReconnect = false;
		private bool keepPartial = false;

		/// <summary>
		/// needsCopy makes the next commit feed the attached stream straight from the ring at
		/// readStart; swapPending makes the next commit copy pendingBuffer into the ring and drop
		/// the stream.
		/// </summary>
		protected bool needsCopy = false;
		protected bool swapPending = false;
		protected ISslProvider activeStream = null;
		protected byte[] pendingBuffer = null;

		public BufferedSocketConnection(SecureTcpClient client, System.Net.Sockets.Socket pending, object syncObject) : base(syncObject) {
			this.owner = client;
			this.pendingSocket = pending;
			// The ring always keeps one slot empty so that readStart equal to writePos means
			// empty, leaving 65536 usable bytes.
			this.receiveBuffer = new byte[65537];
		}

		public override void Cleanup(bool disposing) {
			this.owner = null;
			this.pendingSocket = null;
			base.Cleanup(disposing);
		}

		/// <summary>
		/// Tears down the current connection first, which resets state and reports pendingError if
		/// a socket was open; any object other than a Socket or null makes the cast throw.
		/// </summary>
		public void ReplaceSocket(object newSocket) {
			this.Disconnect(false, false);
			socket = null;
			pendingSocket = (System.Net.Sockets.Socket)newSocket;
		}

		public object GetSocket() {
			return socket;
		}

		/// <summary>
		/// Re-enabling runs CheckReceive so data buffered while reads were off is delivered at
		/// once.
		/// </summary>
		public void SetReadEnabled(bool value) {
			bool locked = false;
			object lockObj = null;

			try {
				System.Threading.Monitor.Enter(lockObj = syncRoot, ref locked);
				readEnabled = value;
				if (value)
				{
					this.CheckReceive();
				}
			} finally {
				if (locked) System.Threading.Monitor.Exit(lockObj);
			}
		}

		public bool GetIgnoreErrors() {
			return ignoreErrors;
		}

		public void SetIgnoreErrors(bool value) {
			ignoreErrors = value;
		}

		public bool GetKeepOpen() {
			return keepOpen;
		}

		public void SetKeepOpen(bool value) {
			keepOpen = value;
		}

		public bool GetSecureFlag() {
			return secureFlag;
		}

		/// <summary>
		/// Switches ProcessReceived to line splitting; reprocessing right away re-splits bytes
		/// already waiting.
		/// </summary>
		public void SetSecureFlag(bool value) {
			bool locked = false;
			object lockObj = null;

			try {
				System.Threading.Monitor.Enter(lockObj = syncRoot, ref locked);
				secureFlag = value;
				if (readEnabled)
				{
					this.CheckReceive();
				}
			} finally {
				if (locked) System.Threading.Monitor.Exit(lockObj);
			}
		}

		public byte[] GetDelimiter() {
			bool locked = false;
			object lockObj = null;

			try {
				System.Threading.Monitor.Enter(lockObj = syncRoot, ref locked);
				return this.delimiter;
			} finally {
				if (locked) System.Threading.Monitor.Exit(lockObj);
			}
		}

		/// <summary>
		/// An empty array turns delimiter splitting off, after which ReadAvailable returns whatever
		/// is buffered.
		/// </summary>
		public void SetDelimiter(byte[] value) {
			bool locked = false;
			object lockObj = null;

			try {
				System.Threading.Monitor.Enter(lockObj = syncRoot, ref locked);
				this.delimiter = value;
				if (readEnabled)
				{
					this.CheckReceive();
				}
			} finally {
				if (locked) System.Threading.Monitor.Exit(lockObj);
			}
		}

		public int GetBufferSize() {
			bool locked = false;
			object lockObj = null;

			try {
				System.Threading.Monitor.Enter(lockObj = syncRoot, ref locked);
				return bufferSize;
			} finally {
				if (locked) System.Threading.Monitor.Exit(lockObj);
			}
		}

		public void SetBufferSize(int value) {
			bool locked = false;
			object lockObj = null;

			try {
				System.Threading.Monitor.Enter(lockObj = syncRoot, ref locked);
				// The array only grows: it is rebuilt one byte larger than value to keep the empty
				// slot, and unread bytes are moved to its start so readStart becomes 0. Example:
				// readStart 65530 and writePos 3 in the 65537 ring give used 10, copied as 7 plus
				// 3 bytes.
				if (value >= receiveBuffer.Length)
				{
					byte[] grown = new byte[value + 1];
					int used = this.WrapIndex(writePos, -readStart);
					int scanned = this.WrapIndex(scanPos, -readStart);
					CopyFromRing(grown, used);
					receiveBuffer = grown;
					readStart = 0;
					scanPos = scanned;
					writePos = used;
					// Regrown to match so a full chunk still fits in the shared array.
					if (directBuffer != null)
						directBuffer = new byte[grown.Length];
				}
				bufferSize = value;
				if (readEnabled)
				{
					this.CheckReceive();
				}
			} finally {
				if (locked) System.Threading.Monitor.Exit(lockObj);
			}
		}

		public int GetMaxChunk() {
			bool locked = false;
			object lockObj = null;

			try {
				System.Threading.Monitor.Enter(lockObj = syncRoot, ref locked);
				return maxChunk;
			} finally {
				if (locked) System.Threading.Monitor.Exit(lockObj);
			}
		}

		public void SetMaxChunk(int value) {
			bool locked = false;
			object lockObj = null;

			try {
				System.Threading.Monitor.Enter(lockObj = syncRoot, ref locked);
				maxChunk = value;
				if (readEnabled)
				{
					this.CheckReceive();
				}
			} finally {
				if (locked) System.Threading.Monitor.Exit(lockObj);
			}
		}

		public bool IsCloseRequested() {
			return closeRequested;
		}

		/// <summary>
		/// Clearing closeFlag means a requested close fires only after that flag is set again and
		/// the ring has drained.
		/// </summary>
		public void SetCloseRequested(bool value) {
			closeFlag = false;
			closeRequested = value;
		}

		public bool IsFastPath() {
			return fastPath;
		}

		public void SetFastPath(bool value) {
			fastPath = value;
		}

		public int GetReplyCode() {
			return replyCode;
		}

		public bool GetKeepAlive() {
			return keepAlive;
		}

		public void SetKeepAlive(bool value) {
			keepAlive = value;
		}

		public long GetBandwidthLimit() {
			return bandwidthLimit;
		}

		public void SetBandwidthLimit(long value) {
			bandwidthLimit = value;
		}

		public bool GetFlushOnWrite() {
			return flushOnWrite;
		}

		public void SetFlushOnWrite(bool value) {
			flushOnWrite = value;
		}

		/// <summary>
		/// Runs a notified pass, which does nothing while phase is 0.
		/// </summary>
		public void CheckReceive() {
			this.ProcessReceived(true);
		}

		/// <summary>
		/// With active true, calls OnConnecting and, when wait is set, pumps owner events until
		/// phase becomes 1, throwing 1120 if the socket disappears meanwhile. A PgpException resets
		/// state, reports pendingError only if phase 2 still had unread bytes, and is rethrown.
		/// With active false it resets and reports pendingError, or does nothing without a socket.
		/// </summary>
		public void Disconnect(bool active, bool wait) {
			if (active)
			{
				if (wait) this.connectMode = 0;
				else this.connectMode = 1;
				writePending = false;
				try {
					this.OnConnecting();
					if (this.connectMode == 0)
					{
						while (!(this.IsPhaseReady()))
						{
							if (socket == null)
							{
								throw new PgpException(1120, "Connection dropped by remote host.");
							}
							this.owner.DoEvents();
						}
					}
				} catch (PgpException e) {
					bool hasPending = this.phase == 2 && this.HasBufferedData();
					this.ResetState();
					if (hasPending)
					{
						this.NotifyError(this.pendingError);
					}
					throw e;
				}
			}
			else {
				if (socket == null) return;
				this.ResetState();
				this.NotifyError(this.pendingError);
			}
		}

		public void WriteAll(byte[] data) {
			this.WriteSegment(data, 0, data.Length);
		}

		/// <summary>
		/// The connected check runs under the lock, the write itself after releasing it, using mode
		/// 1 and the current blocking setting.
		/// </summary>
		public void WriteSegment(byte[] data, int offset, int length) {
			bool locked = false;
			object lockObj = null;

			try {
				System.Threading.Monitor.Enter(lockObj = syncRoot, ref locked);
				if (socket == null)
				{
					throw new PgpException(1117, "Action impossible while not connected.");
				}
			} finally {
				if (locked) System.Threading.Monitor.Exit(lockObj);
			}
			this.WriteInternal(data, offset, length, 1, blocking);
		}

		/// <summary>
		/// Always passes block true, so it is never refused with error 135.
		/// </summary>
		public void QueueWrite(byte[] data, int offset, int length, int mode) {
			this.WriteInternal(data, offset, length, mode, true);
		}

		public void WriteInternal(byte[] data, int offset, int length, int mode, bool block) {
			bool locked = false;
			object lockObj = null;

			try {
				System.Threading.Monitor.Enter(lockObj = syncRoot, ref locked);
				if (!(writePending ) && !(block))
				{
					this.OnBlocked();
					throw new PgpException(135, "Operation would block.");
				}
				writePending = false;
			} finally {
				if (locked) System.Threading.Monitor.Exit(lockObj);
			}
			// Direction 0 marks outgoing data in the log; received bytes use 1.
			this.owner.FireDataLog(0, data, offset, length);
			if (activeStream != null)
			{
				activeStream.Write(data, offset, length, mode);
			} else  this.OnSend(data, offset, length, mode, block);
		}

		/* Utility functions. */
		protected void CopyFromRing(byte[] target, int length) {
			int rest = 0;

			// Copies length bytes from readStart, so callers pass no more than the unread count.
			// An unwrapped run, or one ending before the array end, is one copy; otherwise it
			// splits, e.g. readStart 65530 and length 10 in a 65537 ring copy 7 bytes from the end
			// and 3 from index 0.
			if (writePos > readStart)
			{
				System.Array.Copy(receiveBuffer, readStart, target, 0, length);
			} else if (readStart + length <= receiveBuffer.Length)
			{
				System.Array.Copy((System.Array) receiveBuffer, readStart, (System.Array) target, 0, length);
			} else {
				System.Array.Copy(receiveBuffer, readStart, target, 0, receiveBuffer.Length - readStart);
				rest = length - (receiveBuffer.Length - readStart);
				System.Array.Copy(receiveBuffer, 0, target, receiveBuffer.Length - readStart, rest);
			}
		}

		/// <summary>
		/// Returns the bytes before sequence with found set and scanPos past the match. If the
		/// unread run reaches the limit first, it returns exactly limit bytes with found left
		/// false; otherwise null, keeping scanPos for the next call. Example: readStart 0, bytes
		/// abc CR LF, sequence CR LF: match at 3, pos 5, length 5 - 2 = 3.
		/// </summary>
		protected byte[] ReadUntilSequence(byte[] sequence, ref bool found) {
			int next = scanPos;
			int step = 0;
			int sequenceLength = sequence.Length;
			byte[] result = null;
			int limit = this.GetBufferSize();
			if (this.GetMaxChunk() > 0)
			{
				limit = System.Math.Min(this.GetMaxChunk(), limit);
			}
			// ScanFor demands the whole sequence be buffered before comparing; step 0 retests
			// scanPos on the first pass, then 1 moves on.
			while ((next = ScanFor(scanPos, step, sequenceLength)) != -1)
			{
				scanPos = next;
				if ((limit > 0) && (this.WrapIndex(scanPos, -readStart) == limit))
				{
					if (directBuffer != null)
					{
						result = directBuffer;
						this.owner.reducedBufferSize = limit;
					} else result = new byte[limit];
					CopyFromRing(result, limit);
					break;
				}

				int pos, matched;
				for (pos = scanPos, matched = 0; (matched < sequenceLength) && (receiveBuffer[pos] == sequence[matched]); pos = this.WrapIndex(pos, 1), matched++)
				;
				if (matched == sequenceLength)
				{
					int length = this.WrapIndex(pos, -readStart) - sequenceLength;
					if (directBuffer != null)
					{
						result = directBuffer;
						this.owner.reducedBufferSize = length;
					}
					else result = new byte[length];
					CopyFromRing(result, length);
					scanPos = pos;
					found = true;
					break;
				}

				step = 1;
			}

			return result;
		}

		/// <summary>
		/// Returns start moved by step when at least needed bytes lie from there to writePos, else
		/// -1; with needed 0 it always returns the moved index, which ProcessReceived uses to step
		/// over one byte.
		/// </summary>
		protected int ScanFor(int start, int step, int needed) {
			int index = this.WrapIndex(start, step);
			return this.WrapIndex(writePos, -index) >= needed ? index : -1;
		}
		
		/// <summary>
		/// Wraps only once, so index plus delta must stay within one array length of the range;
		/// e.g. 65536 + 2 in a 65537 ring gives 1.
		/// </summary>
		protected int WrapIndex(int index, int delta) {
			int result = index + delta;
			if (result < 0)
			{
				result = result + receiveBuffer.Length;
			} else if (result >= receiveBuffer.Length)
			{
				result = result - receiveBuffer.Length;
			}

			return result;
		}
		
		/// <summary>
		/// Stops at the first CR or LF, returns the bytes before it, moves scanPos past it and
		/// records it in lastTerminator; e.g. readStart 0 and ab LF give scanPos 3 and length 2.
		/// Without a terminator it returns null with scanPos on the last byte examined.
		/// </summary>
		protected byte[] ReadLine() {
			int next = scanPos;
			int step = 0;
			byte[] result = null;

			while ((next = ScanFor(scanPos, step, 1)) != -1)
			{
				scanPos = next;
				int current = receiveBuffer[scanPos];
				if (current == 10  || current == 13)
				{
					scanPos = this.WrapIndex(scanPos, 1);
					int length = this.WrapIndex(scanPos, -readStart) - 1;
					if (directBuffer != null)
					{
						result = directBuffer;
						this.owner.reducedBufferSize = length;
					} else result = new byte[length];
					CopyFromRing(result, length);
					lastTerminator = current;
					break;
				}
				
				step = 1;
			}

			return result;
		}
		
		/// <summary>
		/// Returns exactly limit bytes once that many are buffered; below the limit it returns
		/// everything only when no delimiter is set, otherwise null so the delimiter search can
		/// wait. scanPos ends after what was taken; the caller consumes by copying it to readStart.
		/// </summary>
		protected byte[] ReadAvailable() {
			byte[] result = null;
			int limit = this.GetBufferSize();
			if (this.GetMaxChunk() > 0)
			{
				limit = System.Math.Min(this.GetMaxChunk(), limit);
			}
			if (this.WrapIndex(writePos, -readStart) >= limit)
			{
				if (directBuffer != null)
				{
					result = directBuffer;
					this.owner.reducedBufferSize = limit;
				}
				else result = new byte[limit];
				CopyFromRing(result, limit);
				scanPos = this.WrapIndex(readStart, limit);
				return result;
			} else if (this.delimiter.Length == 0)
			{
				int length = this.WrapIndex(writePos, -readStart);
				if (directBuffer != null)
				{
					result = directBuffer;
					this.owner.reducedBufferSize = length;
				}
				else result = new byte[length];
				CopyFromRing(result, length);
				scanPos = writePos;
				return result;
			} else return null;
		}
		
		/// <summary>
		/// Counts contiguous free bytes after writePos, not the total, so input may need a second
		/// pass after the wrap. Example: readStart 0 and writePos 100 in a 65537 ring give 65436,
		/// one slot held back.
		/// </summary>
		protected int GetFreeSpace() {
			int free;
			if (writePos >= readStart)
			{
				free = receiveBuffer.Length - writePos;
				if (readStart == 0)
				{
					free--;
				}
			} else {
				free = readStart - writePos - 1;
			}

			return free;
		}
		
		protected bool HasBufferedData() {
			return (readStart != writePos);
		}

		protected bool IsPhaseReady() {
			bool locked = false;
			object lockObj = null;

			try {
				System.Threading.Monitor.Enter(lockObj = syncRoot, ref locked);
				return (this.phase == 1);
			} finally {
				if (locked) System.Threading.Monitor.Exit(lockObj);
			}
		}
		
		/// <summary>
		/// The attached stream is closed unless phase is 0 or 2, then dropped with its pending
		/// buffer either way before OnReset runs.
		/// </summary>
		protected void ResetState() {
			bool locked = false;
			object lockObj = null;

			try {
				System.Threading.Monitor.Enter(lockObj = syncRoot, ref locked);
				if (activeStream != null)
				{
					if (this.phase != 0 && this.phase != 2)
					{
						activeStream.Close();
					}
					activeStream = null;
					pendingBuffer = null;
					this.needsCopy = this.swapPending = false;
				}
				this.OnReset();
			} finally {
				if (locked) System.Threading.Monitor.Exit(lockObj);
			}
		}

        /// <summary>
        /// Wakes waiters in wait mode, zeroes the owner's read length and reports a disconnect with
        /// no error.
        /// </summary>
        protected void CloseConnection() {
            if (this.connectMode == 0) HashtableHelper.Notify(syncRoot);
            ((BaseSocketClient) this.owner).SetReadLength(0);
            this.ReportError(null);
            if (socket != null) this.OnClose();
        }

		protected void FailWith(PgpException error) {
			if (this.connectMode == 0)
			{
				if (((ClientConstants) this.owner).LastError == null)
				{
					((ClientConstants) this.owner).LastError = error;
				}
			}
			this.ReportError(error);

			HashtableHelper.Notify(syncRoot);
		}
		/// <summary>
		/// Pumps owner events until the measured rate no longer exceeds bandwidthLimit; returns at
		/// once when throttling is off.
		/// </summary>
		protected void DrainBytes() {
			long rate = GetCurrentRate();
			if (rate < 0)
			{
				return;
			}
			while (rate > bandwidthLimit)
			{
				this.owner.DoEvents();
				rate = GetCurrentRate();
			}
		}
		
		/// <summary>
		/// Utility function which adds to counters, then triggers processing of the received data
		/// </summary>
		protected void CommitRead(int count) {
			try {
				if (count > 0)
				{
					totalBytes += count;
					// While a stream is attached the bytes go to it: the first batch after
					// attaching comes from the ring at readStart when needsCopy is set, later ones
					// from pendingBuffer, and count is zeroed so writePos stays put.
					if (activeStream != null)
					{
						if (needsCopy)
						{
							activeStream.Feed(receiveBuffer, readStart, count);
							needsCopy = false;
						}
						else activeStream.Feed(pendingBuffer, 0, count);
						count = 0;
					}
					// After a detach, the bytes that arrived in pendingBuffer are copied into the
					// ring at writePos and the stream state is cleared.
					if (swapPending)
					{
						if (pendingBuffer != null)
						{
							System.Array.Copy(pendingBuffer, 0, receiveBuffer, writePos, count);
						}
						else count = 0;
						swapPending = false;
						activeStream = null;
						pendingBuffer = null;
					}
					if (activeStream == null)
					{
						this.owner.FireDataLog(1, receiveBuffer, writePos, count);
					}
					writePos = this.WrapIndex(writePos, count);
					hasWritten = true;
				} else
				{
					// A commit of zero or fewer bytes moves phase to 2 unless phase is still 0.
					if (this.phase != 0) this.phase = 2;
				}
				this.CheckReceive();
			} catch {}
		}
		
		private void ProcessReceived(bool notify) {
			if (notify && this.phase == 0) return;
			// Only one pass runs at a time, and when the owner has an event thread only that
			// thread runs it; other callers just wake waiters on syncRoot.
			if (processing || this.owner.eventThread != null && System.Threading.Thread.CurrentThread != this.owner.eventThread)
			{
				HashtableHelper.Notify(syncRoot);
				return;
			}
			processing = true;
			try {
				System.Net.Sockets.Socket current = socket;
				int index;
				// Stops if a handler replaces the socket during ForwardData.
				while (current == socket)
				{
					if (lastTerminator != -1)
					{
						if (!(this.HasBufferedData())) break;
						// After a line ended by CR, a directly following LF is skipped by moving
						// both readStart and scanPos past it; with no byte buffered yet,
						// lastTerminator is kept for the next pass.
						if (lastTerminator == 13 && receiveBuffer[scanPos] == 10)
						{
							scanPos = index = this.ScanFor(scanPos, 1, 0);
							readStart = index;
						}
						lastTerminator = -1;
					}
					if (!(readEnabled)) break;
					if (this.HasBufferedData())
					{
						// Tries lines when the secure flag is set, then delimiter pieces, then
						// plain blocks; each success consumes up to scanPos and loops again.
						if (GetSecureFlag())
						{
							byte[] chunk = ReadLine();
							if (chunk != null)
							{
								readStart = scanPos;
								((BaseSocketClient) this.owner).SetReadLength(chunk == directBuffer ? this.owner.reducedBufferSize : chunk.Length);
								this.ForwardData(chunk, true);
								continue;
							}
						}
						if (this.delimiter.Length != 0)
						{
							bool found = false;
							byte[] chunk = ReadUntilSequence(this.delimiter, ref found);
							if (chunk != null)
							{
								readStart = scanPos;
								((BaseSocketClient) this.owner).SetReadLength(chunk == directBuffer ? this.owner.reducedBufferSize : chunk.Length);
								this.ForwardData(chunk, found);
								continue;
							}
						}
						byte[] block = ReadAvailable();
						if (block != null)
						{
							readStart = scanPos;
                            ((BaseSocketClient) this.owner).SetReadLength(block == directBuffer ? this.owner.reducedBufferSize : block.Length);
							this.ForwardData(block, false);
							continue;
						}
					}
					// In phase 2, leftover bytes that fit no rule are discarded so the ring counts
					// as empty.
					if (notify && this.phase == 2)
					{
						scanPos = index = writePos;
						readStart = index;
					}
					break;
				}
			} finally {
				processing = false;
				// A requested close runs only once the ring is empty.
				if (this.closeRequested && this.closeFlag && !this.HasBufferedData())
				{
					this.closeFlag = false;
					this.Disconnect(false, false);
				}
			}
			if (notify && this.phase == 2 && !this.HasBufferedData())
			{
				this.ResetState();
				this.NotifyError(this.pendingError);
				this.pendingError = null;
			}
			if (notify && this.phase == 1)
			{
				this.OnReadComplete();
			}
		}
		/// <summary>
		/// The window restarts with its byte count zeroed when more than 60000 ms have passed since
		/// lastWindowTick. Returns -1 with no limit, 0 when no time has passed, otherwise bytes per
		/// second, e.g. 5000 bytes over 2500 ms gives 2000.
		/// </summary>
		private long GetCurrentRate() {
			bool locked = false;
			object lockObj = null;

			try {
				System.Threading.Monitor.Enter(lockObj = syncRoot, ref locked);
				long now = ArrayUtil.CurrentTimeMillis();
				if (now - lastWindowTick > 60 * 1000)
				{
					windowStart = lastWindowTick = now;
					bytesWindow = 0;
				}
				if (bandwidthLimit <= 0) {
					return -1;
				}
				else if (now - windowStart <= 0) {
					return 0;
				}
				else {
					if (bytesWindow < 0)
					{
						bytesWindow = 0;
					}
					return (long) (bytesWindow / ((now - windowStart) / 1000.0));
				}
			} finally {
				if (locked) System.Threading.Monitor.Exit(lockObj);
			}
		}
		/* Abstract methods */
		protected virtual bool TryStart() {
			throw new System.NotSupportedException();
		}
		protected virtual void OnConnecting() {
			throw new System.NotSupportedException();
		}
		protected virtual void OnReset() {
			throw new System.NotSupportedException();
		}
		public virtual void OnReadComplete() {
			throw new System.NotSupportedException();
		}
		public virtual void OnSend(byte[] data, int offset, int length, int mode, bool block) {
			throw new System.NotSupportedException();
		}
		
		/// <summary>
		/// These forward events to the owner and can be overridden to intercept them.
		/// </summary>
		public virtual void ReportError(PgpException error) {
			this.owner.OnDisconnected(error);
		}
		public virtual void NotifyError(PgpException error) {
			if (this.owner != null) this.owner.OnConnectFailed(error);
		}
		
		public virtual void ForwardData(byte[] data, bool complete) {
			this.owner.FireDataIn(data, complete);
		}
		
		public virtual void ReportFailure(PgpException error) {
			this.owner.OnIoError(error);
		}
		
		public virtual void OnClose() {
			this.owner.CheckSslStart();
		}

		public virtual void OnBlocked() {
			this.owner.ClearSslFlag();
		}
		
		public virtual void SendReply(int code, byte[] data) {
			this.owner.FireSslData(code, data);
		}

		/// <summary>
		/// Takes at most the contiguous free space, so it may accept fewer than length bytes; the
		/// caller resends the rest using the returned count.
		/// </summary>
		public int ReadInto(byte[] data, int offset, int length) {
			int count = System.Math.Min(length, this.GetFreeSpace());
			System.Array.Copy(data, offset, receiveBuffer, writePos, count);
			this.owner.FireDataLog(1, data, offset, count);
			writePos = this.WrapIndex(writePos, count);
			this.CheckReceive();
			return count;
		}

		/// <summary>
		/// Sends blocking through OnSend, then keeps code for the next ReplyWith.
		/// </summary>
		public void WriteWithCode(byte[] data, int offset, int length, int mode, int code) {
			this.OnSend(data, offset, length, mode, true);
			replyCode = code;
		}

		public void ReplyWith(byte[] data) {
			this.SendReply(replyCode, data);
		}
		
		public void OnErrorRaised(PgpException error) {}

		public void OnIdle() {}

		/// <summary>
		/// Makes the next commit copy pendingBuffer into the ring and wakes waiters such as
		/// ReleaseStream. With closing and autoReconnect set, phase becomes 2 so the connection
		/// ends once buffered data is delivered.
		/// </summary>
		public void DetachHandler(bool closing) {
			bool locked = false;
			object lockObj = null;
			try {
				System.Threading.Monitor.Enter(lockObj = syncRoot, ref locked);
				swapPending = true;
				needsCopy = false;
				activeStream = null;
				HashtableHelper.Notify(syncRoot);
			} finally {
				if (locked) System.Threading.Monitor.Exit(lockObj);
			}
			if (closing && autoReconnect)
			{
				this.phase = 2;
			}
		}

		public void ContinueSend() {
			this.owner.DoEvents();
		}

		public ISslProvider GetActiveStream() {
			return activeStream;
		}

		public void SetAutoReconnect(bool value) {
			autoReconnect = value;
		}

		public bool GetAutoReconnect() {
			return autoReconnect;
		}

		public void SetKeepPartial(bool value) {
			keepPartial = value;
		}

		public bool GetKeepPartial() {
			return keepPartial;
		}

		/// <summary>
		/// Forces the socket to block, which ReleaseStream later restores from the blocking field.
		/// If bytes were already committed, OnReadComplete runs at once after clearing the
		/// processing guard; otherwise needsCopy feeds the first commit from the ring.
		/// </summary>
		public void AttachStream(ISslProvider stream) {
			(socket).Blocking = true;
			pendingBuffer = new byte[20480];
			this.needsCopy = !(hasWritten);
			this.swapPending = false;
			activeStream = stream;
			activeStream.Attach(this);
			if (hasWritten)
			{
				processing = false;
				this.OnReadComplete();
			}
		}

		/// <summary>
		/// With keepPartial the stream is closed; otherwise it is dropped with swapPending set. The
		/// loop then pumps owner events, still holding syncRoot, until activeStream is null, for
		/// instance after DetachHandler.
		/// </summary>
		public void ReleaseStream() {
			object lockObj = null;
			bool locked = false;

			try {
				System.Threading.Monitor.Enter(lockObj = syncRoot, ref locked);
				if (activeStream != null)
				{
					if (keepPartial)
					{
						activeStream.Close();
					}
					else
					{
						activeStream = null;
						swapPending = true;
						needsCopy = false;
					}
				}
				while (activeStream != null)
				{
					this.owner.DoEvents();
				}
			} finally {
				if (locked) System.Threading.Monitor.Exit(lockObj);
			}
			if (socket != null) socket.Blocking = blocking;
		}

		public bool HasWritten() {
			return hasWritten;
		}

		public void SetHasWritten(bool value) {
			hasWritten = value;
		}
	}
}
