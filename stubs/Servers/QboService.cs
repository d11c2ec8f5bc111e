// Stands in for the online accounting service (QuickBooks Online, API v3) and its OAuth2 sign-in,
// plus the vendor's OAuth helper site that the provider (008) sends the user to:
//   GET  .well-known/openid_configuration/ (and openid_sandbox_configuration/)   discovery document
//   GET  OAuth2-MC/OAuth2Init?client_id&redirect_uri&state    helper site: on to the sign-in page
//   GET  oauth2/v1/authorize?...    sign-in page; POST approve=1|deny=1 redirects to redirect_uri
//                                   (a loopback address) with code, state and realmId
//   POST oauth2/v1/tokens/bearer    grant_type=authorization_code|refresh_token (HTTP Basic client)
//   POST oauth2/v1/tokens/revoke    token=... (HTTP Basic client)
//   GET  v3/company/{realm}/query?query=select ...   answers from data/qbo-company.xml
//   POST v3/company/{realm}/billpayment              adds a bill payment (kept in memory)
// The API refuses a missing, unknown or expired bearer token with 401 and another company's token
// with 403. Clients (id and secret) are the <Client> elements of the data file.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using System.Xml.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace StubServers
{
    public static class QboService
    {
        public const string DataFile = "qbo-company.xml";
        private static readonly XNamespace Fin = "http://schema.intuit.com/finance/v3";
        private static readonly object Sync = new object();
        private static XElement company;
        private static string companyFile;
        private static readonly Dictionary<string, Grant> codes = new Dictionary<string, Grant>();
        // Refresh tokens outlive the stand-in's process, as the service's do: they are kept in the data folder.
        private static Dictionary<string, Grant> refreshTokens;
        private static string TokensFile => Path.Combine(Server.DataFolder, "qbo-tokens.json");
        /// <summary>
        /// Access tokens are kept in memory only, so every one stops working when the process
        /// restarts. The service's access tokens stay good for their full hour.
        /// </summary>
        private static readonly Dictionary<string, Grant> accessTokens = new Dictionary<string, Grant>();

        // One authorization (a sign-in) of a client for a company; its codes and tokens share its Id.
        private class Grant { public string Id, ClientId, RealmId, RedirectUri; public DateTime Expires; }

        public static void Register()
        {
            Server.Routes["/.well-known/openid"] = Discovery;
            Server.Routes["/OAuth2-MC/OAuth2Init"] = HelperSite;
            Server.Routes["/oauth2/v1/authorize"] = SignIn;
            Server.Routes["/oauth2/v1/tokens/bearer"] = Token;
            Server.Routes["/oauth2/v1/tokens/revoke"] = Revoke;
            Server.Routes["/v3/company/"] = Api;
            refreshTokens = File.Exists(TokensFile) ? JsonConvert.DeserializeObject<Dictionary<string, Grant>>(File.ReadAllText(TokensFile)) : new Dictionary<string, Grant>();
        }

        private static void SaveRefreshTokens() => File.WriteAllText(TokensFile, JsonConvert.SerializeObject(refreshTokens));

        private static XElement Company
        {
            get
            {
                // loaded once per data folder; bill payments added later are kept in memory only
                lock (Sync)
                {
                    string file = Path.Combine(Server.DataFolder, DataFile);
                    if (company == null || companyFile != file)
                    {
                        company = XElement.Load(file);
                        companyFile = file;
                    }
                    return company;
                }
            }
        }

        private static string RealmId => (string)Company.Attribute("realmId");

        // ---------------------------------------------------------------- sign-in

        private static void Discovery(HttpListenerContext context)
        {
            // The document names only the endpoints and grant kinds. The service's discovery
            // document also gives a user-info endpoint and a key set (jwks_uri), neither of which
            // is served here.
            var doc = new JObject
            {
                ["issuer"] = Server.BaseUrl,
                ["authorization_endpoint"] = Server.BaseUrl + "oauth2/v1/authorize",
                ["token_endpoint"] = Server.BaseUrl + "oauth2/v1/tokens/bearer",
                ["revocation_endpoint"] = Server.BaseUrl + "oauth2/v1/tokens/revoke",
                ["response_types_supported"] = new JArray("code"),
                ["grant_types_supported"] = new JArray("authorization_code", "refresh_token"),
                ["token_endpoint_auth_methods_supported"] = new JArray("client_secret_basic"),
            };
            Server.Reply(context, 200, "application/json", doc.ToString());
        }

        // The vendor's helper site: sends the browser on to the service's sign-in page.
        private static void HelperSite(HttpListenerContext context)
        {
            var q = context.Request.QueryString;
            string url = Server.BaseUrl + "oauth2/v1/authorize?response_type=code&scope=com.intuit.quickbooks.accounting" +
                "&client_id=" + Uri.EscapeDataString(q["client_id"] ?? "") +
                "&redirect_uri=" + Uri.EscapeDataString(q["redirect_uri"] ?? "") +
                "&state=" + Uri.EscapeDataString(q["state"] ?? "");
            Redirect(context, url);
        }

        private static void SignIn(HttpListenerContext context)
        {
            var f = Server.Form(context);
            string clientId = f["client_id"], redirectUri = f["redirect_uri"], state = f["state"];
            if (FindClient(clientId) == null)
            {
                Server.Reply(context, 400, "text/html", Page("Sign-in refused", "Unknown application (client_id)."));
                return;
            }
            // Any loopback http redirect_uri is accepted without matching it against addresses
            // registered for the client. The service accepts only the redirect URIs registered for
            // the app.
            if (!IsLoopback(redirectUri) || f["response_type"] != "code")
            {
                Server.Reply(context, 400, "text/html", Page("Sign-in refused", "The redirect_uri must be a loopback http address and response_type must be code."));
                return;
            }
            if (context.Request.HttpMethod != "POST")
            {
                string companyName = (string)Company.Element("CompanyInfo")?.Element("CompanyName");
                string hidden = string.Concat(new[] { "client_id", "redirect_uri", "state", "response_type", "scope" }.Select(n =>
                    $"<input type=\"hidden\" name=\"{n}\" value=\"{HttpUtility.HtmlAttributeEncode(f[n] ?? "")}\">"));
                Server.Reply(context, 200, "text/html", Page("Connect to " + companyName,
                    $"<p>Allow the application to read and add accounting data of <b>{HttpUtility.HtmlEncode(companyName)}</b>?</p>" +
                    $"<form method=\"post\" action=\"{Server.BaseUrl}oauth2/v1/authorize\">{hidden}" +
                    "<button name=\"approve\" value=\"1\">Connect</button> <button name=\"deny\" value=\"1\">Cancel</button></form>"));
                return;
            }
            string back = redirectUri + (redirectUri.Contains("?") ? "&" : "?") + "state=" + Uri.EscapeDataString(state ?? "");
            if (f["approve"] == null)
            {
                Redirect(context, back + "&error=access_denied");
                return;
            }
            string code = NewToken();
            lock (Sync)
                codes[code] = new Grant { Id = code, ClientId = clientId, RealmId = RealmId, RedirectUri = redirectUri, Expires = DateTime.UtcNow.AddMinutes(5) };
            // The realm is always the data file's single company, so the user never picks one. On
            // the service, a user whose sign-in reaches several companies chooses among them.
            Redirect(context, back + "&code=" + code + "&realmId=" + RealmId);
        }

        private static void Token(HttpListenerContext context)
        {
            string clientId = BasicClient(context);
            if (clientId == null) { OAuthError(context, 401, "invalid_client"); return; }
            var f = Server.Form(context);
            Grant grant;
            lock (Sync)
            {
                if (f["grant_type"] == "authorization_code")
                {
                    // a code is good once, for the client and redirect_uri it was issued to
                    if (!codes.TryGetValue(f["code"] ?? "", out grant) || grant.Expires < DateTime.UtcNow ||
                        grant.ClientId != clientId || grant.RedirectUri != f["redirect_uri"])
                        grant = null;
                    codes.Remove(f["code"] ?? "");
                }
                else if (f["grant_type"] == "refresh_token")
                {
                    // the refresh token rotates: the old one ends when a new one is handed out
                    if (!refreshTokens.TryGetValue(f["refresh_token"] ?? "", out grant) || grant.ClientId != clientId)
                        grant = null;
                    else
                        refreshTokens.Remove(f["refresh_token"]);
                }
                else { OAuthError(context, 400, "unsupported_grant_type"); return; }
                if (grant == null) { OAuthError(context, 400, "invalid_grant"); return; }
                string refresh = NewToken(), access = NewToken();
                // Expires is never read on the refresh branch, so a refresh token lasts until it
                // is used or revoked. The service's refresh tokens end after
                // x_refresh_token_expires_in seconds (8640000 seconds = 100 days).
                refreshTokens[refresh] = new Grant { Id = grant.Id, ClientId = clientId, RealmId = grant.RealmId, Expires = DateTime.UtcNow.AddDays(100) };
                SaveRefreshTokens();
                accessTokens[access] = new Grant { Id = grant.Id, ClientId = clientId, RealmId = grant.RealmId, Expires = DateTime.UtcNow.AddHours(1) };
                var reply = new JObject
                {
                    ["token_type"] = "bearer",
                    ["access_token"] = access,
                    ["expires_in"] = 3600,
                    ["refresh_token"] = refresh,
                    ["x_refresh_token_expires_in"] = 8640000,
                };
                Server.Reply(context, 200, "application/json", reply.ToString());
            }
        }

        private static void Revoke(HttpListenerContext context)
        {
            string clientId = BasicClient(context);
            if (clientId == null) { OAuthError(context, 401, "invalid_client"); return; }
            string token = Server.Form(context)["token"] ?? "";
            lock (Sync)
            {
                Grant grant;
                if (!refreshTokens.TryGetValue(token, out grant) && !accessTokens.TryGetValue(token, out grant))
                {
                    OAuthError(context, 400, "invalid_token");
                    return;
                }
                // revoking ends the whole authorization: its refresh and access tokens
                if (grant.ClientId != clientId) { OAuthError(context, 400, "invalid_token"); return; }
                foreach (var store in new[] { refreshTokens, accessTokens })
                    foreach (var key in store.Where(p => p.Value.Id == grant.Id).Select(p => p.Key).ToList())
                        store.Remove(key);
                SaveRefreshTokens();
            }
            Server.Reply(context, 200, "application/json", "{}");
        }

        // ---------------------------------------------------------------- API

        private static void Api(HttpListenerContext context)
        {
            // /v3/company/{realm}/{operation}
            string[] parts = context.Request.Url.AbsolutePath.Trim('/').Split('/');
            if (parts.Length != 4) { Fault(context, 404, "ValidationFault", "Unknown address " + context.Request.Url.AbsolutePath); return; }
            string realm = parts[2], operation = parts[3].ToLowerInvariant();
            string auth = context.Request.Headers["Authorization"] ?? "";
            Grant grant = null;
            lock (Sync)
                if (auth.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase))
                    accessTokens.TryGetValue(auth.Substring(7).Trim(), out grant);
            if (grant == null || grant.Expires < DateTime.UtcNow)
            {
                context.Response.AddHeader("WWW-Authenticate", "Bearer realm=\"accounting\"");
                Fault(context, 401, "AUTHENTICATION", "AuthenticationFailed; message=Token invalid or expired");
                return;
            }
            if (grant.RealmId != realm || realm != RealmId)
            {
                Fault(context, 403, "AuthorizationFault", "The token is not for company " + realm);
                return;
            }
            // Only GET query and POST billpayment exist here. Reads by id, a POST to query, and
            // creates or updates of other entities, all offered by the service, get a 400
            // ValidationFault instead.
            lock (Sync)
            {
                if (operation == "query" && context.Request.HttpMethod == "GET")
                    Query(context, context.Request.QueryString["query"] ?? "");
                else if (operation == "billpayment" && context.Request.HttpMethod == "POST")
                    AddBillPayment(context, Server.ReadBody(context));
                else
                    Fault(context, 400, "ValidationFault", "Unsupported operation " + context.Request.HttpMethod + " " + operation);
            }
        }

        /// <summary>
        /// ORDERBY and IN are not supported, although the service supports both. A query with
        /// ORDERBY either fails this pattern or has the clause swallowed by the where group, so
        /// ParseWhere throws. IN is an unknown operator. Both cases give a 400.
        /// </summary>
        private static readonly Regex SelectRx = new Regex(
            @"^\s*select\s+(?<fields>.+?)\s+from\s+(?<entity>\w+)(\s+where\s+(?<where>.*?))?" +
            @"(\s+startposition\s+(?<start>\d+))?(\s+maxresults\s+(?<max>\d+))?\s*$",
            RegexOptions.IgnoreCase | RegexOptions.Singleline);

        private static void Query(HttpListenerContext context, string query)
        {
            var m = SelectRx.Match(query);
            if (!m.Success) { Fault(context, 400, "ValidationFault", "QueryParserError: " + query); return; }
            string entity = m.Groups["entity"].Value;
            List<Func<XElement, bool>> conditions;
            try { conditions = ParseWhere(m.Groups["where"].Value); }
            catch (FormatException ex) { Fault(context, 400, "ValidationFault", "QueryParserError: " + ex.Message); return; }
            var rows = Company.Elements().Where(e => e.Name.LocalName.Equals(entity, StringComparison.OrdinalIgnoreCase) && conditions.All(c => c(e))).ToList();
            var response = new XElement(Fin + "QueryResponse");
            string fields = m.Groups["fields"].Value.Trim();
            if (Regex.IsMatch(fields, @"^count\s*\(\s*\*\s*\)$", RegexOptions.IgnoreCase))
                response.SetAttributeValue("totalCount", rows.Count);
            else
            {
                int start = m.Groups["start"].Success ? int.Parse(m.Groups["start"].Value) : 1;
                int max = Math.Min(m.Groups["max"].Success ? int.Parse(m.Groups["max"].Value) : 100, 1000);
                var page = rows.Skip(Math.Max(start, 1) - 1).Take(max).ToList();
                var wanted = fields == "*" ? null : new HashSet<string>(fields.Split(',').Select(s => s.Trim()).Append("Id"), StringComparer.OrdinalIgnoreCase);
                if (page.Count > 0)
                {
                    response.SetAttributeValue("startPosition", start);
                    response.SetAttributeValue("maxResults", page.Count);
                }
                foreach (var row in page)
                    response.Add(InFinance(wanted == null ? row : new XElement(row.Name, row.Attributes(), row.Elements().Where(e => wanted.Contains(e.Name.LocalName)))));
            }
            Xml(context, 200, response);
        }

        // The where clause: conditions joined by "and"; each is  field op value or field like 'pattern',
        // where op is one of = != < > <= >=.
        private static List<Func<XElement, bool>> ParseWhere(string where)
        {
            var result = new List<Func<XElement, bool>>();
            var tokens = Regex.Matches(where, @"\s*('(?:\\.|[^'\\])*'|<=|>=|!=|<>|[=<>(),]|[^\s=<>!(),']+)").Cast<Match>().Select(t => t.Groups[1].Value).ToList();
            int i = 0;
            Func<string> next = () => i < tokens.Count ? tokens[i++] : throw new FormatException("incomplete where clause: " + where);
            Func<string, string> literal = t => t.StartsWith("'") ? Regex.Replace(t.Substring(1, t.Length - 2), @"\\(.)", "$1") : t;
            while (i < tokens.Count)
            {
                string field = next(), op = next().ToLowerInvariant();
                if (op == "like")
                {
                    var rx = new Regex("^" + string.Join(".*", literal(next()).Split('%').Select(Regex.Escape)) + "$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                    result.Add(e => Value(e, field) != null && rx.IsMatch(Value(e, field)));
                }
                else if (new[] { "=", "!=", "<>", "<", ">", "<=", ">=" }.Contains(op))
                {
                    string value = literal(next());
                    result.Add(e =>
                    {
                        string v = Value(e, field);
                        if (v == null) return false;
                        int c = Compare(v, value);
                        switch (op)
                        {
                            case "=": return c == 0;
                            case "<": return c < 0;
                            case ">": return c > 0;
                            case "<=": return c <= 0;
                            case ">=": return c >= 0;
                            default: return c != 0;
                        }
                    });
                }
                else throw new FormatException("unknown operator " + op);
                if (i < tokens.Count && !next().Equals("and", StringComparison.OrdinalIgnoreCase))
                    throw new FormatException("and expected in " + where);
            }
            return result;
        }

        // A field of an entity: a child element (a reference gives its id), or a dotted path.
        private static string Value(XElement entity, string field)
        {
            XElement e = entity;
            foreach (string part in field.Split('.'))
            {
                e = e?.Elements().FirstOrDefault(c => c.Name.LocalName.Equals(part, StringComparison.OrdinalIgnoreCase));
            }
            return e?.Value;
        }

        // Numbers compare as numbers; everything else (dates are yyyy-MM-dd) as text, ignoring case.
        private static int Compare(string a, string b)
        {
            decimal x, y;
            if (decimal.TryParse(a, NumberStyles.Number, CultureInfo.InvariantCulture, out x) &&
                decimal.TryParse(b, NumberStyles.Number, CultureInfo.InvariantCulture, out y))
                return x.CompareTo(y);
            return string.Compare(a ?? "", b ?? "", StringComparison.OrdinalIgnoreCase);
        }

        // Adds a bill payment by check or credit card that pays existing bills of one vendor.
        private static void AddBillPayment(HttpListenerContext context, string body)
        {
            XElement payment;
            // Only an XML body is read. A JSON body, which is the service's usual form, fails to
            // parse and gets a 400.
            try { payment = XElement.Parse(body); }
            catch (Exception ex) { Fault(context, 400, "ValidationFault", "Request has invalid or unsupported property: " + ex.Message); return; }
            Func<XElement, string, XElement> child = (e, n) => e?.Elements().FirstOrDefault(c => c.Name.LocalName == n);
            string vendorId = (string)child(payment, "VendorRef");
            string payType = (string)child(payment, "PaymentType") ?? (string)child(payment, "PayType");
            string accountId = payType == "CreditCard" ? (string)child(child(payment, "CreditCardPayment"), "CCAccountRef")
                                                       : (string)child(child(payment, "CheckPayment"), "BankAccountRef");
            decimal total;
            string error = null;
            if (!Company.Elements("Vendor").Any(v => (string)v.Element("Id") == vendorId)) error = "VendorRef: unknown vendor " + vendorId;
            else if (payType != "Check" && payType != "CreditCard") error = "PayType must be Check or CreditCard";
            else if (!Company.Elements("Account").Any(a => (string)a.Element("Id") == accountId &&
                     (string)a.Element("AccountType") == (payType == "CreditCard" ? "Credit Card" : "Bank"))) error = "Unknown payment account " + accountId;
            else if (!decimal.TryParse((string)child(payment, "TotalAmt"), NumberStyles.Number, CultureInfo.InvariantCulture, out total) || total <= 0) error = "TotalAmt must be a positive amount";
            var links = new List<Tuple<XElement, decimal>>();
            foreach (var line in payment.Elements().Where(e => e.Name.LocalName == "Line"))
            {
                if (error != null) break;
                string billId = (string)child(child(line, "LinkedTxn"), "TxnId");
                var bill = Company.Elements("Bill").FirstOrDefault(b => (string)b.Element("Id") == billId && (string)b.Element("VendorRef") == vendorId);
                decimal amount;
                if (bill == null) error = "LinkedTxn: no bill " + billId + " of vendor " + vendorId;
                else if (!decimal.TryParse((string)child(line, "Amount"), NumberStyles.Number, CultureInfo.InvariantCulture, out amount) || amount <= 0 ||
                         amount > (decimal)bill.Element("Balance")) error = "Line amount exceeds the balance of bill " + billId;
                else links.Add(Tuple.Create(bill, amount));
            }
            if (error != null) { Fault(context, 400, "ValidationFault", error); return; }

            int id = Company.Elements().Select(e => (int?)e.Element("Id") ?? 0).DefaultIfEmpty(0).Max() + 1;
            string now = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:sszzz");
            var vendor = Company.Elements("Vendor").First(v => (string)v.Element("Id") == vendorId);
            var account = Company.Elements("Account").First(a => (string)a.Element("Id") == accountId);
            var stored = new XElement("BillPayment",
                new XElement("Id", id), new XElement("SyncToken", 0),
                new XElement("MetaData", new XElement("CreateTime", now), new XElement("LastUpdatedTime", now)),
                new XElement("DocNumber", (string)child(payment, "DocNumber") ?? ""),
                new XElement("TxnDate", (string)child(payment, "TxnDate") ?? DateTime.Today.ToString("yyyy-MM-dd")),
                child(payment, "PrivateNote") == null ? null : new XElement("PrivateNote", (string)child(payment, "PrivateNote")),
                links.Select(l => new XElement("Line", new XElement("Amount", l.Item2.ToString("F2", CultureInfo.InvariantCulture)),
                    new XElement("LinkedTxn", new XElement("TxnId", (string)l.Item1.Element("Id")), new XElement("TxnType", "Bill")))),
                new XElement("VendorRef", new XAttribute("name", (string)vendor.Element("DisplayName")), vendorId),
                new XElement("PayType", payType),
                new XElement(payType == "CreditCard" ? "CreditCardPayment" : "CheckPayment",
                    new XElement(payType == "CreditCard" ? "CCAccountRef" : "BankAccountRef", new XAttribute("name", (string)account.Element("Name")), accountId)),
                new XElement("TotalAmt", ((string)child(payment, "TotalAmt")).Trim()));
            foreach (var l in links)
                l.Item1.SetElementValue("Balance", ((decimal)l.Item1.Element("Balance") - l.Item2).ToString("F2", CultureInfo.InvariantCulture));
            Company.Add(stored);
            Xml(context, 200, InFinance(stored));
        }

        // ---------------------------------------------------------------- helpers

        private static XElement FindClient(string clientId) =>
            string.IsNullOrEmpty(clientId) ? null : Company.Elements("Client").FirstOrDefault(c => (string)c.Attribute("id") == clientId);

        // The client id of a request's HTTP Basic credentials, or null when they don't fit a client.
        private static string BasicClient(HttpListenerContext context)
        {
            string auth = context.Request.Headers["Authorization"] ?? "";
            if (!auth.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase)) return null;
            string pair;
            try { pair = Encoding.UTF8.GetString(Convert.FromBase64String(auth.Substring(6).Trim())); }
            catch (FormatException) { return null; }
            int colon = pair.IndexOf(':');
            if (colon < 0) return null;
            var client = FindClient(pair.Substring(0, colon));
            return client != null && (string)client.Attribute("secret") == pair.Substring(colon + 1) ? pair.Substring(0, colon) : null;
        }

        private static bool IsLoopback(string uri)
        {
            Uri u;
            return Uri.TryCreate(uri ?? "", UriKind.Absolute, out u) && u.Scheme == "http" && u.IsLoopback;
        }

        private static string NewToken() => Guid.NewGuid().ToString("N") + Guid.NewGuid().ToString("N");

        private static void Redirect(HttpListenerContext context, string url)
        {
            context.Response.RedirectLocation = url;
            Server.Reply(context, 302, "text/html", Page("Redirect", $"<a href=\"{HttpUtility.HtmlAttributeEncode(url)}\">Continue</a>"));
        }

        private static string Page(string title, string body) =>
            $"<!DOCTYPE html><html><head><title>{HttpUtility.HtmlEncode(title)}</title></head><body><h1>{HttpUtility.HtmlEncode(title)}</h1>{body}</body></html>";

        private static void OAuthError(HttpListenerContext context, int status, string error) =>
            Server.Reply(context, status, "application/json", new JObject { ["error"] = error }.ToString());

        private static XElement InFinance(XElement e) =>
            new XElement(Fin + e.Name.LocalName, e.Attributes(), e.Nodes().Select(n => n is XElement c ? InFinance(c) : n));

        /// <summary>
        /// Replies are always XML. The service answers in JSON when the request's Accept header
        /// asks for it.
        /// </summary>
        private static void Xml(HttpListenerContext context, int status, XElement content)
        {
            var doc = new XElement(Fin + "IntuitResponse", new XAttribute("time", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss.fffzzz")), content);
            Server.Reply(context, status, "application/xml", doc.ToString(SaveOptions.DisableFormatting));
        }

        /// <summary>
        /// Every fault except a 401 carries error code 4000. The service gives a distinct code for
        /// each kind of error.
        /// </summary>
        private static void Fault(HttpListenerContext context, int status, string type, string message) =>
            Xml(context, status, new XElement(Fin + "Fault", new XAttribute("type", type),
                new XElement(Fin + "Error", new XAttribute("code", status == 401 ? "3200" : "4000"), new XElement(Fin + "Message", message))));
    }
}
