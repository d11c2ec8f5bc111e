/*
 * Converts certificate and key data between several forms: it parses and formats X.500
 * distinguished names and ASN.1 times, turns the key parts held by a ChainCertificate into
 * RSAParameters, DSAParameters or CurveKeyPair values, and writes RSA and DSA keys as XML. It also
 * finds the base64 body of a PEM block and derives keys from passwords to decrypt and encrypt PEM
 * and OpenSSH key payloads. OidNameMap, filled once by the static constructor, links the name
 * parser and the name formatter, which look names up in opposite directions. The Extract methods
 * only choose which key halves to keep and then hand them to the matching Build method. The
 * symmetric helpers pick a cipher from its name before deriving a key, so an unknown name fails
 * before any password work is done.
 */
using System;
using System.IO;
using System.Collections;
using System.Globalization;
using System.Runtime.ConstrainedExecution;
using System.Security.Cryptography;

namespace PgpPackets {
internal sealed partial class CertificateFactory  {
  /// <summary>
  /// Eight single-bit masks, from the most significant bit to the least; KeyUsageNames also has
  /// eight entries, so an index into one array has a partner at the same position in the other.
  /// </summary>
  public static int[] IntBuffer = {128, 64, 32, 16, 8, 4, 2, 1};
  public static string[] KeyUsageNames = {"Digital Signatures","Key Authentication","Key Encryption","Data Encryption","Key Agreement","Certificate Signing","Key Signing","Encryption Only"};
  /// <summary>
  /// The pieces "\\" + 2 and "\\" + 3 become the backreferences \2 and \3, so the END line must
  /// repeat the BEGIN line's dash run and label. Group 9 captures the base64 body that
  /// ExtractPemPayload decodes.
  /// </summary>
  public static string PemPattern = "((-{4,5})[ \\t]?BEGIN ((((?:(.+) )?(PRIVATE|PUBLIC)) KEY)|CERTIFICATE)[ \\t]?\\" +2+ ")(?:[\\r\\n|\\r|\\n]*)((?:.*:(?:[ \\t](?:[^\\\\\\r\\n]*(?:\\\\(?:\\r\\n|\\r|\\n)?)?)*)?(?:\\r\\n|\\r|\\n))*)(?:[\\r\\n|\\r|\\n]*)((?:[a-zA-Z0-9+/]+={0,2}(?:[\\r\\n|\\r|\\n]+))+)(\\" +2+ "[ \\t]?END \\" +3+ "[ \\t]?\\" +2+ ")(?:[\\r\\n|\\r|\\n]*)";
  /// <summary>
  /// Matches a one-line SSH public key: the algorithm name, a space, the base64 key blob, then an
  /// optional space and trailing comment.
  /// </summary>
  public static string DefaultComment = "((ssh-(rsa|dsa|dss|ed25519|ed448))|(ecdsa-sha2-nistp(256|384|521))) ([a-zA-Z0-9+/]+={0,2})(?: (.*))?";
  public static string DecryptErrorText = "Error decoding key: The specified password is not correct.";
  /// <summary>
  /// The matcher built from PemPattern; ExtractPemPayload runs input text through it.
  /// </summary>
  public static PatternMatcher ErrorLog = new PatternMatcher(PemPattern, 6);
  public static PatternMatcher SshKeyRegex = new PatternMatcher(DefaultComment, 6);
  /// <summary>
  /// Maps dotted OID strings to short attribute names. LookupOidName reads it from OID to name, and
  /// FindOidByName scans it from name back to OID.
  /// </summary>
  protected internal static Hashtable OidNameMap = new Hashtable();
  public static int PendingCount = 0;
  /// <summary>
  /// Shared by DecryptWithCipher and DecryptOpenSshKey, so that creating a decryptor and running it
  /// happen one call at a time across threads.
  /// </summary>
  private static Object CipherLock = new Object();

  static CertificateFactory() {
    HashtableHelper.t(OidNameMap, "1.2.840.113549.1.9.1", "E");
    HashtableHelper.t(OidNameMap, "2.5.4.3", "CN");
    HashtableHelper.t(OidNameMap, "2.5.4.6", "C");
    HashtableHelper.t(OidNameMap, "2.5.4.7", "L");
    HashtableHelper.t(OidNameMap, "2.5.4.8", "S");
    HashtableHelper.t(OidNameMap, "2.5.4.9", "STREET");
    HashtableHelper.t(OidNameMap, "2.5.4.10", "O");
    HashtableHelper.t(OidNameMap, "2.5.4.11", "OU");
    HashtableHelper.t(OidNameMap, "2.5.4.12", "T");
    HashtableHelper.t(OidNameMap, "2.5.4.17", "PostalCode");
    HashtableHelper.t(OidNameMap, "2.5.4.20", "Phone");
    HashtableHelper.t(OidNameMap, "2.5.4.4", "SN");
    HashtableHelper.t(OidNameMap, "2.5.4.42", "G");
    HashtableHelper.t(OidNameMap, "2.5.4.43", "I");
    HashtableHelper.t(OidNameMap, "0.9.2342.19200300.100.1.2.25", "DC");
    HashtableHelper.t(OidNameMap, "0.9.2342.19200300.100.1.1", "UID");
    HashtableHelper.t(OidNameMap, "2.5.4.5", "SERIALNUMBER");
  }

  /// <summary>
  /// Tag 24 is the ASN.1 GeneralizedTime tag and is tried against each listed layout, with or
  /// without seconds, fractions and a trailing Z. Any other tag is handled as UTCTime, which
  /// carries only two year digits.
  /// </summary>
  public static DateTime ParseAsn1Time(int tag, string value) {
    if (tag == 24) {
      string[] formats = {"yyyyMMddHH", "yyyyMMddHHmm", "yyyyMMddHHmmss", "yyyyMMddHHmmss.fff", "yyyyMMddHHZ", "yyyyMMddHHmmZ", "yyyyMMddHHmmssZ", "yyyyMMddHHmmss.ffZ", "yyyyMMddHHmmss.fffZ"};
      return DateFormatter.g(value, formats, true);
    }
    else {
      // The number read from the first two characters decides the century. Below 50, "20" is put
      // in front of the text before parsing; from 50 up, the text goes to DateFormatter.q
      // unchanged.
      int year = TextUtil.DD(TextUtil.q(value, 0, 2));
      if (year < 50) value = "20" + value;
      return DateFormatter.q(value);
    }
  }

  /// <summary>
  /// Returns the short name for an OID, or null when the map has no entry; FormatRdnSequence uses
  /// that null to tell known types from unknown ones.
  /// </summary>
  public static String LookupOidName(String oid) {
    return (String) HashtableHelper.b(OidNameMap, oid);
  }

  /// <summary>
  /// With quoted set, the first and last characters are cut off before the check. The result is
  /// true when the value holds a DN special character or has a leading or trailing space.
  /// </summary>
  public static bool IsPlainRdnValue(String value, bool quoted) {
    if (quoted) {
      value = TextUtil.q(value, 1, value.Length - 1);
    }

    return (value.Contains(",") || value.Contains("+") || value.Contains("=") || value.Contains("#") || value.Contains("<") || value.Contains(">") || value.Contains("\"") || value.StartsWith(" ") || value.EndsWith(" "));
  }

  /// <summary>
  /// Parses text such as "CN=Alice, O=Org" with a small state machine. Characters before '=' form
  /// the key, with spaces dropped. Characters after it form the value until a comma outside double
  /// quotes or the end of the text. Each pair becomes its own RelativeName, so a multi-valued RDN
  /// is never produced.
  /// </summary>
  public static DistinguishedName ParseRdnSequence(String text) {
    DistinguishedName name = new DistinguishedName();
    MessageBuilder key = new MessageBuilder();
    MessageBuilder value = new MessageBuilder();
    bool inKey = true;
    bool inQuotes = false;
    bool complete = false;
    for (int n = 0; n < text.Length; n ++) {
      char c = text[n];
      // In key mode spaces are skipped, which removes the space that usually follows a separating
      // comma. Text that ends while still in key mode never completes a pair, so a trailing
      // fragment without '=' is dropped.
      if (inKey) {
        if (c == '=') {
          inKey = false;
        }
        else if (c != ' ') key.II(c);
      }
      else {
        // Inside quotes a comma is kept as part of the value rather than ending the pair; only the
        // next double quote leaves quoted mode.
        if (inQuotes) {
          if (c == '"') {
            // Closing quote, this marks the end of the value.
            inQuotes = false;
            value.II(c);
          }
          else value.II(c);
        }
        else {
          if (c == '"') {
            // Opening quote, beginning of value
            inQuotes = true;
            value.II(c);
          }
          else {
            if (c == ',') {
              inKey = true;
              complete = true;
              // Signal end of key/value pair
            }
            else value.II(c);
          }
        }

        if (n == (text.Length - 1)) complete = true; // The end of the input also ends the pair.
        if (complete) {
          AttributeValue attribute = new AttributeValue();
          String oid = FindOidByName(key.r());
          String valueText = value.r();
          attribute.o.C = oid;
          // Emails, DC and the other OIDs listed in GetStringTagNumber get tag 22 (IA5String); all
          // other attributes get 19 (PrintableString).
          attribute.r.G = GetStringTagNumber(oid);
          // Quotes are removed, and \" is turned back into ", only when the quoted text holds a
          // special character. A value like "\"Alice\"" with nothing special keeps its quotes.
          if (valueText.StartsWith("\"") && valueText.EndsWith("\"") && IsPlainRdnValue(valueText, true)) {
            valueText = TextUtil.q(valueText, 1, valueText.Length - 1);
            if (valueText.Contains("\\\"")) valueText = valueText.Replace("\\\"", "\"");
          }
          attribute.r.s = TextUtil.DG(valueText);

          // OK, set all the info
          RelativeName rdn = new RelativeName();
          rdn.r(attribute);
          name.r(rdn);

          // Setup for next run.
          complete = false;
          key = new MessageBuilder();
          value = new MessageBuilder();
        }
      }
    }

    return name;
  }

  public static String ToDistinguishedName(DistinguishedName name) {
    return FormatRdnSequence(name, false);
  }
  
  /// <summary>
  /// Decodes an encoded name into a DistinguishedName and formats it, so the same rules apply to
  /// parsed and stored names.
  /// </summary>
  public static String ToDistinguishedNameBytes(byte[] encoded, bool rawValues) {
    DistinguishedName name = new DistinguishedName();
    name.j(encoded);
    return FormatRdnSequence(name, rawValues);
  }
  
  /// <summary>
  /// RDNs are joined with ", " and the attributes inside one RDN with a single space. A known OID
  /// is shown by its short name and any other by its dotted form.
  /// </summary>
  public static String FormatRdnSequence(DistinguishedName name, bool rawValues) {
    ObjectList rdns = name.S;
    String result = "";
    for (int n = 0; n < rdns.r(); n ++) {
      RelativeName rdn = (RelativeName) rdns.W(n);
      ObjectList attributes = rdn.S;
      String part = "";
      for (int n2 = 0; n2 < attributes.r(); n2 ++) {
        AttributeValue attribute = (AttributeValue) attributes.W(n2);
        String type = attribute.o.C;
        String text = "";
        bool known = false;
        if (LookupOidName(type) != null) {
          type = LookupOidName(type);
          known = true;
        }
        // Only an unknown type with rawValues set is shown as "#" plus the output of TextUtil.DB
        // on its encoding; known types are always decoded as text.
        if (!known && rawValues) {
          text = "#" + TextUtil.DB(attribute.r.o().O);
        }
        else text = FormatRdnValue(attribute.r);
        // A value holding a comma is wrapped in double quotes so ParseRdnSequence can read it back
        // as a single value.
        if (text.IndexOf(",") >= 0 && !text.StartsWith("\"") && !text.EndsWith("\"")) {
          text = "\"" + text + "\"";
        }
        part = part + (part.Length > 0 ? " " : "") + type + "=" + text;
      }
      result = result + (result.Length > 0 ? ", " : "") + part;
    }

    return result;
  }

  /// <summary>
  /// Tag 30 (BMPString) is decoded as UTF-16BE and tag 12 (UTF8String) by TextUtil.DK; every other
  /// string tag goes through TextUtil.DS.
  /// </summary>
  private static String FormatRdnValue(Asn1Object value) {
    if (value.G == 30) return TextUtil.b(value.s, "UTF-16BE");
    else if (value.G == 12) return TextUtil.DK(value.s);
    else {
      return TextUtil.DS(value.s);
    }
  }

  /// <summary>
  /// Scans every OidNameMap entry, comparing name with each short name through TextUtil.G. If
  /// nothing matches, the input comes back unchanged.
  /// </summary>
  private static String FindOidByName(String name) {
    IEnumerator keys = HashtableHelper.D(OidNameMap);
    while (keys.MoveNext()) {
      String oid = (String) keys.Current;
      String shortName = (String) HashtableHelper.b(OidNameMap, oid);
      if (TextUtil.G(name, shortName)) {
        return oid;
      }
    }

    return name;
  }
  
  private static int GetStringTagNumber(String oid)  {
    if (oid.Equals("1.2.840.113549.1.9.1") || oid.Equals("0.9.2342.19200300.100.1.2.25") || oid.Equals("0.9.2342.19200300.100.1.3") || oid.Equals("1.2.840.113549.1.9.2")) return 22;
    return 19;
  }

  /// <summary>
  /// tag works as an output parameter: element 0 receives 23 (UTCTime) or 24 (GeneralizedTime),
  /// matching the text returned. Both texts are always built, but only one is returned.
  /// </summary>
  public static String EncodeAsn1Time(DateTime time, int[] tag) {
    String utcTime = time.ToString("yyMMddHHmmss", DateTimeFormatInfo.InvariantInfo) + "Z";
    String generalizedTime = time.ToString("yyyyMMddHHmmss", DateTimeFormatInfo.InvariantInfo) + "Z";

    // A year before 2050 fits the two-digit UTCTime form, so 2049-03-01 12:00:00 gives
    // "490301120000Z" with tag 23. The year 2050 gives "20500301120000Z" with tag 24.
    if (time.Year < 2050) {
      tag[0] = 23;
      return utcTime;
    }
    else {
      tag[0] = 24;
      return generalizedTime;
    }
  }
  
  /// <summary>
  /// Always asks for the private half as well; callers such as ExportXmlKey decide later whether to
  /// output it.
  /// </summary>
  public static object ExtractKey(ChainCertificate cert)  {
    return ExtractRsaKey(cert, false);
  }
  
  /// <summary>
  /// The public half is discarded when cert.uA() returns an empty array, and the private half when
  /// cert.uV() is false. If both are discarded, BuildRsaParameters returns null.
  /// </summary>
  public static object ExtractRsaKey(ChainCertificate cert, bool publicOnly)  {
    RsaKeyComponents privateKey = publicOnly ? null : (RsaKeyComponents) cert.jq();
    RsaPublicComponents publicKey = (RsaPublicComponents) cert.jk();
    if (cert.uA().Length <= 0) publicKey = null;
    if (!cert.uV()) privateKey = null;
    return BuildRsaParameters(privateKey, publicKey);
  }

  /// <summary>
  /// Returns a boxed RSAParameters, or null when neither half is given. Public fields are set
  /// first, and private ones overwrite Modulus afterwards.
  /// </summary>
  public static object BuildRsaParameters(RsaKeyComponents privateKey, RsaPublicComponents publicKey)  {
    if (privateKey == null && publicKey == null) {
      return null;
    }

    RSAParameters parameters = new RSAParameters();
    if (publicKey != null) {
      parameters.Modulus = ToByteArrayOrNull(publicKey.U());
      parameters.Exponent = ToByteArrayOrNull(publicKey.d());
    }

    if (privateKey != null) {
      parameters.Modulus = ToByteArrayOrNull(privateKey.U());
      parameters.D = ToByteArrayOrNull(privateKey.H());
      // Exponent, P, Q, DP, DQ and InverseQ come only from the full RsaPrivateComponents form.
      // With a shorter private form, Exponent is kept from the public key if one was given.
      if (privateKey is RsaPrivateComponents) {
        RsaPrivateComponents full = (RsaPrivateComponents) privateKey;
        parameters.Exponent = ToByteArrayOrNull(full.Y());
        parameters.P = ToByteArrayOrNull(full.S());
        parameters.Q = ToByteArrayOrNull(full.M());
        parameters.DP = ToByteArrayOrNull(full.T());
        parameters.DQ = ToByteArrayOrNull(full.R());
        parameters.InverseQ = ToByteArrayOrNull(full.w());
      }
    }

    return parameters;
  }
  
  /// <summary>
  /// Uses the same rules as ExtractRsaKey for discarding each half, then builds DSAParameters.
  /// </summary>
  public static object ExtractDsaKey(ChainCertificate cert)  {
    DsaKeyComponents privateKey = (DsaKeyComponents) cert.jq();
    DsaPublicComponents publicKey = (DsaPublicComponents) cert.jk();
    if (cert.uA().Length <= 0) publicKey = null;
    if (!cert.uV()) privateKey = null;
    return BuildDsaParameters(privateKey, publicKey);
  }
  
  public static object BuildDsaParameters(DsaKeyComponents privateKey, DsaPublicComponents publicKey)  {
    if (privateKey == null && publicKey == null) {
      return null;
    }

    DSAParameters parameters = new DSAParameters();
    DsaParameterSet domain = null;
    if (publicKey != null) {
      parameters.Y = ToByteArrayOrNull(publicKey.IN());
      domain = publicKey.II();
    }

    // When both halves are present, the domain parameters of the private key replace those taken
    // from the public key.
    if (privateKey != null) {
      parameters.X = ToByteArrayOrNull(privateKey.IV());
      domain = privateKey.II();
    }

    if (domain != null) {
      parameters.P = ToByteArrayOrNull(domain.a());
      parameters.G = ToByteArrayOrNull(domain.IO());
      parameters.Q = ToByteArrayOrNull(domain.z());
    }

    return parameters;
  }

  public static object ExtractEcKey(ChainCertificate cert)  {
    EcPrivateComponents privateKey = (EcPrivateComponents) cert.jq();
    EcPublicComponents publicKey = (EcPublicComponents) cert.jk();
    if (cert.uA().Length <= 0) publicKey = null;
    if (!cert.uV()) privateKey = null;
    return BuildEcParameters(privateKey, publicKey);
  }

  /// <summary>
  /// The curve index comes from the private key when present, otherwise from the public key. Every
  /// value is padded to CurveKeyPair.KeySizeFor of that index. A curve that EcKeyData does not know
  /// (index -1) ends in PgpException 280.
  /// </summary>
  public static object BuildEcParameters(EcPrivateComponents privateKey, EcPublicComponents publicKey)  {
    if (privateKey == null && publicKey == null) {
      return null;
    }

    CurveKeyPair keyPair = new CurveKeyPair();
    EcCurveInfo curve = null;
    int curveIndex = -1;
    if (privateKey != null) {
      curve = privateKey.Il();
      curveIndex = EcKeyData.GetCurveIndex(curve);
      // The private scalar is stored in PublicKeyBytes, and EncodeEcKeyInfo later writes that same
      // field as the private-key octets.
      keyPair.PublicKeyBytes = CurveKeyPair.PadToLength(ToByteArrayOrNull(privateKey.IB()), CurveKeyPair.KeySizeFor(curveIndex));
    }

    if (publicKey != null) {
      curve = publicKey.Il();
      if (curveIndex == -1) curveIndex = EcKeyData.GetCurveIndex(curve);
      // Both values from publicKey.IX() are padded to the same length, so that the two halves
      // always have equal, fixed-size encodings.
      keyPair.SignatureR = CurveKeyPair.PadToLength(ToByteArrayOrNull(publicKey.IX().r()), CurveKeyPair.KeySizeFor(curveIndex));
      keyPair.SignatureS = CurveKeyPair.PadToLength(ToByteArrayOrNull(publicKey.IX().G()), CurveKeyPair.KeySizeFor(curveIndex));
    }

    if (curve != null) {
      if (curveIndex == -1) {
        throw new PgpException(280, "Error decoding key: Unsupported EC algorithm.");
      }

      keyPair.AlgorithmId = curveIndex;
    }

    return keyPair;
  }
  
  public static object ExtractEdKey(ChainCertificate cert)  {
    EdDsaPrivateKey privateKey = (EdDsaPrivateKey) cert.jq();
    EdDsaPublicKey publicKey = (EdDsaPublicKey) cert.jk();
    if (cert.uA().Length <= 0) publicKey = null;
    if (!cert.uV()) privateKey = null;
    return BuildEdParameters(privateKey, publicKey);
  }
  
  /// <summary>
  /// Works like BuildEcParameters but keeps the raw key bytes without padding. The algorithm id is
  /// taken from the private key first and from the public key only if still unset.
  /// </summary>
  public static object BuildEdParameters(EdDsaPrivateKey privateKey, EdDsaPublicKey publicKey)  {
    if (privateKey == null && publicKey == null) {
      return null;
    }

    CurveKeyPair keyPair = new CurveKeyPair();
    EdDsaAlgorithm algorithm = null;
    int algorithmId = -1;
    if (privateKey != null) {
      algorithm = privateKey.GetAlgorithm();
      algorithmId = algorithm.GetAlgorithm();
      keyPair.PrivateKey = privateKey.GetPrivateKey();
    }

    if (publicKey != null) {
      algorithm = publicKey.GetAlgorithm();
      if (algorithmId == -1) algorithmId = algorithm.GetAlgorithm();

      keyPair.PublicKey = publicKey.GetPublicKey();
    }

    // Reached with at least one half present, so -1 here means the algorithm's GetAlgorithm
    // returned -1, and the key is rejected.
    if (algorithmId == -1) {
      throw new PgpException(280, "Error decoding key: Unsupported EdDSA algorithm.");
    }

    keyPair.AlgorithmId = algorithmId;

    return keyPair;
  }
  
  /// <summary>
  /// A null certificate, a cert.ur() value other than 1 (RSA) or 2 (DSA), or a certificate with
  /// neither key half all give an empty string rather than an exception.
  /// </summary>
  public static String ExportXmlKey(ChainCertificate cert, bool includePrivate)  {
    if (cert == null) return "";

    if (cert.ur() == 1)  {
      object rsaKey = ExtractKey(cert);
      if (rsaKey == null) return "";
      RSAParameters rsaParameters = (RSAParameters) rsaKey;
      return RsaToXml(rsaParameters, includePrivate);
    }
    else if (cert.ur() == 2) {
      object dsaKey = ExtractDsaKey(cert);
      if (dsaKey == null) return "";
      DSAParameters dsaParameters = (DSAParameters) dsaKey;
      return DsaToXml(dsaParameters, includePrivate);
    }
    else {
      return "";
    }
  }

  /// <summary>
  /// Writes the elements in the order Modulus, Exponent, P, Q, DP, DQ, InverseQ, D, which is the
  /// RSAKeyValue layout .NET XML key import expects.
  /// </summary>
  public static String RsaToXml(RSAParameters parameters, bool includePrivate)  {
    MessageBuilder xml = new MessageBuilder();
    CryptoHelper.j(ref parameters);
    xml.II("<RSAKeyValue>");
    AppendXmlBinaryElement(xml, "Modulus", parameters.Modulus);
    AppendXmlBinaryElement(xml, "Exponent", parameters.Exponent);

    if (includePrivate) {
      // Only supply private info if needed.
      AppendXmlBinaryElement(xml, "P", parameters.P);
      AppendXmlBinaryElement(xml, "Q", parameters.Q);
      AppendXmlBinaryElement(xml, "DP", parameters.DP);
      AppendXmlBinaryElement(xml, "DQ", parameters.DQ);
      AppendXmlBinaryElement(xml, "InverseQ", parameters.InverseQ);
      AppendXmlBinaryElement(xml, "D", parameters.D);
    }

    xml.II("</RSAKeyValue>");
    return xml.r();
  }

  /// <summary>
  /// Writes P, Q, G, Y and J, and X only when includePrivate is set; any field that is null or
  /// empty is left out.
  /// </summary>
  public static String DsaToXml(DSAParameters parameters, bool includePrivate)  {
    CryptoHelper.B(ref parameters);
    MessageBuilder xml = new MessageBuilder();
    xml.II("<DSAKeyValue>");
    AppendXmlBinaryElement(xml, "P", parameters.P);
    AppendXmlBinaryElement(xml, "Q", parameters.Q);
    AppendXmlBinaryElement(xml, "G", parameters.G);
    AppendXmlBinaryElement(xml, "Y", parameters.Y);
    AppendXmlBinaryElement(xml, "J", parameters.J);

    if (includePrivate) {
      // Only supply private info if needed.
      AppendXmlBinaryElement(xml, "X", parameters.X);
    }
    
    xml.II("</DSAKeyValue>");
    return xml.r();
  }

  /// <summary>
  /// Null or empty data writes nothing, not even an empty tag, so a public-only key yields no
  /// private elements even when includePrivate is true.
  /// </summary>
  private static void AppendXmlBinaryElement(MessageBuilder xml, String name, byte[] data)  {
    if (data != null && data.Length > 0) {
      xml.II("<" + name + ">");
      xml.II(TextUtil.Dn(TextUtil.H(data, false)));
      xml.II("</" + name + ">");
    }
  }

  private static byte[] ToByteArrayOrNull(BigIntegerValue value) {
    if (value == null) return null;
    return value.H();
  }

  /// <summary>
  /// Opening fails with code 303, and any read failure or short read with 305. The stream is closed
  /// in finally, and a failure while closing is ignored.
  /// </summary>
  public static byte[] ReadFileBytes2(String path) {
    FileDataStream stream = null;
    try {
      stream = new FileDataStream(path);
    }
    catch (IOException) {
      String message = "Could not open file (" + path + ").";
      throw new PgpException(303, message);
    }

    DiskFile file = new DiskFile(path);
    // The buffer is sized once from the file length; reading stops when a read returns 0 or the
    // buffer is full.
    byte [] data = new byte[(int) file.h()];
    int n = 0;
    int p = 0;
    try {
      while((n = stream.X(data, p, data.Length - p)) > 0 && p < data.Length) {
        p += n;
      }
    }
    catch(IOException) {
      throw new PgpException(305, "Could not read file contents (" + path + ").");
    }
    finally {
      try {
        stream.IY();
      }
      catch (IOException) {}
    }

    // Fewer bytes than the reported length means the file ended early, and that is treated as an
    // error rather than returning a partial buffer.
    if (p < data.Length) {
      String message = "Could not read file contents: Reached unexpected EOF (" + path + ").";
      throw new PgpException(305, message);
    }
    return data;
  }

  /// <summary>
  /// Null or empty input returns "" without hashing.
  /// </summary>
  public static String ComputeDigestHex(String algorithm, byte[] data) {
    if (data == null || data.Length == 0) {
      return "";
    }
    // If the named algorithm cannot be created or hashing throws, the formatted value of
    // Buffers.zh is returned instead of the digest.
    byte[] hash = Buffers.zh;
    try {
      System.Security.Cryptography.HashAlgorithm hasher = CryptoHelper.v(algorithm);
      hash = hasher.ComputeHash(data);
    }
    catch (Exception) {}

    return TextUtil.DS(TextUtil.g(8, hash, 0, hash.Length));
  }

  /// <summary>
  /// Input that does not match PemPattern, DER bytes for example, is returned unchanged. Otherwise
  /// the decoded base64 body is passed through EnsurePositiveEncoding.
  /// </summary>
  protected internal static byte[] ExtractPemPayload(byte[] data) {
    DecodedRecord match = ErrorLog.r(TextUtil.Dn(data));
    if (!match.IF()) {
      return data;
    }

    return EnsurePositiveEncoding(TextUtil.DG(match.W(9)));
  }

  public static byte[] EnsurePositiveEncoding(byte[] data) {
    // add a byte if we need to.
    if (!TextUtil.DE(data)) {
      data = TextUtil.j(1, data);
    }

    return data;
  }

  /// <summary>
  /// Uses no KDF name, zero iterations and no explicit IV, so the key comes from PasswordKeyDeriver
  /// and the IV comes from salt or from deriveIv.
  /// </summary>
  public static byte[] DecryptPayload(byte[] data, String password, String cipherName, byte[] salt, bool deriveIv) {
    return DecryptWithCipher(data, password, cipherName, salt, deriveIv, null, 0, null);
  }

  /// <summary>
  /// Resolves cipherName to an algorithm, key length and padding, derives the key from the
  /// password, picks the IV, and then decrypts in one TransformFinalBlock call. A null cipherName
  /// or "none" returns data unchanged. An unknown name, or any failure while deriving or
  /// decrypting, becomes PgpException 271.
  /// </summary>
  public static byte[] DecryptWithCipher(byte[] data, String password, String cipherName, byte[] salt, bool deriveIv, String kdf, int iterations, byte[] iv) {
    if (cipherName == null || TextUtil.G(cipherName, "none")) {
      return data;
    }

    // Get the cipher.
    SymmetricAlgorithm cipher = null;
    byte[] key = null;
    byte[] zeroIv = null;
    string algorithm = "";
    int keyLength = 0;
    bool splitKey = false;
    System.Security.Cryptography.PaddingMode padding = System.Security.Cryptography.PaddingMode.None ;
    string message = "";

    // These three names are compared with string.Equals, so they must match exactly. Only
    // DES-EDE3-CBC uses PKCS7 padding; 3des-cbc and DES-EDE3-CFB use no padding.
    if (cipherName.Equals("DES-EDE3-CBC") || cipherName.Equals("3des-cbc") || cipherName.Equals("DES-EDE3-CFB")) {
      algorithm = "3des";
      keyLength = 24;
      if (cipherName.Equals("DES-EDE3-CBC")) padding = System.Security.Cryptography.PaddingMode.PKCS7;
    }
    else if (TextUtil.G(cipherName, "AES-128-CBC")) {
      algorithm = "aes";
      keyLength = 16;
      padding = System.Security.Cryptography.PaddingMode.PKCS7;
    }
    else if (TextUtil.G(cipherName, "AES-256-CBC")) {
      algorithm = "aes";
      keyLength = 32;
      padding = System.Security.Cryptography.PaddingMode.PKCS7;
    }
    else if (TextUtil.G(cipherName, "DES-CBC") || TextUtil.G(cipherName, "RC2-CBC")) {
      algorithm = TextUtil.G(cipherName, "DES-CBC") ? "des" : "rc2";
      keyLength = 16;
      padding = System.Security.Cryptography.PaddingMode.PKCS7;
      splitKey = true;
    }
    else {
      message = "Cannot open certificate store: Unknown algorithm identifer \"" + cipherName + "\".";
      throw new PgpException(271, message);
    }

    key = new byte[keyLength];
    if (deriveIv) {
      zeroIv = new byte[8];
    }

    try {
      cipher = CryptoHelper.t(algorithm);
    }
    catch (Exception ex) {
      throw new PgpException(271, PgpException.b(ex));
    }

    // A name ending in "CFB" selects CFB mode and every other name selects CBC.
    CryptoHelper.P(cipher, (cipherName.EndsWith("CFB")) ? System.Security.Cryptography.CipherMode.CFB : System.Security.Cryptography.CipherMode.CBC);
    CryptoHelper.f(cipher, padding );

    try {
      // Only the first 8 salt bytes feed the KDF, but the full salt can still serve as the IV. A
      // 16-byte AES salt therefore gives its first 8 bytes to key derivation and all 16 to the IV.
      byte[] shortSalt = salt;
      if (salt != null && salt.Length > 8) {
        shortSalt = TextUtil.s(salt, 0, 8);
      }

      // A KDF name containing "hmac" goes to CryptoHelper.C with the iteration count. Anything
      // else, including a null kdf, uses PasswordKeyDeriver.
      if (!TextUtil.Dz(kdf) && kdf.Contains("hmac")) {
        key = CryptoHelper.C(iterations, kdf, TextUtil.DQ(password), shortSalt, key.Length);
      }
      else {
        // The PasswordKeyDeriver path is refused when Buffers.zt is set, as its message states.
        if (Buffers.zt) throw new PgpException(271, "PBKDF1 is not supported in FIPS approved mode");
        PasswordKeyDeriver deriver = new PasswordKeyDeriver();
        if (kdf != null) deriver.o(kdf);
        deriver.K(password);
        deriver.i(shortSalt);
        deriver.r(iterations, key, null, deriveIv);
      }

      // If CBC, we have to de-encapsulate the IV from the key.. it shouldn't be a part
      // of the key data.
      byte[] ivBytes = (deriveIv) ? zeroIv : salt;
      // The IV is chosen by priority: an explicit iv beats the 8-byte zero-filled buffer used with
      // deriveIv and the salt. For DES and RC2, the split below replaces all of them.
      if (iv != null && iv.Length > 0) ivBytes = iv;

      if (splitKey)
      {
        ivBytes = TextUtil.s(key, 8, 8);
        key = TextUtil.s(key, 0, 8);
      }

      ICryptoTransform decryptor;
      // The lock covers both creating the decryptor and running it, so concurrent callers of the
      // two decrypt methods never overlap here.
      lock(CipherLock) {
        decryptor = cipher.CreateDecryptor(key, ivBytes);
        data = decryptor.TransformFinalBlock(data, 0, data.Length);
      }
    } 
    catch (Exception ex) {
      // The original exception is kept as the inner exception of the PgpException.
      message = "Cannot open certificate store: Could not decrypt data (" + PgpException.b(ex) + ").";
      throw new PgpException(ex, 271, message);
    }

    return data;
  }

  /// <summary>
  /// Passes "" as the cipher name; it takes the same 3DES branch as DES-EDE3-CBC in
  /// EncryptWithCipher, which is the name WrapEncryptedPem writes into its header.
  /// </summary>
  public static byte[] EncryptPayload(byte[] data, String password, byte[] salt) {
    return EncryptWithCipher(data, password, "", salt, null, 0, null);
  }

  /// <summary>
  /// The encrypting mirror of DecryptWithCipher, but for 3DES and AES only and always with PKCS7
  /// padding. There is no HMAC KDF branch and no key splitting. The IV is the full salt unless iv
  /// is given, so callers must supply a salt as long as the cipher block.
  /// </summary>
  public static byte[] EncryptWithCipher(byte[] data, String password, String cipherName, byte[] salt, String kdf, int iterations, byte[] iv) {
    // Get the cipher.
    SymmetricAlgorithm cipher = null;
    byte[] key = null;
    byte[] ivBytes = null;
    string algorithm = "";
    int keyLength = 0;

    // Get the CSP.
    if (TextUtil.Dz(cipherName) || cipherName.Equals("DES-EDE3-CBC") || cipherName.Equals("3des-cbc") || cipherName.Equals("DES-EDE3-CFB")) {
      algorithm = "3des";
      keyLength = 24;
    }
    else if (TextUtil.G(cipherName, "AES-128-CBC")) {
      algorithm = "aes";
      keyLength = 16;
    }
    else if (TextUtil.G(cipherName, "AES-256-CBC")) {
      algorithm = "aes";
      keyLength = 32;
    }
    else {
      string message = "Cannot open certificate store: Unknown algorithm identifer \"" + cipherName + "\".";
      throw new PgpException(271, message);
    }

    // The key buffer length sets how many bytes the deriver produces: 24 for 3DES, 16 or 32 for
    // AES.
    key = new byte[keyLength];

    try {
      cipher = CryptoHelper.t(algorithm);
    }
    catch (Exception ex) {
      throw new PgpException(271, PgpException.b(ex));
    }

    CryptoHelper.P(cipher, (cipherName.EndsWith("CFB")) ? System.Security.Cryptography.CipherMode.CFB : System.Security.Cryptography.CipherMode.CBC);
    CryptoHelper.f(cipher, System.Security.Cryptography.PaddingMode.PKCS7 );

    try {
      PasswordKeyDeriver deriver = new PasswordKeyDeriver();
      if (kdf != null) deriver.o(kdf);
      deriver.K(password);
      if (salt != null && salt.Length > 8) {
        deriver.i(TextUtil.s(salt, 0, 8));
      }
      else {
        deriver.i(salt);
      }

      deriver.r(iterations, key, null, false);
      ivBytes = salt;
      if (iv != null && iv.Length > 0) ivBytes = iv;
      ICryptoTransform encryptor = cipher.CreateEncryptor(key, ivBytes);
      data = encryptor.TransformFinalBlock(data, 0, data.Length);
    } 
    catch (Exception ex) {
      string message = "Could not encrypt data (" + PgpException.b(ex) + ").";
      throw new PgpException(271, message);
    }

    return data;
  }

  /// <summary>
  /// An 8-byte salt from CryptoHelper.n is used both as the KDF salt and as the 3DES IV, and it is
  /// written into the DEK-Info header. DecryptWithCipher can therefore read it back with deriveIv
  /// false, since 8 bytes matches the 3DES block size.
  /// </summary>
  public static byte[] WrapEncryptedPem(byte[] data, String label, String password) {
    byte[] salt = CryptoHelper.n(8);
    byte[] encrypted = EncryptPayload(data, password, salt);
    String headers = "Proc-Type: 4,ENCRYPTED\r\nDEK-Info: DES-EDE3-CBC," + TextUtil.Dn(TextUtil.y(8, salt, true)) + "\r\n\r\n";
    return TextUtil.k(encrypted, label, 5, 64, headers);
  }

  /// <summary>
  /// Handles only aes256-cbc, with no padding. The name is lower-cased first, so "AES256-CBC" is
  /// accepted too. Any other name except null or "none" fails with 271.
  /// </summary>
  public static byte[] DecryptOpenSshKey(byte[] data, byte[] keyMaterial, String password, String cipherName) {
    if (cipherName == null || TextUtil.G(cipherName, "none")) {
      return data;
    }

    cipherName = cipherName.ToLower();
    SymmetricAlgorithm cipher = null;

    if (cipherName.Equals("aes256-cbc")) {
      try {
        cipher = CryptoHelper.t("aes");
      }
      catch (Exception e) {
        throw new PgpException(271, PgpException.b(e));
      }

      CryptoHelper.P(cipher, System.Security.Cryptography.CipherMode.CBC);
      CryptoHelper.f(cipher, System.Security.Cryptography.PaddingMode.None);

      // The first 32 bytes is the key, the next 16 is the IV.
      try {
        byte[] key = new byte[32];
        byte[] iv = new byte[16];
        // keyMaterial, when given, must hold at least 48 bytes: 32 for the key followed by 16 for
        // the IV.
        if (keyMaterial != null) {
          ArrayUtil.u(keyMaterial, 0, key, 0, 32);
          ArrayUtil.u(keyMaterial, 32, iv, 0, 16);
        }
        else
        { // Derive the key from the password.
          // Without keyMaterial the 32-byte key is built from two SHA-1 digests: 4 bytes of
          // counter 0 then the password give the first 20 bytes, and counter 1 then the password
          // give the remaining 12. The IV is only filled from keyMaterial.
          byte[] passwordBytes = TextUtil.DQ(password);
          System.Security.Cryptography.HashAlgorithm sha1 = CryptoHelper.v("SHA1");
          sha1.TransformBlock(new byte[4], 0, 4, key, 0);
          sha1.TransformFinalBlock(passwordBytes, 0, passwordBytes.Length);
          HashtableHelper.U(CryptoHelper.p(sha1), 0, key, 0, 20);
          // The hasher must be reset between the two rounds, or the second digest would continue
          // from the state of the first.
          sha1.Initialize();
          sha1.TransformBlock(new byte[]{0, 0, 0, 1}, 0, 4, key, 20);
          sha1.TransformFinalBlock(passwordBytes, 0, passwordBytes.Length);
          HashtableHelper.U(CryptoHelper.p(sha1), 0, key, 20, 12);
        }

        ICryptoTransform decryptor;
        lock (CipherLock) {
          decryptor = cipher.CreateDecryptor(key, iv);
          data = decryptor.TransformFinalBlock(data, 0, data.Length);
        }
      } catch (Exception e) {
        String message = "Cannot open certificate store: Could not decrypt data (" + PgpException.b(e) + ").";
        throw new PgpException(e, 271, message);
      }
    }
    else {
      String message = "Cannot open certificate store: Unknown algorithm identifer \"" + cipherName + "\".";
      throw new PgpException(271, message);
    }

    return data;
  }

  /// <summary>
  /// Builds a PKCS#8-style structure: version 0, the rsaEncryption OID, and an inner RSA private
  /// key holding version 0 then n, e, d, p, q, dp, dq and qinv in PKCS#1 order.
  /// </summary>
  private static RawAttribute EncodeRsaKeyInfo(RSAParameters parameters) {
    CertificateRequestInfo rsaKey = new CertificateRequestInfo();
    rsaKey.FirstItem.r = 0;
    rsaKey.SecondItem.s = EnsurePositiveInteger(parameters.Modulus);
    rsaKey.ThirdItem.s = EnsurePositiveInteger(parameters.Exponent);
    rsaKey.FourthItem.s = EnsurePositiveInteger(parameters.D);
    rsaKey.FifthItem.s = EnsurePositiveInteger(parameters.P);
    rsaKey.SixthItem.s = EnsurePositiveInteger(parameters.Q);
    rsaKey.SeventhItem.s = EnsurePositiveInteger(parameters.DP);
    rsaKey.EighthItem.s = EnsurePositiveInteger(parameters.DQ);
    rsaKey.NinthItem.s = EnsurePositiveInteger(parameters.InverseQ);
    rsaKey.Attributes.M = false;

    RawAttribute keyInfo = new RawAttribute();
    keyInfo.FirstElement.r = 0;
    keyInfo.SecondElement.S.C = "1.2.840.113549.1.1.1";
    keyInfo.ThirdElement.s = rsaKey.h();
    keyInfo.OptionalTagged.M = true;

    return keyInfo;
  }

  /// <summary>
  /// Uses the id-dsa OID with the domain parameters placed in the algorithm identifier. Only the
  /// private value X is encoded as the key content.
  /// </summary>
  private static RawAttribute EncodeDsaKeyInfo(DSAParameters parameters) {
    DsaParamsAsn domain = new DsaParamsAsn();
    domain.J.s = EnsurePositiveInteger(parameters.G);
    domain.k.s = EnsurePositiveInteger(parameters.P);
    domain.I.s = EnsurePositiveInteger(parameters.Q);

    DsaPrivateAsn privateValue = new DsaPrivateAsn();
    privateValue.s = EnsurePositiveInteger(parameters.X);

    // Write the version and the algorithm identifier
    RawAttribute keyInfo = new RawAttribute();
    keyInfo.FirstElement.r = 0;
    keyInfo.SecondElement.S.C = "1.2.840.10040.4.1";
    keyInfo.SecondElement.l = domain;
    keyInfo.ThirdElement.s = privateValue.h();
    keyInfo.OptionalTagged.M = true;
    
    return keyInfo;
  }

  /// <summary>
  /// X-curve keys get their raw private bytes under the curve OID with no algorithm parameters. Any
  /// other curve gets an ECPrivateKey under id-ecPublicKey with the curve OID as its parameter.
  /// </summary>
  private static RawAttribute EncodeEcKeyInfo(CurveKeyPair keyPair) {
    RawAttribute keyInfo = new RawAttribute();
    keyInfo.FirstElement.r = 0;

    if (keyPair.IsXCurve()) {
      Asn1Reader writer = new Asn1Reader();
      writer.j(keyPair.PrivateKey); // Write the private key
      keyInfo.ThirdElement.s = writer.eO();
      keyInfo.SecondElement.S.C = keyPair.GetCurveOid();

      // write the algorithm identifer with no parameters
      keyInfo.SecondElement.l.M = false;

      keyInfo.OptionalTagged.M = false;

      // write set the optional parameter
      if (keyPair.HasPublicKey()) {
        // With a public key present the version becomes 1, and the key is added with tag 129, the
        // implicit context tag [1] that holds the public key in this structure.
        keyInfo.FirstElement.r = 1;
        Asn1Reader publicWriter = new Asn1Reader();
        publicWriter.r(keyPair.PublicKey, 129);
        keyInfo.RawBytes = publicWriter.eO();
      }
    }
    else {
      // Builds the ECPrivateKey sequence: version 1, the padded private octets (tag 4), then the
      // public point as a bit string (tag 3) inside an explicit context tag [1] (161).
      Asn1Reader writer = new Asn1Reader();

      writer.eQ();

      // Write the version
      writer.o(1);

      // Write the key octets
      byte[] privateBytes = CurveKeyPair.PadToLength(keyPair.PublicKeyBytes, CurveKeyPair.KeySizeFor(keyPair.MapToCurveIndex()));
      writer.r(privateBytes, 4);

      // Write the public key
      byte[] publicBytes = keyPair.EncodeSignature(false);
      writer.eP(161);
      writer.b(publicBytes, 3);
      
      writer.er();

      writer.eB();
      keyInfo.ThirdElement.s = writer.eO();
     
      // Write the algorithm identifer
      Asn1ObjectIdentifier curveOid = new Asn1ObjectIdentifier();
      curveOid.C = keyPair.GetCurveOid();
      keyInfo.SecondElement.S.C = "1.2.840.10045.2.1";
      keyInfo.SecondElement.l = curveOid;
      keyInfo.OptionalTagged.M = true;
    }

    return keyInfo;
  }

  /// <summary>
  /// When KeyType is empty, the key type is taken from the secret key's algorithm name first and
  /// from the public key's only if that gives nothing, with RSA as the default. Any EC key is
  /// labelled ECDSA_P256 and any EdDSA key Ed25519.
  /// </summary>
  public static byte[] ExportKeyBlob(String userIDStr, int pubKeyAlgorithm, String s2kDigestName, int s2kCount, int encryptionCipher, ChainCertificate secKey, CertificateInfo pubKey, ObjectList hpref, int sigHashAlgo, String encMode, string KeyType) {
    AsymmetricKeyStore hashAlgorithm;
    
    if (TextUtil.Dz(KeyType)) {
      KeyType = "RSA";
      if (secKey != null && secKey.ux().Equals("X957_DSA")) {
        KeyType = "DSA";
      }
      else if (secKey != null && secKey.ux().Equals("IdEcPublicKey")) {
        KeyType = "ECDSA_P256";
      }
      else if (secKey != null && secKey.ux().Equals("EdDSA")) {
        KeyType = "Ed25519";
      }
      else if (pubKey != null && pubKey.G().Equals("X957_DSA")) {
        KeyType = "DSA";
      }
      else if (pubKey != null && pubKey.G().Equals("IdEcPublicKey")) {
        KeyType = "ECDSA_P256";
      }
      else if (pubKey != null && pubKey.G().Equals("EdDSA")) {
        KeyType = "Ed25519";
      }
    }

    // Generates key parameters for the chosen type, issues a certificate for the user ID with
    // them, and then exports that certificate with the secret key through ExportPkcs12, in that
    // order.
    hashAlgorithm = GenerateKeyParameters(KeyType, sigHashAlgo);

    Certificate userIDPacket = IssueCertificate(hashAlgorithm, userIDStr, pubKeyAlgorithm, s2kCount, encryptionCipher, secKey, hpref, encMode);
    
    return ExportPkcs12(userIDPacket, s2kDigestName, hashAlgorithm, secKey);
  }
  
}
}
