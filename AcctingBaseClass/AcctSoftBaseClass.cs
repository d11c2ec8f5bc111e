using System;
using System.Collections.Generic;
using log4net;
using VelvoTix.CommonClasses;

namespace AcctingBaseClass
{
    /// <summary>
    /// What every accounting provider (the desktop one in QBClass, the online one in QuickBooksOnline)
    /// shares: the settings the program gives all of them, the connection flag, the log, and the
    /// reads and capability flags a provider overrides. A read a provider does not override adds or
    /// returns no rows.
    /// </summary>
    public class AcctSoftBaseClass : IDisposable
    {
        #region Settings the program gives every provider
        /// <summary>When set, a provider shows no dialog and signs in only with what it has stored.</summary>
        public static bool IsUnattendedMode { get; set; }
        /// <summary>The folder for stored sign-in tokens; empty means the user's application data folder.</summary>
        public static string TokenLocation { get; set; } = string.Empty;
        /// <summary>When set, stored tokens are kept encrypted with this key.</summary>
        public static string SoftwareKey { get; set; } = string.Empty;
        /// <summary>When set, the online provider takes its client keys and hosts from the Provided… settings.</summary>
        public static bool UseProvidedKeys { get; set; }
        public static string ProvidedClientId { get; set; } = string.Empty;
        public static string ProvidedClientSecret { get; set; } = string.Empty;
        public static string ProvidedDiscoveryUri { get; set; } = string.Empty;
        /// <summary>The online service's host, without scheme.</summary>
        public static string ProvidedBaseURL { get; set; } = string.Empty;
        public static string ProvideOAuthSite { get; set; } = string.Empty;
        /// <summary>Without provided keys: the production service when set, else the sandbox.</summary>
        public static bool IsProduction { get; set; } = true;
        #endregion

        /// <summary>The program's log (VelvoTix.CommonClasses.Logger).</summary>
        protected ILog log { get { return Logger.log; } }

        /// <summary>True while the provider holds an open connection to the accounting data.</summary>
        public bool QBConnected { get; set; }

        /// <summary>Whether a failed sign-in may ask the user to connect again; never in unattended mode.</summary>
        public bool retryConnection { get; set; } = !IsUnattendedMode;

        /// <summary>
        /// The name shown in lists for a colon-separated full name: the last part, indented two spaces
        /// per level, so "Assets:Bank:Checking" gives "    Checking".
        /// </summary>
        public static string CreateDisplayName(string fullName)
        {
            if (string.IsNullOrEmpty(fullName)) return string.Empty;
            string[] parts = fullName.Split(':');
            return new string(' ', 2 * (parts.Length - 1)) + parts[parts.Length - 1];
        }

        #region Connection
        public virtual void Disconnect()
        {
            QBConnected = false;
        }

        public virtual void Dispose()
        {
            Disconnect();
        }
        #endregion

        #region Capabilities
        public virtual bool SupportsBillPayments() { return true; }
        public virtual bool SupportsPayments() { return true; }
        public virtual bool SupportsUndepositedFunds() { return true; }
        #endregion

        #region Payments out of an account
        /// <summary>Adds the checks of iAcctName in the date range to bankTranList and returns it.</summary>
        public virtual CommonTables.BankTransactionsDataTable GetChecks(ref CommonTables.BankTransactionsDataTable bankTranList, string iAcctName, DateTime iStartDate, DateTime iEndDate)
        {
            return bankTranList;
        }

        /// <summary>Every payment (checks, bill payments, card charges) of all accounts in the date range.</summary>
        public virtual CommonTables.BankTransactionsDataTable GetPayments(DateTime startDate, DateTime endDate)
        {
            return new CommonTables.BankTransactionsDataTable();
        }

        public virtual void GetBillPayCreditCard(ref CommonTables.BankTransactionsDataTable bankTranList, string iAcctName, DateTime iStartDate, DateTime iEndDate) { }

        public virtual void GetTransfers(CommonTables.BankTransactionsDataTable bankTranList, string iAcctName, DateTime startDate, DateTime endDate) { }

        public virtual void GetBillPayChecks(ref CommonTables.BankTransactionsDataTable bankTranList, string iAcctName, DateTime iStartDate, DateTime iEndDate) { }

        public virtual void GetBillPayChecks(ref CommonTables.BankTransactionsDataTable bankTranList, string iAcctName, string checkNumber) { }

        public virtual void GetBillPaymentChecks(ref CommonTables.BankTransactionsDataTable bankTranList, List<string> txnidList) { }

        /// <summary>The bills whose filterName (e.g. "TxnId") matches filterValue.</summary>
        public virtual CommonTables.BillsDataTable GetBills(string filterName, string filterValue)
        {
            return new CommonTables.BillsDataTable();
        }
        #endregion

        #region Lists
        public virtual CommonTables.AccountsDataTable GetAllAccounts() { return new CommonTables.AccountsDataTable(); }
        public virtual CommonTables.AccountsDataTable GetAPAccts() { return new CommonTables.AccountsDataTable(); }
        public virtual CommonTables.AccountsDataTable GetARAccts() { return new CommonTables.AccountsDataTable(); }
        public virtual CommonTables.AccountsDataTable GetBankAccts() { return new CommonTables.AccountsDataTable(); }
        public virtual CommonTables.AccountsDataTable GetCGSAccts() { return new CommonTables.AccountsDataTable(); }
        public virtual CommonTables.AccountsDataTable GetCreditCardAccts() { return new CommonTables.AccountsDataTable(); }
        public virtual CommonTables.AccountsDataTable GetCurrentAssetAccts() { return new CommonTables.AccountsDataTable(); }
        public virtual CommonTables.AccountsDataTable GetEquityAccts() { return new CommonTables.AccountsDataTable(); }
        public virtual CommonTables.AccountsDataTable GetExpAccts() { return new CommonTables.AccountsDataTable(); }
        public virtual CommonTables.AccountsDataTable GetFixedAssetAccts() { return new CommonTables.AccountsDataTable(); }
        public virtual CommonTables.AccountsDataTable GetIncAccts() { return new CommonTables.AccountsDataTable(); }
        public virtual CommonTables.AccountsDataTable GetLongLiabAccts() { return new CommonTables.AccountsDataTable(); }
        public virtual CommonTables.AccountsDataTable GetNonPostingAccts() { return new CommonTables.AccountsDataTable(); }
        public virtual CommonTables.AccountsDataTable GetOtherAssetsAccts() { return new CommonTables.AccountsDataTable(); }
        public virtual CommonTables.AccountsDataTable GetOtherCurrentAccts() { return new CommonTables.AccountsDataTable(); }
        public virtual CommonTables.AccountsDataTable GetOtherCurrentLiabAccts() { return new CommonTables.AccountsDataTable(); }
        public virtual CommonTables.AccountsDataTable GetOtherExpAccts() { return new CommonTables.AccountsDataTable(); }
        public virtual CommonTables.AccountsDataTable GetOtherIncAccts() { return new CommonTables.AccountsDataTable(); }

        public virtual CommonTables.ComboDisplayDataTable GetLocations() { return new CommonTables.ComboDisplayDataTable(); }
        public virtual CommonTables.ComboDisplayDataTable GetItems() { return new CommonTables.ComboDisplayDataTable(); }
        public virtual CommonTables.ComboDisplayDataTable GetPayrollItems() { return new CommonTables.ComboDisplayDataTable(); }
        #endregion
    }
}
