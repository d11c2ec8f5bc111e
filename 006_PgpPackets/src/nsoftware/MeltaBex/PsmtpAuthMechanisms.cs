/*
 * Lists the same eight mechanism names, numbered 0 to 7, as PpopAuthMechanisms.
 */
namespace nsoftware.MeltaBex {
    using System.Windows.Forms;

    public enum PsmtpAuthMechanisms {
      amUserPassword,
      amCRAMMD5,
      amNTLM,
      amAPOP,
      amSASLPlain,
      amSASLDigestMD5,
      amKerberos,
      amXOAUTH2
    }

}
