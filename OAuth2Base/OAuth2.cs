using System;
using System.IO;
using System.Net;
using System.Text;
using log4net;
using Newtonsoft.Json.Linq;

namespace OAuth2Base
{
    /// <summary>
    /// OAuth2 token calls against a service that publishes an OpenID discovery document: the
    /// authorization-code exchange, the refresh grant and token revocation. Every call is a form
    /// post that authenticates the client with HTTP Basic (client id and secret). The discovery
    /// document is read once, on the first call that needs one of its endpoints.
    /// </summary>
    public class OAuth2
    {
        private readonly ILog _log;
        private readonly string _discoveryUri;
        private readonly string _clientId;
        private readonly string _clientSecret;
        private JObject _discovery;

        public OAuth2(ILog log, string discoveryUri, string clientId, string clientSecret)
        {
            _log = log;
            _discoveryUri = discoveryUri;
            _clientId = clientId;
            _clientSecret = clientSecret;
        }

        private string TokenEndpoint => Endpoint("token_endpoint");
        private string RevocationEndpoint => Endpoint("revocation_endpoint");

        /// <summary>
        /// Trades a refresh token for a new access token. On success the service may hand back a
        /// new refresh token (it rotates), which replaces refreshToken. Returns false when the
        /// service refuses the grant (expired or revoked token, wrong client); other failures throw.
        /// </summary>
        public bool PerformRefreshToken(string clientId, string clientSecret, ref string refreshToken, ref string accessToken)
        {
            return RequestTokens(clientId, clientSecret,
                "grant_type=refresh_token&refresh_token=" + Uri.EscapeDataString(refreshToken ?? ""),
                ref refreshToken, ref accessToken);
        }

        /// <summary>
        /// Trades the authorization code from the sign-in page for the access and refresh tokens.
        /// redirectUri must be the one the sign-in was started with. Returns false when refused.
        /// </summary>
        public bool PerformCodeExchange(string code, string redirectUri, ref string refreshToken, ref string accessToken)
        {
            return RequestTokens(_clientId, _clientSecret,
                "grant_type=authorization_code&code=" + Uri.EscapeDataString(code ?? "") +
                "&redirect_uri=" + Uri.EscapeDataString(redirectUri ?? ""),
                ref refreshToken, ref accessToken);
        }

        /// <summary>
        /// Revokes the grant: the refresh token when there is one (which ends its access tokens
        /// too), else the access token. Returns whether the service accepted the revocation.
        /// </summary>
        public bool PerformRevokeToken(string clientId, string clientSecret, string accessToken, string refreshToken)
        {
            bool useRefresh = !string.IsNullOrEmpty(refreshToken);
            string token = useRefresh ? refreshToken : accessToken;
            if (string.IsNullOrEmpty(token))
                return false;
            try
            {
                Post(RevocationEndpoint, clientId, clientSecret,
                    "token=" + Uri.EscapeDataString(token) + "&token_type_hint=" + (useRefresh ? "refresh_token" : "access_token"));
                _log?.Info("OAuth2: token revoked");
                return true;
            }
            catch (WebException ex) when (IsRefusal(ex))
            {
                _log?.Error("OAuth2: revocation refused", ex);
                return false;
            }
        }

        private bool RequestTokens(string clientId, string clientSecret, string form, ref string refreshToken, ref string accessToken)
        {
            try
            {
                JObject reply = JObject.Parse(Post(TokenEndpoint, clientId, clientSecret, form));
                string access = (string)reply["access_token"];
                if (string.IsNullOrEmpty(access))
                    return false;
                accessToken = access;
                string refresh = (string)reply["refresh_token"];
                if (!string.IsNullOrEmpty(refresh))
                    refreshToken = refresh;
                _log?.Debug("OAuth2: tokens received");
                return true;
            }
            catch (WebException ex) when (IsRefusal(ex))
            {
                _log?.Error("OAuth2: token request refused", ex);
                return false;
            }
        }

        // A 400 or 401 reply is the service saying no (invalid_grant, invalid_client).
        private static bool IsRefusal(WebException ex)
        {
            var status = (ex.Response as HttpWebResponse)?.StatusCode;
            return status == HttpStatusCode.BadRequest || status == HttpStatusCode.Unauthorized;
        }

        private string Endpoint(string name)
        {
            if (_discovery == null)
            {
                _log?.Debug("OAuth2: reading discovery document " + _discoveryUri);
                using (var client = new WebClient())
                {
                    client.Headers[HttpRequestHeader.Accept] = "application/json";
                    _discovery = JObject.Parse(client.DownloadString(_discoveryUri));
                }
            }
            string value = (string)_discovery[name];
            if (string.IsNullOrEmpty(value))
                throw new InvalidOperationException("The discovery document " + _discoveryUri + " has no " + name);
            return value;
        }

        private static string Post(string url, string clientId, string clientSecret, string form)
        {
            var request = (HttpWebRequest)WebRequest.Create(url);
            request.Method = "POST";
            request.Accept = "application/json";
            request.ContentType = "application/x-www-form-urlencoded";
            request.Headers[HttpRequestHeader.Authorization] = "Basic " +
                Convert.ToBase64String(Encoding.UTF8.GetBytes((clientId ?? "") + ":" + (clientSecret ?? "")));
            byte[] body = Encoding.UTF8.GetBytes(form);
            request.ContentLength = body.Length;
            using (var stream = request.GetRequestStream())
                stream.Write(body, 0, body.Length);
            using (var response = request.GetResponse())
            using (var reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
                return reader.ReadToEnd();
        }
    }
}
