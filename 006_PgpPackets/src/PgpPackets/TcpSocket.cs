/*
 * Wraps a .NET TCP Socket for one client connection, keeping address, port, buffer, linger,
 * keep-alive and debug settings that are pushed onto the socket once it connects. Host names are
 * resolved on thread-pool workers while the setter waits. The connect runs on a worker that binds,
 * connects and calls CompleteConnect, which applies the options and starts receiving.
 * OnReadComplete starts one BeginReceive at a time, or pulls from an active stream, and OnReceive
 * hands the count to the base class. OnSend writes in a loop, falling back to the WaitWritable
 * worker when a send would block; lookup tokens and the current socket reference let late worker
 * callbacks see they are stale and return.
 */
using System;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace PgpPackets
{
	internal sealed class TcpSocket : BufferedSocketConnection, IFirewallHandler
	{

		#region Fields
		/// <summary>
		/// Identity token for the current remote DNS lookup; ResolveRemoteHost only acts when
		/// handed this same object.
		/// </summary>
		private object remoteLookupToken = null;
		private IPAddress remoteAddress = null;
		/// <summary>
		/// Identity token for the current local DNS lookup, checked the same way by
		/// ResolveLocalHost.
		/// </summary>
		private object localLookupToken = null;
		private IPAddress localAddress = null;
		private string remoteHost = "";
		private int remotePort = 0;
		private bool useIPv6 = false;
		/// <summary>
		/// 0 and 1 follow useIPv6; with 2, SetRemoteHost and ResolveRemoteHost take the address
		/// family from the resolved remote address and drop a local address of the other family.
		/// </summary>
		private int ipVersion = 0;
		private string localHost = "";
		private int localPort = 0;
		/// <summary>
		/// Default sizes depend on ArmorConstants.Ip(): below 6 both are 65536, otherwise 1048576
		/// for receive and 262144 for send.
		/// </summary>
		private int receiveBufferSize = ArmorConstants.Ip() < 6 ? 65536 : 1048576;
		private int sendBufferSize = ArmorConstants.Ip() < 6 ? 65536 : 262144;
		/// <summary>
		/// Together with lingerTime, chooses the LingerOption built in ApplyLinger and
		/// ApplySocketOptions.
		/// </summary>
		private bool lingerEnabled = true;
		private int lingerTime = 0;
		private bool debugEnabled = false;
		private bool keepAliveEnabled = false;
		/// <summary>
		/// Keep-alive timings in milliseconds; 0 means "use the default" (7200000 and 1000) when
		/// the IOControl path is taken.
		/// </summary>
		private int keepAliveTime = 0;
		private int keepAliveInterval = 0;
		/// <summary>
		/// Set while ConnectWorker is running so OnReset skips the shutdown calls on a socket that
		/// never connected.
		/// </summary>
		private bool connectInProgress = false;
		/// <summary>
		/// Passed to Socket.Poll, so it is in microseconds: 1000 waits 1 ms per pass in OnSend.
		/// </summary>
		public int PollInterval = 1000;
		/// <summary>
		/// When positive, OnSend waits through owner.WaitForConnection with this value between
		/// polls; otherwise it calls owner.MD().
		/// </summary>
		public int WriteWaitLimit = -1;
		#endregion

		#region Delegates (5)
		private AsyncCallback receiveCallback = null;
		private WaitCallback resolveRemoteCallback = null;
		private WaitCallback resolveLocalCallback = null;
		private WaitCallback waitWritableCallback = null;
		private WaitCallback connectCallback = null;
		#endregion

		#region Nested Types
		/// <summary>
		/// Hands the socket a blocked send was made on to WaitWritable; IsSynchronous stays mutable
		/// because OnSend clears it when its own wait is interrupted, and WaitWritable reads it on
		/// every pass.
		/// </summary>
		private sealed class PendingSend
		{

			#region Fields (2)

			public object Socket = null;
			public bool IsSynchronous = false;

			#endregion Fields

			#region Constructors (1)

			public PendingSend(object socket, bool isSynchronous)
			{
				Socket = socket;
				IsSynchronous = isSynchronous;
			}

			#endregion Constructors
		}
		#endregion

		#region Constructors (1)

		/// <summary>
		/// The callbacks are built once here and reused by every BeginReceive and ThreadPool queue
		/// call.
		/// </summary>
		internal TcpSocket(SecureTcpClient client, Socket acceptedSocket, object context) : base(client, acceptedSocket, context)
		{
			receiveCallback = new AsyncCallback(OnReceive);
			resolveLocalCallback = new WaitCallback(ResolveLocalHost);
			resolveRemoteCallback = new WaitCallback(ResolveRemoteHost);
			waitWritableCallback = new WaitCallback(WaitWritable);
			connectCallback = new WaitCallback(ConnectWorker);
		}
		#endregion

		#region Methods

		public override void T(bool d)
		{
			base.T(d);
		}

		/// <summary>
		/// Returns the address of the live remote endpoint when a socket has one, otherwise the
		/// configured host string.
		/// </summary>
		public string RemoteHostName()
		{
			lock (this.aaa)
			{
				if (this.socket != null && this.socket.RemoteEndPoint != null)
				{
					try
					{
						return ((IPEndPoint)this.socket.RemoteEndPoint).Address.ToString();
					}
					catch (Exception ex)
					{
						throw new PgpException(ex);
					}
				}
				return this.remoteHost;
			}
		}

		/// <summary>
		/// Stores the host and resolves it now, so OnConnecting only needs remoteAddress. An empty
		/// or null host leaves remoteAddress null, which makes OnConnecting throw 102.
		/// </summary>
		public void SetRemoteHost(string host)
		{
			lock (this.aaa)
			{
				if (this.socket != null)
				{
					throw new PgpException(101, "Cannot change the RemoteHost at this time. A connection is in progress.");
				}
				this.remoteHost = host == null ? "" : host;
				this.remoteAddress = null;
				if (this.remoteHost.Length == 0)
				{
					return;
				}
				// An IP literal needs no lookup; in mode 2 it also sets useIPv6 to match, e.g.
				// "::1" turns useIPv6 on.
				if (IPAddress.TryParse(this.remoteHost, out this.remoteAddress))
				{
					if (this.ipVersion == 2)
					{
						this.useIPv6 = this.remoteAddress.AddressFamily == AddressFamily.InterNetworkV6;
						if (this.localAddress != null && this.localAddress.AddressFamily != this.remoteAddress.AddressFamily)
						{
							this.localAddress = null;
						}
					}
					return;
				}
				this.remoteAddress = null;
				// A fresh token per lookup: once the finally clears it, a worker that starts late
				// finds no match and does nothing.
				this.remoteLookupToken = new object();
				try
				{
					this.owner.IR();
					ThreadPool.QueueUserWorkItem(this.resolveRemoteCallback, this.remoteLookupToken);
					// Waits here, calling owner.MD(), until ResolveRemoteHost stores an address.
					while (this.remoteAddress == null)
					{
						this.owner.MD();
					}
				}
				finally
				{
					this.remoteLookupToken = null;
				}
			}
		}

		public int RemotePort()
		{
			lock (this.aaa)
			{
				if (this.socket != null && this.socket.RemoteEndPoint != null)
				{
					try
					{
						return ((IPEndPoint)this.socket.RemoteEndPoint).Port;
					}
					catch (Exception ex)
					{
						throw new PgpException(ex);
					}
				}
				return this.remotePort;
			}
		}

		/// <summary>
		/// Falls back to the machine's own name from Dns.GetHostName when no local host is
		/// configured and no socket is bound.
		/// </summary>
		public string LocalHostName()
		{
			lock (this.aaa)
			{
				if (this.socket != null && this.socket.LocalEndPoint != null)
				{
					try
					{
						return ((IPEndPoint)this.socket.LocalEndPoint).Address.ToString();
					}
					catch (Exception ex)
					{
						throw new PgpException(ex);
					}
				}
				if (this.localHost.Length > 0)
				{
					return this.localHost;
				}
				return Dns.GetHostName();
			}
		}

		public void SetLocalHost(string host)
		{
			lock (this.aaa)
			{
				if (this.socket != null)
				{
					throw new PgpException(1119, "Cannot change the LocalHost at this time. A connection is in progress.");
				}
				if (host == null)
				{
					host = "";
				}
				this.localHost = host;
				this.localAddress = null;
				if (this.localHost.Length == 0)
				{
					return;
				}
				// Local lookups follow the same token scheme as SetRemoteHost.
				if (IPAddress.TryParse(this.localHost, out this.localAddress))
				{
					return;
				}
				this.localLookupToken = new object();
				try
				{
					this.owner.IR();
					ThreadPool.QueueUserWorkItem(this.resolveLocalCallback, this.localLookupToken);
					// Stops waiting on a resolved address or on the failure ResolveLocalHost
					// stores in the owner's X.
					while (this.localAddress == null && ((ClientConstants)this.owner).X == null)
					{
						this.owner.MD();
					}
				}
				finally
				{
					this.localLookupToken = null;
				}
			}
		}

		public int LocalPort()
		{
			lock (this.aaa)
			{
				if (this.socket != null && this.socket.LocalEndPoint != null)
				{
					try
					{
						return ((IPEndPoint)this.socket.LocalEndPoint).Port;
					}
					catch (Exception ex)
					{
						throw new PgpException(ex);
					}
				}
				return this.localPort;
			}
		}

		public void SetRemotePort(int port)
		{
			lock (this.aaa)
			{
				if (this.socket == null)
				{
					this.remotePort = port;
					return;
				}
				throw new PgpException(100, "Cannot change the RemotePort at this time. A connection is in progress.");
			}
		}

		public void SetLocalPort(int port)
		{
			lock (this.aaa)
			{
				if (this.socket != null)
				{
					throw new PgpException(106, "Cannot change the LocalPort at this time. A connection is in progress.");
				}
				this.localPort = port;
			}
		}

		/// <summary>
		/// Sets ipVersion to 1 or 0, so this call always leaves the address-family-following mode
		/// 2.
		/// </summary>
		public void SetUseIPv6(bool value)
		{
			this.useIPv6 = value;
			this.ipVersion = (value ? 1 : 0);
		}

		public bool UseIPv6()
		{
			return this.useIPv6;
		}

		public void SetIPVersion(int version)
		{
			if (version != 0 && version != 1 && version != 2)
			{
				throw new Exception("Invalid IPVersion value.");
			}
			this.ipVersion = version;
			this.useIPv6 = version == 1 || version == 2;
		}

		public int IPVersion()
		{
			return this.ipVersion;
		}

		/// <summary>
		/// Length of the allocated receive array, which can differ from ReceiveBufferSize after
		/// ApplyReceiveBufferSize.
		/// </summary>
		public int ReceiveBufferLength()
		{
			lock (this.aaa)
			{
				return this.receiveBuffer.Length;
			}
		}

		/// <summary>
		/// Resizes and reallocates both the receive and pending arrays, so it is refused on a
		/// connected socket where a receive may be writing into them.
		/// </summary>
		public new void CommitRead(int size)
		{
			lock (this.aaa)
			{
				if (this.socket != null && this.socket.Connected)
				{
					throw new PgpException(0, "Cannot change the RecvBufferSize at this time. A connection is in progress.");
				}
				if (this.socket != null)
				{
					this.socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, size);
				}
				this.receiveBufferSize = size;
				this.receiveBuffer = new byte[size];
				this.pendingBuffer = new byte[size];
			}
		}

		/// <summary>
		/// Records the size and, on a connected socket, pushes it to the OS; values of 2048 or less
		/// are only stored, and OS errors are ignored. The arrays are not reallocated.
		/// </summary>
		public void ApplyReceiveBufferSize(int size)
		{
			lock (this.aaa)
			{
				if (this.socket != null && this.socket.Connected)
				{
					try
					{
						if (size > 2048)
						{
							this.socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, size);
						}
					}
					catch
					{
					}
				}
				this.receiveBufferSize = size;
			}
		}

		public int ReceiveBufferSize()
		{
			lock (this.aaa)
			{
				return this.receiveBufferSize;
			}
		}

		/// <summary>
		/// Same rules as ApplyReceiveBufferSize: pushed only when connected and above 2048, errors
		/// ignored.
		/// </summary>
		public void SetSendBufferSize(int size)
		{
			lock (this.aaa)
			{
				if (this.socket != null && this.socket.Connected)
				{
					try
					{
						if (size > 2048)
						{
							this.socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendBuffer, size);
						}
					}
					catch
					{
					}
				}
				this.sendBufferSize = size;
			}
		}

		public int SendBufferSize()
		{
			lock (this.aaa)
			{
				return this.sendBufferSize;
			}
		}

		/// <summary>
		/// Applies only once IsPhaseReady is true; before that the call does nothing and nothing is
		/// stored.
		/// </summary>
		public void SetOutOfBandInline(bool value)
		{
			lock (this.aaa)
			{
				if (base.IsPhaseReady())
				{
					try
					{
						this.socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.OutOfBandInline, value ? 1 : 0);
					}
					catch (Exception ex)
					{
						throw new PgpException(202, "Could not set OutOfBand: " + ex.Message);
					}
				}
			}
		}

		public bool GetOutOfBandInline()
		{
			lock (this.aaa)
			{
				if (base.IsPhaseReady())
				{
					return (int)this.socket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.OutOfBandInline) != 0;
				}
				return false;
			}
		}

		/// <summary>
		/// Enabled with lingerTime 0 gives LingerOption(false, 0), a normal close; enabled with,
		/// say, 5 lingers up to 5 seconds; disabled gives LingerOption(true, 0), an abortive close
		/// that discards unsent data.
		/// </summary>
		public void ApplyLinger(bool enabled)
		{
			lock (this.aaa)
			{
				if (this.socket != null && this.socket.Connected)
				{
					try
					{
						LingerOption lingerOption = null;
						if (enabled)
						{
							if (this.lingerTime == 0)
							{
								lingerOption = new LingerOption(false, 0);
							}
							else
							{
								lingerOption = new LingerOption(true, this.lingerTime);
							}
						}
						else
						{
							lingerOption = new LingerOption(true, 0);
						}
						this.socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Linger, lingerOption);
					}
					catch
					{
					}
				}
				this.lingerEnabled = enabled;
			}
		}

		public bool LingerEnabled()
		{
			lock (this.aaa)
			{
				return this.lingerEnabled;
			}
		}

		/// <summary>
		/// Stores the time without the lock, then reapplies through ApplyLinger, which takes it.
		/// </summary>
		public void SetLingerTime(int time)
		{
			this.lingerTime = time;
			this.ApplyLinger(this.lingerEnabled);
		}

		public int LingerTime()
		{
			lock (this.aaa)
			{
				return this.lingerTime;
			}
		}

		/// <summary>
		/// When enabled with a custom time or interval, uses the Windows KeepAliveValues control:
		/// three 4-byte ints for on/off, idle time and interval. With keepAliveTime 0 and interval
		/// 5000 it sends 1, 7200000, 5000. Otherwise the plain KeepAlive option is set. Failures
		/// are ignored and the flag is still stored.
		/// </summary>
		public void ApplyKeepAlive(bool enabled)
		{
			lock (this.aaa)
			{
				if (this.socket != null && this.socket.Connected)
				{
					try
					{
						if (enabled && (this.keepAliveTime > 0 || this.keepAliveInterval > 0))
						{
							byte[] values = new byte[12];
							BitConverter.GetBytes(enabled ? 1 : 0).CopyTo(values, 0);
							BitConverter.GetBytes(this.keepAliveTime > 0 ? this.keepAliveTime : 7200000).CopyTo(values, 4);
							BitConverter.GetBytes(this.keepAliveInterval > 0 ? this.keepAliveInterval : 1000).CopyTo(values, 8);
							this.socket.IOControl(IOControlCode.KeepAliveValues, values, null);
						}
						else
						{
							this.socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, enabled ? 1 : 0);
						}
					}
					catch
					{
					}
				}
				this.keepAliveEnabled = enabled;
			}
		}

		public bool KeepAliveEnabled()
		{
			lock (this.aaa)
			{
				return this.keepAliveEnabled;
			}
		}

		/// <summary>
		/// Any positive time or interval turns keep-alive on; setting both back to 0 keeps the
		/// previous enabled state.
		/// </summary>
		public void SetKeepAliveTime(int time)
		{
			lock (this.aaa)
			{
				this.keepAliveTime = time;
				this.ApplyKeepAlive(time > 0 || this.keepAliveInterval > 0 || this.keepAliveEnabled);
			}
		}

		public int KeepAliveTime()
		{
			lock (this.aaa)
			{
				return this.keepAliveTime;
			}
		}

		public void SetKeepAliveInterval(int interval)
		{
			lock (this.aaa)
			{
				this.keepAliveInterval = interval;
				this.ApplyKeepAlive(this.keepAliveTime > 0 || interval > 0 || this.keepAliveEnabled);
			}
		}

		public int KeepAliveInterval()
		{
			lock (this.aaa)
			{
				return this.keepAliveInterval;
			}
		}

		public void SetDebug(bool enabled)
		{
			lock (this.aaa)
			{
				if (this.socket != null && this.socket.Connected)
				{
					try
					{
						this.socket.SetSocketOption(SocketOptionLevel.Tcp, SocketOptionName.Debug, enabled);
					}
					catch
					{
					}
				}
				this.debugEnabled = enabled;
			}
		}

		public bool Debug()
		{
			lock (this.aaa)
			{
				return this.debugEnabled;
			}
		}

		/// <summary>
		/// The stored flag is applied later by ApplySocketOptions when the socket is not ready yet.
		/// </summary>
		public void SetBlocking(bool value)
		{
			lock (this.aaa)
			{
				if (base.IsPhaseReady())
				{
					this.socket.Blocking = value;
				}
				this.blocking = value;
			}
		}

		/// <summary>
		/// Reports the live socket's mode when one exists, otherwise the stored flag.
		/// </summary>
		public bool Blocking()
		{
			lock (this.aaa)
			{
				if (this.socket != null)
				{
					return this.socket.Blocking;
				}
				return this.blocking;
			}
		}

		public bool IsConnectedFlag()
		{
			return this.HasBufferedData();
		}

		/// <summary>
		/// Starts the next read. hasWritten acts as the "no read outstanding" flag and is cleared
		/// before a read starts, so a second call returns early until CheckReceive or
		/// CompleteConnect sets it again.
		/// </summary>
		public override void OnReadComplete()
		{
			if (!this.hasWritten)
			{
				return;
			}
			int count = this.GetFreeSpace();
			if (count > 0)
			{
				this.hasWritten = false;
				byte[] buffer = this.receiveBuffer;
				int offset = this.writePos;
				// When activeStream.ld() is true, data comes from the stream instead of the socket
				// and is passed to owner.J straight away; otherwise the socket read goes into
				// pendingBuffer from offset 0 over its whole length.
				if (this.activeStream != null)
				{
					if (this.activeStream.ld())
					{
						int read = this.activeStream.z(buffer, offset, count);
						this.owner.J(1, buffer, offset, read);
						// WrapIndex advances writePos over the bytes just stored in the receive
						// buffer.
						this.writePos = this.WrapIndex(this.writePos, read);
						this.hasWritten = true;
						this.CheckReceive();
						return;
					}
					buffer = this.pendingBuffer;
					offset = 0;
					count = this.pendingBuffer.Length;
				}
				try
				{
					this.socket.BeginReceive(buffer, offset, count, SocketFlags.None, this.receiveCallback, this.socket);
				}
				catch (Exception ex)
				{
					this.ReportFailure(new PgpException(ex));
					// If a close was requested and data is still buffered, only closeFlag is set
					// so that data can still be consumed; otherwise the connection is dropped.
					try
					{
						if (this.closeRequested && this.IsConnectedFlag())
						{
							this.closeFlag = true;
						}
						else
						{
							this.Disconnect(false, false);
						}
					}
					catch
					{
					}
				}
			}
		}

		/// <summary>
		/// Sends with SocketFlags.OutOfBand; empty or null data, or a socket that is not ready,
		/// sends nothing.
		/// </summary>
		public void SendUrgentData(byte[] data)
		{
			if (data != null && data.Length > 0 && base.IsPhaseReady())
			{
				try
				{
					this.socket.Send(data, 0, data.Length, SocketFlags.OutOfBand);
				}
				catch (Exception ex)
				{
					throw new PgpException(0, "Error sending TCP urgent data: " + ex.Message);
				}
			}
		}

		/// <summary>
		/// Sends length bytes from offset, looping until all are sent when waitForWrite is true, or
		/// returning after one partial send when false. replyCode ends up as the total sent.
		/// flushPending and workerThread mark the send as in flight for OnReset.
		/// </summary>
		public override void OnSend(byte[] data, int offset, int length, int code, bool waitForWrite)
		{
			this.replyCode = 0;
			try
			{
				this.flushPending = true;
				this.workerThread = HashtableHelper.t();
				// The socket this send began on; if the connection is replaced or reset mid-send,
				// the comparisons below throw 1117 instead of writing to a different socket.
				Socket startSocket = this.socket;
				while (length > 0)
				{
					lock (this.aaa)
					{
						// Polls for writability under the lock, waiting between polls, until the
						// socket can be written, an error is pending or the socket changes.
						while (this.pendingError == null && waitForWrite && this.socket != null && startSocket == this.socket)
						{
							if (this.socket.Poll(this.PollInterval, SelectMode.SelectWrite))
							{
								break;
							}
							if (this.WriteWaitLimit > 0)
							{
								this.owner.WaitForConnection(this.WriteWaitLimit);
							}
							else
							{
								this.owner.MD();
							}
						}
						if (this.pendingError != null)
						{
							throw this.pendingError;
						}
						this.DrainBytes();
						if (startSocket != this.socket || this.socket == null)
						{
							throw new PgpException(1117, "Action impossible while not connected.");
						}
					}
					try
					{
						int sent = this.socket.Send(data, offset, length, SocketFlags.None);
						((BaseSocketClient)this.owner).s(sent);
						// When code is 1 no reply is made; otherwise SendReply gets the sent part,
						// copied out by StringUtil.s when fewer bytes than the array holds were
						// sent.
						if (code != 1)
						{
							byte[] sentData;
							if (sent < data.Length)
							{
								sentData = StringUtil.s(data, offset, sent);
							}
							else
							{
								sentData = data;
							}
							this.SendReply(sent, sentData);
						}
						this.replyCode += sent;
						offset += sent;
						length -= sent;
						lock (this.aaa)
						{
							// Records the time and byte count of this send in the send window
							// under the lock.
							this.lastWindowTick = ArrayUtil.t();
							this.bytesWindow += sent;
						}
						if (!waitForWrite)
						{
							break;
						}
					}
					catch (Exception ex)
					{
						// Any error except code 10035 from PgpException.m tears the connection
						// down, if still connected, and is rethrown.
						if (!(ex is SocketException && PgpException.m(ex) == 10035))
						{
							PgpException error = new PgpException(ex);
							lock (this.aaa)
							{
								this.flushPending = false;
								if (this.socket != null && this.socket.Connected)
								{
									this.OnReset();
									this.NotifyError(error);
								}
							}
							throw error;
						}
						lock (this.aaa)
						{
							// For the 10035 case, WaitWritable is queued to wait for writability
							// on this socket.
							PendingSend pending = new PendingSend(this.socket, waitForWrite);
							ThreadPool.QueueUserWorkItem(this.waitWritableCallback, pending);
							// A non-waiting caller gets error 135 at once after OnBlocked; a
							// waiting caller spins on owner.MD() until WaitWritable sets
							// writePending.
							if (!waitForWrite)
							{
								this.OnBlocked();
								throw new PgpException(135, "Operation would block.");
							}
							while (!this.writePending)
							{
								try
								{
									this.owner.MD();
								}
								catch
								{
									// If the wait is interrupted, WaitWritable is told the send is
									// no longer synchronous, so it takes the OnClose path when the
									// socket becomes writable.
									pending.IsSynchronous = false;
									throw;
								}
							}
							this.writePending = false;
						}
					}
				}
				this.writePending = true;
			}
			finally
			{
				this.flushPending = false;
				this.workerThread = null;
			}
		}

		/// <summary>
		/// Resets read positions and the owner's stored error, then obtains a socket, reusing
		/// pendingSocket if one is set. An unconnected socket is connected on a worker; an already
		/// connected one goes straight to CompleteConnect.
		/// </summary>
		protected override void OnConnecting()
		{
			((ClientConstants)this.owner).X = null;
			this.writePos = 0;
			this.scanPos = 0;
			this.readStart = 0;
			this.phase = 0;
			if (this.remoteAddress == null)
			{
				if (this.owner.IsFirewallConnection())
				{
					throw new PgpException(102, "The FirewallHost address is invalid.");
				}
				throw new PgpException(102, "The RemoteHost address is invalid.");
			}
			if (this.localAddress == null)
			{
				// With no local host set, binds to the wildcard address of the family useIPv6
				// selects.
				this.localAddress = (this.useIPv6 ? IPAddress.IPv6Any : IPAddress.Any);
			}
			if (this.pendingSocket != null)
			{
				this.socket = this.pendingSocket;
				this.pendingSocket = null;
			}
			else
			{
				this.socket = new Socket(this.remoteAddress.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
				if (this.IsFastPath())
				{
					this.socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1);
				}
			}
			if (!this.socket.Connected)
			{
				ThreadPool.QueueUserWorkItem(this.connectCallback, this.socket);
			}
			else
			{
				this.CompleteConnect(this.socket);
			}
		}

		/// <summary>
		/// Binds and connects on a thread-pool thread. Failures are not thrown but kept in
		/// pendingError, which CompleteConnect reports when it finds the socket unconnected. The
		/// outer catch keeps every exception from leaving the pool thread.
		/// </summary>
		private void ConnectWorker(object state)
		{
			lock (this.aaa)
			{
				if (state != this.socket)
				{
					return;
				}
				this.connectInProgress = true;
			}
			try
			{
				if (!this.socket.Connected)
				{
					// Picks a start port of 512 plus ArrayUtil.t() modulo 300 and tries each port
					// up to 999. E.g. a value of 1250 gives 1250 % 300 = 50, so ports 562 through
					// 999 are tried.
					if (this.localPort == 0 && this.GetIgnoreErrors())
					{
						bool bound = false;
						int port = 512 + (int)(ArrayUtil.t() % 300L);
						while (!bound && port < 1000)
						{
							try
							{
								this.socket.Bind(new IPEndPoint(this.localAddress, port));
								bound = true;
							}
							catch (SocketException)
							{
								((BaseSocketClient)this.owner).s(0);
							}
							port++;
						}
						if (!bound)
						{
							this.pendingError = new PgpException(5001, "All addresses are in use at this moment.");
						}
					}
					else
					{
						try
						{
							this.socket.Bind(new IPEndPoint(this.localAddress, this.localPort));
						}
						catch (Exception ex)
						{
							// When ClientConstants.h() is true and no local port was requested, a
							// failed bind is dropped and the connect is still attempted.
							if (!ClientConstants.h() || this.localPort != 0)
							{
								if (this.localPort == 0)
								{
									this.pendingError = new PgpException(ex, 5001, string.Format("Could not bind to LocalAddress ({0}). Error: {1}", this.localAddress, ex.Message));
								}
								else
								{
									this.pendingError = new PgpException(ex, 5001, string.Format("Could not bind to LocalAddress or LocalPort ({0}:{1}). Error: {2}", this.localAddress, this.localPort, ex.Message));
								}
							}
						}
					}
					if (this.pendingError == null)
					{
						try
						{
							this.socket.Connect(new IPEndPoint(this.remoteAddress, this.remotePort));
						}
						catch (Exception ex)
						{
							this.pendingError = new PgpException(ex, 700, "Connection failed: " + ex.Message);
						}
					}
				}
				// A direct buffer the size of the receive buffer is allocated only when owner.fv
				// is set.
				this.directBuffer = (this.owner.fv ? new byte[this.receiveBuffer.Length] : null);
				this.CompleteConnect(this.socket);
			}
			catch
			{
			}
		}

		/// <summary>
		/// Pushes the cached settings onto a newly connected socket. When an option is refused, its
		/// field is refreshed from the socket's actual value, so later getters report what is in
		/// effect. Buffer sizes of 2048 or less are left at the OS default.
		/// </summary>
		private void ApplySocketOptions()
		{
			this.socket.Blocking = this.blocking;
			try
			{
				this.socket.SetSocketOption(SocketOptionLevel.Tcp, SocketOptionName.Debug, this.debugEnabled ? 1 : 0);
			}
			catch
			{
				try
				{
					this.debugEnabled = (int)this.socket.GetSocketOption(SocketOptionLevel.Tcp, SocketOptionName.Debug) == 1;
				}
				catch
				{
				}
			}
			try
			{
				this.ApplyKeepAlive(this.keepAliveEnabled);
			}
			catch
			{
				try
				{
					this.keepAliveEnabled = (int)this.socket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive) == 1;
				}
				catch
				{
				}
			}
			try
			{
				if (this.receiveBufferSize > 2048)
				{
					this.socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, this.receiveBufferSize);
				}
			}
			catch
			{
				try
				{
					this.receiveBufferSize = (int)this.socket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer);
				}
				catch
				{
				}
			}
			try
			{
				if (this.sendBufferSize > 2048)
				{
					this.socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendBuffer, this.sendBufferSize);
				}
			}
			catch
			{
				try
				{
					this.sendBufferSize = (int)this.socket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendBuffer);
				}
				catch
				{
				}
			}
			LingerOption lingerOption = null;
			try
			{
				if (this.lingerEnabled)
				{
					if (this.lingerTime == 0)
					{
						lingerOption = new LingerOption(false, 0);
					}
					else
					{
						lingerOption = new LingerOption(true, this.lingerTime);
					}
				}
				else
				{
					lingerOption = new LingerOption(true, 0);
				}
				this.socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Linger, lingerOption);
			}
			catch
			{
			}
		}

		/// <summary>
		/// Clears the read flags first so no new receive starts, then closes the socket; errors go
		/// to ReportFailure rather than being thrown.
		/// </summary>
		protected override void OnReset()
		{
			this.hasWritten = (this.readEnabled = false);
			if (this.socket != null)
			{
				// A socket still being connected by ConnectWorker skips the shutdowns and is only
				// closed.
				if (!(this.connectInProgress && !this.socket.Connected))
				{
					try
					{
						this.socket.Shutdown(SocketShutdown.Receive);
					}
					catch (Exception ex)
					{
						this.ReportFailure(new PgpException(ex));
					}
					// Waits for an in-flight OnSend to finish before shutting down the send side,
					// unless HashtableHelper.t() returns the object OnSend recorded, so a reset
					// made from that same sender does not wait on itself.
					while (this.flushPending && this.phase != 0 && this.phase != 2 && !object.ReferenceEquals(this.workerThread, HashtableHelper.t()))
					{
						this.owner.MD();
					}
					try
					{
						this.socket.Shutdown(SocketShutdown.Send);
					}
					catch (Exception ex)
					{
						this.ReportFailure(new PgpException(ex));
					}
				}
				try
				{
					this.socket.Close();
				}
				catch (Exception ex)
				{
					this.ReportFailure(new PgpException(ex));
				}
				this.socket = null;
			}
			this.writePos = 0;
			this.scanPos = 0;
			this.readStart = 0;
			this.phase = 0;
		}

		/// <summary>
		/// Runs on the thread pool. Takes the first address whose family matches useIPv6, else the
		/// first listed; a lookup failure, or an empty list, is stored in the owner's X, which ends
		/// SetLocalHost's wait.
		/// </summary>
		private void ResolveLocalHost(object state)
		{
			lock (this.aaa)
			{
				if (state != this.localLookupToken)
				{
					return;
				}
				try
				{
					IPHostEntry hostEntry = Dns.GetHostEntry(this.localHost);
					this.localAddress = hostEntry.AddressList[0];
					foreach (IPAddress address in hostEntry.AddressList)
					{
						if (address.AddressFamily == (this.useIPv6 ? AddressFamily.InterNetworkV6 : AddressFamily.InterNetwork))
						{
							this.localAddress = address;
							break;
						}
					}
				}
				catch (Exception ex)
				{
					((ClientConstants)this.owner).X = new PgpException(ex);
				}
				this.localLookupToken = null;
				HashtableHelper.L(this.aaa);
			}
		}

		/// <summary>
		/// Same selection as ResolveLocalHost: for a host listing an IPv6 then an IPv4 address with
		/// useIPv6 off, the IPv4 one is kept. Mode 2 then aligns useIPv6 and the local address with
		/// the result.
		/// </summary>
		private void ResolveRemoteHost(object state)
		{
			lock (this.aaa)
			{
				if (state != this.remoteLookupToken)
				{
					return;
				}
				try
				{
					IPHostEntry hostEntry = Dns.GetHostEntry(this.remoteHost);
					this.remoteAddress = hostEntry.AddressList[0];
					foreach (IPAddress address in hostEntry.AddressList)
					{
						if (address.AddressFamily == (this.useIPv6 ? AddressFamily.InterNetworkV6 : AddressFamily.InterNetwork))
						{
							this.remoteAddress = address;
							break;
						}
					}
					if (this.ipVersion == 2)
					{
						this.useIPv6 = this.remoteAddress.AddressFamily == AddressFamily.InterNetworkV6;
						if (this.localAddress != null && this.localAddress.AddressFamily != this.remoteAddress.AddressFamily)
						{
							this.localAddress = null;
						}
					}
				}
				catch (Exception ex)
				{
					((ClientConstants)this.owner).X = new PgpException(ex);
				}
				HashtableHelper.L(this.aaa);
			}
		}

		/// <summary>
		/// Completion callback for BeginReceive: applies the owner's culture settings to the pool
		/// thread, ignores completions from a socket that is no longer current, and passes the byte
		/// count to base.CommitRead.
		/// </summary>
		private void OnReceive(IAsyncResult result)
		{
			lock (this.aaa)
			{
				try
				{
					if (!StringUtil.Dz(this.owner.P()))
					{
						Thread.CurrentThread.CurrentUICulture = new CultureInfo(this.owner.P());
					}
					if (!StringUtil.Dz(((BaseSocketClient)this.owner).K()))
					{
						Thread.CurrentThread.CurrentCulture = new CultureInfo(((BaseSocketClient)this.owner).K());
					}
				}
				catch
				{
				}
				if (result.AsyncState != this.socket)
				{
					return;
				}
				int received = 0;
				try
				{
					received = this.socket.EndReceive(result);
				}
				catch (Exception ex)
				{
					Exception error = ex;
					// With flush-on-write on and no send in flight, errors 995, 10052, 10053 and
					// 10054 from PgpException.m are not stored; the read then completes with 0
					// bytes.
					if (this.GetFlushOnWrite() && error is SocketException)
					{
						switch (PgpException.m(error))
						{
						case 995:
						case 10052:
						case 10053:
						case 10054:
							if (!this.flushPending)
							{
								error = null;
							}
							break;
						}
					}
					if (error != null)
					{
						this.pendingError = new PgpException(error);
					}
				}
				base.CommitRead(received);
			}
		}

		/// <summary>
		/// Worker queued by OnSend for a blocked send: polls the socket it was given in 1 ms steps
		/// until writable, giving up if the connection changes.
		/// </summary>
		private void WaitWritable(object state)
		{
			PendingSend pending = (PendingSend)state;
			object target = pending.Socket;
			lock (this.aaa)
			{
				while (!this.writePending)
				{
					if (this.socket == null || target != this.socket)
					{
						return;
					}
					try
					{
						this.writePending = this.socket.Poll(1000, SelectMode.SelectWrite);
						HashtableHelper.t(this.aaa, 10);
						if (!pending.IsSynchronous)
						{
							this.owner.WaitForConnection(1);
						}
					}
					catch (Exception)
					{
					}
				}
				if (target != this.socket)
				{
					return;
				}
				this.writePending = true;
				// A send that is no longer waiting is completed through OnClose instead.
				if (!pending.IsSynchronous)
				{
					this.OnClose();
				}
				HashtableHelper.L(this.aaa);
			}
		}

		/// <summary>
		/// Finishes a connect for both the worker and direct paths. On success it applies the
		/// options, enters phase 1, marks the socket writable and readable, and calls
		/// CloseConnection. Otherwise it fails with ConnectWorker's pendingError. Every exception
		/// is caught here, so none reaches the caller.
		/// </summary>
		private void CompleteConnect(object state)
		{
			try
			{
				lock (this.aaa)
				{
					this.connectInProgress = false;
					if (this.socket != null && this.socket.Connected)
					{
						this.ApplySocketOptions();
						this.phase = 1;
						this.writePending = (this.hasWritten = true);
						try
						{
							this.CloseConnection();
						}
						catch (PgpException ex)
						{
							// Error 303, with a non-empty owner.e() path that does not exist as a
							// file, fails the connection in place; any other PgpException is
							// rethrown into the outer catch.
							if (ex.L() == 303 && this.owner.e().Length > 0 && !File.Exists(this.owner.e()))
							{
								try
								{
									base.ResetState();
								}
								catch
								{
								}
								base.FailWith(ex);
								return;
							}
							throw;
						}
						// If the socket was replaced while CloseConnection ran, no read is started
						// for this stale one.
						if (state != this.socket)
						{
							return;
						}
						this.CheckReceive();
					}
					else
					{
						base.ResetState();
						base.FailWith(this.pendingError);
						this.pendingError = null;
					}
					HashtableHelper.L(this.aaa);
				}
			}
			catch
			{
			}
		}
		#endregion Methods
	}
}
