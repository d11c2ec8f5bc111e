// Stand-in servers for Security: one program that serves, on 127.0.0.1, every outside server the
// project talks to (the vendor's web services and site, the online accounting service and its
// sign-in). Each service is a static class in this folder whose name ends in "Service" with a
// static Register() that adds its routes; Server finds them all when it starts.
//   mono StubServers.exe [port] [data folder]      (default 8089 and the data folder beside the program)
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Text;
using System.Web;
using System.Xml.Linq;

namespace StubServers
{
    public delegate void Handler(HttpListenerContext context);

    public static class Server
    {
        public const int DefaultPort = 8089;

        // Routes by path prefix (case-insensitive); the longest prefix that fits a request wins.
        public static readonly Dictionary<string, Handler> Routes = new Dictionary<string, Handler>(StringComparer.OrdinalIgnoreCase);

        // The folder of the services' data files.
        public static string DataFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data");

        // The address the server answers on, ending in "/".
        public static string BaseUrl { get; private set; }

        private static HttpListener listener;

        public static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : DefaultPort;
            if (args.Length > 1) DataFolder = Path.GetFullPath(args[1]);
            Start(port);
            Console.WriteLine("Stand-in servers on " + BaseUrl + " (data: " + DataFolder + "); Ctrl+C stops them.");
            System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
        }

        // Starts the server on the port given (0: a free port) and returns its base URL.
        public static string Start(int port = 0, string dataFolder = null)
        {
            if (dataFolder != null) DataFolder = dataFolder;
            if (listener != null) return BaseUrl;
            if (port == 0) port = FreePort();
            BaseUrl = "http://127.0.0.1:" + port + "/";
            if (Routes.Count == 0)
                foreach (var type in typeof(Server).Assembly.GetTypes().Where(t => t.Name.EndsWith("Service")))
                    type.GetMethod("Register", BindingFlags.Public | BindingFlags.Static)?.Invoke(null, null);
            listener = new HttpListener();
            listener.Prefixes.Add(BaseUrl);
            listener.Start();
            listener.BeginGetContext(OnRequest, null);
            return BaseUrl;
        }

        private static int FreePort()
        {
            var probe = new System.Net.Sockets.TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        private static void OnRequest(IAsyncResult result)
        {
            HttpListenerContext context;
            try
            {
                context = listener.EndGetContext(result);
                listener.BeginGetContext(OnRequest, null);
            }
            catch (Exception) { return; }
            try
            {
                string path = System.Text.RegularExpressions.Regex.Replace(context.Request.Url.AbsolutePath, "/{2,}", "/");  // "a//b" as "a/b"
                var route = Routes.Keys.Where(p => path.StartsWith(p, StringComparison.OrdinalIgnoreCase))
                                       .OrderByDescending(p => p.Length).FirstOrDefault();
                if (route == null) Reply(context, 404, "text/plain", "Not found: " + path);
                else Routes[route](context);
            }
            catch (Exception ex)
            {
                try { Reply(context, 500, "text/plain", ex.ToString()); } catch (Exception) { }
            }
        }

        // Writes a reply and closes the request.
        public static void Reply(HttpListenerContext context, int status, string contentType, string body)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(body ?? "");
            context.Response.StatusCode = status;
            context.Response.ContentType = contentType + "; charset=utf-8";
            context.Response.ContentLength64 = bytes.Length;
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.OutputStream.Close();
        }

        public static string ReadBody(HttpListenerContext context)
        {
            using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                return reader.ReadToEnd();
        }

        public static readonly XNamespace Tempuri = "http://tempuri.org/";

        // A SOAP 1.1 document/literal service of one operation in Tempuri: answers
        // <operation>Response><operation>Result> with what result makes of the call's element.
        public static void Soap(HttpListenerContext context, string operation, Func<XElement, object> result)
        {
            XNamespace soap = "http://schemas.xmlsoap.org/soap/envelope/";
            XElement call;
            try { call = XDocument.Parse(ReadBody(context)).Descendants(soap + "Body").Elements().First(); }
            catch (Exception) { Reply(context, 400, "text/plain", "A SOAP request is expected."); return; }
            if (call.Name != Tempuri + operation)
            {
                Reply(context, 500, "text/xml", new XElement(soap + "Envelope", new XElement(soap + "Body", new XElement(soap + "Fault",
                    new XElement("faultcode", "soap:Client"), new XElement("faultstring", "Unknown operation " + call.Name.LocalName)))).ToString());
                return;
            }
            var reply = new XElement(soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", soap.NamespaceName),
                new XElement(soap + "Body", new XElement(Tempuri + (operation + "Response"), new XElement(Tempuri + (operation + "Result"), result(call)))));
            Reply(context, 200, "text/xml", "<?xml version=\"1.0\" encoding=\"utf-8\"?>" + reply.ToString(SaveOptions.DisableFormatting));
        }

        // The fields of a form post (application/x-www-form-urlencoded) or of the query string.
        public static System.Collections.Specialized.NameValueCollection Form(HttpListenerContext context)
        {
            return context.Request.HttpMethod == "POST" ? HttpUtility.ParseQueryString(ReadBody(context))
                                                        : HttpUtility.ParseQueryString(context.Request.Url.Query);
        }
    }
}
