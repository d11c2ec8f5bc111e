using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Web;
using System.Xml;
using System.Xml.Linq;
using VelvoTix.CommonClasses;
using VelvoTix.CommonClasses.CommonFucntions;
using static VelvoTix.CommonClasses.CommonTables;

namespace QuickBooksOnline
{
    // The service half of the provider: settings, HTTP calls, token files, sign-in, the list loaders
    // and the check loaders.
    public partial class QBOProviderOAuth2
    {
        #region Settings
        // The program sets the Provided… settings (AcctSoftBaseClass) at start. Entries of the same
        // purpose in the appSettings of the program's .config file (QboClientId, QboClientSecret,
        // QboDiscoveryUri, QboBaseUrl, QboOAuthSite) win over them: they are applied when this class
        // is first used, and they also turn UseProvidedKeys on, so tries can point the provider at a
        // stand-in service.
        static QBOProviderOAuth2()
        {
            Action<string, Action<string>> apply = (name, set) =>
            {
                string value = ConfigurationManager.AppSettings[name];
                if (string.IsNullOrEmpty(value))
                    return;
                set(value);
                UseProvidedKeys = true;
            };
            apply("QboClientId", v => ProvidedClientId = v);
            apply("QboClientSecret", v => ProvidedClientSecret = v);
            apply("QboDiscoveryUri", v => ProvidedDiscoveryUri = v);
            apply("QboBaseUrl", v => ProvidedBaseURL = v);
            apply("QboOAuthSite", v => ProvideOAuthSite = v);
        }

        /// <summary>
        /// Opens the sign-in address in the user's browser. It must not wait for the sign-in: the
        /// browser is sent back to a listener of this program when the user has approved. Mono hands
        /// an address to no browser, so on Unix it goes to xdg-open.
        /// </summary>
        public static Action<string> OpenBrowser = url =>
        {
            if (Environment.OSVersion.Platform == PlatformID.Unix) Process.Start("xdg-open", url); else Process.Start(url);
        };

        /// <summary>How long the sign-in waits for the browser to come back.</summary>
        public static TimeSpan SignInTimeout = TimeSpan.FromMinutes(5);
        #endregion

        #region HTTP
        /// <summary>
        /// GETs a relative address of the company ("query?query=select ...") with the access token.
        /// A refused token surfaces as the WebException "(401) Unauthorized".
        /// </summary>
        private string QboApiCall(string relativeUrl)
        {
            return Send("GET", relativeUrl, null);
        }

        /// <summary>POSTs an XML entity to a relative address of the company and returns the reply.</summary>
        private string PostXML(string xmlBody, string relativeUrl)
        {
            return Send("POST", relativeUrl, xmlBody);
        }

        private string Send(string method, string relativeUrl, string body)
        {
            var request = (HttpWebRequest)WebRequest.Create(ApiUrl(relativeUrl));
            request.Method = method;
            request.Accept = "application/xml";
            request.Headers[HttpRequestHeader.Authorization] = "Bearer " + _accessToken;
            if (body != null)
            {
                byte[] bytes = Encoding.UTF8.GetBytes(body);
                request.ContentType = "application/xml";
                request.ContentLength = bytes.Length;
                using (var stream = request.GetRequestStream())
                    stream.Write(bytes, 0, bytes.Length);
            }
            using (var response = request.GetResponse())
            using (var reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
                return reader.ReadToEnd();
        }

        // https://{host}/v3/company/{realm}/{relative}, with the query text URL-encoded.
        private string ApiUrl(string relativeUrl)
        {
            string host = _qboBaseUrl.Contains("://") ? _qboBaseUrl.TrimEnd('/') : "https://" + _qboBaseUrl.TrimEnd('/');
            string relative = relativeUrl.TrimStart('/');
            int query = relative.IndexOf("?query=", StringComparison.OrdinalIgnoreCase);
            if (query >= 0)
                relative = relative.Substring(0, query + 7) + Uri.EscapeDataString(relative.Substring(query + 7));
            return host + "/v3/company/" + _realmId + "/" + relative;
        }

        /// <summary>The totalCount of a count query's reply; 0 when the reply has none.</summary>
        private static int GetReturnCount(string response)
        {
            var queryResponse = XDocument.Parse(response).Descendants().FirstOrDefault(e => e.Name.LocalName == "QueryResponse");
            return (int?)queryResponse?.Attribute("totalCount") ?? 0;
        }

        // Characters that XML 1.0 does not allow would make the whole reply unreadable.
        private static string XmlSafe(string response) => new string(response.Where(XmlConvert.IsXmlChar).ToArray());
        #endregion

        #region Token files
        // {folder}\eQBOToken-{id}.config, plain or encrypted with the software key, as HasTokenFile finds it;
        // the folder is TokenLocation, or "Example Vendor" under the user's application data.
        private static string TokenFile(int configId)
        {
            string folder = TokenLocation;
            if (string.IsNullOrEmpty(folder))
                folder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Example Vendor";
            Directory.CreateDirectory(folder);
            return string.Format("{0}\\eQBOToken-{1}.config", folder, configId);
        }

        private static DataTable TokenTable()
        {
            var table = new DataTable("QBOToken");
            table.Columns.Add("RealmId");
            table.Columns.Add("RefreshToken");
            return table;
        }

        public static void ReadOAuth2(int configId, ref string realmId, ref string refreshToken) =>
            ReadTokenFile(configId, false, ref realmId, ref refreshToken);

        public static void ReadEOAuth2(int configId, ref string realmId, ref string refreshToken) =>
            ReadTokenFile(configId, true, ref realmId, ref refreshToken);

        public static void WriteOAuth2(int configId, string realmId, string refreshToken) =>
            WriteTokenFile(configId, false, realmId, refreshToken);

        public static void WriteEOAuth2(int configId, string realmId, string refreshToken) =>
            WriteTokenFile(configId, true, realmId, refreshToken);

        // A missing or unreadable file (another key, damaged) leaves the values as they are, so the
        // caller goes on to a new sign-in.
        private static void ReadTokenFile(int configId, bool encrypted, ref string realmId, ref string refreshToken)
        {
            string file = TokenFile(configId);
            if (!File.Exists(file))
                return;
            try
            {
                DataTable table = TokenTable();
                if (encrypted)
                    CommonFunctions.ReadDataTableFromFileAES(table, file, SoftwareKey);
                else
                    table.ReadXml(file);
                if (table.Rows.Count > 0)
                {
                    realmId = table.Rows[0]["RealmId"].ToString();
                    refreshToken = table.Rows[0]["RefreshToken"].ToString();
                }
            }
            catch (Exception e)
            {
                Logger.log.Error("Token file could not be read: " + file, e);
            }
        }

        private static void WriteTokenFile(int configId, bool encrypted, string realmId, string refreshToken)
        {
            DataTable table = TokenTable();
            table.Rows.Add(realmId, refreshToken);
            string file = TokenFile(configId);
            if (encrypted)
                CommonFunctions.WriteDataTableToFileAES(table, file, SoftwareKey);
            else
                table.WriteXml(file, XmlWriteMode.WriteSchema);
        }
        #endregion

        #region Sign-in
        /// <summary>
        /// The interactive sign-in: opens the OAuth site in the browser with a loopback address of
        /// this program as redirect_uri, waits for the browser to come back with the code and realm
        /// id, trades the code for the tokens and stores the refresh token.
        /// </summary>
        private void GetOAuth2Tokens()
        {
            string state = Guid.NewGuid().ToString("N");
            string redirectUri = "http://127.0.0.1:" + FreePort() + "/";
            using (var listener = new HttpListener())
            {
                listener.Prefixes.Add(redirectUri);
                listener.Start();
                string url = OAuth2Website + (OAuth2Website.Contains("?") ? "&" : "?") + "client_id=" + Uri.EscapeDataString(_clientId ?? "") +
                             "&redirect_uri=" + Uri.EscapeDataString(redirectUri) + "&state=" + state;
                Logger.log.Info("Signing in to QuickBooks Online through " + OAuth2Website);
                OpenBrowser(url);

                DateTime deadline = DateTime.UtcNow + SignInTimeout;
                while (true)
                {
                    var pending = listener.GetContextAsync();
                    TimeSpan left = deadline - DateTime.UtcNow;
                    if (left <= TimeSpan.Zero || !pending.Wait(left))
                        throw new Exception("Connection to QuickBooks timed out. ");
                    HttpListenerContext context = pending.Result;
                    var answer = context.Request.QueryString;
                    if (answer["state"] != state)
                    {
                        Answer(context, 404, "Not found");
                        continue;
                    }
                    if (string.IsNullOrEmpty(answer["code"]) || string.IsNullOrEmpty(answer["realmId"]))
                    {
                        Answer(context, 200, "The connection to QuickBooks Online was canceled. You may close this window.");
                        throw new Exception("Connection to QuickBooks canceled. ");
                    }
                    string refreshToken = null, accessToken = null;
                    bool ok = _oAuth2Base.PerformCodeExchange(answer["code"], redirectUri, ref refreshToken, ref accessToken);
                    Answer(context, 200, ok ? "Connected to QuickBooks Online. You may close this window and return to the program."
                                            : "QuickBooks Online refused the connection. Please close this window and try again.");
                    if (!ok)
                        throw new Exception("Connection to QuickBooks failed: the sign-in was refused. ");
                    _realmId = answer["realmId"];
                    _refreshToken = refreshToken;
                    _accessToken = accessToken;
                    break;
                }
            }
            if (string.IsNullOrEmpty(AcctingBaseClass.AcctSoftBaseClass.SoftwareKey))
                WriteOAuth2(GConfigId, _realmId, _refreshToken);
            else
                WriteEOAuth2(GConfigId, _realmId, _refreshToken);
            QBConnected = true;
            Logger.log.Info("Connected to QuickBooks Online company " + _realmId);
        }

        private static void Answer(HttpListenerContext context, int status, string text)
        {
            byte[] page = Encoding.UTF8.GetBytes("<!DOCTYPE html><html><body><p>" + HttpUtility.HtmlEncode(text) + "</p></body></html>");
            context.Response.StatusCode = status;
            context.Response.ContentType = "text/html; charset=utf-8";
            context.Response.ContentLength64 = page.Length;
            context.Response.OutputStream.Write(page, 0, page.Length);
            context.Response.OutputStream.Close();
        }

        private static int FreePort()
        {
            var probe = new System.Net.Sockets.TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }
        #endregion

        #region Lists
        // The list's pages (ForEachPage) into table.
        private void LoadList(string countQuery, string pageQuery, string filter, string entity, DataTable table, string[,] mapper)
        {
            ForEachPage(countQuery, pageQuery, filter, page =>
            {
                int before = table.Rows.Count;
                if (table is EmployeesDataTable)
                    ParseEmployeeResponse(page, entity, table, mapper);
                else
                    ParseResponse(page, entity, table, mapper);
                return table.Rows.Count - before;
            });
            foreach (DataRow row in table.Rows)
                if (table.Columns.Contains("DisplayName") && string.IsNullOrEmpty(row["DisplayName"].ToString()))
                    row["DisplayName"] = CreateDisplayName(row["FullName"].ToString());
            table.AcceptChanges();
        }

        public EmployeesDataTable GetEmployees()
        {
            var table = new EmployeesDataTable();
            LoadList(EMPLOYEECOUNTQUERY, EMPLOYEEQUERY, string.Empty, "Employee", table, employeeRowMapper);
            return table;
        }

        /// <summary>Everyone a check can be written to: vendors, customers and employees (DataType tells which).</summary>
        public ComboDisplayDataTable GetCheckPayees()
        {
            var table = new ComboDisplayDataTable();
            foreach (var kind in new[] { Tuple.Create("Vendor", VENDORCOUNTQUERY, VENDORQUERY, vendorRowMapper),
                                         Tuple.Create("Customer", CUSTOMERCOUNTQUERY, CUSTOMERQUERY, customerRowMapper),
                                         Tuple.Create("Employee", EMPLOYEECOUNTQUERY, EMPLOYEEQUERY, employeeRowMapper) })
            {
                var part = new ComboDisplayDataTable();
                LoadList(kind.Item2, kind.Item3, string.Empty, kind.Item1, part, kind.Item4);
                foreach (ComboDisplayRow row in part.Rows)
                {
                    row["DataType"] = kind.Item1;
                    table.ImportRow(row);
                }
            }
            table.AcceptChanges();
            return table;
        }

        public ClassesDataTable GetClasses()
        {
            var table = new ClassesDataTable();
            LoadList(CLASSCOUNTQUERY, CLASSQUERY, string.Empty, "Class", table, classRowMapper);
            return table;
        }

        /// <summary>The customers and their jobs (sub-customers); the query asks for active ones only, whatever activeOnly says.</summary>
        public CustomersDataTable GetCustomerJobs(bool activeOnly)
        {
            var table = new CustomersDataTable();
            LoadList(CUSTOMERCOUNTQUERY, CUSTOMERQUERY, string.Empty, "Customer", table, customerRowMapper);
            return table;
        }

        public VendorsDataTable GetVendors()
        {
            var table = new VendorsDataTable();
            LoadList(VENDORCOUNTQUERY, VENDORQUERY, string.Empty, "Vendor", table, vendorRowMapper);
            return table;
        }
        #endregion

        #region Checks
        private static string DateRange(DateTime startDate, DateTime endDate) =>
            $" TxnDate >= '{startDate:yyyy-MM-dd}' and TxnDate <= '{endDate:yyyy-MM-dd}' ";

        private static bool SameAccount(string a, string b) => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);

        // Runs a count query and its pages (where in {1}; start position in {2} for lists, {3} for
        // transactions); readPage gets each page and returns how many entities it held.
        private void ForEachPage(string countQuery, string pageQuery, string where, Func<string, int> readPage)
        {
            int returnCount = GetReturnCount(QboApiCall(string.Format(countQuery, _realmId, where, string.Empty)));
            int fetched = 0;
            while (fetched < returnCount)
            {
                int read = readPage(XmlSafe(QboApiCall(string.Format(pageQuery, _realmId, where, fetched + 1, fetched + 1))));
                if (read == 0)
                    break;
                fetched += read;
            }
        }

        // Adds each row that keep accepts (after it has set the row up) to table; returns the number read.
        private static int AddRows(List<BankTransactionsRow> rows, BankTransactionsDataTable table, Func<BankTransactionsRow, bool> keep)
        {
            foreach (var row in rows)
                if (keep(row))
                    table.AddBankTransactionsRow(row);
            return rows.Count;
        }

        private static string IssuedOrVoid(BankTransactionsRow row, string issued) => row.Amount == 0m ? "Void" : issued;

        /// <summary>
        /// Adds the checks (purchases paid by check) of one bank account in the date range: TranType
        /// "Check", or "Void" for a voided (zero) check. Returns the table; null when the service fails
        /// (logged).
        /// </summary>
        public override BankTransactionsDataTable GetChecks(ref BankTransactionsDataTable bankTranList, string iAcctName, DateTime iStartDate, DateTime iEndDate)
        {
            var table = bankTranList;
            try
            {
                ForEachPage(CHECKQUERYCOUNT, CHECKQUERY, DateRange(iStartDate, iEndDate), page =>
                    AddRows(PurchaseRows(page, table), table, row =>
                    {
                        row.TranType = IssuedOrVoid(row, "Check");
                        return SameAccount(row.BankAcct, iAcctName);
                    }));
                return table;
            }
            catch (Exception e)
            {
                Logger.log.Error("Error getting checks. ", e);
                return null;
            }
        }

        /// <summary>Adds the bill payments by check from one bank account in the date range ("Issued" or "Void").</summary>
        public override void GetBillPayChecks(ref BankTransactionsDataTable bankTranList, string iAcctName, DateTime iStartDate, DateTime iEndDate)
        {
            LoadBillPayments(bankTranList, DateRange(iStartDate, iEndDate), "Check", iAcctName);
        }

        // Bill payments of one pay type and account, as "Issued" or "Void"; failures are logged.
        private void LoadBillPayments(BankTransactionsDataTable table, string where, string payType, string acctName)
        {
            try
            {
                ForEachPage(BILLPAYMENTQUERYCOUNT, BILLPAYMENTQUERY, where, page =>
                    AddRows(BillPaymentRows(page, "BillPayment", table), table, row =>
                    {
                        bool keep = row.TranType == payType && SameAccount(row.BankAcct, acctName);
                        row.TranType = IssuedOrVoid(row, "Issued");
                        return keep;
                    }));
            }
            catch (Exception e)
            {
                Logger.log.Error("Error getting bill payments. ", e);
            }
        }
        #endregion

        #region Transaction replies
        private static DataSet ReadReply(string xmlResponse)
        {
            var ds = new DataSet();
            using (var reader = new XmlTextReader(new StringReader(xmlResponse)))
                ds.ReadXml(reader);
            if (ds.Tables.Contains("Fault"))
            {
                Logger.log.Error("Fault found returned by QBO");
                return null;
            }
            return ds;
        }

        // The name of a reference child (<AccountRef name="Checking">35</AccountRef>) of an entity row.
        private static string RefName(DataRow entity, string refName)
        {
            DataRelation relation = entity.Table.DataSet.Relations[entity.Table.TableName + "_" + refName];
            DataRow[] refs = relation == null ? new DataRow[0] : entity.GetChildRows(relation);
            return refs.Length > 0 && refs[0].Table.Columns.Contains("name") ? refs[0]["name"].ToString() : string.Empty;
        }

        private static void SetField(DataRow row, string column, string value)
        {
            Type type = row.Table.Columns[column].DataType;
            if (type == typeof(decimal))
                row[column] = decimal.Parse(value, CultureInfo.InvariantCulture);
            else if (type == typeof(DateTime))
                row[column] = DateTime.Parse(value, CultureInfo.InvariantCulture);
            else
                row[column] = value;
        }

        /// <summary>
        /// Purchase rows (checks, card and cash payments) of a reply, made in table but not added,
        /// through bankTransactionRowMapper; a reference field gives its name. TranType is the payment type.
        /// </summary>
        private List<BankTransactionsRow> PurchaseRows(string xmlResponse, BankTransactionsDataTable table)
        {
            var rows = new List<BankTransactionsRow>();
            DataSet ds = ReadReply(xmlResponse);
            if (ds == null || !ds.Tables.Contains("Purchase"))
                return rows;
            DataTable source = ds.Tables["Purchase"];
            foreach (DataRow purchase in source.Rows)
            {
                var row = table.NewBankTransactionsRow();
                for (int j = 0; j < bankTransactionRowMapper.GetLength(0); j++)
                {
                    string column = bankTransactionRowMapper[j, 0], field = bankTransactionRowMapper[j, 1];
                    if (!table.Columns.Contains(column))
                        continue;
                    if (source.Columns.Contains(field))
                        SetField(row, column, purchase[field].ToString());
                    else if (ds.Relations.Contains("Purchase_" + field))
                        row[column] = RefName(purchase, field);
                }
                rows.Add(row);
            }
            return rows;
        }

        /// <summary>
        /// Bill payment rows of a reply, made in table but not added: TxnId and AcctSoftID the id,
        /// Payee the vendor, BankAcct the bank or card account paid from, TranType the pay type
        /// ("Check" or "CreditCard").
        /// </summary>
        private static List<BankTransactionsRow> BillPaymentRows(string xmlResponse, string tableName, BankTransactionsDataTable table)
        {
            var rows = new List<BankTransactionsRow>();
            DataSet ds = ReadReply(xmlResponse);
            if (ds == null || !ds.Tables.Contains(tableName))
                return rows;
            DataTable source = ds.Tables[tableName];
            Func<DataRow, string, string> text = (r, c) => r.Table.Columns.Contains(c) ? r[c].ToString() : string.Empty;
            foreach (DataRow payment in source.Rows)
            {
                var row = table.NewBankTransactionsRow();
                row["TxnId"] = row.AcctSoftID = payment["Id"].ToString();
                row.RefNo = text(payment, "DocNumber");
                row.Memo = text(payment, "PrivateNote");
                row.TranDate = DateTime.Parse(payment["TxnDate"].ToString(), CultureInfo.InvariantCulture);
                row.Amount = decimal.Parse(payment["TotalAmt"].ToString(), CultureInfo.InvariantCulture);
                row.Payee = RefName(payment, "VendorRef");
                row.TranType = text(payment, "PayType");
                foreach (var detail in new[] { Tuple.Create("CheckPayment", "BankAccountRef"), Tuple.Create("CreditCardPayment", "CCAccountRef") })
                {
                    DataRelation relation = ds.Relations[tableName + "_" + detail.Item1];
                    foreach (DataRow paidFrom in relation == null ? new DataRow[0] : payment.GetChildRows(relation))
                        row.BankAcct = RefName(paidFrom, detail.Item2);
                }
                rows.Add(row);
            }
            return rows;
        }

        /// <summary>Adds the bill payments of a reply (as BillPaymentRows makes them) to table.</summary>
        private static void ParseBillPaymentResponse(string xmlResponse, string tableName, BankTransactionsDataTable table)
        {
            foreach (var row in BillPaymentRows(xmlResponse, tableName, table))
                table.AddBankTransactionsRow(row);
        }

        /// <summary>
        /// One journal entry line: a negative amount is a debit, a positive one a credit; the class
        /// is left out when classId is "0".
        /// </summary>
        private static string BuildJournalLine(double amount, int seqNo, string memo, string acctName, int acctId, string description, int classAmount, string className, string classId)
        {
            string line = "<Line>";
            line += $"<Id>{seqNo}</Id>";
            line += $"<Description>{(string.IsNullOrEmpty(memo) ? description : memo)}</Description>";
            line += $"<Amount>{Math.Abs(amount).ToString("F2", CultureInfo.InvariantCulture)}</Amount>";
            line += "<DetailType>JournalEntryLineDetail</DetailType><JournalEntryLineDetail>";
            line += $"<PostingType>{(amount < 0 ? "Debit" : "Credit")}</PostingType>";
            line += $"<AccountRef name=\"{acctName}\">{acctId}</AccountRef>";
            if (!string.IsNullOrEmpty(classId) && classId != "0")
                line += $"<ClassRef name=\"{className}\">{classId}</ClassRef>";
            line += "</JournalEntryLineDetail></Line>";
            return line;
        }
        #endregion
    }
}
