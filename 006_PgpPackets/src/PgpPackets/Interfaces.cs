using System;
using System.Collections;
using System.Collections.Generic;

namespace PgpPackets {
	/// <summary>A source of packet bytes (ArmorStream, decompressing and decrypting packets).</summary>
	internal interface IArmorReader {
		/// <summary>The next byte, or -1 at the end.</summary>
		int ReadByte();
		/// <summary>Reads up to count bytes into buffer from index 0; -1 at the end.</summary>
		int ReadBytes(byte[] buffer, int count);
	}

	/// <summary>A sink for packet bytes (ArmorStream, compressing and encrypting packets).</summary>
	internal interface IArmorWriter {
		void WriteBytes(byte[] buffer, int count);
		void FlushOutput();
		/// <summary>Ends the data; when the flag is set the sink below is finished too.</summary>
		void FinishStream(bool finishSink);
	}

	/// <summary>The Openpgp component's events, as the engine raises them.</summary>
	internal interface IPgpEventListener {
		void FireError(int errorCode, string description);
		void FireKeyPassphrase(string userId, string keyId, string[] passphrase);
		void FireProgress(long bytesProcessed, int percentProcessed, int operation, bool[] isEOF);
		void FireRecipientInfo(string keyId, string publicKeyAlgorithm);
		void FireSignatureInfo(string keyId, string signingAlgorithm, string publicKeyAlgorithm);
		void FireStatus(string message);
		void FireVerificationStatus(string keyId, int status);
	}
	/// <summary>The name Openpgp gives IPgpEventListener.</summary>
	internal interface IPgpEvents : IPgpEventListener {}

	/// <summary>The Keymgr component's events, as KeyEditor raises them.</summary>
	internal interface KeyManager {
		void FireError(int errorCode, string description);
		void FireKeyList(string userId, string keyId, string fingerprint, bool hasSecretKey, string publicKeyAlgorithm, int publicKeyLength, string curve);
		void FireKeyPassphrase(string userId, string keyId, string[] passphrase);
		void FireSignatureList(string userId, string issuerKeyId, string issuerUserId, string publicKeyAlgorithm, string curve, string hashAlgorithm, string effectiveDate, int signatureClass, int validityStatus);
		void FireStatus(string message);
		void FireSubkeyList(string keyId, string fingerprint, string publicKeyAlgorithm, int publicKeyLength, string curve, int usageFlags, string usage, string effectiveDate, string expirationDate, bool revoked);
	}
	/// <summary>The name Keymgr gives KeyManager.</summary>
	internal interface IKeymgr : KeyManager {}

	/// <summary>
	/// The Progress-event data channel: BN asks for more input (ReadFromProgressEvent), Bl hands
	/// over output (WriteToProgressEvent; an empty buffer ends it).
	/// </summary>
	internal interface PacketChannel {
		void BN(ByteBuffer2 buffer);
		void Bl(ByteBuffer2 buffer);
	}

	/// <summary>Told how many input bytes were read.</summary>
	internal interface IProgressListener {
		void BV(long bytes);
	}

	/// <summary>Properties a public value class lists for designers.</summary>
	public interface IPropertyDescriber {
		string[] GetDescriptiveProps();
		bool GetShouldSerialize();
	}

	/// <summary>Turns an engine object into its public wrapper.</summary>
	internal delegate object ObjectWrapper(object item);

	/// <summary>
	/// A list of named text entries (armor headers, listing fields, user IDs, error lines).
	/// Short names: o/AddString/AddName = add, f/GetCount/Size = count, t/GetItem/GetName = name
	/// at an index, h/SetName = set it, b = set the count, r = clear.
	/// </summary>
	internal sealed class HeaderList {
		readonly List<string> names = new List<string>();
		readonly List<string> values = new List<string>();
		public void AddEntry(string name, string value) { names.Add(name ?? ""); values.Add(value ?? ""); }
		public void o(string name) { AddEntry(name, ""); }
		public void AddString(string name) { o(name); }
		public void AddName(string name) { o(name); }
		public void AddInt(int value) { o(value.ToString(System.Globalization.CultureInfo.InvariantCulture)); }
		/// <summary>Adds the first count characters of text.</summary>
		public void t(string text, int count) { o(text == null ? "" : text.Substring(0, Math.Max(0, Math.Min(count, text.Length)))); }
		public int f() { return names.Count; }
		public int GetCount() { return names.Count; }
		public int Size() { return names.Count; }
		public string t(int index) { return names[index]; }
		public string GetItem(int index) { return names[index]; }
		public string GetName(int index) { return names[index]; }
		/// <summary>The length of the entry at index (so it can be appended whole).</summary>
		public int GetItemFormat(int index) { return names[index].Length; }
		public string GetValue(int index) { return values[index]; }
		public void h(int index, string name) { names[index] = name ?? ""; }
		public void SetName(int index, string name) { h(index, name); }
		/// <summary>Grows (with empty entries) or cuts the list to count entries.</summary>
		public void b(int count) {
			while (names.Count < count) AddEntry("", "");
			if (names.Count > count) { names.RemoveRange(count, names.Count - count); values.RemoveRange(count, values.Count - count); }
		}
		public void r() { names.Clear(); values.Clear(); }
	}

	/// <summary>One message header (name and value), the object behind the public Header.</summary>
	internal class HeaderEngine : ICloneable {
		string field = "", value = "";
		public HeaderEngine() {}
		public HeaderEngine(string field, string value) { this.field = field ?? ""; this.value = value ?? ""; }
		public string GetField() { return field; }
		public void SetField(string v) { field = v ?? ""; }
		public string GetValue() { return value; }
		public void SetValue(string v) { value = v ?? ""; }
		public string v() { return field; }
		public string s() { return value; }
		public virtual object Clone() { return new HeaderEngine(field, value); }
	}
	/// <summary>A header the engine read from armor (same object as HeaderEngine, under its short-name scheme).</summary>
	internal sealed class HeaderEntry : HeaderEngine {
		public HeaderEntry(string name, string value) : base(name, value) {}
		public override object Clone() { return new HeaderEntry(GetField(), GetValue()); }
	}
}
