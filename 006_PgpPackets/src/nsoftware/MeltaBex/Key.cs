/*
 * Exposes an OpenPGP key engine object through the public Key type and keeps collections of them
 * in KeyList. KeyList stores only engine objects and wraps them in new Key instances as they are
 * read, through KeyEnumerator during enumeration. Key material enters through the constructors or
 * through Encoded, EncodedB and SetEncoded. Most other properties are read-only and ask the engine
 * on every access, with nothing cached in the wrapper. Clone copies the engine, while a Key
 * obtained from a KeyList shares its engine with that list.
 */
namespace nsoftware.MeltaBex {
    using System;
    using System.ComponentModel;
    using System.Collections;
    using System.Collections.Generic;
    using PgpPackets;
    using Obj = PgpPackets.PgpKey;
    

    /// <summary>Represents an OpenPGP keypair.</summary>
    [TypeConverter("nsoftware.MeltaBex.ObjectInstanceConverter, nsoftware.MeltaBex.Design, Version=20.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf")]
    [System.ComponentModel.Design.Serialization.DesignerSerializer("nsoftware.MeltaBex.ObjectInstanceSerializer, nsoftware.MeltaBex.Design, Version=20.0.0.0, Culture=neutral, PublicKeyToken=cdc168f89cffe9cf", "System.ComponentModel.Design.Serialization.CodeDomSerializer, System.Design, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
    public class Key : System.ICloneable, System.IDisposable, IPropertyDescriber
    {
        /// <summary>
        /// The engine behind every property. It is null after Dispose, and property reads then
        /// throw NullReferenceException, which the PgpException catch blocks do not intercept.
        /// </summary>
        private Obj obj = null;
        // constructors

        /// <summary>Initializes a Key instance using the specified key.</summary>
        public Key(String keyPath) {
            // Engine failures come out as MeltaBexException, so callers catch one library
            // exception type. Other exception types pass through unchanged.
            try {
                obj = new Obj(keyPath);
            }
            catch(PgpException e) {
                throw new MeltaBexException(e);
            }
        }

        /// <summary>Initializes a Key instance using the key stored in keyData.</summary>
        public Key(byte[] keyData) {
            try {
                // The caller's array is cloned first, so changing keyData after construction has
                // no effect on this key. Null is passed on as null.
                obj = new Obj(keyData != null ? (byte[])keyData.Clone() : null);
            }
            catch(PgpException e) {
                throw new MeltaBexException(e);
            }
        }

        /// <summary>Initializes a Key instance using the specified key and userId.</summary>
        public Key(String keyPath, String userId) {
            try {
                obj = new Obj(keyPath, userId);
            }
            catch(PgpException e) {
                throw new MeltaBexException(e);
            }
        }

        /// <summary>Initializes a Key instance using the specified key, secretKeyringFile, publicKeyringFile, and user id.</summary>
        public Key(String keyPath, String secretKeyringFile, String publicKeyringFile, String userId) {
            try {
                obj = new Obj(keyPath, secretKeyringFile, publicKeyringFile, userId);
            }
            catch(PgpException e) {
                throw new MeltaBexException(e);
            }
        }

        /// <summary>Initializes a Key instance using the key stored in keyData and userId.</summary>
        public Key(byte[] keyData, String userId) {
            try {
                // Follows the same copy-before-use rule as the single-argument byte[] constructor,
                // with userId passed along.
                obj = new Obj(keyData != null ? (byte[])keyData.Clone() : null, userId);
            }
            catch(PgpException e) {
                throw new MeltaBexException(e);
            }
        }


        /// <summary>
        /// Used by KeyList.Wrap and by Clone. The engine is shared, not copied, so two Key objects
        /// can front one engine.
        /// </summary>
        internal Key(PgpKey obj) {
            this.obj = obj;
        }

        // access methods
        internal Obj Unwrap()  {
            return obj;
        }
        // properties
        /// <summary>The elliptic curve name (if applicable).</summary>
        [DefaultValue("")]
        public String Curve {
            get {
                try {
                    // Read-only, because no setter exists. Each read asks the engine again rather
                    // than returning a value stored in the wrapper.
                    return obj.ExportPublicKeyText();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>The creation date of this key.</summary>
        [DefaultValue("")]
        public String EffectiveDate {
            get {
                try {
                    return obj.ExportPublicKeyString();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>This is the same as Key::Encoded, but in a byte array.</summary>
        public byte[] EncodedB {
            get {
                try {
                    // EncodedB and Encoded use the same engine calls, GetPacketBytes to read and
                    // ImportKeyBytes to write. They differ only in the string conversion that
                    // Encoded adds.
                    return obj.GetPacketBytes();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
            set {
                try {
                    // Clones the value before import so later edits to the caller's array cannot
                    // reach the engine. Null goes through as null.
                    obj.ImportKeyBytes(value != null ? (byte[])value.Clone() : null);
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>The key material as a string.</summary>
        public string Encoded {
            get {
                try {
                    // Converts with TextConverter using the engine's own code page. The setter
                    // uses the same code page, so both directions convert text the same way.
                    return TextConverter.BytesToString(obj.GetPacketBytes(), obj.GetCodePage());
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
            set {
                try {
                    obj.ImportKeyBytes(TextConverter.StringToBytes(value, obj.GetCodePage()));
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }
        public void SetEncoded(byte[] encoded, int offset, int length) {
            try {
                // The array, offset and length reach ImportKeyRange as given, with no cloning or
                // range check here. Any validation happens in the engine.
                obj.ImportKeyRange(encoded, offset, length);
            }
            catch(PgpException e) {
                throw new MeltaBexException(e);
            }
        }


        /// <summary>The expiration date of this key.</summary>
        [DefaultValue("")]
        public String ExpirationDate {
            get {
                try {
                    return obj.ExportSecretKeyString();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>The hexadecimal fingerprint for this key.</summary>
        [DefaultValue("")]
        public String Fingerprint {
            get {
                try {
                    return obj.GetSignaturesText();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>The key id.</summary>
        [DefaultValue("")]
        public String Id {
            get {
                try {
                    return obj.GetRevocationsText();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>A comma-separated list of other user ids associated with this key.</summary>
        [DefaultValue("")]
        public String OtherUserIds {
            get {
                try {
                    return obj.GetUserIdsText();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>The passphrase that protects the secret key.</summary>
        [DefaultValue("")]
        public String Passphrase {
            get {
                try {
                    return obj.GetUserIdText();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
            set {
                try {
                    obj.SetUserId(value);
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>The public key certificate.</summary>
        [DefaultValue("")]
        public String PublicKey {
            get {
                try {
                    return obj.GetStatusText();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }
        /// <summary>The public key algorithm.</summary>
        [DefaultValue("")]
        public String PublicKeyAlgorithm {
            get {
                try {
                    return obj.GetFingerprint();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>The bit length (size) of the public key.</summary>
        [DefaultValue(0)]
        public int PublicKeyLength {
            get {
                try {
                    // DefaultValue only tells designers and serializers which value counts as the
                    // default. The value returned always comes from the engine.
                    return obj.GetKeyLength();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>Whether or not the present key has been revoked.</summary>
        [DefaultValue(false)]
        public bool Revoked {
            get {
                try {
                    return obj.IsPrimaryKeyRevoked();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>The secret key certificate.</summary>
        [DefaultValue("")]
        public String SecretKey {
            get {
                try {
                    return obj.GetTrustText();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>Whether or not a secret key is available for this key.</summary>
        [DefaultValue(false)]
        public bool SecretKeyAvailable {
            get {
                try {
                    return obj.HasSecretKeyPart();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>A textual indication of the algorithm's uses.</summary>
        [DefaultValue("")]
        public String Usage {
            get {
                try {
                    return obj.GetKeyInfoText();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>A numeric representation of the key's intended uses.</summary>
        [DefaultValue(47)]
        public int UsageFlags {
            get {
                try {
                    return obj.GetPacketCount();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>The value of the user id portion of the key.</summary>
        [DefaultValue("")]
        public String UserId {
            get {
                try {
                    return obj.GetCertificationText();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
            set {
                try {
                    obj.ImportKey(value);
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        // methods
        public void Dispose() {
            // Disposing a Key read from a KeyList also disposes the engine that list still holds,
            // since both share it. A repeated call finds obj null and skips the engine.
            if(obj != null && obj is System.IDisposable){
                ((System.IDisposable)obj).Dispose();
            }
            obj = null;
        }
        /// <summary>Duplicates the Key and returns the new copy.</summary>
        public Object Clone() {
            // Clones the engine, so the copy can be changed or disposed without touching this key.
            return new Key((Obj)obj.Clone());
        }

        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public String[] GetDescriptiveProps() {
           // After Dispose the type test on a null obj is false, so this returns an empty array
           // instead of throwing.
           if(obj is IPropertyDescriber) {
               return ((IPropertyDescriber)obj).GetDescriptiveProps();
           }
           else return new String[0];
        }

        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public bool GetShouldSerialize() {
           if(obj is IPropertyDescriber) {
               // Returns false when the engine does not implement IPropertyDescriber, including
               // after Dispose.
               return ((IPropertyDescriber)obj).GetShouldSerialize();
           }
           else return false;
        }
    }
	
    public sealed class KeyList : ICloneable, IList<Key>, IList {
        /// <summary>
        /// Stores PgpKey engine objects only. Typed and untyped members alike unwrap a Key on the
        /// way in and wrap on the way out.
        /// </summary>
        private IList m_List = null;
        /// <summary>
        /// When true, every mutator throws NotSupportedException. Reads still hand out Keys over
        /// the stored engines, so those keys can still be changed through setters such as EncodedB.
        /// </summary>
        private bool readOnly = false;

        internal KeyList(IList list, bool readOnly) {
            m_List = list;
            this.readOnly = readOnly;
        }

        #region IList methods
        public void Add(Key value) {
            if(readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
            m_List.Add(UnwrapHelper(value));
        }

        public bool Contains(Key value) {
            // Compares stored engines, not Key instances. A Key fetched from this list still
            // refers to its entry's engine even though each fetch creates a new wrapper.
            return m_List.Contains(UnwrapHelper(value));
        }

        public int IndexOf(Key value) {
            return m_List.IndexOf(UnwrapHelper(value));
        }

        public void Insert(int index, Key value) {
            if(readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
            m_List.Insert(index, UnwrapHelper(value));
        }

        public bool Remove(Key value) {
            if(readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
            // IList.Remove reports nothing, so presence is tested first to produce the return
            // value.
            bool r = m_List.Contains(UnwrapHelper(value));
            m_List.Remove(UnwrapHelper(value));
            return r;
        }

        public void CopyTo(Key[] array, int index) {
            IEnumerator myEnumerator = GetEnumerator();
            // Copies until the list or the array ends, whichever comes first. For example, 4 keys,
            // an array of length 2 and index 0 copy keys 0 and 1 and drop the rest without error.
            while (myEnumerator.MoveNext() && index < array.Length)
                array.SetValue(WrapHelper(myEnumerator.Current), index++);
        }

        public IEnumerator<Key> GetEnumerator() {
            return new KeyEnumerator(m_List.GetEnumerator(), new ObjectWrapper(Wrap));
        }

        public int Add(Object value) {
            if(readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
            // Returns the index the underlying list reports for the new entry.
            return m_List.Add(UnwrapHelper(value));
        }

        public bool Contains(Object value) {
            return m_List.Contains(UnwrapHelper(value));
        }

        public int IndexOf(Object value) {
            return m_List.IndexOf(UnwrapHelper(value));
        }

        public void Insert(int index, Object value) {
            if(readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
            m_List.Insert(index, UnwrapHelper(value));
        }

        Object IList.this[int index] {
            get { return WrapHelper(m_List[index]); }
            set {
                if(readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
                m_List[index] = UnwrapHelper(value);
            }
        }

        public void Remove(Object value) {
            if(readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
            m_List.Remove(UnwrapHelper(value));
        }

        public void CopyTo(Array array, int index) {
            IEnumerator myEnumerator = m_List.GetEnumerator();
            // Walks m_List directly and wraps each raw engine itself, instead of using
            // KeyEnumerator as the typed CopyTo does. The same stop-when-full rule applies.
            while (myEnumerator.MoveNext() && index < array.Length)
                array.SetValue(WrapHelper(myEnumerator.Current), index++);
        }

        private static Object Wrap(Object o) {
            // A Key is returned unchanged. Anything else must be a PgpKey, or the cast throws
            // InvalidCastException.
            if (o is Key) return o;
            else return new Key((PgpKey)o);
        }

        private static Object Unwrap(Object o) {
            // Mirrors Wrap: a PgpKey passes through, and anything else is cast to Key and its
            // engine taken.
            if (o is PgpKey) return o;
            else return ((Key)o).Unwrap();
        }

        private Object WrapHelper(Object o) {
            return o == null ? null : Wrap(o);
        }

        private Object UnwrapHelper(Object o) {
            return o == null ? null : Unwrap(o);
        }

        #endregion // IList methods

        #region ICollection methods
        public int Count {
            get { return m_List.Count; }
        }

        public bool IsSynchronized {
            get { return m_List.IsSynchronized; }
        }

        public Object SyncRoot {
            get { return m_List.SyncRoot; }
        }
        #endregion // ICollection methods

        #region class methods
        public void AddRange(KeyList coll) {
            // Each key is cloned before Add, so this list gets its own engines and the read-only
            // check in Add still applies.
            foreach (Key p in coll) {
                Add((Key)p.Clone());
            }
        }

        public void Clear() {
            if(readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
            m_List.Clear();
        }

        public bool IsFixedSize {
            get { return m_List.IsFixedSize; }
        }

        public bool IsReadOnly {
            // This flag alone decides IsReadOnly, whereas IsFixedSize comes from m_List.
            get { return readOnly; }
        }

        public void RemoveAt(int index) {
            if(readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
            m_List.RemoveAt(index);
        }

        public Key this[int index] {
            get { return (Key)WrapHelper(m_List[index]); }
            set {
                if(readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
                m_List[index] = UnwrapHelper(value);
            }
        }

        IEnumerator IEnumerable.GetEnumerator() {
            return new KeyEnumerator(m_List.GetEnumerator(), new ObjectWrapper(Wrap));
        }

        public Object Clone() {
            // The PacketList is filled before the KeyList is built around it. Copying a read-only
            // list therefore works, and it yields a read-only copy holding cloned engines.
            PacketList list = new PacketList();
            for(int i = 0; i < Count; i++) {
                list.Add(UnwrapHelper(this[i].Clone()));
            }
            return new KeyList(list, readOnly);
        }
        #endregion // class methods
    }
	
    public class KeyEnumerator : IEnumerator<Key> {
        private ObjectWrapper Wrap;
        private IEnumerator m_Enumerator = null;

        internal KeyEnumerator(IEnumerator enumerator, ObjectWrapper wrap) {
            m_Enumerator = enumerator;
            Wrap = wrap;
        }

        protected Object WrapHelper(Object o) {
            return o == null ? null : Wrap(o);
        }

        public Key Current {
            // Wrapping happens on every access, so reading Current twice yields two Key objects
            // over the same engine.
            get { return (Key)WrapHelper(m_Enumerator.Current); }
        }

        Object IEnumerator.Current {
            get { return WrapHelper(m_Enumerator.Current); }
        }

        public bool MoveNext() {
            return m_Enumerator.MoveNext();
        }

        public void Reset() {
            m_Enumerator.Reset();
        }

        public void Dispose() {
            // Releases only the reference to the inner enumerator.
            m_Enumerator = null;
        }
    }
}
