using System;
using System.Collections;

namespace PgpPackets {
	/// <summary>
	/// The engine's list (of packets, keys, hashes, headers). An ArrayList, so the public KeyList can
	/// wrap it as an IList. Short names: r()/Size()/GetCount() = Count, W(i)/GetAt/Get/GetItem =
	/// this[i], n(i) = RemoveAt, M(item, i) = Insert(i, item).
	/// </summary>
	internal class PacketList : ArrayList {
		public int r() { return Count; }
		public int Size() { return Count; }
		public int GetCount() { return Count; }
		public object W(int index) { return this[index]; }
		public object GetAt(int index) { return this[index]; }
		public object Get(int index) { return this[index]; }
		public object GetItem(int index) { return this[index]; }
		public void n(int index) { RemoveAt(index); }
		public void M(object item, int index) { Insert(index, item); }
	}
}
