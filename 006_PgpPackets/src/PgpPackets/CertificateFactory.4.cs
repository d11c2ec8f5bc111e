/*
 * Converts key material between parameter structures, DER built with Asn1Builder, and PEM text,
 * and renders certificate-request contents as readable text. The three PEM writers pick the label
 * "PRIVATE KEY" or "PUBLIC KEY" from whether private material is present. ImportPublicKey,
 * ToNativeKeyParameters, GetKeySize and FormatPublicKey each branch on the runtime type of
 * PublicKeyInfo.asq. ParseCsr ties most helpers together: it loads the request, verifies its
 * signature through ToNativeKeyParameters and GetHashAlgorithmName, fills a CsrResult and, on
 * request, builds a text dump from FormatPublicKey, FormatExtensions, FormatExtensionRequests and
 * FormatHex. Subject alternative names, key usage flags and OID lists are converted both ways
 * between comma-separated text and encoded bytes.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace PgpPackets {
internal sealed partial class CertificateFactory {
  /// <summary>
  /// The output is private only when X is present. In that case 0 is passed to seq first, and X is
  /// later passed with 4. Otherwise Y is passed with 3. The algorithm builder holds the DSA OID
  /// plus a nested builder with P, Q and G in that order.
  /// </summary>
  public static string DsaToPem(DSAParameters key) {
    // Generating DER encoding as outlined in http://tools.ietf.org/html/rfc3279#section-2.3.2
    Asn1Builder seq = new Asn1Builder();
    seq.ef();

    // An empty X array counts the same as null, so a parameter set exported without private data
    // takes the public branch.
    bool isPrivate = (key.X != null && key.X.Length > 0);

    if (isPrivate) seq.o(0);

    // Builders are filled from the inside out: parameters is completed before it is handed to
    // algoIds, and algoIds before it is handed to seq. Reordering these calls changes the nesting
    // of the output.
    Asn1Builder algoIds = new Asn1Builder();
    algoIds.ef();
    algoIds.b("1.2.840.10040.4.1");

    Asn1Builder parameters = new Asn1Builder();
    parameters.ef();
    parameters.h(key.P);
    parameters.h(key.Q);
    parameters.h(key.G);
    algoIds.ee(parameters);
    seq.ee(algoIds);
    if (isPrivate)
    {
      // Private Keys
      Asn1Builder octetStr1 = new Asn1Builder();
      // X or Y is encoded in a separate builder, and only that builder's output is passed to seq.
      // The integer therefore sits inside the tagged value rather than directly in the outer
      // structure.
      octetStr1.h(key.X);
      seq.r(octetStr1.eO(), 4);
    }
    else
    {
      // Public Keys
      Asn1Builder octetStr1 = new Asn1Builder();
      octetStr1.h(key.Y);
      seq.b(octetStr1.eO(), 3);
    }

    // The label tracks isPrivate, so one method yields both PEM kinds from the same DSAParameters.
    return StringUtil.DS(StringUtil.d(seq.eO(), ((isPrivate) ? "PRIVATE KEY" : "PUBLIC KEY")));
  }
  public static string EcKeyToPem(CurveKeyPair key, bool passphrase) {
    // Only AlgorithmId 0, 1 and 2 are handled. Any other value returns an empty string rather than
    // throwing.
    if (key.AlgorithmId != 0 && key.AlgorithmId != 1 && key.AlgorithmId != 2) return "";
    // Private output is chosen only when passphrase is false and PublicKeyBytes is non-empty.
    // CreateKey treats this same field as the private value, so passing true always yields the
    // public form.
    bool encrypt = !passphrase && key.PublicKeyBytes != null && key.PublicKeyBytes.Length > 0;
    Asn1Builder seq = new Asn1Builder();
    // bytesize is the fixed coordinate length for the curve: 32, 48 or 66 bytes for ids 0, 1 and
    // 2. For example, 66 is 521 bits rounded up to whole bytes.
    int bytesize = 32;

    seq.eQ();
    if (encrypt) seq.o(0);
    seq.eQ();

    seq.b(EcDhKeyAgreement.ea);

    if (key.AlgorithmId == 0) {
      seq.b(CurveKeyPair.P256Oid);
      bytesize = 32;
    } else if (key.AlgorithmId == 1) {
      seq.b(CurveKeyPair.P384Oid);
      bytesize = 48;
    } else {
      seq.b(CurveKeyPair.P521Oid);
      bytesize = 66;
    }

    seq.eB(); //Algo Sequence

    if (encrypt) {
      seq.eP(4);

      seq.eQ();
      seq.o(1);
      seq.C(key.PublicKeyBytes, 4);


      // In the private form, the point is written only when both SignatureR and SignatureS are
      // non-empty. It is placed between eP(161) and er().
      if (key.SignatureR != null && key.SignatureR.Length > 0 && key.SignatureS != null && key.SignatureS.Length > 0) {
        ByteBuffer subseq = new ByteBuffer();
        subseq.r(4);

        // Each coordinate is padded to bytesize so both halves have equal width. For example, a
        // 31-byte R on id 0 is brought to 32 bytes and S follows at a fixed offset.
        subseq.o(CurveKeyPair.PadToLength(key.SignatureR, bytesize));
        subseq.o(CurveKeyPair.PadToLength(key.SignatureS, bytesize));
        seq.eP(161);
        seq.b(subseq.t(), 3);
        seq.er();
      }

      seq.eB();
      seq.er();
    } else {
      // The public form always writes the point from SignatureR and SignatureS, with the same
      // 4-then-R-then-S layout as the private branch. It is passed with 3 instead of inside a 161
      // wrapper.
      ByteBuffer subseq = new ByteBuffer();

      subseq.r(4);

      subseq.o(CurveKeyPair.PadToLength(key.SignatureR, bytesize));
      subseq.o(CurveKeyPair.PadToLength(key.SignatureS, bytesize));
      seq.b(subseq.t(), 3);
    }

    seq.eB();
    return StringUtil.DS(StringUtil.d(seq.eO(), ((encrypt) ? "PRIVATE KEY" : "PUBLIC KEY")));
  }
  public static string KeyToPem(CurveKeyPair key, bool passphrase) {
    // Only Curve25519 and Curve448 family keys are accepted. Any other key returns an empty
    // string.
    if (!(key.IsCurve25519Family() || key.IsCurve448Family())) return "";
    // Private output needs passphrase false and a non-empty PrivateKey. Otherwise only PublicKey
    // is written.
    bool encrypt = !passphrase && key.PrivateKey != null && key.PrivateKey.Length > 0;

    bool c25519 = key.PublicKey != null && key.PublicKey.Length > 0;
    Asn1Builder seq = new Asn1Builder();

    seq.eQ();
    // The integer passed first is 1 when a public key will also be written after the private key,
    // and 0 when it will not.
    if (encrypt) seq.o(((c25519) ? 1 : 0));
    seq.eQ();

    seq.b(key.GetCurveOid());
    seq.eB(); //Algos

    if (encrypt) {
      seq.eP(4);
      seq.C(key.PrivateKey, 4);
      seq.er();

      // The public key follows the private key with 129 only when c25519 is true, matching the 1
      // passed above.
      if (c25519) seq.C(key.PublicKey, 129);
    } else {
      seq.b(key.PublicKey, 3);
    }

    seq.eB();
    return StringUtil.DS(StringUtil.d(seq.eO(), ((encrypt) ? "PRIVATE KEY" : "PUBLIC KEY")));
  }
  /// <summary>
  /// Input is "type:value" items separated by commas. The type prefix is lowercased and matched
  /// with StartsWith, so "DNS:a.b" and "dnsName:a.b" both map to 2. Each tag is ORed with 128; for
  /// example, dns gives 130 and ip gives 135.
  /// </summary>
  public static GeneralNameSet ParseSubjectAltNames(string subjaltnames) {
    GeneralNameSet matches = new GeneralNameSet();
    string[] altnames = StringUtil.Q(subjaltnames, ",");

    for (int i = 0; i < altnames.Length; i++)
    {
      string altname = altnames[i];
      int squote = altname.IndexOf(':');
      // A missing colon, or one at index 0, throws before any entry is built. As a result, one bad
      // item rejects the whole list.
      if (squote <= 0 || squote >= altname.Length) {
        throw new PgpException("Bad format in SubjectAltNames");
      }
      string first = StringUtil.q(altname, 0, squote).ToLower();
      string second = StringUtil.L(altname, squote + 1);

      int tag = 0;
      GeneralName entity = new GeneralName();
      entity.Value = second;

      // Tags 1, 2, 6, 7 and 8 are the X.509 GeneralName choice numbers. FormatSubjectAltNames uses
      // the same numbers when reading them back.
      if (first.StartsWith("email"))
      {
        tag = 1;
      }
      else if (first.StartsWith("uri"))
      {
        tag = 6;
      }
      else if (first.StartsWith("dns"))
      {
        tag = 2;
      }
      else if (first.StartsWith("rid"))
      {
        tag = 8;
      }
      else if (first.StartsWith("ip"))
      {
        tag = 7;
      }
      else if (first.StartsWith("dirname"))
      {
        // Directory and other names are rejected, as is any unknown prefix, so only the five
        // listed kinds can be produced.
        throw new PgpException(first + " not supported.");
      }
      else if (first.StartsWith("othername"))
      {
        throw new PgpException(first + " not supported.");
      }
      else
      {
        throw new PgpException(first + " not supported.");
      }
      entity.D(tag | 128);

      matches.r(entity);
    }
    return matches;
  }
  /// <summary>
  /// Names whose Value is null are skipped entirely, with no comma added. Type 0 writes the value
  /// with no prefix. Type 4 can be displayed although ParseSubjectAltNames never produces it.
  /// </summary>
  public static string FormatSubjectAltNames(byte[] extdata) {
    GeneralNameSet names = new GeneralNameSet();
    names.j(extdata);
    string retval = "";
    for (int i = 0; i < names.u(); i++)
    {
      GeneralName name = (GeneralName)names.v(i);
      if (name.Value != null)
      {
        if (retval.Length > 0)
        {
          retval += ",";
        }
        switch (name.NameType)
        {
          case 0:
            break;

          case 1:
            retval += "email:";
            break;

          case 2:
            retval += "dns:";
            break;

          case 4:
            retval += "dirname:";
            break;

          case 6:
            retval += "uri:";
            break;

          case 7:
            retval += "ip:";
            break;

          case 8:
            retval += "rid:";
            break;

          // Any other type throws and discards the whole string, which also aborts
          // FormatExtensions when it is displaying a certificate request.
          default:
            throw new PgpException("SubjectAltName type is not supported.");
        }
        retval += name.Value;
      }
    }
    return retval;
  }
  public static int GetKeySizeBits(byte[] modulus) {
    int bitlength = new BigNumber(modulus).a();

    // The value from a() is rounded up to a whole number of bytes and expressed in bits. For
    // example, 2047 gives (2054/8)*8 = 2048, and 2049 gives 2056.
    return ((bitlength + 7) / 8) * 8;
  }
  public static int GetKeySize(PublicKeyInfo key) {
    AsnValue key_op = key.asq;
    // RSA is sized by its modulus, DSA by its public value and curve keys by their raw bytes.
    // Unrecognized value types report 0 rather than throwing.
    if (key_op is RsaPublicKeyValue) return GetKeySizeBits(((RsaPublicKeyValue)key_op).s.s);
    else if (key_op is DsaPublicKeyValue) return GetKeySizeBits(((DsaPublicKeyValue)key_op).s);
    else if (key_op is IntegerValue) return GetKeySizeBits(((IntegerValue)key_op).s);
    else return 0;
  }
  public static string GetKeyAlgorithmName(PublicKeyInfo key) {
    string keytype = key.s.S.C;

    // OIDs are compared as exact strings. Both Ed25519 and Ed448 report "EdDSA", and anything
    // unlisted yields an empty string.
    if (keytype.Equals("1.2.840.113549.1.1.1")) return "RSA_RSA";
    else if (keytype.Equals("1.2.840.10040.4.1")) return "X957_DSA";
    else if (keytype.Equals("1.2.840.10045.2.1")) return "IdEcPublicKey";
    else if (keytype.Equals("1.3.101.112") || keytype.Equals("1.3.101.113")) return "EdDSA";
    else return "";
  }
  public static PrivateKeyAlgorithm GetCryptoProvider(string algo) {
    try {
      // When FipsMode.r() is true, the provider is requested by name from "BCFIPS". Otherwise the
      // default lookup for algo is used.
      if (FipsMode.r()) return PrivateKeyAlgorithm.CreateNamed(algo, "BCFIPS");
      return PrivateKeyAlgorithm.Create(algo);
    } catch (Exception ex) {
      // Any failure is rethrown as CryptographicException carrying only the message, so the
      // original exception type and stack are not kept.
      throw new CryptographicException(ex.Message);
    }
  }
  public static CryptoKey ImportPublicKey(PublicKeyInfo key) {

    CryptoKey pubkey = null;
    AsnValue key_op = key.asq;

    // All three branches wrap every internal failure as PgpException 280 with the same text, so
    // callers cannot tell a bad modulus from a bad provider.
    if (key_op is RsaPublicKeyValue) {
      try {
        PrivateKeyAlgorithm keys = GetCryptoProvider("RSA");
        BigNumber modulus = new BigNumber(1, ((RsaPublicKeyValue)key_op).s.s);
        BigNumber key_exp = new BigNumber(1, ((RsaPublicKeyValue)key_op).y.s);
        PrimePair parms = new PrimePair(modulus, key_exp);
        pubkey = keys.CreateSigner(parms);
      } catch (Exception) {
        throw new PgpException(280, "Could not validate key data.");
      }
    } else if (key_op is DsaPublicKeyValue) {
      try {
        DsaKeyReader algorithm = new DsaKeyReader();
        algorithm.j(key.s.l.h());

        BigNumber pub = new BigNumber(1, ((DsaPublicKeyValue)key_op).s);
        BigNumber P = new BigNumber(1, algorithm.k.s);
        BigNumber Q = new BigNumber(1, algorithm.I.s);
        BigNumber G = new BigNumber(1, algorithm.J.s);

        DsaKeyParameters parms = new DsaKeyParameters(pub, P, Q, G);
        PrivateKeyAlgorithm keys = GetCryptoProvider("DSA");
        pubkey = keys.CreateSigner(parms);
      } catch (Exception) {
        throw new PgpException(280, "Could not validate key data.");
      }
    } else if (key_op is IntegerValue) {
      try {
        string key_algo = "";

        AsnValue obj = key.s.l;
        // The curve OID is taken from key.s.l when its M flag is set. Otherwise it falls back to
        // key.s.S.
        if (obj.M) key_algo = ((ObjectIdentifier)obj).C;

        if (!obj.M) {
          obj = key.s.S;
          key_algo = ((ObjectIdentifier)obj).C;
        }

        int key_curve = CurveKeyPair.AlgorithmIdFromOid(key_algo);

        // Ed25519 and Ed448 keys use the raw key bytes directly. Every other curve is split into
        // two halves that become the X and Y coordinates of an EcPublicKey.
        if (key_algo.Equals(CurveKeyPair.Ed25519Oid) || key_algo.Equals(CurveKeyPair.Ed448Oid)) {
          EdDsaAlgorithm ed = new EdDsaAlgorithm(key_curve);

          pubkey = new EdDsaPublicKey(key_op.s, ed);
        } else {
          KeyParameters curve = EcKeyData.ToCurve(key_curve);

          byte[] pubbytes = CryptoHelper.h(key_op.s);

          CurveKeyPair pgpkey = new CurveKeyPair();

          // The curve must be set before SplitSignature, since the pair object is fresh and has no
          // other source for its curve.
          pgpkey.SetCurveByOid(key_algo);

          pgpkey.SplitSignature(pubbytes);

          pubkey = new EcPublicKey(new BigNumber(1, pgpkey.SignatureR), new BigNumber(1, pgpkey.SignatureS), curve, key_algo);
        }
      } catch (Exception) {
        throw new PgpException(280, "Could not validate key data.");
      }
    } else {
      throw new PgpException(280, "Unrecognized public key format.");
    }
    return pubkey;
  }
  public static string ExportPublicKeyPem(PublicKeyInfo key) {
    return StringUtil.DS(StringUtil.d(key.h(), "PUBLIC KEY"));
  }
  public static ExtensionSet ReadExtensionRequests(AttributeSet attribs) {
    ExtensionSet attribs_new = new ExtensionSet();

    for (int i = 0; i < attribs.u(); i++) {
      AttributeSequence attrib = (AttributeSequence)attribs.v(i);

      string oid = attrib.r.C;

      // Only the extension-request attribute is read. Other attributes are left to
      // FormatExtensionRequests, which skips exactly this OID.
      if (!oid.Equals("1.2.840.113549.1.9.14")) continue;

      AsnValue set = attrib.q.v(0);

      Asn1Builder extset = new Asn1Builder(set.s);


      int j = 0;
      Asn1Builder exts = null;
      while (true) {
        try {
          // The loop has no count. It ends when K(j) throws, so an index past the last extension
          // is the normal exit path.
          exts = extset.K(j);
        } catch (Exception) {
          break;
        }

        string ext_oid = exts.v(0);

        // Element 0 is the OID. If element 2 exists, element 1 is the criticality and element 2
        // the value. If K(2) throws, crit is reset to null and v stays element 1. For example,
        // {oid, value} ends non-critical, while {oid, flag, value} keeps the flag.
        Asn1Builder v = exts.K(1);
        Asn1Builder crit = null;
        try {
          crit = v;
          v = exts.K(2);
        } catch (Exception) {
          crit = null;
        }

        Extension item = new Extension();

        item.ExtensionId.C = ext_oid;
        item.ExtensionValue.s = v.arq;
        item.Critical.M = crit != null;
        if (crit != null) item.Critical.s = crit.arq;

        attribs_new.r(item);
        j++;
      }
    }
    return attribs_new;
  }
  public static string FormatExtensionRequests(string margin, AttributeSet attribs) {
    string retval = "";

    for (int i = 0; i < attribs.u(); i++) {
      AttributeSequence attrib = (AttributeSequence)attribs.v(i);

      string oid = attrib.r.C;

      // This is the complement of ReadExtensionRequests. Every attribute except the extension
      // request is dumped as its OID followed by the hex of its first value.
      if (oid.Equals("1.2.840.113549.1.9.14")) continue;

      retval += margin + oid + ":\n";
      retval += CertificateFactory.FormatHex(attrib.q.v(0).s, margin + "    ", ":", false, 16, "\n");
    }
    return retval;
  }
  public static PacketList ToExtensionList(ExtensionSet exts) {
    PacketList list = new PacketList();

    for (int i = 0; i < exts.u(); i++) {
      Extension ext = (Extension)exts.v(i);
      // An extension counts as critical only when Critical.t() holds and its first byte is
      // non-zero.
      list.Add(new Extension2(ext.ExtensionId.C, ext.ExtensionValue.s, ext.Critical.t() && ext.Critical.s[0] != 0));
    }
    return list;
  }
  public static string FormatExtensions(string margin, PacketList attribs) {
    // An empty list yields an empty string, so no "Requested Extension" header appears.
    if (attribs.r() == 0) return "";

    string retval = margin + "Requested Extension:\n";
    string indent = margin + "    ";
    string valueIndent = margin + "        ";

    for (int i = 0; i < attribs.r(); i++)
    {
      Extension2 attrib = (Extension2)attribs.b(i);

      if (attrib.x().Equals("2.5.29.14"))
      {
        retval += indent + "X509v3 Subject Key Identifier:\n";
      }
      else if (attrib.x().Equals("2.5.29.15"))
      {
        retval += indent + "X509v3 Key Usage:\n";
      }
      else if (attrib.x().Equals("2.5.29.17"))
      {
        retval += indent + "X509 Subject Alternative Name:\n";
        retval += valueIndent + FormatSubjectAltNames(attrib.y()) + "\n";
        // Subject alternative names are shown decoded, and continue skips the hex dump that every
        // other extension receives.
        continue;
      }
      else if (attrib.x().Equals("2.5.29.19"))
      {
        retval += indent + "X509v3 Basic Constraints:\n";
      }
      else if (attrib.x().Equals("2.5.29.31"))
      {
        retval += indent + "X509v3 CRL Distribution Points:\n";
      }
      else if (attrib.x().Equals("2.5.29.32"))
      {
        retval += indent + "X509v3 Certificate Policies:\n";
      }
      else if (attrib.x().Equals("2.5.29.35"))
      {
        retval += indent + "X509v3 Authority Key Identifier:\n";
      }
      else if (attrib.x().Equals("2.5.29.37"))
      {
        retval += indent + "X509v3 Extended Key Usage:\n";
      }
      else
      {
        // Unlisted extensions fall back to their dotted OID as the heading.
        retval += indent + attrib.x() + ":\n";
      }
      retval += CertificateFactory.FormatHex(attrib.y(), valueIndent, ":", false, 16, "\n");
    }
    return retval;
  }
  public static string FormatOids(byte[] data) {
    // Null or empty input returns an empty string without decoding.
    if (data == null || data.Length == 0) return "";

    string retval = "";
    KeyPurposeIdSet purposes = new KeyPurposeIdSet();
    purposes.j(data);

    for (int i = 0; i < purposes.u(); i++) {
      // OIDs are joined with ", ", which ParseOidList accepts back because it trims each item.
      retval = retval + (retval.Length > 0 ? ", " : "") + ((ObjectIdentifier)purposes.v(i)).C;
    }
    return retval;
  }
  public static byte[] ParseOidList(string oidlist) {
    KeyPurposeIdSet purposes = new KeyPurposeIdSet();
    string[] oids = StringUtil.Q(oidlist, ",");

    for (int i = 0; i < oids.Length; i++) {
      // Each item is trimmed, but no item is checked. Empty items, for example from a trailing
      // comma, still produce an ObjectIdentifier with empty text.
      string oid = oids[i].Trim();
      ObjectIdentifier id = new ObjectIdentifier();
      id.C = oid;
      purposes.r(id);
    }
    return purposes.h();
  }
  public static int GetKeyUsageFlags(byte[] data) {
    if (data == null || data.Length == 0) return 0;

    IntegerValue bits = new IntegerValue();
    bits.j(data);
    // Only the low 8 bits are kept, so a decoded 0x180 returns 0x80.
    int flags = StringUtil.v(bits.s, 0, bits.s.Length);
    return flags & 255;
  }
  public static int ParseKeyUsage(string usage) {
    int flags = 0;
    string[] names = StringUtil.Q(usage, ",");

    for (int i = 0; i < names.Length; i++) {
      string name = names[i].Trim();
      // KeyUsageNames and IntBuffer are parallel arrays indexed by the same j. Unmatched names add
      // nothing and raise no error, and repeated names are harmless because the bits are ORed.
      for (int j = 0; j < KeyUsageNames.Length; j++) {
        if (StringUtil.G(name, KeyUsageNames[j])) flags |= IntBuffer[j];
      }
    }
    return flags;
  }
  public static string FormatKeyUsage(int flags) {
    if (flags == 0) return "";

    string retval = "";
    for (int i = 0; i < IntBuffer.Length; i++) {
      // A name is listed only when all bits of its mask are set.
      if ((flags & IntBuffer[i]) == IntBuffer[i]) {
        if (retval.Length > 0) retval += ", ";
        retval += KeyUsageNames[i];
      }
      // The mask's bits are cleared whether or not it matched. A partly set multi-bit mask is
      // therefore dropped rather than reported later.
      flags &= ~IntBuffer[i];
    }

    // Bits outside every IntBuffer mask are kept and shown after "Other Purposes:", formatted by
    // StringUtil.v with 4.
    if (flags != 0) {
      if (retval.Length > 0) retval += ", ";
      retval += "Other Purposes: " + StringUtil.v((long)flags, 4);
    }
    return retval;
  }
  public static byte[] ReadFileBytes(string path) {
    FileHandle file = new FileHandle(path);
    // A path for which file.u() is false returns ClientConstants.zh instead of throwing.
    if (!file.u()) return ClientConstants.zh;

    ByteBuffer data = new ByteBuffer();
    byte[] buffer = new byte[65536];
    int read = 0;
    FileDataSource stream = null;
    try {
      stream = new FileDataSource(file);
      // The file is read in 64 KiB chunks, and only the read count is copied each time, so a short
      // last chunk adds no stale bytes.
      while ((read = stream.IN(buffer)) > 0) {
        data.B(buffer, 0, read);
      }
      stream.IY();
    } catch (Exception) {
      // Any read failure becomes PgpException 305 naming the file, which hides the original cause.
      throw new PgpException(305, "Could not read file (" + file.L() + ").");
    } finally {
      if (stream != null) {
        try {
          // The finally block repeats IY with its errors ignored, so the call is also made when
          // reading fails partway.
          stream.IY();
        } catch (Exception) {
        }
      }
    }
    return data.t();
  }
  public static CsrResult ParseCsr(string csr, string[] details) {
    CsrResult result = null;

    // The csr argument may be either a path or the request text. An existing path is replaced by
    // the file contents before decoding.
    if (new FileHandle(csr).u()) {
      try {
        csr = StringUtil.Dn(ReadFileBytes(csr));
      } catch (Exception ex) {
        throw new PgpException(303, "Failed to open CSR file. (Error: " + PgpException.b(ex) + ")");
      }
    }

    // Labels are tried in order: "NEW CERTIFICATE REQUEST", then "CERTIFICATE REQUEST". If neither
    // block is found, the whole string goes to StringUtil.DG.
    byte[] der = ReadPemBlock(csr, "NEW CERTIFICATE REQUEST");
    if (der == null) der = ReadPemBlock(csr, "CERTIFICATE REQUEST");
    if (der == null) der = StringUtil.DG(csr);

    CertificationRequest request = new CertificationRequest();
    try {
      request.j(der);
    } catch (Exception ex) {
      throw new PgpException(0, "Failed to parse CSR ASN.1 data. (Error: " + PgpException.b(ex) + ")");
    }

    try {
      Asn1Builder reader = new Asn1Builder(der);
      // signedData is the prefix of element 0 that ends at reader.eI() after s(1). That byte range
      // is what CryptoHelper.S checks against the request signature.
      byte[] info = reader.x(0);
      reader = new Asn1Builder(info);
      reader.s(1);
      byte[] signedData = StringUtil.s(info, 0, reader.eI());
      // ToNativeKeyParameters accepts only RSA and DSA keys, so requests with any other key type
      // are reported here as a failed verification. An unknown signature OID fails the same way
      // through GetHashAlgorithmName.
      if (!CryptoHelper.S(ToNativeKeyParameters(request.G.ate), CryptoHelper.h(request.atd.s), signedData, GetHashAlgorithmName(request.S.S.C))) {
        throw new Exception("Verify Failed.");
      }
    } catch (Exception ex) {
      throw new PgpException(0, "Failed to verify CSR signature. (Error: " + PgpException.b(ex) + ")");
    }

    result = new CsrResult(StringUtil.DG(ExportPublicKeyPem(request.G.ate)));
    result.h().ja(true);
    result.h().je("" + request.G.C.r);
    result.h().jM(SignatureAlgorithmName(request.S.S.C));
    result.h().jj(ToDistinguishedName(request.G.r.o));
    result.h().j(FormatRdnSequence(request.G.r.o, true));
    PacketList extensions = ToExtensionList(ReadExtensionRequests(request.G.S));
    result.h().b(extensions);

    // The text dump is built only when the caller passes a non-empty array, and it is returned
    // through details[0].
    if (details != null && details.Length > 0) {
      string text = "Certificate Request:\n    Data:\n        Version: {0} (0x{1})\n        Subject: {2}\n        Subject Public Key Info:\n            Public Key Algorithm: {3}\n                Public-Key: ({4} bit)\n"
        + FormatPublicKey(request.G.ate, "                ", 16, "\n")
        + "        Attributes:\n"
        + FormatExtensions("        ", extensions)
        + FormatExtensionRequests("        ", request.G.S)
        + "    Signature Algorithm: {5}\n"
        + FormatHex(request.atd.s, "         ", ":", false, 16, "\n");
      // Placeholders are filled with plain Replace. {0} and {1} show the same version in decimal
      // and hex, and {3} and {5} add the raw OID in parentheses.
      details[0] = text.Replace("{0}", result.jN())
        .Replace("{1}", StringUtil.Da(request.G.C.r))
        .Replace("{2}", result.ug())
        .Replace("{3}", result.ux() + " (" + request.G.ate.s.S.C + ")")
        .Replace("{4}", "" + result.uZ())
        .Replace("{5}", result.ju() + " (" + request.S.S.C + ")");
    }
    return result;
  }
  /// <summary>
  /// Every byte is followed by delim2, including the last one. delim1 opens each row, and end
  /// separates rows only when more bytes follow, plus one final end. For example, {0xAB, 0x01} with
  /// ("  ", ":", 16, "\n") gives "  ab:01:\n". An empty array yields just end. breakevery is used
  /// as a modulus, so it must be greater than zero.
  /// </summary>
  public static string FormatHex(byte[] bytes, string delim1, string delim2, bool uppercase, int breakevery, string end) {
    StringBuilder retval = new StringBuilder();
    int n = 0;

    char[] ch = (uppercase)
    ? new char[]{'0','1','2','3','4','5','6','7','8','9','A','B','C','D','E','F'}
    : new char[]{'0','1','2','3','4','5','6','7','8','9','a','b','c','d','e','f'};

    while (n < bytes.Length) {
      if ((n % breakevery) == 0) retval.Append(delim1);
      retval.Append(ch[(bytes[n] & 0xF0) >> 4]);
      retval.Append(ch[ bytes[n] & 0x0F]);
      retval.Append(delim2);
      ++n;
      if ((n % breakevery) == 0 && n < bytes.Length) retval.Append(end);
    }
    retval.Append(end);
    return retval.ToString();
  }
  public static string FormatPublicKey(PublicKeyInfo key, string delim1, int breakevery, string end) {
    StringBuilder keystr = new StringBuilder();

    AsnValue key_op = key.asq;
    if (key_op is RsaPublicKeyValue) {
      try {
        keystr.Append(delim1 + "Modulus:\n");
        keystr.Append(CertificateFactory.FormatHex(((RsaPublicKeyValue)key_op).s.s, delim1 + "    ", ":", false, breakevery, end));
        keystr.Append(delim1 + "Exponent: ");
        BigNumber ik = new BigNumber(1, ((RsaPublicKeyValue)key_op).y.s);
        // The exponent is shown in decimal, then in hex inside "(0x...)", both taken from the same
        // x() value.
        keystr.Append(ik.x() + " (0x");
        keystr.Append(StringUtil.Da(ik.x()));
        keystr.Append(")\n");
      } catch (Exception) {
        // Failures are written into the text as "Error!!!" rather than thrown, so a partial
        // listing can still be returned.
        keystr.Append(delim1 + "Error!!!");
      }
    } else if (key_op is DsaPublicKeyValue) {
      try {
        DsaKeyReader algorithm = new DsaKeyReader();
        algorithm.j(key.s.l.h());

        keystr.Append(delim1 + "pub:\n");
        keystr.Append(CertificateFactory.FormatHex(((DsaPublicKeyValue)key_op).s, delim1 + "    ", ":", false, breakevery, end));
        keystr.Append(delim1 + "P:\n");
        keystr.Append(CertificateFactory.FormatHex(algorithm.k.s, delim1 + "    ", ":", false, breakevery, end));
        keystr.Append(delim1 + "Q:\n");
        keystr.Append(CertificateFactory.FormatHex(algorithm.I.s, delim1 + "    ", ":", false, breakevery, end));
        keystr.Append(delim1 + "G:\n");
        keystr.Append(CertificateFactory.FormatHex(algorithm.J.s, delim1 + "    ", ":", false, breakevery, end));
      } catch (Exception) {
        keystr.Append(delim1 + "Error!!!");
      }
    } else {
      keystr.Append(delim1 + "Data:\n");
      // The fallback branch always uses 16 and "\n", whatever breakevery and end the caller
      // passed.
      keystr.Append(CertificateFactory.FormatHex(key_op.s, delim1 + "    ", ":", false, 16, "\n"));
    }

    return keystr.ToString();
  }
  /// <summary>
  /// Returns a boxed RSAParameters or DSAParameters, so callers must unbox to the exact struct
  /// type. Any other key type throws PgpException 0.
  /// </summary>
  public static object ToNativeKeyParameters(PublicKeyInfo key) {
    AsnValue key_op = key.asq;

    if (key_op is RsaPublicKeyValue) {
      try {
        RSAParameters p = new RSAParameters();
        p.Modulus = ((RsaPublicKeyValue)key_op).s.s;
        p.Exponent = ((RsaPublicKeyValue)key_op).y.s;
        return p;
      } catch (Exception) {
        throw new PgpException(0, "Failed to parse RSA public key.");
      }
    } else if (key_op is DsaPublicKeyValue) {
      try {
        DsaKeyReader algorithm = new DsaKeyReader();
        algorithm.j(key.s.l.h());

        DSAParameters p = new DSAParameters();
        p.Y = ((DsaPublicKeyValue)key_op).s;
        // The DSA domain values are read from the algorithm parameters exactly as in
        // ImportPublicKey and FormatPublicKey.
        p.P = algorithm.k.s;
        p.Q = algorithm.I.s;
        p.G = algorithm.J.s;

        return p;
      } catch (Exception) {
        throw new PgpException(0, "Failed to parse DSA public key.");
      }
    } else {
      throw new PgpException(0, "Failed to parse public key.");
    }
  }
  /// <summary>
  /// Maps DSA and PKCS #1 signature OIDs to hash names. Anything unlisted throws rather than
  /// falling back to a default hash.
  /// </summary>
  public static string GetHashAlgorithmName(string oid) {
    if (oid.Equals("1.2.840.10040.4.3")) return "SHA1";
    if (oid.Equals("2.16.840.1.101.3.4.3.2")) return "SHA256";
    // PKCS #1
    if (oid.Equals("1.2.840.113549.1.1.5")) return "SHA1";
    if (oid.Equals("1.2.840.113549.1.1.11")) return "SHA256";
    if (oid.Equals("1.2.840.113549.1.1.12")) return "SHA384";
    if (oid.Equals("1.2.840.113549.1.1.13")) return "SHA512";
    throw new PgpException(0, "Unknown signature Hash algorithm: " + oid + ".");
  }
  public static byte[] EncryptPkcs8Key(string passphrase, byte[] derbytes) {
    // The salt, iteration count and iv written into the structure are the same values later passed
    // to EncryptWithCipher. A reader can only rebuild the key if the recorded values match the
    // ones actually used.
    int iterations = 2048;
    string pkcs12KeyDerivationOid = "1.2.840.113549.1.5.13";
    string pkcs12PbeOid = "1.2.840.113549.1.5.12";

    string pkcs5Oid = "1.2.840.113549.3.7";

    // salt and iv come from separate CryptoHelper.n(8) calls, each 8 bytes long.
    byte[] salt = CryptoHelper.n(8);

    byte[] iv = CryptoHelper.n(8);

    Asn1Builder seq1 = new Asn1Builder();
    seq1.j(salt);
    seq1.o(iterations);
    seq1.ef();

    // seq and seq1 are reused variables, so each reassignment must come only after the previous
    // builder has been handed to ee. Moving a "new Asn1Builder()" line would drop a nested part.
    Asn1Builder seq = new Asn1Builder();
    seq.b(pkcs12PbeOid);
    seq.ee(seq1);
    seq.ef();

    seq1 = new Asn1Builder();

    seq1.ee(seq);
    seq = new Asn1Builder();
    seq.b(pkcs5Oid);
    seq.j(iv);
    seq.ef();

    seq1.ee(seq);
    seq1.ef();

    seq = new Asn1Builder();
    seq.b(pkcs12KeyDerivationOid);
    seq.ee(seq1);
    seq.ef();

    seq1 = new Asn1Builder();


    seq1.ee(seq);


    // Triple-DES in CBC mode is paired with an HMAC-SHA1 key derivation, matching the cipher OID
    // and iv recorded just above.
    byte[] encbytes = CertificateFactory.EncryptWithCipher(derbytes, passphrase, "DES-EDE3-CBC", salt, "hmacsha1", iterations, iv);

    seq1.j(encbytes);
    seq1.ef();

    return seq1.eO();
  }
  public static PublicKeyInfo CreatePublicKeyInfo(AsymmetricKeyStore kp) {
    PublicKeyInfo keydata = new PublicKeyInfo();
    // RSA and DSA parameters are passed by reference to CryptoHelper.j and CryptoHelper.B before
    // export, so kp itself may be changed by this call.
    if (kp.IsRsa()) CryptoHelper.j(ref kp.RsaParams);
    if (kp.IsDsa()) CryptoHelper.B(ref kp.DsaParams);

    // The key takes a round trip: ExportPkcs8Public produces text, which is turned back into bytes
    // and then read under the "PUBLIC KEY" label before parsing.
    byte[] derbytes = StringUtil.DG(ExportPkcs8Public(kp));

    byte[] asn1 = StringUtil.S(derbytes, "PUBLIC KEY");

    keydata.j(asn1);
    return keydata;
  }
  public static void WritePublicKey(AsymmetricKeyStore kp, PublicKeyInfo pubkey) {
    // This is the reverse of CreatePublicKeyInfo: the PublicKeyInfo is written as PEM text and
    // loaded into kp through ImportPemKey.
    string derbytes = StringUtil.DS(StringUtil.d(pubkey.h(), "PUBLIC KEY"));
    ImportPemKey(kp, derbytes);
  }
  public static KeyBuilderBase ParsePrivateKey(string keystr) {
    AsymmetricKeyStore keypair = new AsymmetricKeyStore();
    ne(keypair, keystr);
    // An empty exportedkey is passed, so the returned builder comes only from the parsed key
    // store.
    return CreateKey(keypair, "");
  }
  public static KeyBuilderBase ParsePublicKey(string keystr) {
    AsymmetricKeyStore keypair = new AsymmetricKeyStore();
    nD(keypair, keystr);
    return CreateKey(keypair, "");
  }
  public static KeyBuilderBase CreateKey(AsymmetricKeyStore keypair, string exportedkey) {
    KeyBuilderBase exportedkeystr = null;
    // KeyFormat 1 builds an RSA key, 2 DSA, 3 EC and 4 EdDSA. Any other value returns null. Only
    // non-empty components are copied, so missing private parts simply stay unset on the builder.
    if (keypair.KeyFormat == 1) {
      RsaKeyBuilder p = new RsaKeyBuilder();
      if (keypair.RsaParams.Modulus != null && keypair.RsaParams.Modulus.Length > 0) p.Modulus = new BigNumber(1, keypair.RsaParams.Modulus);
      if (keypair.RsaParams.Exponent != null && keypair.RsaParams.Exponent.Length > 0) p.PublicExponent = new BigNumber(1, keypair.RsaParams.Exponent);
      if (keypair.RsaParams.D != null && keypair.RsaParams.D.Length > 0) p.PrivateExponent = new BigNumber(1, keypair.RsaParams.D);
      if (keypair.RsaParams.P != null && keypair.RsaParams.P.Length > 0) p.Prime1 = new BigNumber(1, keypair.RsaParams.P);
      if (keypair.RsaParams.Q != null && keypair.RsaParams.Q.Length > 0) p.Prime2 = new BigNumber(1, keypair.RsaParams.Q);
      if (keypair.RsaParams.DP != null && keypair.RsaParams.DP.Length > 0) p.Dp = new BigNumber(1, keypair.RsaParams.DP);
      if (keypair.RsaParams.DQ != null && keypair.RsaParams.DQ.Length > 0) p.Dq = new BigNumber(1, keypair.RsaParams.DQ);
      if (keypair.RsaParams.InverseQ != null && keypair.RsaParams.InverseQ.Length > 0) p.QInv = new BigNumber(1, keypair.RsaParams.InverseQ);
      p.BuildRsaKey(exportedkey);
      exportedkeystr = p;
    } else if (keypair.KeyFormat == 3) {
      EcKeyData p = new EcKeyData();
      // EC coordinates are copied only when both halves are present, and CurveIndex is set only in
      // that case.
      if (keypair.EcParams.SignatureR != null && keypair.EcParams.SignatureS != null && keypair.EcParams.SignatureR.Length > 0 && keypair.EcParams.SignatureS.Length > 0)
      {
        p.PublicX = new BigNumber(1, keypair.EcParams.SignatureR);
        p.PublicY = new BigNumber(1, keypair.EcParams.SignatureS);
        p.CurveIndex = keypair.EcParams.AlgorithmId;
      }

      // PublicKeyBytes is used as the EC private value here, the same field whose presence
      // EcKeyToPem treats as private.
      if (keypair.EcParams.PublicKeyBytes != null && keypair.EcParams.PublicKeyBytes.Length > 0) p.PrivateValue = new BigNumber(1, keypair.EcParams.PublicKeyBytes);

      p.Initialize(exportedkey);
      exportedkeystr = p;
    } else if (keypair.KeyFormat == 4) {
      string comment = (string)HashtableHelper.b(keypair.Attributes, "comment");
      // A missing "comment" attribute becomes an empty string, so EdDsaKeyData never receives null
      // for it.
      exportedkeystr = new EdDsaKeyData(keypair.EdParams.AlgorithmId, keypair.EdParams.PublicKey, keypair.EdParams.PrivateKey, (comment == null) ? "" : comment, exportedkey);
    } else if (keypair.KeyFormat == 2) {
      DsaKeyBuilder p = new DsaKeyBuilder();
      if (keypair.DsaParams.P != null && keypair.DsaParams.P.Length > 0) p.Prime = new BigNumber(1, keypair.DsaParams.P);
      if (keypair.DsaParams.Q != null && keypair.DsaParams.Q.Length > 0) p.SubPrime = new BigNumber(1, keypair.DsaParams.Q);
      if (keypair.DsaParams.G != null && keypair.DsaParams.G.Length > 0) p.Generator = new BigNumber(1, keypair.DsaParams.G);
      if (keypair.DsaParams.Y != null && keypair.DsaParams.Y.Length > 0) p.PublicValue = new BigNumber(1, keypair.DsaParams.Y);
      if (keypair.DsaParams.X != null && keypair.DsaParams.X.Length > 0) p.PrivateValue = new BigNumber(1, keypair.DsaParams.X);
      p.BuildDsaKey(exportedkey);
      exportedkeystr = p;
    }
    return exportedkeystr;
  }
} }
