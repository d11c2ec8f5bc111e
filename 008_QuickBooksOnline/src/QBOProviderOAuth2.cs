/*
 * Connects the accounting layer to the QuickBooks Online REST API over OAuth 2 and loads its lists
 * into typed data tables. The constructor picks client credentials and a discovery address, then
 * loads the stored realm id and refresh token for one configuration. It refreshes or re-obtains
 * the tokens, writes the rotated refresh token back, and issues a company-info query; QBConnected
 * becomes true only when that call returns. List getters run a count query first, then fetch pages
 * of up to 1000 rows, passing each page through ParseResponse with a two-column name map. Lazily
 * filled properties cache the tables and DataViews, static helpers check, refresh or delete the
 * per-configuration token file, and disconnecting revokes the tokens and removes that file.
 */
using System;
using System.CodeDom;
using System.Data;
using System.Dynamic;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Security.Principal;
using System.Web;
using System.Windows.Forms;
using System.Xml;

using AcctingBaseClass;
using log4net;
using OAuth2Base;
using VelvoTix.CommonClasses;
using static VelvoTix.CommonClasses.CommonTables;

namespace QuickBooksOnline
{
    public partial class QBOProviderOAuth2 : AcctSoftBaseClass
    {
        /// <summary>
        /// Company id read from token storage together with the refresh token; every write in this
        /// class stores it again alongside the refresh token.
        /// </summary>
        private string _realmId;
        private string _clientId;
        private string _clientSecret;
        private string _discoveryUri;
        /// <summary>
        /// Filled through a ref argument by PerformRefreshToken and kept only in memory; only the
        /// refresh token is written to storage here. Both tokens are handed to PerformRevokeToken
        /// on disconnect.
        /// </summary>
        private string _accessToken;
        /// <summary>
        /// Passed by ref to PerformRefreshToken, which can replace it. That is why each successful
        /// refresh is followed by a write back to storage.
        /// </summary>
        private string _refreshToken;
        /// <summary>
        /// Host name only, with no scheme, chosen per environment in the constructor.
        /// </summary>
        private string _qboBaseUrl;
        private OAuth2Base.OAuth2 _oAuth2Base;
        /// <summary>
        /// Every constructor branch assigns this field, so the initializer value is always replaced
        /// once construction starts.
        /// </summary>
        private string OAuth2Website = "https://www.oauth-helper.example/OAuth2/OAuth2Init";
        /// <summary>
        /// Each read returns the counter and then advances it. The constructor sets it to 1, so the
        /// first read gives 1 and the second gives 2.
        /// </summary>
        protected int CurrentRequestId
        {
            get
            {
                int ret = _CurrentRequestId;
                _CurrentRequestId++;
                return ret;
            }
        }
        int _CurrentRequestId;

        #region Column name mappers
        /// <summary>
        /// Each row pairs a column of the local table (left) with a field name in the API response
        /// (right), and ParseResponse receives the whole array. The right-hand names here match the
        /// fields that ACCOUNTQUERY selects.
        /// </summary>
        private readonly string[,] accountRowMapper = new string[,]
        {
            {"FullName", "FullyQualifiedName"},
            {"Name", "Name"},
            {"AccountNumber","AcctNum" },
            {"AcctType", "AccountType"},
            {"ID", "ID"} 
        };




        /// <summary>
        /// A response field can feed more than one column: DisplayName fills both DisplayName and
        /// Name, and the response's SyncToken lands in the local EditSequence column.
        /// </summary>
        private readonly string[,] vendorRowMapper = new string[,]
        {
            {"ListID", "ID"},
            {"FullName", "FullyQualifiedName"},
            {"DisplayName", "DisplayName"},
            {"Name", "DisplayName"},
            {"AccountNumber", "AcctNum"},
            {"EditSequence", "SyncToken"}
        };

        /// <summary>
        /// FullyQualifiedName fills both FullName and Name, while the response's short Name goes
        /// into DisplayName.
        /// </summary>
        private readonly string[,] classRowMapper = new string[,]
        {
            {"ID", "ID"},
            {"FullName", "FullyQualifiedName"},
            {"Name", "FullyQualifiedName"},
            {"DisplayName", "Name"}

        };

        /// <summary>
        /// The response ID fills both the ID and ListID columns, and SyncToken again maps to
        /// EditSequence.
        /// </summary>
        private readonly string[,] customerRowMapper = new string[,]
        {
            {"ID", "ID"},
            {"NameOnCheck", "PrintOnCheckName"},
            {"ListID", "ID"},
            {"FullName", "FullyQualifiedName"},
            {"Name", "DisplayName"},
            {"FirstName", "GivenName"},
            {"LastName", "FamilyName"},
            {"EditSequence", "SyncToken"}
        };

        /// <summary>
        /// DisplayName fills FullName, Name and DisplayName. No fully qualified name is mapped for
        /// employees.
        /// </summary>
        private readonly string[,] employeeRowMapper = new string[,]
        {
            {"ListID", "ID"},
            {"FullName", "DisplayName"},
            {"Name", "DisplayName"},
            {"DisplayName", "DisplayName"},
            {"FirstName", "GivenName"},
            {"LastName", "FamilyName"},
            {"EditSequence", "SyncToken"}
        };

        /// <summary>
        /// Name fills both FullName and DisplayName. GetItems then rebuilds DisplayName from
        /// FullName through CreateDisplayName on every page.
        /// </summary>
        private readonly string[,] itemRowMapper = new string[,]
        {
            {"ListID", "ID"},
            {"FullName", "Name"},
            {"DisplayName", "Name"},
            {"Desc", "Description"},
            {"DataType", "Type"},
            {"Price", "UnitPrice"} 
        };

        /// <summary>
        /// DisplayName starts as the short Name. GetLocations replaces it with
        /// CreateDisplayName(FullName) whenever FullName is not empty.
        /// </summary>
        private readonly string[,] locationRowMapper = new string[,]
        {
            {"ListID", "ID"},
            {"FullName", "FullyQualifiedName"},
            {"Name", "FullyQualifiedName"},
            {"DisplayName", "Name"},
            {"Desc","Description" }
        };
        #endregion

        #region Transaction column name mappers

        /// <summary>
        /// Reference fields such as EntityRef, AccountRef and ClassRef map onto plain local
        /// columns. The response Id fills both TxnId and AcctSoftID.
        /// </summary>
        readonly string[,] bankTransactionRowMapper = new string[,]
        {
            {"TxnId", "Id"},
            {"RefNo", "DocNumber"},
            {"Memo", "PrivateNote"},
            {"Payee", "EntityRef"},
            {"TranType", "PaymentType"},
            {"BankAcct", "AccountRef"},
            {"TranDate", "TxnDate"},
            {"Amount", "TotalAmt"},
            {"AcctSoftID","Id" },
            {"TranClass","ClassRef" },
            {"CustomerJob","CustomrJob" }

        };

        /// <summary>
        /// Adjustment is mapped to a response field of the same name.
        /// </summary>
        readonly string[,] journalRowMapper = new string[,]
        {
            {"TxnId", "Id"},
            {"RefNo", "DocNumber"},
            {"Adjustment","Adjustment" }
        };

        readonly string[,] depositRowMapper = new string[,]
        {
            {"TxnId", "Id"},
            {"TranDate", "TxnDate"},
        };

        readonly string[,] timeActivityRowMapper = new string[,]
        {
            {"TxnId", "Id"},
        };

        #endregion


        #region lists

        #region private properties
        /// <summary>
        /// Built directly from GetLocations rather than from a cached table, so after the view is
        /// set to null the next read queries the API again.
        /// </summary>
        private DataView dvLocations
        {
            get
            {
                if (_dvLocations == null)
                    _dvLocations = new DataView(GetLocations());
                return _dvLocations;
            }
            set
            {
                _dvLocations = value;
            }
        }
        DataView _dvLocations;
        /// <summary>
        /// Wraps the cached AllAccounts table. Setting this view to null rebuilds only the view,
        /// over the same cached table, unless AllAccounts is reset as well.
        /// </summary>
        private DataView dvAccounts
        {
            get
            {
                if (_dvAccounts == null)
                    _dvAccounts = new DataView(AllAccounts);
                return _dvAccounts;
            }
            set
            {
                _dvAccounts = value;
            }
        }
        DataView _dvAccounts;
        
        /// <summary>
        /// Wraps the cached Items table, so resetting the view alone does not re-query items.
        /// </summary>
        private DataView dvItems
        {
            get
            {
                if (_dvItems == null)
                    _dvItems = new DataView(Items);
                return _dvItems;
            }
            set
            {
                _dvItems = value;
            }
        }
        DataView _dvItems;
        /// <summary>
        /// Wraps the cached AllClasses table on first read.
        /// </summary>
        private DataView dvClasses
        {
            get
            {
                if (_dvClasses == null)
                    _dvClasses = new DataView(AllClasses);
                return _dvClasses;
            }
            set
            {
                _dvClasses = value;
            }
        }
        DataView _dvClasses;
        /// <summary>
        /// Wraps AllCheckPayees, which is loaded through GetCheckPayees on its first read.
        /// </summary>
        private DataView dvCheckPayees
        {
            get
            {
                if (_dvCheckPayees == null)
                    _dvCheckPayees = new DataView(AllCheckPayees);
                return _dvCheckPayees;
            }
            set
            {
                _dvCheckPayees = value;
            }
        }
        DataView _dvCheckPayees;
        /// <summary>
        /// Wraps the private AllCustomerJobs table on first read.
        /// </summary>
        private DataView dvCustomerJobs
        {
            get
            {
                if (_dvCustomerJobs == null)
                    _dvCustomerJobs = new DataView(AllCustomerJobs);
                return _dvCustomerJobs;
            }
            set
            {
                _dvCustomerJobs = value;
            }
        }
        DataView _dvCustomerJobs;
        /// <summary>
        /// Wraps the cached Employees table on first read.
        /// </summary>
        private DataView dvEmployees
        {
            get
            {
                if (_dvEmployees == null)
                    _dvEmployees = new DataView(Employees);
                return _dvEmployees;
            }
            set
            {
                _dvEmployees = value;
            }
        }
        DataView _dvEmployees;
        /// <summary>
        /// Wraps PayrollItems, which always holds the empty table that GetPayrollItems returns.
        /// </summary>
        private DataView dvPayrollItems
        {
            get
            {
                if (_dvPayrollItems == null)
                    _dvPayrollItems = new DataView(PayrollItems);
                return _dvPayrollItems;
            }
            set
            {
                _dvPayrollItems = value;
            }
        }
        DataView _dvPayrollItems;
        #endregion

        #region properties
        /// <summary>
        /// Loaded on first read through GetItems, which makes API calls. Assigning null forces a
        /// fresh load on the next read.
        /// </summary>
        public ComboDisplayDataTable Items
        {
            get
            {
                if (_Items == null)
                    _Items = GetItems();
                return _Items;
            }
            set
            {
                _Items = value;
            }
        }
        ComboDisplayDataTable _Items;

        /// <summary>
        /// GetPayrollItems returns an empty, non-null table without contacting the API, so this
        /// cache stays empty after the first read.
        /// </summary>
        public ComboDisplayDataTable PayrollItems
        {
            get
            {
                if (_PayrollItems == null)
                    _PayrollItems = GetPayrollItems();
                return _PayrollItems;
            }
            set
            {
                _PayrollItems = value;
            }
        }
        ComboDisplayDataTable _PayrollItems;

        /// <summary>
        /// Loaded through GetAllAccounts, meaning every active account with no type filter.
        /// </summary>
        public AccountsDataTable AllAccounts
        {
            get
            {
                if (_AllAccounts == null)
                    _AllAccounts = GetAllAccounts();
                return _AllAccounts;
            }
            set
            {
                _AllAccounts = value;
            }
        }
        AccountsDataTable _AllAccounts;
        /// <summary>
        /// Loaded on first read through GetEmployees; assigning null forces a reload.
        /// </summary>
        public VelvoTix.CommonClasses.CommonTables.EmployeesDataTable Employees
        {
            get
            {
                if(_Employees==null)
                    _Employees=GetEmployees();
                return _Employees;
            }
            set
            {
                _Employees = value;
            }
        }
        VelvoTix.CommonClasses.CommonTables.EmployeesDataTable _Employees;

        /// <summary>
        /// The getter loads through GetCheckPayees only while the backing field is null.
        /// </summary>
        public ComboDisplayDataTable AllCheckPayees
        {
            get
            {
                if (_AllCheckPayees == null)
                    _AllCheckPayees = GetCheckPayees();
                return _AllCheckPayees;
            }
            set
            {
                _AllCheckPayees = GetCheckPayees();
            }
        }
        VelvoTix.CommonClasses.CommonTables.ComboDisplayDataTable _AllCheckPayees;
        public ClassesDataTable AllClasses
        {
            get
            {
                if (_AllClasses == null)
                    _AllClasses = GetClasses();
                return _AllClasses;
            }
            set
            {
                _AllClasses = value;
            }
        }
        ClassesDataTable _AllClasses;
        /// <summary>
        /// Visible only inside this class, and filled through GetCustomerJobs(true) on first read.
        /// </summary>
        CustomersDataTable AllCustomerJobs
        {
            get
            {
                if (_AllCustomerJobs == null)
                    _AllCustomerJobs = GetCustomerJobs(true);
                return _AllCustomerJobs;
            }
            set
            {
                _AllCustomerJobs = value;
            }
        }
        CustomersDataTable _AllCustomerJobs;
        /// <summary>
        /// Loaded on first read through GetVendors; assigning null forces a reload.
        /// </summary>
        public VendorsDataTable AllVendors
        {
            get
            {
                if (_AllVendors == null)
                    _AllVendors = GetVendors();
                return _AllVendors;
            }
            set
            {
                _AllVendors = value;
            }
        }
        VendorsDataTable _AllVendors;
        #endregion
        #endregion

        /// <summary>
        /// Identifies which stored token record is read and written. It also forms part of the
        /// token file name, e.g. eQBOToken-7.config for id 7.
        /// </summary>
        public int GConfigId = 0;
        public QBOProviderOAuth2(int configId)
        {
            try
            {
                Logger log = new Logger();

                GConfigId = configId;
                _CurrentRequestId = 1;
                // Provided keys take priority over IsProduction; with neither set, the sandbox
                // credentials and sandbox host are used.
                if (UseProvidedKeys)
                {
                    _clientId = ProvidedClientId;
                    _clientSecret = ProvidedClientSecret;
                    _discoveryUri = ProvidedDiscoveryUri;
                    _qboBaseUrl = ProvidedBaseURL;
                    OAuth2Website = ProvideOAuthSite;
                }
                else
                    if (IsProduction)
                {
                _clientId = "<PRODUCTION_CLIENT_ID>";
                _clientSecret = "<PRODUCTION_CLIENT_SECRET>";
                _discoveryUri = "https://developer.api.intuit.com/.well-known/openid_configuration/";
                _qboBaseUrl = "quickbooks.api.intuit.com";
                OAuth2Website = "https://www.oauth-helper.example/OAuth2-MC/OAuth2Init";
                }
                else
                {
                 _clientId = "<SANDBOX_CLIENT_ID>";
                    _clientSecret = "<SANDBOX_CLIENT_SECRET>";
                    _discoveryUri = "https://developer.api.intuit.com/.well-known/openid_sandbox_configuration/";
                    _qboBaseUrl = "sandbox-quickbooks.api.intuit.com";
                    OAuth2Website = "https://www.oauth-helper.example/OAuth2-MC/OAuth2Init";
                }


                // Must come after the credential choice, because the helper is built from the
                // selected discovery address and client values.
                _oAuth2Base = new OAuth2Base.OAuth2(Logger.log, _discoveryUri, _clientId, _clientSecret);



                // An empty SoftwareKey selects ReadOAuth2/WriteOAuth2, and any other value selects
                // the E variants. The same test guards the write below and HasValidToken, so reads
                // and writes go to the same store.
                if (string.IsNullOrEmpty(AcctingBaseClass.AcctSoftBaseClass.SoftwareKey))
                {
                    ReadOAuth2(configId, ref _realmId, ref _refreshToken);
                }
                else
                {
                    ReadEOAuth2(configId, ref _realmId, ref _refreshToken);
                }
                // No stored refresh token means there is nothing to refresh, so full token
                // acquisition runs instead.
                if (string.IsNullOrEmpty(_refreshToken))
                { GetOAuth2Tokens(); }

                else
                {
                    // A successful refresh may rotate the refresh token. Writing it back keeps the
                    // stored copy usable for the next connection.
                    if (_oAuth2Base.PerformRefreshToken(_clientId, _clientSecret, ref _refreshToken, ref _accessToken))
                    {
                        if (string.IsNullOrEmpty(AcctingBaseClass.AcctSoftBaseClass.SoftwareKey))
                        {
                            WriteOAuth2(configId, _realmId, _refreshToken);
                        }
                        else
                        {
                            WriteEOAuth2(configId, _realmId, _refreshToken);
                        }
                    }
                    else
                    {
                        // If the refresh fails and retryConnection is false, nothing is done here
                        // and the constructor goes on to the company-info query with whatever
                        // access token it holds.
                        if (retryConnection)
                        {
                            // OK on the dialog starts full token acquisition. Cancel throws, and
                            // the general catch below logs that exception and rethrows it.
                            dlgConnectToQB dlg = new dlgConnectToQB();
                            if (dlg.ShowDialog() == DialogResult.OK)
                            {
                                GetOAuth2Tokens();
                            }
                            else
                            {
                                throw new  Exception("Connection to QuickBooks canceled. ");
                            }
                        }
                    }

                }

                // Serves as a connectivity check. If QboApiCall throws, control jumps to a catch
                // block and QBConnected is not set.
                string generalQboQueryUrl = string.Format("query?query=select  * from companyinfo");
                string response = QboApiCall(generalQboQueryUrl);
                QBConnected = true;


            }
            catch (WebException WebEx)
            {
                // An Unauthorized response triggers full token acquisition, but QBConnected is not
                // set on this path. Any other WebException ends the constructor without
                // rethrowing.
                if (WebEx.Message.Contains("Unauthorized"))
                {
                    GetOAuth2Tokens();
                }

            }
            catch (Exception e)
            {
                Logger.log.Error("Error peforming OAuth ", e);
                // A message containing "ActiveX control" is replaced by a user-facing one. Every
                // other exception is logged and rethrown.
                if (e.Message.Contains("ActiveX control"))
                    throw new Exception("Connection to QuickBooks failed.  Please retry review as a single account instead of all.");
                throw e;
            }

        }

        /// <summary>
        /// Uses TokenLocation when it is set; otherwise it uses a folder under the user's
        /// application data, creating that folder if needed. Returns true only when the file exists
        /// and HasValidToken succeeds. That check performs a real refresh and rewrites the stored
        /// token.
        /// </summary>
        public static bool HasTokenFile(int configId)
        {
            bool retVal = false;
            string fullPath = string.Empty;
            if (string.IsNullOrEmpty(TokenLocation))
            {
                if (!Directory.Exists(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Example Vendor\\"))
                    Directory.CreateDirectory(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Example Vendor");
                fullPath = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Example Vendor";
            }
            else
            {
                fullPath = TokenLocation;
            }
            // For example, configId 7 with TokenLocation "C:\T" gives "C:\T\eQBOToken-7.config".
            string fileName = string.Format("{0}\\eQBOToken-{1}.config",fullPath, configId);

            if (File.Exists(fileName.ToString()))
            {
                retVal = HasValidToken(configId);
            }
            return retVal;
        }

        /// <summary>
        /// Builds its own helper from the Provided* values whatever UseProvidedKeys says. Returns
        /// false when no refresh token is stored, when the refresh fails, or on any exception.
        /// </summary>
        public static bool HasValidToken(int configId)
        {
            bool retVal = false;
            string realmId = string.Empty;
            string oAuth2AccessToken = string.Empty;
            string oAuth2RefreshToken = string.Empty;
            OAuth2Base.OAuth2 currOAuth2 = null;
            try
            {
                currOAuth2 = new OAuth2Base.OAuth2(Logger.log, ProvidedDiscoveryUri, ProvidedClientId, ProvidedClientSecret);
                if (string.IsNullOrEmpty(AcctingBaseClass.AcctSoftBaseClass.SoftwareKey))
                {
                    ReadOAuth2(configId, ref realmId, ref oAuth2RefreshToken);
                }
                else
                {
                    ReadEOAuth2(configId, ref realmId, ref oAuth2RefreshToken);
                }
                if (!string.IsNullOrEmpty(oAuth2RefreshToken))
                {
                    // On success the possibly rotated refresh token is written back before
                    // returning true, so the stored copy stays current.
                    if (currOAuth2.PerformRefreshToken(ProvidedClientId, ProvidedClientSecret, ref oAuth2RefreshToken, ref oAuth2AccessToken))
                    {
                        if (string.IsNullOrEmpty(AcctingBaseClass.AcctSoftBaseClass.SoftwareKey))
                        {
                            WriteOAuth2(configId, realmId, oAuth2RefreshToken);
                        }
                        else
                        {
                            WriteEOAuth2(configId, realmId, oAuth2RefreshToken);
                        }
                        retVal = true;
                    }
                }
            }
            catch (Exception)
            {
                retVal = false;
            }
            return retVal;
        }

        /// <summary>
        /// Resolves the path by the same rule as HasTokenFile, including creating the default
        /// folder; it does nothing when the file is absent.
        /// </summary>
        public static void DeleteTokenFile(int configId)
        {
            string fullPath = string.Empty;
            if (string.IsNullOrEmpty(TokenLocation))
            {
                if (!Directory.Exists(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Example Vendor\\"))
                    Directory.CreateDirectory(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Example Vendor");
                fullPath = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Example Vendor";
            }
            else
            {
                fullPath = TokenLocation;
            }
            string fileName = string.Format("{0}\\eQBOToken-{1}.config", fullPath, configId);

            if (File.Exists(fileName))
            {
                File.Delete(fileName);
            }
        }

        /// <summary>
        /// If revocation throws, the exception leaves before QBConnected is cleared, so the flag
        /// keeps its previous value.
        /// </summary>
        public override void Disconnect()
        {
            DisconnectFromQBO();
            QBConnected = false;
        }
        public void DisconnectFromQBO()
        {
            Logger.log.Info("Enter disconnect application from QuickBooks Online for config:" + GConfigId.ToString());
            string fileName = string.Empty;
            try
            {
                // Destroy the OAUth Tokens
                if (string.IsNullOrEmpty(TokenLocation))
                {
                    // Same path rule as HasTokenFile, but this method never creates the folder.
                    fileName = string.Format(System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Example Vendor\\eQBOToken-{0}.config", GConfigId.ToString());
                }
                else
                {
                    fileName = string.Format(TokenLocation + "\\eQBOToken-{0}.config", GConfigId.ToString());
                }
                // A fresh helper is built from the current credentials before revoking both
                // in-memory tokens.
                _oAuth2Base = new OAuth2Base.OAuth2(Logger.log, _discoveryUri, _clientId, _clientSecret);
                _oAuth2Base.PerformRevokeToken(_clientId, _clientSecret, _accessToken, _refreshToken);
                Logger.log.Info("Disconnected application from QuickBooks Online for config:" + GConfigId.ToString());
            }
            catch (Exception e)
            {
                Logger.log.Info("Error occurred disconnecting application from QuickBooks Online for config:" + GConfigId.ToString(), e);
                throw;
            }
            finally
            {
                // Runs whether or not the revoke succeeded, so the token file is removed even when
                // the exception is rethrown. If no file name was built, File.Exists on the empty
                // string is false.
                if (File.Exists(fileName))
                {
                    File.Delete(fileName);
                }
            }

        }

        public override void Dispose()
        {
            // no need to do anything here.
        }







        #region Get Lists

        //  get an accounts list
        const string ACCOUNTQUERY = "query?query=select  FullyQualifiedName,Name,AcctNum,AccountType from Account where Active=True {0} STARTPOSITION {1} MAXRESULTS 1000";
        /// <summary>
        /// {0} takes a filter clause beginning with " and", appended after Active=True; {1} in
        /// ACCOUNTQUERY is the 1-based start position. The count query shares the same filter so
        /// both queries cover the same rows.
        /// </summary>
        const string ACCOUNTQUERYCOUNT = "query?query=select  count(*) from Account where Active=True {0}";

        /// <summary>
        /// Runs the count query, then fetches pages of up to 1000 accounts until the table holds
        /// the counted number of rows. Each page is parsed into the same table, and display names
        /// are rebuilt from FullName.
        /// </summary>
        protected virtual AccountsDataTable GetAccounts(string filter)
        {
            Logger.log.Debug("Getting Accounts");
            AccountsDataTable accountsDataTable = new AccountsDataTable();

            string countAccount = string.Format(ACCOUNTQUERYCOUNT, filter);
            string response = QboApiCall(countAccount).ToString();
            int returnCount = GetReturnCount(response);
            Logger.log.Debug("Getting Accounts-Count:" + returnCount.ToString());
            // Caps the number of page requests. For example, a count of 2500 gives 3 requests,
            // starting at 1, 1001 and 2001, while a count of 0 never enters the loop. The cap also
            // stops the loop if pages come back short.
            int numQueries = (returnCount / 1000) + 1;
            int currentQuery = 0;
            int accountStart = 1;
            while (accountsDataTable.Count < returnCount && currentQuery < numQueries)
            {
                currentQuery++;
                // The start is the number of rows already held plus one, so the next page
                // continues where the last one ended.
                accountStart = accountsDataTable.Count + 1;
                string generalQboQueryUrl = string.Format(ACCOUNTQUERY, filter, accountStart);
                Logger.log.Debug("Getting Accounts-URL:" + Environment.NewLine + generalQboQueryUrl);
                var accountsResponse = QboApiCall(generalQboQueryUrl);
                Logger.log.Debug("Getting Accounts-Response:" + accountsResponse);
                ParseResponse(accountsResponse, "Account", accountsDataTable, accountRowMapper);
                // Walks every row, not only the new page, so display names from earlier pages are
                // recomputed as well. AcceptChanges then marks all rows unchanged.
                foreach (AccountsRow accountrow in accountsDataTable.Rows)
                {
                    accountrow.DisplayName = CreateDisplayName(accountrow.FullName);
                }
                accountsDataTable.AcceptChanges();

            }
            Logger.log.Debug("Getting Accounts-returned: "+accountsDataTable.Count.ToString());
            return accountsDataTable;
        }

        public override AccountsDataTable GetAPAccts()
        {
            // Each filter begins with a space and "and" so it can be appended directly after
            // Active=True in both query templates.
            return GetAccounts(" and AccountType='Accounts Payable'");
        }

        public override AccountsDataTable GetARAccts()
        {
            return GetAccounts(" and AccountType='Accounts Receivable'");
        }

        public override AccountsDataTable GetAllAccounts()
        {
            return GetAccounts("");
        }
        public override AccountsDataTable GetBankAccts()
        {
            return GetAccounts(" and AccountType='Bank'");
        }

        public override AccountsDataTable GetCGSAccts()
        {
            return GetAccounts(" and AccountType='Cost of Goods Sold'");
        }

        public override AccountsDataTable GetCreditCardAccts()
        {
            return GetAccounts(" and AccountType='Credit Card'");
        }

        public override AccountsDataTable GetCurrentAssetAccts()
        {
            return GetAccounts(" and AccountType='Bank'");
        }

        public override AccountsDataTable GetEquityAccts()
        {
            return GetAccounts(" and AccountType='Equity'");
        }
        public override AccountsDataTable GetExpAccts()
        {
            return GetAccounts(" and AccountType='Expense'");
        }

        public override AccountsDataTable GetFixedAssetAccts()
        {
            return GetAccounts(" and AccountType='Fixed Assets'");
        }
        public override AccountsDataTable GetIncAccts()
        {
            return GetAccounts(" and AccountType='Income'");
        }

        public override AccountsDataTable GetLongLiabAccts()
        {
            return GetAccounts(" and AccountType='Long Term Liabilities'");
        }

        public override AccountsDataTable GetNonPostingAccts()
        {
            return GetAccounts(" and AccountType='Bank'");
        }

        public override AccountsDataTable GetOtherAssetsAccts()
        {
            return GetAccounts(" and AccountType='Other Assets'");
        }

        public override AccountsDataTable GetOtherCurrentAccts()
        {
            return GetAccounts(" and AccountType='Other Current Asset'");
        }

        public override AccountsDataTable GetOtherCurrentLiabAccts()
        {
            return GetAccounts(" and AccountType='Other Current Liability'");
        }
        public override AccountsDataTable GetOtherExpAccts()
        {
            return GetAccounts(" and AccountType='Other Expense'");
        }

        public override AccountsDataTable GetOtherIncAccts()
        {
            return GetAccounts(" and AccountType='Other Income'");
        }


        /// <summary>
        /// The list templates leave {0} unused: {1} is an extra filter clause and {2} the start
        /// position, and callers pass extra arguments that are ignored. For example, formatting
        /// with ("", "", 1, "") gives "...Active=True  STARTPOSITION 1 MAXRESULTS 1000".
        /// </summary>
        const string LOCATIONQUERY = "query?query=select * from Department where Active=True {1} STARTPOSITION {2} MAXRESULTS 1000";
        const string LOCATIONCOUNTQUERY = "query?query=select count(*) from Department where Active=True {1} ";
        /// <summary>
        /// The transaction templates insert a where condition at {1} and the start position at {3}.
        /// Because "where" is fixed text, a caller must always supply a non-empty condition.
        /// </summary>
        const string PURCHASEQUERY = "query?query=select  * from Purchase where {1} STARTPOSITION {3} MAXRESULTS 1000";
        const string PURCHASEQUERYCOUNT = "/query?query=select  count(*) from Purchase where {1}";
        const string CHECKQUERY = "query?query=select  * from Purchase where PaymentType='Check' and {1} STARTPOSITION {3} MAXRESULTS 1000";
        const string CHECKQUERYCOUNT = "query?query=select  count(*) from Purchase where PaymentType='Check' and {1}";
        const string CREDITCARDQUERY = "query?query=select  * from Purchase where PaymentType in ('CreditCard','Expense') and {1} STARTPOSITION {3} MAXRESULTS 1000";
        const string CREDITCARDQUERYCOUNT = "query?query=select  count(*) from Purchase where PaymentType in ('CreditCard','Expense') and {1}";
        /// <summary>
        /// Plain entity names used as endpoints for creating records, with no query string.
        /// </summary>
        const string ADDPURCHASE = "purchase";
        const string BILLPAYMENTQUERY = "query?query=select  * from BillPayment where {1} STARTPOSITION {3} MAXRESULTS 1000";
        const string BILLPAYMENTQUERYCOUNT = "query?query=select  count(*) from BillPayment where {1}";
        /// <summary>
        /// The {1} placeholder must be filled by a format call before use.
        /// </summary>
        const string BILLPAYMENTADD = "billpayment?RequstID={1}";
        const string JOURNALQUERY = "query?query=select  * from JournalEntry where {1} STARTPOSITION {3} MAXRESULTS 1000";
        const string JOURNALEQUERYCOUNT = "query?query=select  count(*) from JournalEntry where {1}";
        const string ADDJOURNAL = "journalentry";
        const string DEPOSITQUERY = "query?query=select  * from Deposit where {1} STARTPOSITION {3} MAXRESULTS 1000";
        const string DEPOSITQUERYCOUNT = "query?query=select  count(*) from Deposit where {1}";
        const string ADDDEPOSIT = "deposit";
        const string TIMEACTIVITYQUERY = "query?query=select  * from timeactivity where {1} STARTPOSITION {3} MAXRESULTS 1000";
        const string TIMEACTIVITYQUERYCOUNT = "query?query=select  count(*) from timeactivity where {1}";
        const string ADDTIMEACTIVITY = "timeactivity";
        const string INVOICEQUERY = "query?query=select  * from Invoice where {1} STARTPOSITION {3} MAXRESULTS 1000";
        const string INVOICEEQUERYCOUNT = "query?query=select  count(*) from Invoice where {1}";
        const string ADDINVOICE = "invoice";
        const string CUSTOMERCREDITQUERY = "query?query=select  * from creditmemo where {1} STARTPOSITION {3} MAXRESULTS 1000";
        const string CUSTOMERCREDITQUERYCOUNT = "query?query=select  count(*) from creditmemo where {1}";
        const string ADDCUSTOMERCREDIT = "creditmemo";
        const string BILLQUERY = "query?query=select  * from bill where {1} STARTPOSITION {3} MAXRESULTS 1000";
        const string BILLQUERYCOUNT = "query?query=select  count(*) from bill where {1}";
        const string VENDORCREDITQUERY = "query?query=select  * from vendorcredit where {1} STARTPOSITION {3} MAXRESULTS 1000";
        const string VENDORCREDITQUERYCOUNT = "query?query=select  count(*) from vendorcredit where {1}";
        /// <summary>
        /// Counts the active departments, then pages through them into a ComboDisplayDataTable
        /// using locationRowMapper.
        /// </summary>
        public override ComboDisplayDataTable GetLocations()
        {
            Logger.log.Debug("Getting Location");
            ComboDisplayDataTable comboDataTable = new ComboDisplayDataTable();

            // Formatted with empty strings, so no filter is added after Active=True.
            string countLocation = string.Format(LOCATIONCOUNTQUERY, "", "", "");
            string response = QboApiCall(countLocation);
            int returnCount = GetReturnCount(response);
            Logger.log.Debug("Getting Items-Retrieving:" + returnCount.ToString());

            int currentQuery = 1;
            // Same rule as GetItems: the start position is the current row count plus one, and the
            // loop runs until the table holds the counted number of rows, or until a page adds no
            // rows.
            while (comboDataTable.Count < returnCount)
            {
                currentQuery = comboDataTable.Count + 1;
                // currentQuery fills {2}, the start position; the empty strings fill the unused
                // {0} and {1} and the extra argument.
                string generalQboQueryUrl = string.Format(LOCATIONQUERY, "", "", currentQuery, "");
                Logger.log.Debug("Getting location-URL:" + generalQboQueryUrl);
                var accountsResponse = QboApiCall(generalQboQueryUrl);
                Logger.log.Debug("Getting Locations-Response:" + Environment.NewLine + accountsResponse);
                // After parsing, a row with a FullName gets its DisplayName from
                // CreateDisplayName. A row without one takes FullName from its DisplayName, so
                // neither column is left empty.
                ParseResponse(accountsResponse, "Department", comboDataTable, locationRowMapper);
                foreach (ComboDisplayRow cdisplayrow in comboDataTable.Rows)
                {
                    if (!string.IsNullOrEmpty(cdisplayrow.FullName))
                        cdisplayrow.DisplayName = CreateDisplayName(cdisplayrow.FullName);
                    else
                        cdisplayrow.FullName = cdisplayrow.DisplayName;
                }
                comboDataTable.AcceptChanges();
                if (comboDataTable.Count < currentQuery)
                    break;
            }
            Logger.log.Debug("Getting Locations-Returned:" + comboDataTable.Count.ToString());
            return comboDataTable;
        }
        /// <summary>
        /// Same count-then-page scheme as GetLocations, applied to active items with itemRowMapper.
        /// </summary>
        public override ComboDisplayDataTable GetItems()
        {
            Logger.log.Debug("Getting Items");
            ComboDisplayDataTable comboDataTable = new ComboDisplayDataTable();
            // _realmId fills {0}, which ITEMCOUNTQUERY never uses, so the count covers every
            // active item.
            string countItem = string.Format(ITEMCOUNTQUERY, _realmId, "", "");
            string response = QboApiCall(countItem);
            int returnCount = GetReturnCount(response);
            Logger.log.Debug("Getting Items-Retrieving:" + returnCount.ToString());
            int currentQuery = 1;
            // Each pass starts at the row count plus one, so a page that adds no rows repeats the
            // same start. If the service returns fewer rows than the count query promised, the
            // loop stops once a page adds no rows.
            while (comboDataTable.Count < returnCount)
            {
                currentQuery = comboDataTable.Count + 1;
                string generalQboQueryUrl = string.Format(ITEMQUERY, _realmId, "", currentQuery, "");
                Logger.log.Debug("Getting items-URL:" + generalQboQueryUrl);
                string itemsResponse1 = QboApiCall(generalQboQueryUrl).ToString();

                // Keeps only characters that XmlConvert.IsXmlChar accepts, so the text handed to
                // ParseResponse contains no characters forbidden in XML.
                string itemsResponse = new string(itemsResponse1
              .Where(ch => XmlConvert.IsXmlChar(ch))
                       .ToArray());

                Logger.log.Debug("Getting items-Response:" + Environment.NewLine + itemsResponse);
                ParseResponse(itemsResponse, "Item", comboDataTable, itemRowMapper);
                foreach (ComboDisplayRow cdisplayrow in comboDataTable.Rows)
                {
                    if (!string.IsNullOrEmpty(cdisplayrow.FullName))
                        cdisplayrow.DisplayName = CreateDisplayName(cdisplayrow.FullName);
                    else
                        cdisplayrow.FullName = cdisplayrow.DisplayName;
                }

                comboDataTable.AcceptChanges();
                if (comboDataTable.Count < currentQuery)
                    break;
            }
            Logger.log.Debug("Getting items-Returned:" + comboDataTable.Count.ToString());
            return comboDataTable;
        }
        /// <summary>
        /// Returns an empty table without any API call. As a result, PayrollItems and
        /// dvPayrollItems always see zero rows.
        /// </summary>
        public override ComboDisplayDataTable GetPayrollItems()
        {
            Logger.log.Debug("Getting Payroll Items");
            ComboDisplayDataTable comboDataTable = new ComboDisplayDataTable();
            Logger.log.Debug("Getting Payroll items-Returned:" + comboDataTable.Count.ToString());
            return comboDataTable;
        }


        #region Vendors
        /// <summary>
        /// Same placeholder layout as the other list queries: {1} is a filter clause and {2} the
        /// start position.
        /// </summary>
        const string VENDORQUERY = "query?query=select * from Vendor where Active=True {1} STARTPOSITION {2} MAXRESULTS 1000";
        const string VENDORCOUNTQUERY = "query?query=select count(*) from Vendor where Active=True {1} ";
        const string VENDORADD = "vendor";
        /// <summary>
        /// Update endpoint requesting a sparse update. The escaped quotes become part of the query
        /// string.
        /// </summary>
        const string VENDORUPDATE = "vendor?operation=update&sparse=\"true\"";
        #endregion

        #region classes
        /// <summary>
        /// Selects only ID, FullyQualifiedName and SyncToken rather than every field.
        /// </summary>
        const string CLASSQUERY = "query?query=select ID,FullyQualifiedName,SyncToken from Class where Active=True {1} STARTPOSITION {2} MAXRESULTS 1000";
        const string CLASSCOUNTQUERY = "query?query=select count(*) from Class where Active=True {1} ";
        #endregion

        #region Customer
        const string CUSTOMERQUERY = "query?query=select * from Customer where Active=True {1} STARTPOSITION {2} MAXRESULTS 1000";
        const string CUSTOMERCOUNTQUERY = "query?query=select count(*) from Customer where Active=True {1} ";

        const string CUSTOMERADD = "customer";
        /// <summary>
        /// Update endpoint for customers, requesting a sparse update.
        /// </summary>
        const string CUSTOMERUPDATE = "customer?operation=update& sparse=\"true\"";
        #endregion

        #region Employee
        /// <summary>
        /// Same layout as the vendor query: {1} is a filter clause and {2} the start position.
        /// </summary>
        const string EMPLOYEEQUERY = "query?query=select * from Employee where Active=True {1} STARTPOSITION {2} MAXRESULTS 1000";
        const string EMPLOYEECOUNTQUERY = "query?query=select count(*) from employee where Active=True {1} ";
        #endregion
        #region Items
        /// <summary>
        /// Used by GetItems, which passes _realmId as {0}, an empty filter as {1} and the start
        /// position as {2}.
        /// </summary>
        const string ITEMQUERY = "query?query=select * from Item where Active=True {1} STARTPOSITION {2} MAXRESULTS 1000";
        const string ITEMCOUNTQUERY = "query?query=select count(*) from Item where Active=True {1} ";
        const string ITEMRADD = "item";
        #endregion
        #endregion
    }
}
