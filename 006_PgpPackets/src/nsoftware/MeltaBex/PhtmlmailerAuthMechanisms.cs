/*
 * Lists eight authentication mechanisms, numbered 0 to 7 in declaration order.
 */
namespace nsoftware.MeltaBex {
    using System.Windows.Forms;

    public enum PhtmlmailerAuthMechanisms {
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
