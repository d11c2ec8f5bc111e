/*
 * Wraps a MIME body part engine in the public MIMEPart type. Its content type, disposition,
 * encoding, naming and header fields are properties that read and write the engine directly.
 * Content can be supplied as a decoded file path, a byte array, a string or a stream, each through
 * its own setter. DecodedString and DecodedStringB are two views of the same decoded bytes.
 * Property accessors rethrow an engine PgpException as MeltaBexException, while the constructors
 * catch nothing. Clone copies the engine, and Dispose releases it and leaves the wrapper unusable.
 */
namespace nsoftware.MeltaBex {
    using System;
    using System.ComponentModel;
    using System.IO;
    using System.Text;
    using PgpPackets;
    using Obj = PgpPackets.MimeBodyPart;
    

    /// <summary>The type used to represent MIME parts.</summary>
    [TypeConverter(typeof(ExpandableObjectConverter))]
    public class MIMEPart : System.ICloneable, System.IDisposable, IPropertyDescriber
    {
        /// <summary>
        /// The engine behind every property. It is null after Dispose, when any property throws
        /// NullReferenceException, which these catch blocks let through.
        /// </summary>
        private Obj obj = null;

        public MIMEPart() {
            // None of the constructors has a try/catch, so an engine failure here surfaces as
            // whatever exception the engine throws rather than as MeltaBexException.
            obj = new Obj();
        }

        public MIMEPart(String decodedFile) {
            obj = new Obj(decodedFile);
        }

        public MIMEPart(byte[] decodedString) {
            // The array is cloned so later edits by the caller do not change the part's content.
            // Null is passed on as null.
            obj = new Obj(decodedString != null ? (byte[])decodedString.Clone() : null);
        }

        public MIMEPart(Stream partInputStream) {
            // The engine takes a ContentStream, so the caller's Stream is cast to that type before
            // use. Nothing here catches a failed cast.
            obj = new Obj((ContentStream)partInputStream);
        }

        public MIMEPart(Stream partInputStream, String encoding) {
            // Uses the same cast as the one-argument stream constructor. The encoding is passed to
            // the engine as a string, not as the MIMEPartEncodings enum used by the Encoding
            // property.
            obj = new Obj((ContentStream)partInputStream, encoding);
        }


        internal MIMEPart(MimeBodyPart obj) {
            // Shares the given engine rather than copying it. Clone uses this constructor after
            // copying the engine itself.
            this.obj = obj;
        }

        // access methods
        internal Obj Unwrap()  {
            return obj;
        }
        // properties
        /// <summary>Whether the content is to be displayed as an inline upon presentation, or as an attachment.</summary>
        [DefaultValue("")]
        public String ContentDisposition {
            get {
                try {
                    return obj.GetContentDisposition();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
            set {
                try {
                    obj.SetContentDisposition(value);
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>An optional argument associated with the value of ContentDisposition.</summary>
        [DefaultValue("")]
        public String ContentDispositionAttr {
            get {
                try {
                    return obj.GetContentDispositionAttr();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
            set {
                try {
                    obj.SetContentDispositionAttr(value);
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>The optional unique content ID for this part.</summary>
        [DefaultValue("")]
        public String ContentId {
            get {
                try {
                    return obj.GetContentId();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
            set {
                try {
                    obj.SetContentId(value);
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>The MIME type of the content.</summary>
        [DefaultValue("")]
        public String ContentType {
            get {
                try {
                    return obj.GetContentType();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
            set {
                try {
                    obj.SetContentType(value);
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>Optional information about MIME type.</summary>
        [DefaultValue("")]
        public String ContentTypeAttr {
            get {
                try {
                    return obj.GetContentTypeAttr();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
            set {
                try {
                    obj.SetContentTypeAttr(value);
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>The decoded file for this message part.</summary>
        [DefaultValue("")]
        public String DecodedFile {
            get {
                try {
                    return obj.GetDecodedFile();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
            set {
                try {
                    obj.SetDecodedFile(value);
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>This is the same as DecodedString, but in a byte array container instead of a string container.</summary>
        public byte[] DecodedStringB {
            get {
                try {
                    // DecodedStringB and DecodedString read and write the same engine bytes
                    // through GetDecodedBytes and SetDecodedBytes. DecodedString only adds a
                    // code-page conversion.
                    return obj.GetDecodedBytes();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
            set {
                try {
                    // Clones the caller's array before handing it over, so changing that array
                    // afterwards leaves the part unchanged.
                    obj.SetDecodedBytes(value != null ? (byte[])value.Clone() : null);
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>An unencoded part of the message.</summary>
        public string DecodedString {
            get {
                try {
                    // Uses the engine's code page in both directions, so the getter and setter
                    // convert text the same way.
                    return TextConverter.BytesToString(obj.GetDecodedBytes(), obj.GetCodePage());
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
            set {
                try {
                    obj.SetDecodedBytes(TextConverter.StringToBytes(value, obj.GetCodePage()));
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }
        public void SetDecodedString(byte[] decodedString, int offset, int length) {
            try {
                // The array is passed with offset and length as given, without cloning. Any range
                // checking happens in SetDecodedBytesRange.
                obj.SetDecodedBytesRange(decodedString, offset, length);
            }
            catch(PgpException e) {
                throw new MeltaBexException(e);
            }
        }


        /// <summary>The desired or actual content transfer encoding for DecodedString or DecodedFile.</summary>
        [DefaultValue(MIMEPartEncodings.pe7Bit)]
        public MIMEPartEncodings Encoding {
            get {
                try {
                    // The cast from int does not validate, so an engine value with no named
                    // MIMEPartEncodings member comes back as an unnamed enum value instead of an
                    // error. The setter likewise sends on any int the enum holds.
                    return (MIMEPartEncodings)obj.GetEncoding();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
            set {
                try {
                    obj.SetEncoding((int)value);
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>The name of the file as it was sent in the message body.</summary>
        [DefaultValue("")]
        public String Filename {
            get {
                try {
                    return obj.GetFilename();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
            set {
                try {
                    obj.SetFilename(value);
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>Any additional RFC-2822 message headers that apply to the message body.</summary>
        [DefaultValue("")]
        public String Headers {
            get {
                try {
                    return obj.GetHeaders();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
            set {
                try {
                    obj.SetHeaders(value);
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>Optional "Name" of the MIME part.</summary>
        [DefaultValue("")]
        public String Name {
            get {
                try {
                    return obj.GetName();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
            set {
                try {
                    obj.SetName(value);
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>A stream from which the part's content is read.</summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Stream PartInputStream {
            // Browsable(false) and the Hidden serialization visibility keep this stream out of the
            // property grid and out of designer-generated code.
            get {
                try {
                    return (Stream)obj.GetPartInputStream();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
            set {
                try {
                    // The value is cast to ContentStream before being stored, as in the stream
                    // constructors, and the getter casts it back to Stream.
                    obj.SetPartInputStream((ContentStream)value);
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>A stream to which the part's content is written.</summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Stream PartOutputStream {
            get {
                try {
                    return (Stream)obj.GetPartOutputStream();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
            set {
                try {
                    obj.SetPartOutputStream((ContentStream)value);
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        /// <summary>The size of the part.</summary>
        [DefaultValue(0)]
        public int Size {
            get {
                try {
                    // DefaultValue(0) only marks the designer default. The size returned always
                    // comes from the engine.
                    return obj.GetSize();
                }
                catch(PgpException e) {
                    throw new MeltaBexException(e);
                }
            }
        }

        // methods
        public void Dispose() {
            // The engine is disposed only when it implements IDisposable. A second Dispose finds
            // obj already null and does nothing more.
            if(obj != null && obj is System.IDisposable){
                ((System.IDisposable)obj).Dispose();
            }
            obj = null;
        }
        /// <summary>Duplicates the MIMEPart and returns the new copy.</summary>
        public Object Clone() {
            // Copies the engine, so the clone and the original can be edited or disposed
            // independently. Calling Clone after Dispose throws NullReferenceException.
            return new MIMEPart((Obj)obj.Clone());
        }

        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public String[] GetDescriptiveProps() {
           // A disposed part returns an empty array here because a null obj fails the type test.
           if(obj is IPropertyDescriber) {
               return ((IPropertyDescriber)obj).GetDescriptiveProps();
           }
           else return new String[0];
        }

        /// <exclude/>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public bool GetShouldSerialize() {
           if(obj is IPropertyDescriber) {
               // Returns false both when the engine lacks IPropertyDescriber and after Dispose.
               return ((IPropertyDescriber)obj).GetShouldSerialize();
           }
           else return false;
        }
    }
}
