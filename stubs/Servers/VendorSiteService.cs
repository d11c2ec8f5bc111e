// Stand-in for the vendor's site under /appcore/: the registration and activation pages that the program's
// registration window opens, the demo and purchase pages, the connection-error and update pages, and the
// JSON services behind them (business registration, key validation, subscription status); and the site's
// home page (/) and help pages (/cs/{product}/Help.aspx) that the program's Help menu opens. It registers
// businesses in its data file (data/vendorsite.json). It is a licence and billing stand-in: it issues no
// key, refuses every key and subscription, and the shop takes no payment (every order stays unpaid).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Web;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace StubServers
{
    public static class VendorSiteService
    {
        private const string Prefix = "/appcore/";
        private static readonly object Gate = new object();

        // Registration form fields: name, label, required.
        private static readonly string[][] RegFields = {
            new[] { "BusinessName", "Business name", "y" }, new[] { "FirstName", "Contact first name", "y" },
            new[] { "LastName", "Contact last name", "y" }, new[] { "Email", "Email", "y" },
            new[] { "PhoneNbr", "Phone", "" }, new[] { "Addr1", "Address", "" }, new[] { "Addr2", "Address line 2", "" },
            new[] { "City", "City", "" }, new[] { "State", "State / province", "" }, new[] { "Zip", "ZIP / postal code", "" } };
        private static readonly string[] Versions = { "Pro", "Premier", "Enterprise", "Online Edition" };
        private static readonly string[] Years = { "2024", "2023", "2022", "2021", "2020" };
        private static readonly string[] Countries = { "US", "CA", "UK" };

        public class Business
        {
            public int BusinessID;
            public string FSPID, ProductName, ProductVersion, BusinessName, FirstName, LastName, Email, PhoneNbr,
                          Addr1, Addr2, City, State, Zip, QBVersion, QBYear, QBCountry;
            public DateTime Registered;
        }

        public class Order
        {
            public int OrderID, BusinessID;
            public string ProductName, Plan, Status;
            public DateTime Placed;
        }

        public class SiteData
        {
            public int NextBusinessID = 1001;
            public int NextOrderID = 1;
            public Dictionary<string, string> LatestVersions = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            public List<Business> Businesses = new List<Business>();
            public List<Order> Orders = new List<Order>();
        }

        public static void Register()
        {
            Server.Routes[Prefix] = Handle;
            Server.Routes["/cs/"] = Help;
            Server.Routes["/"] = Home;
        }

        private static string DataFile => Path.Combine(Server.DataFolder, "vendorsite.json");

        private static SiteData Load()
        {
            return File.Exists(DataFile) ? JsonConvert.DeserializeObject<SiteData>(File.ReadAllText(DataFile)) : new SiteData();
        }

        private static void Save(SiteData data)
        {
            Directory.CreateDirectory(Server.DataFolder);
            File.WriteAllText(DataFile, JsonConvert.SerializeObject(data, Formatting.Indented));
        }

        private static void Handle(HttpListenerContext context)
        {
            string page = context.Request.Url.AbsolutePath.Substring(Prefix.Length).Trim('/').ToLowerInvariant();
            bool post = context.Request.HttpMethod == "POST";
            lock (Gate)
            {
                switch (page)
                {
                    case "registration": if (post) RegistrationPost(context); else RegistrationForm(context, Server.Form(context), ""); return;
                    case "registration/activate": Activate(context, post); return;
                    case "registration/demo": Demo(context); return;
                    case "registration/purchase": PurchaseChosen(context); return;
                    case "purchase": Purchase(context, post); return;
                    case "error/qbdconnectionerror": ConnectionError(context, post); return;
                    case "update": Update(context, post); return;
                    case "api/registerbusiness": ApiRegisterBusiness(context); return;
                    case "api/validatekey": ApiValidateKey(context); return;
                    case "api/subscriptionstatus": ApiSubscriptionStatus(context); return;
                }
            }
            NotFound(context);
        }

        private static void NotFound(HttpListenerContext context) => Server.Reply(context, 404, "text/plain", "Not found: " + context.Request.Url.AbsolutePath);

        // ---- pages ----

        // The help page of a product: /cs/{product}/Help.aspx?topic=...&section=...
        private static void Help(HttpListenerContext context)
        {
            string[] path = context.Request.Url.AbsolutePath.Trim('/').Split('/');
            if (path.Length != 3 || !path[2].Equals("Help.aspx", StringComparison.OrdinalIgnoreCase)) { NotFound(context); return; }
            var f = Server.Form(context);
            Html(context, "Help", "<h2>" + H(path[1]) + " help</h2><p>Topic: " + H(f["topic"]) + "</p><p>Section: " + H(f["section"]) + "</p>");
        }

        // The home page: links to the registration and the shop.
        private static void Home(HttpListenerContext context)
        {
            if (context.Request.Url.AbsolutePath != "/") { NotFound(context); return; }
            Html(context, "Home", "<h2>Home</h2><ul><li><a href=\"" + Prefix + "Registration\">Registration</a></li><li><a href=\"" + Prefix + "Purchase\">Shop</a></li></ul>");
        }

        private static void RegistrationForm(HttpListenerContext context, System.Collections.Specialized.NameValueCollection f, string error)
        {
            var b = new StringBuilder();
            b.Append("<h2>Register ").Append(H(f["productname"])).Append("</h2>");
            if (error.Length > 0) b.Append("<p><b>").Append(H(error)).Append("</b></p>");
            b.Append("<form method=\"post\" action=\"").Append(Prefix).Append("Registration\">")
             .Append(Hidden("fspid", f["fspid"])).Append(Hidden("productname", f["productname"])).Append(Hidden("productversion", f["productversion"]));
            foreach (string[] field in RegFields)
                b.Append("<p>").Append(H(field[1])).Append(field[2] == "y" ? " *" : "").Append(" <input type=\"text\" name=\"").Append(field[0])
                 .Append("\" id=\"").Append(field[0]).Append("\" value=\"").Append(H(f[field[0]])).Append("\"></p>");
            b.Append("<p>Accounting software ").Append(Select("QBVersion", Versions, f["QBVersion"])).Append(" year ").Append(Select("QBYear", Years, f["QBYear"]))
             .Append(" country ").Append(Select("QBCountry", Countries, f["QBCountry"])).Append("</p>")
             .Append("<p><input type=\"submit\" value=\"Register\"></p></form>");
            Html(context, "Registration", b.ToString());
        }

        private static void RegistrationPost(HttpListenerContext context)
        {
            var f = Server.Form(context);
            var missing = RegFields.Where(x => x[2] == "y" && string.IsNullOrWhiteSpace(f[x[0]])).Select(x => x[1]).ToList();
            if (missing.Count > 0) { RegistrationForm(context, f, "Please fill in: " + string.Join(", ", missing) + "."); return; }
            Business bus = AddBusiness(f);
            var b = new StringBuilder();
            b.Append(Hidden("hdnAction", "registered")).Append(Hidden("hdnBusinessID", bus.BusinessID.ToString()))
             .Append(Hidden("hdnBusinessName", bus.BusinessName)).Append(Hidden("hdnFirstName", bus.FirstName)).Append(Hidden("hdnLastName", bus.LastName))
             .Append(Hidden("hdnEmail", bus.Email)).Append(Hidden("hdnPhoneNbr", bus.PhoneNbr)).Append(Hidden("hdnAddr1", bus.Addr1))
             .Append(Hidden("hdnAddr2", bus.Addr2)).Append(Hidden("hdnCity", bus.City)).Append(Hidden("hdnState", bus.State))
             .Append(Hidden("hdnZip", bus.Zip)).Append(Hidden("hdnQBVersion", bus.QBVersion)).Append(Hidden("hdnQBYear", bus.QBYear))
             .Append(Hidden("hdnQBCountry", bus.QBCountry))
             .Append("<h2>Thank you</h2><p>").Append(H(bus.BusinessName)).Append(" is registered for ").Append(H(bus.ProductName))
             .Append(" with business ID ").Append(bus.BusinessID).Append(".</p>");
            b.Append(Choices(bus.BusinessID, bus.ProductName, bus.ProductVersion));
            Html(context, "Registered", b.ToString());
        }

        private static Business AddBusiness(System.Collections.Specialized.NameValueCollection f)
        {
            SiteData data = Load();
            var bus = new Business {
                BusinessID = data.NextBusinessID++, FSPID = f["fspid"] ?? f["FSPID"], ProductName = f["productname"] ?? f["ProductName"],
                ProductVersion = f["productversion"] ?? f["ProductVersion"], BusinessName = f["BusinessName"], FirstName = f["FirstName"],
                LastName = f["LastName"], Email = f["Email"], PhoneNbr = f["PhoneNbr"], Addr1 = f["Addr1"], Addr2 = f["Addr2"], City = f["City"],
                State = f["State"], Zip = f["Zip"], QBVersion = f["QBVersion"], QBYear = f["QBYear"], QBCountry = f["QBCountry"], Registered = DateTime.Now };
            data.Businesses.Add(bus);
            Save(data);
            return bus;
        }

        // The activation page: a key can be entered, and is always refused (this stand-in issues none).
        private static void Activate(HttpListenerContext context, bool post)
        {
            var f = Server.Form(context);
            Business bus = Find(Load(), f["businessid"]);
            var b = new StringBuilder("<h2>Activate ").Append(H(f["productname"])).Append("</h2>");
            if (bus == null)
            {
                b.Append("<p>Business ID ").Append(H(f["businessid"])).Append(" is not registered.</p>")
                 .Append("<p><a href=\"").Append(Prefix).Append("Registration?productname=").Append(U(f["productname"]))
                 .Append("&amp;productversion=").Append(U(f["productversion"])).Append("\">Register</a></p>");
                Html(context, "Activation", b.ToString());
                return;
            }
            if (post)
                b.Append("<p><b>The activation key ").Append(H(f["ActivationKey"])).Append(" is not valid for business ").Append(bus.BusinessID)
                 .Append(": no key was issued and no paid subscription is on record.</b></p>");
            b.Append("<p>").Append(H(bus.BusinessName)).Append(" (business ID ").Append(bus.BusinessID).Append(")</p>")
             .Append("<form method=\"post\" action=\"").Append(Prefix).Append("Registration/Activate\">")
             .Append(Hidden("businessid", bus.BusinessID.ToString())).Append(Hidden("productname", f["productname"])).Append(Hidden("productversion", f["productversion"]))
             .Append("<p>Activation key <input type=\"text\" name=\"ActivationKey\" id=\"ActivationKey\" value=\"\"> <input type=\"submit\" value=\"Activate\"></p></form>")
             .Append(Choices(bus.BusinessID, f["productname"], f["productversion"]));
            Html(context, "Activation", b.ToString());
        }

        // The demo is offered to registered businesses only (the program needs the registration it wrote).
        private static void Demo(HttpListenerContext context)
        {
            var f = Server.Form(context);
            Business bus = Find(Load(), f["businessid"]);
            if (bus == null) { Html(context, "Demo", "<p>Please register first: business ID " + H(f["businessid"]) + " is not registered.</p>"); return; }
            Html(context, "Demo", Hidden("hdnAction", "demo") + "<h2>Demo</h2><p>The demo of " + H(f["productname"]) + " starts for " + H(bus.BusinessName) + ".</p>");
        }

        private static void PurchaseChosen(HttpListenerContext context)
        {
            var f = Server.Form(context);
            Html(context, "Purchase", Hidden("hdnAction", "purchase") + "<h2>Purchase</h2><p>The shop opens in your browser: <a href=\"" + Prefix
                 + "Purchase?businessid=" + U(f["businessid"]) + "&amp;productname=" + U(f["productname"]) + "\">shop</a>.</p>"
                 + Choices(ToInt(f["businessid"]), f["productname"], f["productversion"]));
        }

        // The shop: an order can be placed; no payment is taken, so it stays unpaid.
        private static void Purchase(HttpListenerContext context, bool post)
        {
            var f = Server.Form(context);
            SiteData data = Load();
            Business bus = Find(data, f["businessid"]);
            if (bus == null) { Html(context, "Purchase", "<p>Business ID " + H(f["businessid"]) + " is not registered; please register first.</p>"); return; }
            if (post)
            {
                var order = new Order { OrderID = data.NextOrderID++, BusinessID = bus.BusinessID, ProductName = f["productname"], Plan = f["Plan"], Status = "Unpaid", Placed = DateTime.Now };
                data.Orders.Add(order);
                Save(data);
                Html(context, "Purchase", Hidden("hdnStatus", "unpaid") + "<h2>Order " + order.OrderID + " is unpaid</h2><p>No payment was received for "
                     + H(order.Plan) + " of " + H(order.ProductName) + "; the subscription is not active.</p>");
                return;
            }
            Html(context, "Purchase", "<h2>Buy " + H(f["productname"]) + "</h2><form method=\"post\" action=\"" + Prefix + "Purchase\">"
                 + Hidden("businessid", bus.BusinessID.ToString()) + Hidden("productname", f["productname"])
                 + "<p>Plan " + Select("Plan", new[] { "Monthly", "Yearly" }, null) + "</p><p>Card holder <input type=\"text\" name=\"CardHolder\"></p>"
                 + "<p><input type=\"submit\" value=\"Pay\"></p></form>");
        }

        // The accounting-connection error page: "Try again" answers hdnStatus=success, hdnAction=tryagain.
        private static void ConnectionError(HttpListenerContext context, bool post)
        {
            var f = Server.Form(context);
            if (post)
            {
                string action = f["action"] == "tryagain" ? "tryagain" : "cancel";
                Html(context, "Connection error", Hidden("hdnStatus", "success") + Hidden("hdnAction", action)
                     + "<p>" + (action == "tryagain" ? "Trying again." : "Cancelled.") + "</p>");
                return;
            }
            Html(context, "Connection error", "<h2>" + H(f["productname"]) + " could not connect to the accounting software</h2>"
                 + "<p>Error " + H(f["ErrorCode"]) + ": " + H(f["ErrorMsg"]) + "</p>"
                 + "<p>Make sure the accounting software is running with the company file open, then try again.</p>"
                 + "<form method=\"post\" action=\"" + Prefix + "Error/QBDConnectionError\">" + Hidden("fspid", f["fspid"]) + Hidden("productname", f["productname"])
                 + "<button type=\"submit\" name=\"action\" value=\"tryagain\">Try again</button> <button type=\"submit\" name=\"action\" value=\"cancel\">Cancel</button></form>");
        }

        // The update page: compares the version given with the latest on record. Its answer carries
        // hdnStatus and cbxDontShow = success (webviewUpdate reads cbxDontShow) and hdnAction.
        private static void Update(HttpListenerContext context, bool post)
        {
            var f = Server.Form(context);
            if (post)
            {
                string action = f["action"] == "tryagain" ? "tryagain" : "close";
                Html(context, "Update", Hidden("hdnStatus", "success") + Hidden("cbxDontShow", "success") + Hidden("hdnAction", action)
                     + Hidden("hdnDontShow", f["cbxDontShow"] == null ? "off" : "on") + "<p>Done.</p>");
                return;
            }
            string latest;
            Load().LatestVersions.TryGetValue(f["productname"] ?? "", out latest);
            Version have, newest;
            bool newer = latest != null && Version.TryParse(f["productversion"] ?? "", out have) && Version.TryParse(latest, out newest) && newest > have;
            Html(context, "Update", "<h2>" + H(f["productname"]) + " " + H(f["productversion"]) + "</h2><p>"
                 + (newer ? "Version " + H(latest) + " is available." : "You have the latest version.") + "</p>"
                 + "<form method=\"post\" action=\"" + Prefix + "Update\"><p><input type=\"checkbox\" id=\"cbxDontShow\" name=\"cbxDontShow\"> Do not show this again</p>"
                 + "<button type=\"submit\" name=\"action\" value=\"tryagain\">Check again</button> <button type=\"submit\" name=\"action\" value=\"close\">Close</button></form>");
        }

        // ---- JSON services ----

        // POST a JSON object (BusinessName, ContactFirstName, ContactLastName, Email, PhoneNbr, Addr1, Addr2, City,
        // State, Zip, SoftwareVersion, SoftwareYear, CountryCode, FSPID, ProductName): {"BusinessID": n}.
        private static void ApiRegisterBusiness(HttpListenerContext context)
        {
            JObject req = JsonBody(context);
            if (req == null || string.IsNullOrWhiteSpace((string)req["BusinessName"]) || string.IsNullOrWhiteSpace((string)req["Email"]))
            {
                Json(context, 400, new JObject { ["Error"] = "BusinessName and Email are required." });
                return;
            }
            var f = new System.Collections.Specialized.NameValueCollection {
                ["fspid"] = (string)req["FSPID"], ["productname"] = (string)req["ProductName"], ["BusinessName"] = (string)req["BusinessName"],
                ["FirstName"] = (string)req["ContactFirstName"], ["LastName"] = (string)req["ContactLastName"], ["Email"] = (string)req["Email"],
                ["PhoneNbr"] = (string)req["PhoneNbr"], ["Addr1"] = (string)req["Addr1"], ["Addr2"] = (string)req["Addr2"], ["City"] = (string)req["City"],
                ["State"] = (string)req["State"], ["Zip"] = (string)req["Zip"], ["QBVersion"] = (string)req["SoftwareVersion"],
                ["QBYear"] = (string)req["SoftwareYear"], ["QBCountry"] = (string)req["CountryCode"] };
            Json(context, 200, new JObject { ["BusinessID"] = AddBusiness(f).BusinessID });
        }

        // POST {"ProductName", "SoftwareKey"}: {"Valid": false, "Reason": ...}. Only a key this site issued
        // could pass, and it issues none.
        private static void ApiValidateKey(HttpListenerContext context)
        {
            JObject req = JsonBody(context) ?? new JObject();
            Json(context, 200, new JObject { ["Valid"] = false, ["ProductName"] = req["ProductName"], ["Reason"] = "The key was not issued by the vendor." });
        }

        // POST {"BusinessID", "SoftwareKey", "ProductName", "Demo"}:
        // {"SubscriptionStatus": "Invalid", "BusinessID", "ProductName", "Reason"}.
        // No subscription is ever paid, so the status is always Invalid.
        private static void ApiSubscriptionStatus(HttpListenerContext context)
        {
            JObject req = JsonBody(context) ?? new JObject();
            string id = (string)req["BusinessID"], product = (string)req["ProductName"];
            SiteData data = Load();
            Business bus = Find(data, id);
            string reason = bus == null ? "Business ID " + id + " is not registered."
                          : data.Orders.Any(o => o.BusinessID == bus.BusinessID) ? "No payment was received for the orders of business " + id + "."
                          : "Business " + id + " has no subscription.";
            Json(context, 200, new JObject { ["SubscriptionStatus"] = "Invalid", ["BusinessID"] = id, ["ProductName"] = product, ["Reason"] = reason });
        }

        // ---- helpers ----

        private static string Choices(int businessId, string product, string version)
        {
            string q = H("?businessid=" + businessId + "&productname=" + U(product) + "&productversion=" + U(version));
            return "<ul><li><a href=\"" + Prefix + "Registration/Demo" + q + "\">Start the demo</a></li>"
                 + "<li><a href=\"" + Prefix + "Registration/Activate" + q + "\">Enter an activation key</a></li>"
                 + "<li><a href=\"" + Prefix + "Registration/Purchase" + q + "\">Purchase a subscription</a></li></ul>";
        }

        private static Business Find(SiteData data, string businessId)
        {
            int id = ToInt(businessId);
            return data.Businesses.FirstOrDefault(b => b.BusinessID == id);
        }

        private static int ToInt(string s)
        {
            int n;
            return int.TryParse(s, out n) ? n : 0;
        }

        private static JObject JsonBody(HttpListenerContext context)
        {
            try { return JObject.Parse(Server.ReadBody(context)); } catch (JsonException) { return null; }
        }

        private static void Json(HttpListenerContext context, int status, JObject body)
        {
            Server.Reply(context, status, "application/json", body.ToString(Formatting.None));
        }

        private static void Html(HttpListenerContext context, string title, string body)
        {
            Server.Reply(context, 200, "text/html", "<!DOCTYPE html><html><head><title>" + H(title) + "</title></head><body>" + body + "</body></html>");
        }

        private static string Hidden(string id, string value)
        {
            return "<input type=\"hidden\" id=\"" + id + "\" name=\"" + id + "\" value=\"" + H(value) + "\">";
        }

        private static string Select(string name, string[] options, string chosen)
        {
            return "<select name=\"" + name + "\" id=\"" + name + "\">" + string.Concat(options.Select(o => "<option value=\"" + H(o) + "\"" + (o == chosen ? " selected" : "") + ">" + H(o) + "</option>")) + "</select>";
        }

        private static string H(string s) => HttpUtility.HtmlAttributeEncode(s ?? "");
        private static string U(string s) => HttpUtility.UrlEncode(s ?? "");
    }
}
