/*
 * Lists the same eight mechanism names, numbered 0 to 7, as PimapAuthMechanisms.
 */
namespace nsoftware.MeltaBex {
    using System.Windows.Forms;

    public enum PpopAuthMechanisms {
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
