// Stand-in for the namespace Microsoft.Web.WebView2.Core of the NuGet package Microsoft.Web.WebView2 (whose
// browser needs Windows' native WebView2Loader.dll): loads pages over HTTP, keeps the page it loaded, and
// answers the two script forms the callers use (an element's value by id; the document's outer HTML).
// Only the members that the program's files call are here.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Web;
using HtmlAgilityPack;

namespace Microsoft.Web.WebView2.Core
{
    public class CoreWebView2Environment
    {
        internal readonly CookieContainer Cookies = new CookieContainer();

        /// <summary>
        /// The two folder arguments are ignored here and every call makes a new, independent
        /// environment, whereas in WebView2 they choose the browser runtime folder and the user
        /// data folder where cookies and cache are kept.
        /// </summary>
        public static Task<CoreWebView2Environment> CreateAsync(string browserExecutableFolder = null, string userDataFolder = null)
        {
            return Task.FromResult(new CoreWebView2Environment());
        }

        // headers: "Name: value" lines separated by CR LF.
        public CoreWebView2WebResourceRequest CreateWebResourceRequest(string uri, string Method, Stream postData, string Headers)
        {
            byte[] body = null;
            if (postData != null)
                using (var copy = new MemoryStream()) { postData.CopyTo(copy); body = copy.ToArray(); }
            return new CoreWebView2WebResourceRequest(new Uri(uri), Method, body, Headers);
        }
    }

    public class CoreWebView2WebResourceRequest
    {
        internal readonly Uri Uri;
        internal readonly string Method;
        internal readonly byte[] Content;
        internal readonly string Headers;

        internal CoreWebView2WebResourceRequest(Uri uri, string method, byte[] content, string headers)
        {
            Uri = uri; Method = string.IsNullOrEmpty(method) ? "GET" : method.ToUpperInvariant(); Content = content; Headers = headers ?? "";
        }
    }

    public class CoreWebView2Settings
    {
        public bool AreBrowserAcceleratorKeysEnabled { get; set; } = true;
        public bool AreDefaultContextMenusEnabled { get; set; } = true;
    }

    public class CoreWebView2CreationProperties
    {
    }

    public class CoreWebView2NavigationCompletedEventArgs : EventArgs
    {
    }

    public class CoreWebView2ExecuteScriptResult
    {
        public bool Succeeded { get; internal set; }
        // The script's value as JSON ("null" when it failed or gave undefined).
        public string ResultAsJson { get; internal set; } = "null";
    }

    public class CoreWebView2
    {
        private static readonly Regex ValueById = new Regex(@"^\s*document\.getElementById\(\s*(['""])(.*?)\1\s*\)\.value\s*;?\s*$");
        private static readonly Regex OuterHtml = new Regex(@"^\s*document\.documentElement\.outerHTML\s*;?\s*$");
        private static readonly HashSet<string> HasValue = new HashSet<string> { "input", "select", "textarea", "button", "option" };

        private readonly WinForms.WebView2 owner;
        private string source = "about:blank";
        internal HtmlDocument Document = new HtmlDocument();

        internal CoreWebView2(WinForms.WebView2 owner, CoreWebView2Environment environment)
        {
            this.owner = owner;
            Environment = environment;
        }

        public CoreWebView2Environment Environment { get; }
        public CoreWebView2Settings Settings { get; } = new CoreWebView2Settings();

        // The address of the page shown (after redirects).
        public string Source => source;

        /// <summary>
        /// The page is fetched and shown on the calling thread before this returns, while WebView2
        /// only starts the navigation here and loads the page asynchronously.
        /// </summary>
        public void NavigateWithWebResourceRequest(CoreWebView2WebResourceRequest Request)
        {
            Load(Request.Method, Request.Uri, Request.Content, Request.Headers);
        }

        public Task<CoreWebView2ExecuteScriptResult> ExecuteScriptWithResultAsync(string javaScript)
        {
            var result = new CoreWebView2ExecuteScriptResult();
            // Only the two script shapes matched below are understood; any other script, even
            // valid JavaScript, leaves Succeeded false and ResultAsJson "null", whereas WebView2
            // runs any script against the live page.
            Match m = ValueById.Match(javaScript ?? "");
            if (m.Success)
            {
                HtmlNode element = Document.GetElementbyId(m.Groups[2].Value);
                if (element != null)   // getElementById(...) is null: the script throws
                {
                    result.Succeeded = true;
                    if (HasValue.Contains(element.Name))
                        result.ResultAsJson = HttpUtility.JavaScriptStringEncode(owner.ValueOf(element), true);
                }
            }
            else if (OuterHtml.IsMatch(javaScript ?? ""))
            {
                HtmlNode html = Document.DocumentNode.SelectSingleNode("/html") ?? Document.DocumentNode;
                result.Succeeded = true;
                result.ResultAsJson = HttpUtility.JavaScriptStringEncode(html.OuterHtml, true);
            }
            return Task.FromResult(result);
        }

        // Sends the request, keeps the page it answers with, shows it and raises NavigationCompleted.
        internal void Load(string method, Uri uri, byte[] body, string headers)
        {
            string html;
            try
            {
                var request = (HttpWebRequest)WebRequest.Create(uri);
                request.Method = method;
                request.CookieContainer = Environment.Cookies;
                foreach (string line in (headers ?? "").Split(new[] { "\r\n", "\n" }, StringSplitOptions.RemoveEmptyEntries))
                {
                    int colon = line.IndexOf(':');
                    if (colon <= 0) continue;
                    string name = line.Substring(0, colon).Trim(), value = line.Substring(colon + 1).Trim();
                    if (name.Equals("Content-Type", StringComparison.OrdinalIgnoreCase)) request.ContentType = value;
                    else request.Headers[name] = value;
                }
                if (body != null && method != "GET")
                {
                    if (request.ContentType == null) request.ContentType = "application/x-www-form-urlencoded";
                    request.ContentLength = body.Length;
                    using (Stream s = request.GetRequestStream()) s.Write(body, 0, body.Length);
                }
                HttpWebResponse response;
                try { response = (HttpWebResponse)request.GetResponse(); }
                catch (WebException ex) when (ex.Response != null) { response = (HttpWebResponse)ex.Response; }
                using (response)
                using (var reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
                {
                    source = response.ResponseUri.ToString();
                    html = reader.ReadToEnd();
                    if (!(response.ContentType ?? "").StartsWith("text/html", StringComparison.OrdinalIgnoreCase))
                        html = "<html><body><pre>" + HttpUtility.HtmlEncode(html) + "</pre></body></html>";
                }
            }
            catch (Exception ex)
            {
                // A failed request shows this local error page and still raises
                // NavigationCompleted, whereas WebView2 reports failure through the IsSuccess and
                // WebErrorStatus of its event arguments, which this stub's arguments lack.
                source = uri.ToString();
                html = "<html><body><h3>The page could not be loaded</h3><p>" + HttpUtility.HtmlEncode(uri + ": " + ex.Message) + "</p></body></html>";
            }
            var document = new HtmlDocument();
            document.LoadHtml(html);
            Document = document;
            owner.Render(document);
            owner.RaiseNavigationCompleted(new CoreWebView2NavigationCompletedEventArgs());
        }
    }
}
