/*
 * Wraps header engine objects in a public Header type and keeps lists of them in HeaderList, a
 * typed view over an untyped IList that stores only the engine objects. Reads wrap each stored
 * engine in a new Header on the way out, including through HeaderEnumerator. Writes unwrap a
 * Header back to its engine on the way in. The engine objects are therefore the shared state, and
 * a wrapper is just one handle onto one of them. Property accessors rethrow an engine PgpException
 * as MeltaBexException, while the constructors catch nothing.
 */
namespace nsoftware.MeltaBex {
    using System;
    using System.ComponentModel;
    using System.Collections;
    using System.Collections.Generic;
    using PgpPackets;
    using Obj = PgpPackets.HeaderEngine;
    

    /// <summary>The type used to represent Headers.</summary>
    [TypeConverter(typeof(ExpandableObjectConverter))]
    public class Header : System.ICloneable, System.IDisposable, IPropertyDescriber
    {
        /// <summary>
        /// The engine that holds the field and the value, and every property reads or writes it
        /// directly. It is null after Dispose, and from then on any property or Clone throws
        /// NullReferenceException, which the catch blocks let through.
        /// </summary>
        private Obj obj = null;

        public Header() {
            // Unlike the property accessors, the constructors have no try/catch, so an engine
            // exception thrown here is not converted to MeltaBexException.
            obj = new Obj();
        }

        public Header(String field, String value) {
            obj = new Obj(field, value);
        }


        /// <summary>
        /// Shares the given engine rather than copying it. A Header built here by HeaderList
        /// therefore sees and changes the same engine that the list still holds.
        /// </summary>
        internal Header(HeaderEngine obj) {
            this.obj = obj;
        }

        // access methods
        internal Obj Unwrap()  {
            return obj;
        }
        // properties
        /// <summary>The name of the header parameter, for example "To".</summary>
        [DefaultValue("")]
        public String Field {
            get {
                try {
                    // Each read asks the engine, since the wrapper keeps no copy. A Header taken
                    // from a HeaderList always shows the list entry's current field.
                    return obj.GetField();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
            set {
                try {
                    obj.SetField(value);
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>The value of the specified field.</summary>
        [DefaultValue("")]
        public String Value {
            get {
                try {
                    return obj.GetValue();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
            set {
                try {
                    obj.SetValue(value);
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        // methods
        public void Dispose() {
            // Disposing a Header taken from a HeaderList disposes the engine the list still
            // stores, because only this wrapper's reference is cleared. A second call finds obj
            // null and only sets it to null again.
            if(obj != null && obj is System.IDisposable){
                ((System.IDisposable)obj).Dispose();
            }
            obj = null;
        }
        /// <summary>Duplicates the Header and returns the new copy.</summary>
        public Object Clone() {
            // Copies through the engine's Clone, so the new Header has its own engine and changes
            // to it do not reach this one.
            return new Header((Obj)obj.Clone());
        }

        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public String[] GetDescriptiveProps() {
           // Once disposed, obj is null and the type test fails, so an empty array is returned
           // instead of an exception being thrown.
           if(obj is IPropertyDescriber) {
               return ((IPropertyDescriber)obj).GetDescriptiveProps();
           }
           else return new String[0];
        }

        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public bool GetShouldSerialize() {
           if(obj is IPropertyDescriber) {
               return ((IPropertyDescriber)obj).GetShouldSerialize();
           }
           else return false;
        }
    }
	
    public sealed class HeaderList : ICloneable, IList<Header>, IList {
        /// <summary>
        /// Holds HeaderEngine objects, never Header wrappers. Add, Insert and both indexer setters
        /// convert a Header to its engine before storing it.
        /// </summary>
        private IList m_List = null;
        /// <summary>
        /// Fixed at construction. When true, every mutating member throws NotSupportedException.
        /// Items read out can still be changed through their Field and Value setters, because they
        /// wrap the stored engines.
        /// </summary>
        private bool readOnly = false;

        internal HeaderList(IList list, bool readOnly) {
            m_List = list;
            this.readOnly = readOnly;
        }

        #region IList methods
        public void Add(Header value) {
            if(readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
            m_List.Add(UnwrapHelper(value));
        }

        public bool Contains(Header value) {
            // The underlying list compares unwrapped engines, not wrapper instances. A new wrapper
            // returned by the indexer still refers to the stored engine.
            return m_List.Contains(UnwrapHelper(value));
        }

        public int IndexOf(Header value) {
            return m_List.IndexOf(UnwrapHelper(value));
        }

        public void Insert(int index, Header value) {
            if(readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
            m_List.Insert(index, UnwrapHelper(value));
        }

        public bool Remove(Header value) {
            if(readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
            // IList.Remove returns nothing, so presence is tested first. The bool reports whether
            // an entry was there before the removal.
            bool r = m_List.Contains(UnwrapHelper(value));
            m_List.Remove(UnwrapHelper(value));
            return r;
        }

        public void CopyTo(Header[] array, int index) {
            IEnumerator myEnumerator = GetEnumerator();
            // Stops when either the list or the array runs out, without throwing. For example,
            // with 5 headers, an array of length 3 and index 1, headers 0 and 1 land in slots 1
            // and 2 and the rest are dropped.
            while (myEnumerator.MoveNext() && index < array.Length)
                array.SetValue(WrapHelper(myEnumerator.Current), index++);
        }

        public IEnumerator<Header> GetEnumerator() {
            // Elements are wrapped only when Current is read, through the static Wrap passed in as
            // an ObjectWrapper delegate.
            return new HeaderEnumerator(m_List.GetEnumerator(), new ObjectWrapper(Wrap));
        }

        public int Add(Object value) {
            if(readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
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
            while (myEnumerator.MoveNext() && index < array.Length)
                array.SetValue(WrapHelper(myEnumerator.Current), index++);
        }

        /// <summary>
        /// Passes a Header through unchanged and casts anything else to HeaderEngine. A value of
        /// any other type fails that cast with InvalidCastException.
        /// </summary>
        private static Object Wrap(Object o) {
            if (o is Header) return o;
            else return new Header((HeaderEngine)o);
        }

        /// <summary>
        /// The inverse of Wrap, used by the Object overloads. A value that is neither a
        /// HeaderEngine nor a Header fails the cast to Header.
        /// </summary>
        private static Object Unwrap(Object o) {
            if (o is HeaderEngine) return o;
            else return ((Header)o).Unwrap();
        }

        private Object WrapHelper(Object o) {
            // Null passes through unchanged instead of reaching Wrap's cast.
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
        public void AddRange(HeaderList coll) {
            // Clones each incoming Header so this list gets its own engines. Add still enforces
            // this list's read-only flag, and a null coll fails in the foreach.
            foreach (Header p in coll) {
                Add((Header)p.Clone());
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
            // Reports this wrapper's flag, not whether m_List itself is read-only.
            get { return readOnly; }
        }

        public void RemoveAt(int index) {
            if(readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
            m_List.RemoveAt(index);
        }

        public Header this[int index] {
            get { return (Header)WrapHelper(m_List[index]); }
            set {
                if(readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
                m_List[index] = UnwrapHelper(value);
            }
        }

        IEnumerator IEnumerable.GetEnumerator() {
            return new HeaderEnumerator(m_List.GetEnumerator(), new ObjectWrapper(Wrap));
        }

        public Object Clone() {
            // Fills a new PacketList with cloned engines before the new HeaderList exists. This
            // lets the copy be filled even when readOnly is true, and the copy keeps the same
            // read-only flag.
            PacketList list = new PacketList();
            for(int i = 0; i < Count; i++) {
                list.Add(UnwrapHelper(this[i].Clone()));
            }
            return new HeaderList(list, readOnly);
        }
        #endregion // class methods
    }
	
    public class HeaderEnumerator : IEnumerator<Header> {
        private ObjectWrapper Wrap;
        private IEnumerator m_Enumerator = null;

        internal HeaderEnumerator(IEnumerator enumerator, ObjectWrapper wrap) {
            m_Enumerator = enumerator;
            Wrap = wrap;
        }

        protected Object WrapHelper(Object o) {
            return o == null ? null : Wrap(o);
        }

        public Header Current {
            // Builds a new Header around the same engine on every read, so two reads of Current
            // give distinct wrappers of one engine.
            get { return (Header)WrapHelper(m_Enumerator.Current); }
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
            // Only drops the reference to the inner enumerator and releases nothing else.
            m_Enumerator = null;
        }
    }
}
