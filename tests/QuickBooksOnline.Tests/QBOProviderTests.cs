/*
 * Tests the OAuth2 provider against a stub service started in this process. A static constructor
 * copies the example company data with 1200 extra expense accounts, starts the server on that
 * folder, and points the provider's static endpoints and credentials at it. It also replaces
 * browser opening with Browse, which fetches the sign-in page and submits approve or deny. Each
 * test uses its own config id, so each has its own token file. browserOpened shows whether a
 * sign-in ran, and the tests run one at a time because they change shared static state.
 */
using System;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Xml.Linq;
using AcctingBaseClass;
using StubServers;
using Xunit;
using static VelvoTix.CommonClasses.CommonTables;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace QuickBooksOnline.Tests
{
    // The provider against the online accounting stand-in, started in this process. The sign-in page
    // is answered by HTTP, the way the user's browser would.
    public class QBOProviderTests
    {
        /// <summary>
        /// One folder per test run holds the copied company data and, under it, the token files.
        /// </summary>
        static readonly string Folder = Path.Combine(Path.GetTempPath(), "qbo-tests-" + Guid.NewGuid().ToString("N"));
        static readonly string TokenFolder = Path.Combine(Folder, "tokens");
        /// <summary>
        /// Tests compare its value before and after connecting to tell whether the provider started
        /// a browser sign-in.
        /// </summary>
        static int browserOpened;
        /// <summary>
        /// Read by Browse to choose between the approve and deny fields; the cancel test sets it to
        /// false and restores it in finally.
        /// </summary>
        static bool approve = true;
        /// <summary>
        /// The shared provider for config 1 is created, and signs in, only when a data test first
        /// reads Value.
        /// </summary>
        static readonly Lazy<QBOProviderOAuth2> connected = new Lazy<QBOProviderOAuth2>(() => new QBOProviderOAuth2(1));

        static QBOProviderTests()
        {
            // the example company, with 1200 more expense accounts so that they take two pages
            Directory.CreateDirectory(TokenFolder);
            var company = XElement.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", QboService.DataFile));
            // The added accounts have ids 1001 to 2200 and distinct names, so AccountsByType can
            // detect pages that are lost or repeated.
            for (int i = 1; i <= 1200; i++)
                company.Add(new XElement("Account", new XElement("Id", 1000 + i), new XElement("Name", "Expense " + i),
                    new XElement("FullyQualifiedName", "Expense " + i), new XElement("Active", "true"), new XElement("AccountType", "Expense")));
            company.Save(Path.Combine(Folder, QboService.DataFile));
            // The returned base address is joined directly with relative paths below, so it must
            // end with a slash.
            string server = Server.Start(0, Folder);

            QBOProviderOAuth2.ProvidedClientId = "standin-client-id";
            QBOProviderOAuth2.ProvidedClientSecret = "standin-client-secret";
            QBOProviderOAuth2.ProvidedDiscoveryUri = server + ".well-known/openid_configuration/";
            QBOProviderOAuth2.ProvidedBaseURL = server;
            QBOProviderOAuth2.ProvideOAuthSite = server + "OAuth2-MC/OAuth2Init";
            // Caps how long the provider waits for the sign-in to complete.
            QBOProviderOAuth2.SignInTimeout = TimeSpan.FromSeconds(30);
            // The hook counts the call and runs Browse on the thread pool, so it returns at once
            // while the provider waits for the redirect.
            QBOProviderOAuth2.OpenBrowser = url => { Interlocked.Increment(ref browserOpened); Task.Run(() => Browse(url)); };
            AcctSoftBaseClass.IsUnattendedMode = true;   // as the program sets it: no Connect dialog
            AcctSoftBaseClass.UseProvidedKeys = true;
            AcctSoftBaseClass.SoftwareKey = "TEST-SOFTWARE-KEY";
            AcctSoftBaseClass.TokenLocation = TokenFolder;
        }

        // The user's browser: the OAuth site leads to the sign-in page, whose Connect (or Cancel)
        // button sends the browser back to the program.
        static void Browse(string url)
        {
            using (var web = new WebClient())
            {
                string page = web.DownloadString(url);
                var form = new NameValueCollection();
                // Only hidden inputs written in exactly this attribute order and quoting are
                // collected, and their values are HTML-decoded before being posted back.
                foreach (Match m in Regex.Matches(page, "<input type=\"hidden\" name=\"([^\"]+)\" value=\"([^\"]*)\">"))
                    form[m.Groups[1].Value] = WebUtility.HtmlDecode(m.Groups[2].Value);
                form[approve ? "approve" : "deny"] = "1";
                // UploadValues posts the collected fields form-encoded to the form's action URL,
                // which must be absolute because no BaseAddress is set.
                web.UploadValues(Regex.Match(page, "<form[^>]*action=\"([^\"]+)\"").Groups[1].Value, form);
            }
        }

        /// <summary>
        /// Builds the token file path for a config id with a backslash separator.
        /// </summary>
        static string TokenFile(int configId) => string.Format("{0}\\eQBOToken-{1}.config", TokenFolder, configId);

        static string StoredRefreshToken(int configId)
        {
            string realm = null, token = null;
            // ReadEOAuth2 fills the realm and token through the refs; only the token is returned.
            QBOProviderOAuth2.ReadEOAuth2(configId, ref realm, ref token);
            return token;
        }

        [Fact]
        public void SignsInOnce_ThenConnectsWithTheStoredRefreshToken()
        {
            int opened = browserOpened;
            var first = new QBOProviderOAuth2(2);
            Assert.True(first.QBConnected);
            // With no stored token, the first connection signs in through the browser exactly
            // once.
            Assert.Equal(opened + 1, browserOpened);
            string stored = StoredRefreshToken(2);
            Assert.False(string.IsNullOrEmpty(stored));

            var second = new QBOProviderOAuth2(2);
            Assert.True(second.QBConnected);
            // The second connection opens no browser, so it connected with the stored refresh
            // token.
            Assert.Equal(opened + 1, browserOpened);
            // the service rotated the refresh token and the new one was stored
            Assert.NotEqual(stored, StoredRefreshToken(2));
        }

        [Fact]
        public void RefusedStoredToken_GetsUnauthorized_AndSignsInAgain()
        {
            // Stores a token that the stub service refuses, so connecting must fall back to a
            // browser sign-in and replace the stored token.
            QBOProviderOAuth2.WriteEOAuth2(3, "9130357000000001", "revoked-token");
            int opened = browserOpened;
            var provider = new QBOProviderOAuth2(3);
            Assert.True(provider.QBConnected);
            Assert.Equal(opened + 1, browserOpened);
            Assert.NotEqual("revoked-token", StoredRefreshToken(3));
            Assert.True(QBOProviderOAuth2.HasTokenFile(3));
        }

        [Fact]
        public void CanceledSignIn_Throws_AndStoresNoToken()
        {
            approve = false;
            try
            {
                // The provider must throw a plain Exception whose message contains "canceled".
                var e = Assert.Throws<Exception>(() => new QBOProviderOAuth2(4));
                Assert.Contains("canceled", e.Message);
            }
            finally { approve = true; }
            Assert.False(File.Exists(TokenFile(4)));
        }

        [Fact]
        public void RefusedStoredToken_ConnectDialogCanceled_Throws()
        {
            QBOProviderOAuth2.WriteEOAuth2(6, "9130357000000001", "revoked-token");
            int opened = browserOpened;
            // In attended mode the provider shows the Connect dialog. The replacement form sets
            // Cancel as soon as it loads, so the dialog closes without a user, and both settings
            // are restored in finally for the other tests.
            AcctSoftBaseClass.IsUnattendedMode = false;
            dlgConnectToQB.CreateForm = () =>
            {
                var form = new Form();
                form.Load += (s, e) => form.DialogResult = DialogResult.Cancel;
                return form;
            };
            try
            {
                var e = Assert.Throws<Exception>(() => new QBOProviderOAuth2(6));
                Assert.Contains("canceled", e.Message);
            }
            finally
            {
                AcctSoftBaseClass.IsUnattendedMode = true;
                dlgConnectToQB.CreateForm = null;
            }
            // The canceled dialog stops the sign-in before any browser is opened.
            Assert.Equal(opened, browserOpened);
        }

        [Fact]
        public void AccountsByType_AllPages()
        {
            AccountsDataTable expense = connected.Value.GetExpAccts();
            // 1202 accounts means the example data's own expense accounts plus the 1200 added
            // ones, read across all pages.
            Assert.Equal(1202, expense.Count);
            Assert.Equal(1202, expense.Select(a => a.FullName).Distinct().Count());

            AccountsDataTable bank = connected.Value.GetBankAccts();
            Assert.Equal(new[] { "Checking", "Checking:Payroll" }, bank.Select(a => a.FullName));
            Assert.Equal("36", bank[1]["ID"]);
        }

        [Fact]
        public void Checks_ForAnAccountAndDateRange()
        {
            var checks = new BankTransactionsDataTable();
            Assert.Same(checks, connected.Value.GetChecks(ref checks, "Checking", new DateTime(2024, 3, 1), new DateTime(2024, 3, 31)));
            Assert.Equal(new[] { "1001 Check 75.20 Acme Supplies", "1002 Void 0 Dock Rentals", "1003 Check 150.00 Bay Marina" },
                checks.Select(c => $"{c.RefNo} {c.TranType} {c.Amount} {c.Payee}"));
            Assert.All(checks, c => Assert.Equal("Checking", c.BankAcct));
        }

        [Fact]
        public void BillPaymentChecks_ForAnAccountAndDateRange()
        {
            var checks = new BankTransactionsDataTable();
            connected.Value.GetBillPayChecks(ref checks, "Checking", new DateTime(2024, 3, 1), new DateTime(2024, 3, 31));
            Assert.Equal(new[] { "1010 Issued 1200.00 Acme Supplies 300", "1011 Void 0 City Power 301" },
                checks.Select(c => $"{c.RefNo} {c.TranType} {c.Amount} {c.Payee} {c.AcctSoftID}"));
        }

        [Fact]
        public void Bills_ByFilters()
        {
            // Filter names and values are paired by index.
            BillsDataTable bills = connected.Value.GetBills(new[] { "StartDate", "RefNumber" }, new[] { "2024-03-05", "INV%" });
            Assert.Equal("101 INV-902 310.40 Acme Supplies Accounts Payable",
                string.Join("|", bills.Select(b => $"{b.TxnID} {b.RefNo} {b.Amount} {b.Vendor} {b.APAccount}")));

            Assert.Equal(new[] { "101", "103" }, connected.Value.GetBills(new[] { "balance" }, new[] { "" }).Select(b => b.TxnID));
            // An unmatched VendorRef gives an empty table, not null.
            Assert.Equal(new[] { "110" }, connected.Value.GetVendorCredits(new[] { "VendorRef" }, new[] { "56" }).Select(b => b.TxnID));
            Assert.Empty(connected.Value.GetVendorCredits(new[] { "VendorRef" }, new[] { "57" }));
        }

        [Fact]
        public void Disconnect_RevokesAndDeletesTheTokenFile()
        {
            var provider = new QBOProviderOAuth2(5);
            string stored = StoredRefreshToken(5);
            Assert.True(File.Exists(TokenFile(5)));

            // Disconnect revokes the stored token and deletes its file.
            provider.Disconnect();
            Assert.False(provider.QBConnected);
            Assert.False(File.Exists(TokenFile(5)));
            // the revoked token no longer refreshes
            QBOProviderOAuth2.WriteEOAuth2(5, "9130357000000001", stored);
            // HasTokenFile is false even though the file was just rewritten, so the result depends
            // on more than whether the file exists.
            Assert.False(QBOProviderOAuth2.HasTokenFile(5));
        }
    }
}
