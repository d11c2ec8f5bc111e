/*
 * Parses XML-like markup incrementally: callers append text in chunks, and each chunk is scanned
 * at once by a character-driven state machine in ParseTo, which resumes where the last chunk
 * stopped. All text lives in TextBuffer, and the parser tracks pending text, names, values and
 * entity references as start/end offsets into that buffer rather than as copies. When a construct
 * ends (text run, tag, attribute, comment, CDATA, declaration, doctype), a Handle or Notify method
 * reports it to the optional IConversionListener and, if DOM collection is on, updates an
 * ElementNode tree. Strict mode adds namespace resolution and balance checks. When content caching
 * is off, text that has already been consumed is dropped from the front of the buffer and every
 * offset is shifted to match.
 */
using System;
using System.Collections;
using System.Text;
using System.Collections.Generic;
namespace PgpPackets
{
	sealed class MarkupParser
		:ClientConstants
	{
		/// <summary>
		/// Regex used by HandleXmlDeclaration to pick name=value pairs out of a declaration; group
		/// 1 is the name and group 3 the value, with an optional matching quote (group 2) around
		/// the value.
		/// </summary>
		private static KeyCacheType attributePattern;
		/// <summary>
		/// Per-character class bits for every UTF-16 code unit, so any Char can index it directly:
		/// 0x01 marks whitespace, 0x02 a character that may start a name, and 0x04 a character that
		/// may appear inside a name.
		/// </summary>
		public static Byte[] CharClassTable;
		static MarkupParser()
		{
			 {
				attributePattern = new KeyCacheType("(\\w*)=(\"|\')?((?:(?<=\')[^\']*)|(?:(?<=\")[^\"]*)|[\\w]*)\\2?");
				CharClassTable = new Byte[65536];
				int index;
				// Whitespace bit 0x01, tested by the whitespace-skipping states and by the
				// trimming in FlushText.
				CharClassTable[(int)' '] |= 0x01;
				CharClassTable[(int)'\t'] |= 0x01;
				CharClassTable[(int)'\n'] |= 0x01;
				CharClassTable[(int)'\r'] |= 0x01;
				CharClassTable[(int)'\f'] |= 0x01;
				// Both bits 0x04 and 0x02: ':', '_', ASCII letters and the listed ranges may start
				// a name and also continue one.
				CharClassTable[(int)':'] |= 0x04 | 0x02;
				CharClassTable[(int)'_'] |= 0x04 | 0x02;
				for (index = 'A'; index <= 'Z'; index++)
				 {
					CharClassTable[index] |= 0x04 | 0x02;
				}
				for (index = 'a'; index <= 'z'; index++)
				 {
					CharClassTable[index] |= 0x04 | 0x02;
				}
				for (index = 0xc0; index <= 0xd6; index++)
				 {
					CharClassTable[index] |= 0x04 | 0x02;
				}
				for (index = 0xd8; index <= 0xf6; index++)
				 {
					CharClassTable[index] |= 0x04 | 0x02;
				}
				for (index = 0xf8; index <= 0x2ff; index++)
				 {
					CharClassTable[index] |= 0x04 | 0x02;
				}
				for (index = 0x370; index <= 0x37d; index++)
				 {
					CharClassTable[index] |= 0x04 | 0x02;
				}
				for (index = 0x37f; index <= 0x1fff; index++)
				 {
					CharClassTable[index] |= 0x04 | 0x02;
				}
				for (index = 0x200c; index <= 0x200d; index++)
				 {
					CharClassTable[index] |= 0x04 | 0x02;
				}
				for (index = 0x2070; index <= 0x218f; index++)
				 {
					CharClassTable[index] |= 0x04 | 0x02;
				}
				for (index = 0x2c00; index <= 0x2fef; index++)
				 {
					CharClassTable[index] |= 0x04 | 0x02;
				}
				for (index = 0x3001; index <= 0xd7ff; index++)
				 {
					CharClassTable[index] |= 0x04 | 0x02;
				}
				for (index = 0xf900; index <= 0xfdcf; index++)
				 {
					CharClassTable[index] |= 0x04 | 0x02;
				}
				for (index = 0xfdf0; index <= 0xfffd; index++)
				 {
					CharClassTable[index] |= 0x04 | 0x02;
				}
				// From here on only 0x04 is set: '-', '.', digits and the combining ranges may
				// continue a name but not start one; SetAllowLeadingDigit can later add 0x02 to
				// the digits on a per-instance copy.
				CharClassTable[(int)'-'] |= 0x04;
				CharClassTable[(int)'.'] |= 0x04;
				CharClassTable[0xb7] |= 0x04;
				for (index = '0'; index <= '9'; index++)
				 {
					CharClassTable[index] |= 0x04;
				}
				for (index = 0x300; index <= 0x36f; index++)
				 {
					CharClassTable[index] |= 0x04;
				}
				for (index = 0x203f; index <= 0x2040; index++)
				 {
					CharClassTable[index] |= 0x04;
				}
			}
		}
		private NamespaceScopes namespaceScopes;
		private ElementNode lastPathResult;
		/// <summary>
		/// Last path given to ResolvePath; paired with lastPathResult as a one-entry cache, and
		/// cleared whenever new text arrives.
		/// </summary>
		private String lastPath;
		/// <summary>
		/// rawStart..rawEnd spans the raw markup of the construct currently being reported; most
		/// handlers move rawStart up to rawEnd once they have reported it.
		/// </summary>
		private int rawStart;
		private int rawEnd;
		/// <summary>
		/// Total characters removed from the front of TextBuffer by DiscardConsumedText; added back
		/// to elementOffset when CurrentElementOffset is read while caching is off.
		/// </summary>
		private int discardedCount;
		/// <summary>
		/// valueStart..valueEnd spans the pending character data between tags, which FlushText
		/// reports.
		/// </summary>
		private int valueStart;
		private int valueEnd;
		/// <summary>
		/// nameStart..nameEnd spans the element or attribute name being read, and is reused for
		/// attribute values, comment bodies, declarations and section names.
		/// </summary>
		private int nameStart;
		private int nameEnd;
		/// <summary>
		/// entityStart..entityEnd spans an entity name, excluding the '&amp;' and the terminator.
		/// </summary>
		private int entityStart;
		private int entityEnd;
		/// <summary>
		/// Offset of the '&lt;' of the tag being parsed; set in state 2 as position - 2, e.g. for
		/// "&lt;a" at offset 0 it is 0 once 'a' has been read.
		/// </summary>
		private int elementOffset;
		/// <summary>
		/// Starts out pointing at the shared static table; EnsureOwnCharClasses replaces it with a
		/// private copy before any per-instance change.
		/// </summary>
		private Byte[] charClasses = CharClassTable;
		/// <summary>
		/// Current state of the ParseTo state machine; 0 is ordinary character data and 8 is the
		/// whitespace just after a tag. These two are the only states CloseDocument accepts at the
		/// end of input.
		/// </summary>
		private int state = 0;
		private NameTable nameTable = null;
		private String elementName = null;
		private String attributeName = null;
		protected internal StringBuilder TextBuffer = null;
		private bool strictMode = false;
		private bool collectDom = false;
		private bool cacheContent = true;
		private bool validateLessThanSign = true;
		private bool allowReservedCharacters = false;
		private bool htmlComments = false;
		protected internal PacketList openElements = null;
		protected internal PacketList namespaceList = null;
		private bool trackNamespaces = true;
		private String lastValue = "";
		private bool resolveXPathOnSet = true;
		protected internal PacketList attributeList = null;
		protected internal ElementNode rootNode = null;
		protected internal ElementNode currentNode = null;
		/// <summary>
		/// Bit 0x01 enables ignoring bad attribute prefixes and bit 0x02 ignoring bad element
		/// prefixes; the default 3 sets both, so unknown prefixes are reported through FireError
		/// instead of thrown.
		/// </summary>
		private int prefixFlags = 3;
		private bool emitLineText = true;
		private bool inScript = false;
		private bool preserveWhitespace = false;
		private bool errorOnEmptyAttr = false;
		private int position = 0;
		/// <summary>
		/// Collects an attribute value piece by piece once it contains an entity: literal runs and
		/// decoded entity text are appended in order and GetCurrentText returns the result.
		/// </summary>
		private TextAccumulator attributeValue = new TextAccumulator();
		private bool attributeHasEntities = false;
		private IConversionListener listener = null;
		private bool checkPendingException = true;
		private bool allowLeadingDigit = false;
		private bool skipEntities = false;
		private bool keepElementPrefixes = true;
		private bool disableEvalEntityEvent = false;
		private bool useAttributeHook = false;
		private int parseMode = 0;
		private String documentEncoding = "";
		/// <summary>
		/// Qualified names of open start tags in strict mode; GetQualifiedName pushes on a start
		/// tag and pops when the matching end tag's name equals the top entry.
		/// </summary>
		private System.Collections.Generic.Stack<QualifiedName> qualifiedNames = new System.Collections.Generic.Stack<QualifiedName>();
		/// <summary>
		/// Stores k as the listener only when it implements IConversionListener; any other object
		/// leaves the parser with no listener, and every Notify call then does nothing.
		/// </summary>
		public MarkupParser(Object k, Object ab)
			:base(ab)
		{
			 {
				if (k is IConversionListener)
				 {
					listener = (IConversionListener) k;
				}
				InitializeState();
			}
		}
		/// <summary>
		/// Drops the references to the buffer, lists, tree and name table before passing the flag
		/// on to the base class.
		/// </summary>
		public override void T(bool k)
		{
			 {
				openElements = null;
				namespaceScopes = null;
				attributeList = null;
				namespaceList = null;
				nameTable = null;
				rootNode = null;
				currentNode = null;
				TextBuffer = null;
				base.T(k);
			}
		}
		/// <summary>
		/// Named-property dispatcher: each branch matches a name with k.e, returns the current
		/// value as a string when k.G() is true, and otherwise stores the value read from k (f, n
		/// or h) and returns "". Names not matched here fall through to base.z.
		/// </summary>
		protected internal override String z(IPropertyReader k)
		{
			 {
				if (k.e("IgnoreBadAttributePrefixes"))
				 {
					if (k.G())
						return IgnoreBadAttributePrefixesEnabled() + "";
					SetIgnoreBadAttributePrefixes(k.f());
					return "";
				}
				 
				if (k.e("IgnoreBadElementPrefixes"))
				 {
					if (k.G())
						return IgnoreBadElementPrefixesEnabled() + "";
					SetIgnoreBadElementPrefixes(k.f());
					return "";
				}
				 
				// The "CacheContent" name is mapped to cacheContent, which SetEmitText and
				// EmitTextEnabled read and write.
				if (k.e("CacheContent"))
				 {
					if (k.G())
						return EmitTextEnabled() + "";
					SetEmitText(k.f());
					return "";
				}
				 
				if (k.e("DisableEvalEntityEvent"))
				 {
					if (k.G())
						return DisableEvalEntityEventEnabled() + "";
					SetDisableEvalEntityEvent(k.f());
					return "";
				}
				 
				if (k.e("HTMLComments"))
				 {
					if (k.G())
						return htmlComments + "";
					htmlComments = k.f();
					return "";
				}
				 
				if (k.e("ResolveXPathOnSet"))
				 {
					if (k.G())
						return this.resolveXPathOnSet + "";
					this.resolveXPathOnSet = k.f();
					return "";
				}
				 
				if (k.e("CustomNamespace"))
				 {
					if (k.G())
						return "";
					AddCustomNamespace(k.n());
					return "";
				}
				 
				if (k.e("PreserveWhitespace"))
				 {
					if (k.G())
						return this.preserveWhitespace + "";
					this.preserveWhitespace = k.f();
					return "";
				}
				 
				if (k.e("ErrorOnEmptyAttr"))
				 {
					if (k.G())
						return errorOnEmptyAttr + "";
					errorOnEmptyAttr = k.f();
					return "";
				}
				 
				// HasXPath only answers when G() is false; the path is read with n() and tested
				// with HasNode.
				if (k.e("HasXPath") && !k.G())
				 {
					return HasNode(k.n()) + "";
				}
				 
				if (k.e("CheckPendingException"))
				 {
					if (k.G())
						return checkPendingException + "";
					checkPendingException = k.f();
					return "";
				}
				 
				if (k.e("AllowLeadingDigit"))
				 {
					if (k.G())
						return AllowLeadingDigitEnabled() + "";
					SetAllowLeadingDigit(k.f());
					return "";
				}
				 
				if (k.e("XContents") && k.G())
					return GetEntityText();
				if (k.e("RawText") && k.G())
					return GetRawText();
				if (k.e("StringProcessingOptions"))
				 {
					if (k.G())
						return GetParseMode() + "";
					SetParseMode(k.h());
					return "";
				}
				 
				// Offsets shrink each time DiscardConsumedText trims the buffer, so with caching
				// off the discarded count is added back to give the absolute offset; e.g. 500
				// discarded + 12 gives 512.
				if (k.e("CurrentElementOffset") && k.G())
				 {
					if (!cacheContent)
						return discardedCount + elementOffset + "";
					return elementOffset + "";
				}
				 
				if (k.e("ValidateLessThanSign"))
				 {
					if (k.G())
						return this.validateLessThanSign + "";
					this.validateLessThanSign = k.f();
					return "";
				}
				 
				if (k.e("AllowReservedCharacters"))
				 {
					if (k.G())
						return this.allowReservedCharacters ? "True" : "False";
					this.allowReservedCharacters = k.f();
					return "";
				}
				 
				return base.z(k);
			}
		}
		protected internal bool DisableEvalEntityEventEnabled()
		{
			 {
				return this.disableEvalEntityEvent;
			}
		}
		protected internal void SetDisableEvalEntityEvent(bool k)
		{
			 {
				this.disableEvalEntityEvent = k;
			}
		}
		protected internal int GetParseMode()
		{
			 {
				return parseMode;
			}
		}
		protected internal void SetParseMode(int k)
		{
			 {
				parseMode = k;
			}
		}
		/// <summary>
		/// Only input containing a colon has any effect; the text is split around its first colon
		/// with StringUtil, and the two parts build a NamespaceDeclaration. If start tags are
		/// pending, the prefix is filled into any pending qualified name with that k and an empty
		/// A; otherwise the declaration goes straight into namespaceScopes.
		/// </summary>
		public void AddCustomNamespace(String k)
		{
			 {
				int ab;
				ab = k.IndexOf(":");
				if (ab > - 1)
				 {
					String ac;
					String ad;
					ac = StringUtil.q(k, 0, ab);
					ad = StringUtil.L(k, ab + 1);
					NamespaceDeclaration aj;
					aj = new NamespaceDeclaration(ad, ac);
					if (trackNamespaces)
						namespaceList.Add(aj);
					int ak;
					ak = qualifiedNames.Count;
					if (ak > 0)
					 {
						foreach (QualifiedName aq in qualifiedNames)
						 {
							if (aq.k.Equals(ac) && aq.A.Equals(""))
								aq.A = ad;
						}
						
					}
					else
					 {
						namespaceScopes.s(aj);
					}
					
				}
				 
			}
		}
		public void SetIgnoreBadAttributePrefixes(bool k)
		{
			 {
				// Sets or clears bit 0x01 without touching the element bit 0x02.
				prefixFlags = k ? prefixFlags | 0x01 : prefixFlags & ( ~ 0x01);
			}
		}
		public bool IgnoreBadAttributePrefixesEnabled()
		{
			 {
				return (prefixFlags & 0x01) != 0;
			}
		}
		public void SetIgnoreBadElementPrefixes(bool k)
		{
			 {
				prefixFlags = k ? prefixFlags | 0x02 : prefixFlags & ( ~ 0x02);
			}
		}
		public bool IgnoreBadElementPrefixesEnabled()
		{
			 {
				return (prefixFlags & 0x02) != 0;
			}
		}
		/// <summary>
		/// These getters slice TextBuffer between the tracked offsets, so they are only meaningful
		/// while those offsets describe the current construct; a start greater than the end makes
		/// StringBuilder.ToString throw.
		/// </summary>
		public String GetRawText()
		{
			 {
				return TextBuffer.ToString(rawStart, rawEnd - rawStart);
			}
		}
		public String GetValueText()
		{
			 {
				return TextBuffer.ToString(valueStart, valueEnd - valueStart);
			}
		}
		public String GetNameText()
		{
			return TextBuffer.ToString(nameStart, nameEnd - nameStart);
		}
		/// <summary>
		/// Once an attribute value holds an entity, the literal tail after the last entity
		/// (nameStart..nameEnd) is appended before the accumulated value is returned; otherwise the
		/// plain slice is returned, or "" when it is empty.
		/// </summary>
		public String GetCurrentText()
		{
			 {
				if (attributeHasEntities)
				 {
					if (nameStart < nameEnd)
						attributeValue.II(TextBuffer.ToString(nameStart, nameEnd - nameStart));
					return attributeValue.r();
				}
				 
				return (nameEnd <= nameStart) ? "" : TextBuffer.ToString(nameStart, nameEnd - nameStart);
			}
		}
		public String GetBufferSlice(int k, int ab)
		{
			 {
				return TextBuffer.ToString(k, ab - k);
			}
		}
		/// <summary>
		/// The collections are created once here; ResetState only clears them, except for nameTable
		/// and TextBuffer, which it replaces.
		/// </summary>
		private void InitializeState()
		{
			 {
				openElements = new PacketList();
				namespaceScopes = new NamespaceScopes();
				attributeList = new PacketList();
				namespaceList = new PacketList();
				ResetState();
			}
		}
		/// <summary>
		/// Returns every offset and flag to the start-of-document state so the same instance can
		/// parse a new document after CompleteParse.
		/// </summary>
		private void ResetState()
		{
			state = 0;
			inScript = false;
			elementName = "";
			attributeName = "";
			position = 0;
			elementOffset = 0;
			rawStart = 0;
			rawEnd = 0;
			discardedCount = 0;
			valueStart = 0;
			valueEnd = 0;
			nameStart = 0;
			nameEnd = 0;
			entityStart = 0;
			entityEnd = 0;
			openElements.Clear();
			namespaceScopes.y();
			rootNode = null;
			currentNode = null;
			attributeList.Clear();
			namespaceList.Clear();
			nameTable = new NameTable();
			TextBuffer = new StringBuilder();
			((ClientConstants)this).i("utf-8");
		}
		public void WriteRawString(String k)
		{
			 {
				this.AppendText(k);
			}
		}
		public void FinishParsing()
		{
			 {
				CompleteParse();
			}
		}
		public void SetEmitText(bool k)
		{
			 {
				cacheContent = k;
			}
		}
		public bool EmitTextEnabled()
		{
			 {
				return cacheContent;
			}
		}
		internal void AddAttribute(String k, String ab, String ac, String ad)
		{
			 {
				attributeList.Add(new AttributeInfo(k, ab, ac, ad));
			}
		}
		public bool AllowLeadingDigitEnabled()
		{
			 {
				return allowLeadingDigit;
			}
		}
		/// <summary>
		/// Enabling first copies the shared table so other instances keep their classes; the loop
		/// sets or clears the name-start bit 0x02 on '0'..'9' (48..57). Clearing on the shared
		/// table leaves it unchanged, since digits never carry 0x02 there.
		/// </summary>
		public void SetAllowLeadingDigit(bool k)
		{
			 {
				int ab;
				if (k)
						EnsureOwnCharClasses();
				ab = 48;
				while (ab < 58)
				 {
					charClasses[ab] = (Byte)(k ? charClasses[ab] | 0x02 : charClasses[ab] & 0xFD);
					ab++;
				}
				
				allowLeadingDigit = k;
			}
		}
		/// <summary>
		/// Turning DOM collection on also forces strict mode and content caching, because node
		/// offsets index into the full buffer; turning it off disables caching but leaves
		/// strictMode as it was.
		/// </summary>
		public void SetCollectDom(bool k)
		{
			 {
				collectDom = k;
				if (k)
				 {
					strictMode = true;
					cacheContent = true;
				}
				else
				 {
					cacheContent = false;
				}
				
			}
		}
		/// <summary>
		/// Clearing lastPath invalidates the ResolvePath cache. With caching off, consumed text is
		/// dropped before the append, and then the new characters are parsed up to the new end of
		/// the buffer.
		/// </summary>
		public void AppendText(String k)
		{
			 {
				lastPath = "";
				if (cacheContent)
				 {
					TextBuffer.Append(k);
				}
				else
				 {
					DiscardConsumedText();
					TextBuffer.Append(k);
				}
				
				int ab;
				ab = k.Length;
				Advance(position + ab);
			}
		}
		/// <summary>
		/// A null array or negative offset is ignored, and the count is clamped to the array end;
		/// e.g. length 10, offset 8, count 5 appends 2 characters.
		/// </summary>
		public void AppendChars(Char[] k, int ab, int ac)
		{
			 {
				if (k == null || ab < 0)
					return;
				lastPath = "";
				if (ab + ac > k.Length)
					ac = k.Length - ab;
				if (cacheContent)
				 {
					TextBuffer.Append(k, ab, ac);
				}
				else
				 {
					DiscardConsumedText();
					TextBuffer.Append(k, ab, ac);
				}
				
				lastPath = "";
				Advance(position + ac);
			}
		}
		/// <summary>
		/// Ends a document: if the parser sits in text, whitespace or an entity with no value
		/// marked, everything up to position counts as pending text, which is flushed before all
		/// state is reset and the path cache cleared.
		/// </summary>
		public void CompleteParse()
		{
			 {
				if (valueStart >= valueEnd && (state == 8 || state == 0 || state == 14))
						valueEnd = position;
				FlushText(0);
				ResetState();
				lastValue = "";
				lastPath = "";
				lastPathResult = null;
				t(null);
			}
		}
		/// <summary>
		/// Validates the end of input: trailing text is flushed with trailing whitespace split off
		/// as raw text, then strict mode requires no open elements, DOM mode with k requires a
		/// tree, and the parser must be in state 0 or 8, so input that ends inside a tag or comment
		/// raises 205.
		/// </summary>
		internal void CloseDocument(bool k)
		{
			rawEnd = position;
			if (valueStart >= valueEnd && (state == 8 || state == 0 || state == 14))
				valueEnd = position;
			FlushText(2);
			if (strictMode)
			 {
				if (openElements.r() > 0)
				 {
					throw new PgpException(206, "Document contains unbalanced elements.");
				}
				 
			}
			 
			if (this.collectDom)
			 {
				if (k && currentNode == null)
				 {
					throw new PgpException(210, "DOM tree unavailable: no XML markup was found in input text.");
				}
				 
			}
			 
			if (state != 0 && state != 8)
			 {
				throw new PgpException(205, "Invalid end state for parser.");
			}
			 
		}
		/// <summary>
		/// Returns "" without a node or without caching, since the node's R..B offsets only index
		/// the full buffer when nothing has been discarded.
		/// </summary>
		public String GetEntityText()
		{
			 {
				if (currentNode == null || !cacheContent)
					return "";
				return GetSliceText(currentNode.R, currentNode.B);
			}
		}
		public String GetSliceText(int k, int ab)
		{
			 {
				return TextBuffer.ToString(k, ab - k);
			}
		}
		/// <summary>
		/// Null, "" and "." are never found, and nothing is found before the first element creates
		/// the root.
		/// </summary>
		public bool HasNode(String k)
		{
			 {
				if (k == null || k.Equals("") || k.Equals("."))
					return false;
				if (rootNode == null)
					return false;
				return ResolvePath(k) != null;
			}
		}
		/// <summary>
		/// The cache applies only to an absolute path equal to the last one. A leading '/' is
		/// stripped and the walk starts at the root; a relative path starts at the current node, or
		/// at the root when there is none. The result is cached even when it is null.
		/// </summary>
		public ElementNode ResolvePath(String k)
		{
			 {
				if (k.Equals(lastPath) && lastPath.StartsWith("/"))
					return lastPathResult;
				lastPath = k;
				bool ab;
				ab = false;
				if (k.StartsWith("/"))
				 {
					ab = true;
					k = StringUtil.L(k, 1);
				}
				
				ElementNode ac;
				ac = null;
				if (ab || currentNode == null)
				 {
					ac = rootNode;
				}
				else
				 {
					ac = currentNode;
				}
				
				DelimitedReader ad;
				ad = new DelimitedReader(k, "/");
				if (ad.f() && ac != null)
				 {
					ac = ac.H(ad, ab);
				}
				 
				lastPathResult = ac;
				return ac;
			}
		}
		/// <summary>
		/// Lenient when strict mode is off or reserved characters are allowed; gates the errors for
		/// a bare '&lt;', a bad entity and bad attribute-name characters.
		/// </summary>
		private bool IsLenient()
		{
			 {
				return ! strictMode || this.allowReservedCharacters;
			}
		}
		/// <summary>
		/// Empty text is skipped and the offsets are left alone; otherwise the text is reported and
		/// appended to the current node, and both spans restart at their ends.
		/// </summary>
		private void EmitEntityText(String k)
		{
			 {
				if (k.Length <= 0)
					return;
				NotifyText(k);
				if (this.collectDom && currentNode != null)
				 {
					currentNode.D += k;
				}
				 
				rawStart = rawEnd;
				valueStart = valueEnd;
			}
		}
		/// <summary>
		/// Reports pending text. With nothing pending it only moves valueStart to position, except
		/// in state 8 without preserveWhitespace. Mode 0 sends it as text, mode 1 as raw text, mode
		/// 2 splits trailing whitespace off as raw text unless whitespace is preserved, and mode 3
		/// sends the trimmed text but keeps the trailing whitespace pending.
		/// </summary>
		private void FlushText(int k)
		{
			 {
				if (valueStart >= valueEnd)
				 {
					if (this.preserveWhitespace || state != 8)
						valueStart = position;
				}
				else
				  {
					String ab;
					switch (k)
					 {
						case 0:
							{
							ab = GetValueText();
							NotifyText(ab);
							if (this.collectDom && currentNode != null)
							 {
								currentNode.D += ab;
							}
							 
							break;
							}
						case 1:
							{
							NotifyRawText(GetValueText());
							break;
							}
						// Example: pending "ab \n" before a tag sends "ab" with NotifyText and "
						// \n" with NotifyRawText.
						case 2:
							{
							int ac;
							ac = valueEnd;
							if (!this.preserveWhitespace)
							 {
								while (ac > valueStart && (charClasses[TextBuffer[ac - 1]] & 0x01) != 0)
									ac--;
							}
							 
							if (ac > valueStart)
							 {
								ab = TextBuffer.ToString(valueStart, ac - valueStart);
								NotifyText(ab);
								if (this.collectDom && currentNode != null)
								 {
									currentNode.D += ab;
								}
								 
							}
							 
							if (ac < valueEnd)
								NotifyRawText(TextBuffer.ToString(ac, valueEnd - ac));
						  
							break;
							}
						case 3:
							{
							int ac;
							ac = valueEnd;
							while (ac > valueStart && (charClasses[TextBuffer[ac - 1]] & 0x01) != 0)
								ac--;
							if (ac > valueStart)
							 {
								ab = TextBuffer.ToString(valueStart, ac - valueStart);
								NotifyText(ab);
								rawStart = rawEnd;
								if (this.collectDom && currentNode != null)
								 {
									currentNode.D += ab;
								}
								 
							}
							 
							// valueStart stops at the trimmed end so the trailing whitespace stays
							// pending for the next flush, and the method returns before the spans
							// are reset below.
							valueStart = ac;
							return ;
							}
						default:
							{
							break;
							}
					
					}
					rawStart = rawEnd;
					valueStart = valueEnd;
				}
				
			}
		}
		/// <summary>
		/// Decodes the entity name in k[ab..ac) into ad: lt, gt, amp, apos and quot by exact match,
		/// "#x..." through StringUtil.Dx and "#..." as decimal, e.g. "#65" gives 'A'. Unknown names
		/// and failed numeric parses append nothing, which ResolveEntity takes as "not decoded".
		/// </summary>
		private void DecodeEntityReference(StringBuilder k, int ab, int ac, TextAccumulator ad)
		{
			 {
				int aj;
				aj = ac - ab;
				if (aj == 2 && k[ab] == 'l' && k[ab + 1] == 't')
				 {
					ad.II('<');
				}
				else
				 {
					if (aj == 2 && k[ab] == 'g' && k[ab + 1] == 't')
					 {
						ad.II('>');
					}
					else
					 {
						if (aj == 3 && k[ab] == 'a' && k[ab + 1] == 'm' && k[ab + 2] == 'p')
						 {
							ad.II('&');
						}
						else
						 {
							if (aj == 4 && k[ab] == 'a' && k[ab + 1] == 'p' && k[ab + 2] == 'o' && k[ab + 3] == 's')
							 {
								ad.II('\'');
							}
							else
							 {
								if (aj == 4 && k[ab] == 'q' && k[ab + 1] == 'u' && k[ab + 2] == 'o' && k[ab + 3] == 't')
								 {
									ad.II('"');
								}
								else
								 {
									// Any exception from the numeric parse is swallowed, so
									// malformed character references fall back to being kept
									// literally.
									if (aj > 0 && k[ab] == '#')
									 {
										try
										 {
											if (k[ab + 1] == 'x')
											 {
												ad.II((Char) StringUtil.Dx(k.ToString(ab + 2, ac - (ab + 2))));
											}
											else
											 {
												ad.II((Char) Int32.Parse(k.ToString(ab + 1, ac - (ab + 1))));
											}
											
										}
										catch (System.Exception)
										 {
										}
									}
									 
								}
								
							}
							
						}
						
					}
					
				}
				
			}
		}
		/// <summary>
		/// Decoding runs only in DOM mode or parse mode 1; otherwise, or when decoding yields
		/// nothing, the entity is rebuilt literally as '&amp;' + name (+ ';' if that was the
		/// terminator), e.g. "&amp;amp;" stays "&amp;amp;". The listener may then rewrite the
		/// result through NotifyEntity.
		/// </summary>
		private String ResolveEntity(Char k)
		{
			 {
				TextAccumulator ab;
				ab = new TextAccumulator(16);
				if (this.collectDom || parseMode == 1)
				 {
					DecodeEntityReference(TextBuffer, entityStart, entityEnd, ab);
				}
				 
				if (ab.j() == 0)
				 {
					String ac;
					ac = this.GetBufferSlice(entityStart, entityEnd);
					// The error message names the character just before the entity name, which is
					// the '&'.
					if (!IsLenient() && StringUtil.Dz(ac))
						throw new PgpException(204, "Unescaped character " + TextBuffer[entityStart - 1] + " in the XML");
					ab.II('&');
					ab.II(ac);
					if (k == ';')
					 {
						ab.II(k);
					}
					 
				}
				 
				if (!this.disableEvalEntityEvent)
				 {
					String ad;
					ad = this.GetBufferSlice(entityStart, entityEnd);
					NotifyEntity(ad, ab);
				}
				 
				return ab.r();
			}
		}
		/// <summary>
		/// The name is interned through nameTable. In strict mode it is also handed to
		/// namespaceScopes and openElements, which EndElement consults to detect unbalanced tags.
		/// </summary>
		private void StoreElementName()
		{
			 {
				this.elementName = nameTable.Y(TextBuffer, nameStart, nameEnd);
				nameStart = position;
				attributeName = "";
				if (strictMode)
				 {
					namespaceScopes.G();
					openElements.y(this.elementName);
				}
				 
			}
		}
		private void StoreAttributeName()
		{
			 {
				attributeName = nameTable.Y(TextBuffer, nameStart, nameEnd);
				nameStart = position;
			}
		}
		/// <summary>
		/// In strict mode an attribute starting with "xmlns" declares a namespace: the prefix is
		/// the text after the colon ("xmlns:p" gives "p", bare "xmlns" gives ""). Attributes
		/// already collected whose b() equals that prefix get the URI through G. Any other
		/// attribute is added with a qualified name, or with its plain name when prefix resolution
		/// throws.
		/// </summary>
		private void CompleteAttribute()
		{
			 {
				if (strictMode && attributeName.StartsWith("xmlns"))
				 {
					String k;
					k = "";
					int ab;
					ab = attributeName.IndexOf(":");
					if (ab > 0)
						k = StringUtil.L(attributeName, ab + 1);
					String ac;
					ac = this.GetNameText();
					NamespaceDeclaration ad;
					ad = new NamespaceDeclaration(ac, k);
					if (trackNamespaces)
					 {
						namespaceList.Add(ad);
					}
					 
					namespaceScopes.s(ad);
					int aj;
					for (aj = 0; aj < attributeList.r(); aj++)
					 {
						AttributeInfo ak;
						ak = (AttributeInfo) attributeList.W(aj);
						if (ak != null && k.Equals(ak.b()))
							ak.G(ac);
					}
					
					NotifyNamespace(k, ac);
				}
				else
				  {
					if (useAttributeHook)
					 {
						NotifyAttributeHook(attributeName, GetCurrentText());
					}
					else
					 {
						QualifiedName am;
						try
						 {
							am = ParseAttributeName(attributeName);
						}
						catch (PgpException)
						 {
							am = new QualifiedName(attributeName);
						}
						
						AddAttribute(am.L, am.A, am.k, GetCurrentText());
					}
					
				}
				
				// Clearing these keeps the next attribute from inheriting this one's name or
				// entity accumulator.
				attributeName = "";
				nameStart = position;
				attributeHasEntities = false;
			}
		}
		/// <summary>
		/// A self-closing tag is reported as a start immediately followed by an end, with the flag
		/// marking both as empty.
		/// </summary>
		private void HandleEmptyElement()
		{
			 {
				StartElement(true);
				EndElement(true);
			}
		}
		/// <summary>
		/// A 6-letter SCRIPT name turns on script mode, in which ParseTo treats other start tags as
		/// text. Without DOM or strict mode, only a name (prefix-stripped unless
		/// keepElementPrefixes) is reported. Otherwise a qualified name is built and, in DOM mode,
		/// a node is linked under the current node, becoming the root when it has no parent.
		/// </summary>
		private void StartElement(bool k)
		{
			 {
				if (elementName.Length == 6 && StringUtil.G("SCRIPT", elementName))
				 {
					inScript = true;
				}
				 
				QualifiedName ab;
				if (!this.collectDom && !strictMode)
				 {
					NotifyStartElement("", keepElementPrefixes ? elementName : StripPrefix(elementName), elementName, k);
				}
				else
				  {
					if (strictMode)
					 {
						ab = GetQualifiedName(elementName, true);
					}
					else
					 {
						ab = new QualifiedName(keepElementPrefixes ? elementName : StripPrefix(elementName));
					}
					
					NotifyStartElement(ab.A, ab.L, elementName, k);
					if (this.collectDom)
					 {
						currentNode = new ElementNode(currentNode, ab, attributeList, namespaceList, elementOffset, position);
						if (currentNode.e() == null)
							rootNode = currentNode;
						 else 
							currentNode.e().j(currentNode);
						// A lookup that failed before this node existed is forgotten, so the same
						// path is resolved again against the grown tree.
						if (lastPathResult == null && lastPath != null && lastPath.Length > 0)
							lastPath = "";
					}
					 
				}
				
				rawStart = rawEnd;
			}
		}
		/// <summary>
		/// Pending text is flushed before the end is reported, so it lands in the element being
		/// closed. An empty element reuses elementName; an end tag takes its name from the buffer.
		/// </summary>
		private void EndElement(bool k)
		{
			FlushText(0);
			String ab;
			if (k)
				ab = elementName;
			else
				ab = nameTable.Y(TextBuffer, nameStart, nameEnd);
			if (inScript && StringUtil.G(ab, "SCRIPT"))
			 {
				inScript = false;
			}
			 
			QualifiedName ac;
			if (!this.collectDom && !strictMode)
			 {
				NotifyEndElement("", keepElementPrefixes ? ab : StripPrefix(ab), ab, k);
			}
			else
			  {
				if (strictMode)
				 {
					ac = GetQualifiedName(ab, false);
				}
				else
				 {
					ac = new QualifiedName(keepElementPrefixes ? ab : StripPrefix(ab));
				}
				
				if (this.collectDom && currentNode != null)
				 {
					currentNode.ajq = position;
					if (k)
					 {
						currentNode.B = currentNode.R;
					}
					else
					 {
						// For an end tag, B becomes the offset of its '<', so R..B covers the
						// element's content; for an empty element the span is empty.
						currentNode.B = elementOffset;
					}
					
					// With preserveWhitespace, an element whose x() is empty and whose content is
					// all whitespace gets that slice passed to n.
					if (this.preserveWhitespace && currentNode.x().Length == 0)
					 {
						if (currentNode.B > currentNode.R)
						 {
							Boolean ad;
							ad = true;
							int aj;
							for (aj = currentNode.R; ad && aj < currentNode.B; aj++)
							 {
								if ((charClasses[TextBuffer[aj]] & 0x01) == 0)
									ad = false;
							}
							
							String ak;
							ak = GetSliceText(currentNode.R, currentNode.B);
							if (ad)
								currentNode.n(ak);
						}
						 
					}
					 
				}
				 
				ElementNode am;
				// The parent is captured before notifying so that the current node can step back
				// to it afterwards.
				am = currentNode == null ? null : currentNode.e();
				NotifyEndElement(ac.A, ac.L, ab, k);
				if (this.collectDom && am != null)
					currentNode = am;
				if (strictMode)
				 {
					// In strict mode the end name must match the innermost open element, else 201
					// is thrown; then the declarations from x() get end-namespace notifications
					// and the scope is closed with h().
					if (openElements.j() || !ab.Equals(openElements.m()))
					 {
						throw new PgpException(201, "Unbalanced element tag: " + ab);
					}
					 
					openElements.n(openElements.r() - 1);
					System.Collections.Generic.List<NamespaceDeclaration> aq;
					aq = namespaceScopes.x();
					if (aq != null)
					 {
						NamespaceDeclaration at;
						at = null;
						int index;
						for (index = 0; index < aq.Count; index++)
						 {
							at = aq[index];
							NotifyEndNamespace(at.o());
						}
						
					}
					 
					namespaceScopes.h();
				}
				 
			}
			
			nameStart = position;
			rawStart = rawEnd;
		}
		/// <summary>
		/// The comment body was marked by nameStart..nameEnd in states 19 and 31, excluding
		/// "&lt;!--" and "--&gt;".
		/// </summary>
		private void HandleComment()
		{
			 {
				FlushText(0);
				NotifyComment(this.GetNameText());
				rawStart = rawEnd;
			}
		}
		/// <summary>
		/// The declaration body lies between "&lt;?" and "?&gt;". Text after its first space is
		/// scanned with the attribute regex; each pair is recorded as an attribute and an
		/// "encoding" pair also sets documentEncoding. The attributes exist only during the
		/// NotifyXmlDeclaration call and are cleared afterwards unless the attribute hook is used.
		/// </summary>
		private void HandleXmlDeclaration()
		{
			 {
				FlushText(0);
				String k;
				if (nameStart < nameEnd)
						k = this.GetBufferSlice(nameStart, nameEnd);
				else
						k = "";
				int ab;
				ab = k.IndexOf(" ");
				if (ab > - 1)
				 {
					String ac;
					ac = StringUtil.L(k, ab + 1);
					XmlDeclaration ad;
					ad = attributePattern.r(ac);
					if (ad.IF())
					 {
						do
						 {
							String aj;
							aj = ad.W(1);
							String ak;
							ak = ad.W(3);
							if (StringUtil.G(aj, "encoding"))
							 {
								documentEncoding = ak;
							}
							 
							if (useAttributeHook)
							 {
								NotifyAttributeHook(aj, ak);
							}
							else
							 {
								attributeList.Add(new AttributeInfo(aj, "", "", ak));
							}
							
						}
						while (ad.IJ());
					}
					 
				}
				 
				NotifyXmlDeclaration(k);
				if (!useAttributeHook)
					attributeList.Clear();
				rawStart = rawEnd;
				nameStart = position;
			}
		}
		private void HandleDocType()
		{
			 {
				FlushText(0);
				NotifyDocType(this.GetNameText());
				rawStart = rawEnd;
			}
		}
		/// <summary>
		/// The name is the text between "&lt;![" and '[' (e.g. "CDATA") and the value is the body
		/// before "]]&gt;"; a section closed by "]&gt;" with no '[' has an empty value. Only CDATA
		/// bodies are appended to the DOM node.
		/// </summary>
		private void HandleCData()
		{
			 {
				String k;
				k = this.GetNameText();
				String ab;
				ab = "";
				if (valueEnd > valueStart)
					ab = GetValueText();
				NotifyCData(k.Trim(), ab);
				if (this.collectDom && k.Equals("CDATA") && currentNode != null)
				 {
					currentNode.D += ab;
				}
				 
				rawStart = rawEnd;
				valueStart = position;
				nameStart = position;
			}
		}
		/// <summary>
		/// Start tags build a name and push it. End tags peek: if the top entry's S matches, it is
		/// popped and reused; otherwise a fresh name is built and the stack is left alone. An empty
		/// stack makes Stack.Peek throw InvalidOperationException, which becomes error 201.
		/// </summary>
		private QualifiedName GetQualifiedName(String k, bool ab)
		{
			 {
				QualifiedName ac;
				ac = null;
				if (ab)
				 {
					ac = BuildQualifiedName(k);
					qualifiedNames.Push(ac);
				}
				else
				 {
					try
					 {
						ac = qualifiedNames.Peek();
					}
					catch (System.Exception)
					 {
						throw new PgpException(201, "Unbalanced element tag: " + k);
					}
					
					if (ac.S.Equals(k))
					 {
						qualifiedNames.Pop();
					}
					else
					 {
						ac = BuildQualifiedName(k);
					}
					
				}
				
				return ac;
			}
		}
		/// <summary>
		/// The name is split at its first colon, and a colon at index 0 counts as no prefix. The
		/// prefix, even an empty one, is looked up in the namespace scopes.
		/// </summary>
		private QualifiedName BuildQualifiedName(String k)
		{
			 {
				int ab;
				ab = k.IndexOf(':');
				String ac;
				String ad;
				if (ab > 0)
				 {
					ac = StringUtil.L(k, ab + 1);
					ad = StringUtil.q(k, 0, ab);
				}
				else
				 {
					ac = k;
					ad = "";
				}
				
				String aj;
				aj = LookupElementNamespace(ad);
				return new QualifiedName(ad, ac, aj, k);
			}
		}
		/// <summary>
		/// An unknown prefix throws 202 unless bad element prefixes are ignored, in which case it
		/// is reported through FireError and the namespace is "".
		/// </summary>
		private String LookupElementNamespace(String k)
		{
			 {
				NamespaceDeclaration ab;
				ab = namespaceScopes.r(k);
				if (ab == null)
				 {
					String ac;
					ac = "Unknown element prefix (can't find namespace).";
					if (!IgnoreBadElementPrefixesEnabled())
						throw new PgpException(202, ac);
					FireError(202, ac);
					return "";
				}
				 
				return ab.o();
			}
		}
		/// <summary>
		/// Unlike element prefixes, an empty or null attribute prefix resolves to "" without a
		/// scope lookup; an unknown prefix throws 203 unless ignored.
		/// </summary>
		private String LookupAttributeNamespace(String k)
		{
			 {
				if (k == null || k.Length == 0)
				 {
					return "";
				}
				 
				NamespaceDeclaration ab;
				ab = namespaceScopes.r(k);
				if (ab == null)
				 {
					String ac;
					ac = "Unknown attribute prefix (can't find namespace).";
					if (!IgnoreBadAttributePrefixesEnabled())
						throw new PgpException(203, ac);
					FireError(203, ac);
					return "";
				}
				 
				return ab.o();
			}
		}
		private String StripPrefix(String k)
		{
			 {
				int ab;
				ab = k.IndexOf(':');
				if (ab > 0)
				 {
					return StringUtil.L(k, ab + 1);
				}
				 
				return k;
			}
		}
		/// <summary>
		/// Trims the buffer front when caching is off. In state 0, if the pending text starts
		/// before rawStart, only the text before valueStart is removed, so that text survives.
		/// Every offset is then shifted down by rawStart, clamping at 0; e.g. valueStart 3 and
		/// rawStart 10 remove 3 characters, and all offsets drop by 3.
		/// </summary>
		private void DiscardConsumedText()
		{
			 {
				int k;
				if (state == 0 && valueStart < rawStart)
				 {
					TextBuffer.Remove(0, valueStart);
					rawStart = valueStart;
					discardedCount += valueStart;
				}
				else
				  {
					if (rawStart > 0)
					 {
						k = rawStart < TextBuffer.Length ? rawStart : TextBuffer.Length;
						TextBuffer.Remove(0, k);
						discardedCount += k;
					}
					
				}
				
				if (rawStart > 0)
				 {
					nameStart = nameStart < rawStart ? 0 : nameStart - rawStart;
					nameEnd = nameEnd < rawStart ? 0 : nameEnd - rawStart;
					valueStart = valueStart < rawStart ? 0 : valueStart - rawStart;
					valueEnd = valueEnd < rawStart ? 0 : valueEnd - rawStart;
					rawEnd = rawEnd < rawStart ? 0 : rawEnd - rawStart;
					position = position < rawStart ? 0 : position - rawStart;
					elementOffset = elementOffset < rawStart ? 0 : elementOffset - rawStart;
					entityStart = entityStart < rawStart ? 0 : entityStart - rawStart;
					entityEnd = entityEnd < rawStart ? 0 : entityEnd - rawStart;
					rawStart = 0;
				}
				 
			}
		}
		private QualifiedName ParseAttributeName(String k)
		{
			 {
				String ab;
				ab = k;
				String ac;
				ac = "";
				String ad;
				ad = "";
				int aj;
				aj = k.IndexOf(':');
				if (aj > 0)
				 {
					ad = StringUtil.q(k, 0, aj);
					if (ad.Equals("xml"))
					{
						ac = "http://www.w3.org/XML/1998/namespace";
					}
					 
					ab = StringUtil.L(k, aj + 1);
				}
				 
				ac = LookupAttributeNamespace(ad);
				return new QualifiedName(ad, ab, ac, k);
			}
		}
		/// <summary>
		/// Parses up to k and then, when checkPendingException is set, calls r().
		/// </summary>
		private void Advance(int k)
		{
			 {
				ParseTo(k);
				if (checkPendingException)
					r();
			}
		}
		/// <summary>
		/// Resumable state machine: it reads one character per pass and dispatches on state until
		/// position reaches k, returning mid-construct when input runs out. reprocessChar feeds the
		/// same character to the new state without reading another, and position-- has the same
		/// effect across a normal read.
		/// </summary>
		private void ParseTo(int k)
		{
			Char ab = '\0';
			String text;
			bool reprocessChar = false;
			while (true)
			{
				if (!reprocessChar)
				 {
					if (position == k)
						return ;
					ab = TextBuffer[position];
					position++;
				}
				 
				reprocessChar = false;
				switch (state)
				 {
					// Skips whitespace after a tag; at the next '<', or at any non-space when
					// whitespace is not preserved, the run is reported as raw text, and the
					// character is then handled as ordinary text.
					case 8:
						{
						while ((charClasses[ab] & 0x01) != 0)
						 {
							if (position == k)
								return ;
							ab = TextBuffer[position++];
						}
						
						if (ab == '<' || !this.preserveWhitespace)
						 {
							rawEnd = position - 1;
							valueEnd = position - 1;
							nameStart = position - 1;
							FlushText(1);
						}
						 
						state = 0;
						reprocessChar = true;
						continue;
						}
					// Character data: '&' starts an entity unless entities are skipped, '<'
					// flushes text and enters tag parsing with a fresh attribute list, and a
					// newline flushes in mode 3 so text is delivered line by line.
					case 0:
						{
						while (true)
						 {
							if (ab == '&' && !skipEntities)
							 {
								valueEnd = position - 1;
								entityStart = position;
								state = 14;
								break;
							}
							 
							if (ab == '<')
							 {
								rawEnd = position - 1;
								valueEnd = position - 1;
								nameStart = position;
								FlushText(2);
								state = 2;
								if (!useAttributeHook)
									attributeList = new PacketList();
								break;
							}
							 
							if (ab == '\n' && emitLineText)
							 {
								rawEnd = position;
								valueEnd = position;
								FlushText(3);
							}
							 
							if (position == k)
								return ;
							ab = TextBuffer[position++];
						}
						
						continue;
						}
					// Consumes name characters and '#' of a text entity; the first other character
					// ends it, the text before the '&' is flushed and the resolved entity is
					// emitted.
					case 14:
						{
						while (state == 14)
						 {
							if ((charClasses[ab] & 0x04) != 0 || ab == '#')
							 {
								if (position == k)
									return ;
								ab = TextBuffer[position++];
								continue;
							}
							 
							rawEnd = position;
							entityEnd = position - 1;
							FlushText(0);
							text = ResolveEntity(ab);
							valueEnd = position;
							EmitEntityText(text);
							state = 0;
							// The character that ended the entity name was not a ';', so it is not
							// part of the entity. Stepping position and valueStart back by one
							// lets that character be parsed again as ordinary text, for example
							// the '<' in "&amp<b>".
							if (ab != ';')
							 {
								valueStart--;
								position--;
							}
							 
						}
						 
						continue;
						}
					// Entity inside an unquoted value: the literal run before it and the resolved
					// text are appended to attributeValue, and parsing returns to the unquoted
					// value state. A ';' terminator is consumed; any other terminator is read
					// again.
					case 15:
						{
						while (state == 15)
						 {
							if ((charClasses[ab] & 0x04) != 0 || ab == '#')
							 {
								if (position == k)
									return ;
								ab = TextBuffer[position++];
								continue;
							}
							 
							rawEnd = position;
							entityEnd = position - 1;
							text = ResolveEntity(ab);
							if (nameEnd > nameStart)
								attributeValue.II(this.GetBufferSlice(nameStart, nameEnd));
							attributeValue.II(text);
							nameStart = entityEnd;
							state = 7;
							if (ac_IsNotSemicolon(ab))
								position--;
							else
								nameStart = position;
						}
						 
						continue;
						}
					// Same as the unquoted case, for values in single quotes (returns to state
					// 11).
					case 16:
						{
						while (state == 16)
						 {
							if ((charClasses[ab] & 0x04) != 0 || ab == '#')
							 {
								if (position == k)
									return ;
								ab = TextBuffer[position++];
								continue;
							}
							 
							rawEnd = position;
							entityEnd = position - 1;
							text = ResolveEntity(ab);
							attributeValue.II(this.GetBufferSlice(nameStart, nameEnd));
							attributeValue.II(text);
							nameEnd = entityEnd;
							nameStart = entityEnd;
							state = 11;
							if (ac_IsNotSemicolon(ab))
								position--;
							else
								nameStart = position;
						}
						 
						continue;
						}
					// Same again, for values in double quotes (returns to state 12).
					case 17:
						{
						while (state == 17)
						 {
							if ((charClasses[ab] & 0x04) != 0 || ab == '#')
							 {
								if (position == k)
									return ;
								ab = TextBuffer[position++];
								continue;
							}
							 
							rawEnd = position;
							entityEnd = position - 1;
							text = ResolveEntity(ab);
							attributeValue.II(this.GetBufferSlice(nameStart, nameEnd));
							attributeValue.II(text);
							nameEnd = entityEnd;
							nameStart = entityEnd;
							state = 12;
							if (ac_IsNotSemicolon(ab))
								position--;
							else
								nameStart = position;
						}
						 
						continue;
						}
					// Inside "<?...": runs until a '>' directly preceded by '?', so a lone '>'
					// inside the declaration does not end it.
					case 21:
						{
						while (state == 21)
						 {
							if (ab == '>' && TextBuffer[position - 2] == '?')
							 {
								rawEnd = position;
								nameEnd = position - 2;
								HandleXmlDeclaration();
								state = 8;
								break;
							}
							 
							if (position == k)
								return ;
							ab = TextBuffer[position++];
						}
						 
						continue;
						}
					// After "<!-": a second '-' opens a comment body; anything else is parsed as a
					// doctype-like declaration.
					case 19:
						{
						if (ab == '-')
						 {
							nameStart = position;
							state = 20;
						}
						else
						 {
							state = 23;
						}
						
						continue;
						}
					// Comment body: a '-' moves to state 30 and a second consecutive '-' to state
					// 31; a single dash returns here.
					case 20:
						{
						while (state == 20)
						 {
							if (ab == '-')
							 {
								state = 30;
								break;
							}
							 
							if (position == k)
								return ;
							ab = TextBuffer[position++];
						}
						 
						continue;
						}
					case 30:
						{
						if (ab == '-')
						 {
							state = 31;
						}
						else
						 {
							state = 20;
						}
						
						continue;
						}
					// After "--": normally only '>' may follow, else 204 is thrown. With
					// htmlComments on, another '-' goes back to state 19, and whitespace closes
					// the comment when the two characters before it are "--".
					case 31:
						{
						if (htmlComments)
						 {
							if (ab == '-')
							 {
								state = 19;
								continue;
							}
							 
							if (char.IsWhiteSpace(ab))
							 {
								if (TextBuffer[position - 3] == '-' && TextBuffer[position - 2] == '-')
								 {
									rawEnd = position;
									nameEnd = position - 3;
									HandleComment();
								}
								 
								continue;
							}
							 
						}
						 
						if (ab != '>')
						 {
							throw new PgpException(204, "Invalid XML: extra characters in comment declaration.");
						}
						 
						rawEnd = position;
						// Subtracting 3 leaves "-->" out of the comment text, e.g. "<!--hi-->"
						// gives "hi".
						nameEnd = position - 3;
						HandleComment();
						valueStart = position;
						state = 8;
						continue;
						}
					// After "<![": '[' marks the start of the body (state 24) and ends the section
					// name; "]>" closes a section that has no body.
					case 25:
						{
						while (state == 25)
						 {
							if (ab == '[')
							 {
								state = 24;
								valueStart = position;
								nameEnd = position - 1;
								break;
							}
							 
							if (ab == '>' && TextBuffer[position - 2] == ']')
							 {
								rawEnd = position;
								nameEnd = position - 2;
								HandleCData();
								state = 0;
								break;
							}
							 
							if (position == k)
								return ;
							ab = TextBuffer[position++];
						}
						 
						continue;
						}
					// CDATA body: only "]]>" ends it, so a lone ']' or '>' stays part of the
					// value.
					case 24:
						{
						while (state == 24)
						 {
							if (ab == '>' && TextBuffer[position - 2] == ']' && TextBuffer[position - 3] == ']')
							 {
								rawEnd = position;
								valueEnd = position - 3;
								HandleCData();
								state = 0;
								break;
							}
							 
							if (position == k)
								return ;
							ab = TextBuffer[position++];
						}
						 
						continue;
						}
					// Dispatch after "<!": '[' starts a section, '-' a comment, an immediate '>'
					// is skipped, and anything else is a doctype.
					case 22:
						{
						if (ab == '[')
						 {
							nameStart = position;
							state = 25;
						}
						else
						 {
							if (ab == '-')
							 {
								state = 19;
							}
							else
							 {
								if (ab == '>')
								 {
									valueStart = position;
									state = 8;
								}
								else
								 {
									state = 23;
								}
								
							}
							
						}
						
						continue;
						}
					// Doctype: '>' ends it unless it is inside quotes (states 26, 27) or a
					// bracketed internal subset (state 28), each of which returns here at its
					// closing character.
					case 23:
						{
						while (state == 23)
						 {
							if (ab == '>')
							 {
								rawEnd = position;
								nameEnd = position - 1;
								HandleDocType();
								state = 8;
							}
							else
							 {
								if (ab == '[')
								 {
									state = 28;
								}
								else
								 {
									if (ab == '"')
									 {
										state = 27;
									}
									else
									 {
										if (ab == '\'')
										 {
											state = 26;
										}
										else
										 {
											if (position == k)
												return ;
											ab = TextBuffer[position++];
										}
										
									}
									
								}
								
							}
							
						}
						 
						continue;
						}
					case 28:
						{
						while (state == 28)
						 {
							if (ab == ']')
							 {
								state = 23;
							}
							else
							 {
								if (position == k)
									return ;
								ab = TextBuffer[position++];
							}
							
						}
						 
						continue;
						}
					case 26:
						{
						while (state == 26)
						 {
							if (ab == '\'')
							 {
								state = 23;
							}
							else
							 {
								if (position == k)
									return ;
								ab = TextBuffer[position++];
							}
							
						}
						 
						continue;
						}
					case 27:
						{
						while (state == 27)
						 {
							if (ab == '"')
							 {
								state = 23;
							}
							else
							 {
								if (position == k)
									return ;
								ab = TextBuffer[position++];
							}
							
						}
						 
						continue;
						}
					// Just after '<': a character that cannot start a name, other than '/', '?' or
					// '!', makes the '<' plain text, e.g. "a < b". valueStart goes back to include
					// the '<' and the character is read again; in strict, non-lenient mode with
					// validateLessThanSign this throws instead.
					case 2:
						{
						elementOffset = position - 2;
						if ((charClasses[ab] & 0x02) == 0 && ab != '/' && ab != '?' && ab != '!')
						 {
							valueStart = position - 2;
							state = 0;
							position--;
							if (!IsLenient() && this.validateLessThanSign && TextBuffer[position - 1] == '<')
								throw new PgpException(204, "Unescaped character < in the XML");
							continue;
						}
						 
						state = 1;
						reprocessChar = true;
						continue;
						}
					// Reads the tag name, then looks at the first non-name character: '!' and '?'
					// open declarations, '/' straight after '<' opens an end tag, and in script
					// mode any other tag is put back as text.
					case 1:
						{
						while ((charClasses[ab] & 0x04) != 0)
						 {
							if (position == k)
								return ;
							ab = TextBuffer[position++];
						}
						
						rawEnd = position;
						if (ab == '!')
						 {
							nameStart = position;
							FlushText(0);
							state = 22;
							continue;
						}
						 
						if (ab == '?')
						 {
							nameStart = position;
							FlushText(0);
							state = 21;
							continue;
						}
						 
						if (ab == '/' && TextBuffer[position - 2] == '<')
						 {
							state = 13;
							nameStart = position;
							continue;
						}
						 
						if (inScript)
						 {
							valueStart--;
							state = 0;
							position--;
							continue;
						}
						 
						nameEnd = position - 1;
						StoreElementName();
						if (ab == '>')
						 {
							valueStart = position;
							// A '/' just before '>' marks a self-closing tag, e.g. "<br/>",
							// although that form normally reaches state 3 because '/' ends the
							// name.
							if (TextBuffer[position - 2] == '/')
								HandleEmptyElement();
							else
								StartElement(false);
							state = 8;
						}
						else
						 {
							state = 3;
						}
						
						continue;
						}
					// Between attributes: whitespace and '/' are skipped; '>' closes the start tag
					// (empty if preceded by '/'), and any other character begins an attribute
					// name, which must be a name-start character unless lenient.
					case 3:
						{
						while ((charClasses[ab] & 0x01) != 0 || ab == '/')
						 {
							valueStart = position;
							if (position == k)
								return ;
							ab = TextBuffer[position++];
						}
						
						if (ab == '>')
						 {
							rawEnd = position;
							valueStart = position;
							if (TextBuffer[position - 2] == '/')
								HandleEmptyElement();
							else
								StartElement(false);
							state = 8;
						}
						else
						 {
							if (!IsLenient() && (charClasses[ab] & 0x02) == 0)
								throw new PgpException(204, "Invalid character " + ab + " used as the Attribute Name");
							nameStart = position - 1;
							state = 4;
						}
						
						continue;
						}
					// Attribute name: runs to whitespace, '>', '=' or '/'. A name with no '='
					// (e.g. "<input checked>") is completed at once, using the empty slice at
					// nameStart as its value.
					case 4:
						{
						while ((charClasses[ab] & 0x01) == 0 && ab != '>' && ab != '=' && ab != '/')
						 {
							if (!IsLenient() && (charClasses[ab] & 0x04) == 0)
								throw new PgpException(204, "Invalid character " + ab + " used as the Attribute Name");
							if (position == k)
								return ;
							ab = TextBuffer[position++];
						}
						
						bool isSpace = (charClasses[ab] & 0x01) != 0;
						nameEnd = position - 1;
						StoreAttributeName();
						if (isSpace)
						 {
							state = 5;
							nameStart = position;
						}
						else
						 {
							if (ab == '=')
							 {
								state = 6;
							}
							else
							 {
								nameEnd = position - 1;
								CompleteAttribute();
								if (ab == '>')
								 {
									valueStart = position;
									if (TextBuffer[position - 2] == '/')
										HandleEmptyElement();
									else
										StartElement(false);
									state = 8;
								}
								else
								 {
									state = 5;
								}
								
							}
							
						}
						
						continue;
						}
					// Whitespace after an attribute name: '=' means a value follows; anything else
					// completes the attribute with no value, and a new name starts at that
					// character.
					case 5:
						{
						while ((charClasses[ab] & 0x01) != 0)
						 {
							if (position == k)
								return ;
							ab = TextBuffer[position++];
						}
						
						nameStart = position - 1;
						if (ab == '>')
						 {
							rawEnd = position;
							nameEnd = position - 1;
							CompleteAttribute();
							if (TextBuffer[position - 2] == '/')
								HandleEmptyElement();
							else
								StartElement(false);
							state = 8;
						}
						else
						 {
							if (ab == '=')
							 {
								state = 6;
							}
							else
							 {
								nameEnd = position - 1;
								CompleteAttribute();
								nameStart = position - 1;
								state = 4;
							}
							
						}
						
						continue;
						}
					// After '=': a quote opens a quoted value, '&' opens an entity-leading
					// unquoted value, and any other character starts an unquoted value. A '>'
					// right after '=' is rejected in strict mode and otherwise completes the
					// attribute.
					case 6:
						{
						while ((charClasses[ab] & 0x01) != 0)
						 {
							if (position == k)
								return ;
							ab = TextBuffer[position++];
						}
						
						if (ab == '>')
						 {
							if (strictMode)
							 {
								throw new PgpException(204, "Invalid XML markup.");
							}
							 
							rawEnd = position;
							nameEnd = position - 1;
							CompleteAttribute();
							if (TextBuffer[position - 2] == '/')
								HandleEmptyElement();
							else
								StartElement(false);
							state = 8;
						}
						else
						 {
							if (ab == '\'')
							 {
								state = 11;
								nameStart = position;
							}
							else
							 {
								if (ab == '"')
								 {
									state = 12;
									nameStart = position;
								}
								else
								 {
									if (ab == '&')
									 {
										state = 15;
										entityStart = position;
										attributeHasEntities = true;
										attributeValue.t(0);
									}
									else
									 {
										nameStart = position - 1;
										state = 7;
									}
									
								}
								
							}
							
						}
						
						continue;
						}
					// Unquoted value: ends at whitespace or '>'; on "/>" the slash is excluded, so
					// "<a x=1/>" gives the value "1" and a self-closing element.
					case 7:
						{
						while (ab != '&' && (charClasses[ab] & 0x01) == 0 && ab != '>')
						 {
							if (position == k)
								return ;
							ab = TextBuffer[position++];
						}
						
						if (ab == '&')
						 {
							if (!attributeHasEntities)
							 {
								attributeHasEntities = true;
								attributeValue.t(0);
							}
							 
							nameEnd = position - 1;
							state = 15;
							entityStart = position;
							continue;
						}
						 
						bool closesTag = ab == '>';
						nameEnd = position - 1;
						bool selfClosing = TextBuffer[position - 2] == '/';
						if (closesTag && selfClosing)
						 {
							nameEnd = position - 2;
						}
						 
						rawEnd = position;
						CompleteAttribute();
						if (closesTag)
						 {
							valueStart = position;
							if (selfClosing)
								HandleEmptyElement();
							else
								StartElement(false);
							state = 8;
						}
						else
						 {
							state = 3;
						}
						
						continue;
						}
					// Single-quoted value: runs to the closing quote, and '&' (unless entities are
					// skipped) switches to entity state 16 after marking the literal run before
					// it.
					case 11:
						{
						while (!(ab == '&' && !skipEntities) && ab != '\'')
						 {
							if (position == k)
								return ;
							ab = TextBuffer[position++];
						}
						
						if (ab == '\'')
						 {
							nameEnd = position - 1;
							CompleteAttribute();
							state = 3;
						}
						else
						 {
							if (!attributeHasEntities)
							 {
								attributeHasEntities = true;
								attributeValue.t(0);
							}
							 
							nameEnd = position - 1;
							entityStart = position;
							state = 16;
						}
						
						continue;
						}
					case 12:
						{
						while (!(ab == '&' && !skipEntities) && ab != '"')
						 {
							if (position == k)
								return ;
							ab = TextBuffer[position++];
						}
						
						if (ab == '"')
						 {
							nameEnd = position - 1;
							CompleteAttribute();
							state = 3;
						}
						else
						 {
							if (!attributeHasEntities)
							 {
								attributeHasEntities = true;
								attributeValue.t(0);
							}
							 
							nameEnd = position - 1;
							entityStart = position;
							state = 17;
						}
						
						continue;
						}
					// End tag name after "</": a character that cannot start a name puts the "</"
					// back as text; otherwise name characters are consumed and the terminator is
					// read again in state 29.
					case 13:
						{
						if (TextBuffer[position - 2] == '/' && (charClasses[ab] & 0x02) == 0)
						 {
							valueStart--;
							state = 0;
							position--;
							continue;
						}
						 
						while ((charClasses[ab] & 0x04) != 0)
						 {
							if (position == k)
								return ;
							ab = TextBuffer[position++];
						}
						
						state = 29;
						nameEnd = position - 1;
						reprocessChar = true;
						continue;
						}
					// Whitespace after the end tag name is skipped; the first other character ends
					// the element. If it is not '>', state 18 discards up to the next '>', or
					// throws in strict mode.
					case 29:
						{
						if ((charClasses[ab] & 0x01) == 0)
						 {
							rawEnd = position;
							EndElement(false);
							state = ab != '>' ? 18 : 8;
						}
						 
						continue;
						}
					case 18:
						{
						if (strictMode)
						 {
							throw new PgpException(204, "Invalid XML markup.");
						}
						 
						if (ab == '>')
						 {
							state = 0;
						}
						 
						continue;
						}
					default:
						{
						continue;
						}
				
				}
			}
			
		}
		private static bool ac_IsNotSemicolon(Char k)
		{
			return k != ';';
		}
		/// <summary>
		/// Copy-on-write for the class table, so per-instance changes never reach CharClassTable.
		/// </summary>
		private void EnsureOwnCharClasses()
		{
			 {
				if (charClasses == CharClassTable)
				 {
					charClasses = new Byte[CharClassTable.Length];
					ArrayUtil.u(CharClassTable, 0, charClasses, 0, CharClassTable.Length);
				}
				 
			}
		}
		public void NotifyText(String k)
		{
			 {
				if (listener != null)
				 {
					listener.IY(k);
				}
				 
			}
		}
		public void NotifyNamespace(String k, String ab)
		{
			 {
				if (listener != null)
				 {
					listener.F(k, ab);
				}
				 
			}
		}
		public void NotifyEndNamespace(String k)
		{
			 {
				if (listener != null)
				 {
					listener.IM(k);
				}
				 
			}
		}
		public void NotifyRawText(String k)
		{
			 {
				if (listener != null)
				 {
					listener.IT(k);
				}
				 
			}
		}
		/// <summary>
		/// The result is passed to the listener in a one-element array so the listener can replace
		/// it; the accumulator is then refilled with whatever the array holds.
		/// </summary>
		public void NotifyEntity(String k, TextAccumulator ab)
		{
			 {
				if (listener != null)
				 {
					String[] ac;
					ac = new String[]{ab.r()};
					listener.k(k, ac);
					ab.t(0);
					ab.II(ac[0]);
				}
				 
			}
		}
		public void NotifyStartElement(String k, String ab, String ac, bool ad)
		{
			 {
				if (listener != null)
				 {
					listener.B(k, ab, ac, ad);
				}
				 
			}
		}
		public void NotifyEndElement(String k, String ab, String ac, bool ad)
		{
			 {
				if (listener != null)
				 {
					listener.X(k, ab, ac, ad);
				}
				 
			}
		}
		public void NotifyAttributeHook(String k, String ab)
		{
			 {
				if (listener != null)
				{
				}
				 
			}
		}
		public void NotifyXmlDeclaration(String k)
		{
			 {
				if (listener != null)
				 {
					listener.Iw(k);
				}
				 
			}
		}
		public void NotifyComment(String k)
		{
			 {
				if (listener != null)
				 {
					listener.IS(k);
				}
				 
			}
		}
		public void NotifyCData(String k, String ab)
		{
			 {
				if (listener != null)
				 {
					listener.p(k, ab);
				}
				 
			}
		}
		public void NotifyDocType(String k)
		{
			 {
				if (listener != null)
				 {
					listener.IR(k);
				}
				 
			}
		}
		public override void FireError(int k, String ab)
		{
			 {
				if (listener != null)
				 {
					listener.FireError(k, ab);
				}
				 
			}
		}
	}
}
