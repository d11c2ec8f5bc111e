/*
 * Event data describing one certificate in a chain: its encoded bytes, subject, issuer, serial
 * number and two trust values. Handlers see read-only properties, and code in the same assembly
 * fills the internal fields, which default to null or 0.
 */
using System;

	
namespace nsoftware.MeltaBex{
  public class CertmgrCertChainEventArgs : System.EventArgs {

    public byte[] CertEncodedB { 
      get {return _CertEncodedB;}
    }
    public string CertEncoded { 
      // Recomputed on each read from CertEncodedB and Charset, which is null unless it is set.
      get {return PgpPackets.TextConverter.m(CertEncodedB, Charset);}
    }

    public string CertSubject { 
      get {return _CertSubject;}
    }

    public string CertIssuer { 
      get {return _CertIssuer;}
    }

    public string CertSerialNumber { 
      get {return _CertSerialNumber;}
    }

    public int TrustStatus { 
      get {return _TrustStatus;}
    }

    public int TrustInfo { 
      get {return _TrustInfo;}
    }

    // Variable declarations (supporting data members for above properties)
      internal string Charset = null;     //used only in string convenience methods [optional]
      internal byte[] _CertEncodedB = null;
      internal string _CertSubject = null;
      internal string _CertIssuer = null;
      internal string _CertSerialNumber = null;
      internal int  _TrustStatus = 0;
      internal int  _TrustInfo = 0;


  }
}
