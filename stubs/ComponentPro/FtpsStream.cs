// Part of the stand-in for the commercial ComponentPro file-transfer library (see ComponentPro.cs):
// the TLS layer of FTPS connections, plugged into FluentFTP as its custom stream. Mono's SslStream
// never sends TLS close_notify, so a server on OpenSSL 3 (vsftpd among them) takes every FTPS upload
// as cut short ("426 Failure reading network stream"); BouncyCastle's TLS closes properly, and data
// connections resume the control connection's TLS session, as servers that require reuse expect.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using FluentFTP;
using FluentFTP.Client.BaseClient;
using FluentFTP.Streams;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Tls;
using Org.BouncyCastle.Tls.Crypto;
using Org.BouncyCastle.Tls.Crypto.Impl.BC;

namespace ComponentPro.Net
{
    internal class FtpsStream : IFtpStream
    {
        private TlsClientProtocol _protocol;
        private Client _client;
        private string _refusal;

        public void Init(BaseFtpClient client, string targetHost, Socket socket, CustomRemoteCertificateValidationCallback customRemoteCertificateValidation,
            bool isControl, IFtpStream controlConnStream, IFtpStreamConfig config)
        {
            var net = new NetworkStream(socket, false) { ReadTimeout = client.Config.ReadTimeout, WriteTimeout = client.Config.ReadTimeout };
            var control = controlConnStream as FtpsStream;
            _client = new Client(this, targetHost, customRemoteCertificateValidation, isControl ? null : control?._client.Context.ResumableSession);
            _protocol = new TlsClientProtocol(net);
            try { _protocol.Connect(_client); }
            catch (IOException) when (_refusal != null) { throw new AuthenticationException(_refusal); }
        }

        public Stream GetBaseStream() => _protocol.Stream;
        public bool CanRead() => _protocol.Stream.CanRead;
        public bool CanWrite() => _protocol.Stream.CanWrite;
        /// <summary>
        /// A fixed TLS 1.2 is reported here, unlike FluentFTP's SslStream-based stream, which
        /// reports the protocol that was negotiated; this handshake offers only TLS 1.2.
        /// </summary>
        public SslProtocols GetSslProtocol() => SslProtocols.Tls12;
        public string GetCipherSuite() => "TLS 1.2, BouncyCastle, cipher suite 0x" + _client.Context.SecurityParameters.CipherSuite.ToString("X4");
        public void Dispose() => _protocol?.Close(); // sends close_notify

        private class Client : DefaultTlsClient
        {
            private readonly FtpsStream _owner;
            private readonly string _host;
            private readonly CustomRemoteCertificateValidationCallback _validate;
            private readonly TlsSession _resume;

            public Client(FtpsStream owner, string host, CustomRemoteCertificateValidationCallback validate, TlsSession resume) : base(new BcTlsCrypto(new SecureRandom()))
            {
                _owner = owner; _host = host; _validate = validate; _resume = resume;
            }

            public TlsClientContext Context => m_context;
            protected override ProtocolVersion[] GetSupportedVersions() => ProtocolVersion.TLSv12.Only();
            public override TlsSession GetSessionToResume() => _resume;

            protected override IList<ServerName> GetSniServerNames() =>
                IPAddress.TryParse(_host, out _) ? null : new List<ServerName> { new ServerName(NameType.host_name, Encoding.ASCII.GetBytes(_host)) };

            public override TlsAuthentication GetAuthentication() => new Authentication(this);

            private class Authentication : TlsAuthentication
            {
                private readonly Client _c;
                public Authentication(Client c) { _c = c; }

                /// <summary>
                /// No client certificate is ever offered, so certificates set in FluentFTP's
                /// ClientCertificates are not sent. FluentFTP's own SslStream-based stream, by
                /// contrast, passes them to the handshake.
                /// </summary>
                public TlsCredentials GetClientCredentials(Org.BouncyCastle.Tls.CertificateRequest certificateRequest) => null;

                public void NotifyServerCertificate(TlsServerCertificate serverCertificate)
                {
                    var chain = serverCertificate.Certificate;
                    if (chain == null || chain.IsEmpty) throw new TlsFatalAlert(AlertDescription.bad_certificate);
                    var leaf = new X509Certificate2(chain.GetCertificateAt(0).GetEncoded());
                    var errors = SslPolicyErrors.None;
                    var x509Chain = new X509Chain();
                    x509Chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck;
                    for (int i = 1; i < chain.Length; i++)
                        x509Chain.ChainPolicy.ExtraStore.Add(new X509Certificate2(chain.GetCertificateAt(i).GetEncoded()));
                    if (!x509Chain.Build(leaf)) errors |= SslPolicyErrors.RemoteCertificateChainErrors;
                    if (!NameMatches(new Org.BouncyCastle.X509.X509Certificate(chain.GetCertificateAt(0).GetEncoded()), _c._host))
                        errors |= SslPolicyErrors.RemoteCertificateNameMismatch;
                    // FluentFTP's own check: "" accepts unless the client's ValidateCertificate handler says otherwise.
                    if (!_c._validate(_c._owner, leaf, x509Chain, errors == SslPolicyErrors.None ? "" : errors.ToString()))
                    {
                        _c._owner._refusal = $"The certificate of {_c._host} ({leaf.Subject}) was not accepted: {errors}.";
                        throw new TlsFatalAlert(AlertDescription.bad_certificate);
                    }
                }

                // The host must be one of the certificate's DNS or IP subject alternative names (a
                // "*." name covers one label), or its common name when it has none.
                private static bool NameMatches(Org.BouncyCastle.X509.X509Certificate cert, string host)
                {
                    var names = (cert.GetSubjectAlternativeNames() ?? new List<IList<object>>())
                        .Where(n => (int)n[0] == GeneralName.DnsName || (int)n[0] == GeneralName.IPAddress)
                        .Select(n => n[1].ToString()).ToList();
                    if (names.Count == 0) names = cert.SubjectDN.GetValueList(X509Name.CN).ToList();
                    return names.Any(n => string.Equals(n, host, StringComparison.OrdinalIgnoreCase)
                        || (n.StartsWith("*.") && host.IndexOf('.') > 0
                            && string.Equals(n.Substring(1), host.Substring(host.IndexOf('.')), StringComparison.OrdinalIgnoreCase)));
                }
            }
        }
    }
}
