using System;
using System.Collections.Generic;
using System.Reflection;
using QBFC13Lib;
using VelvoTix.CommonClasses;

namespace QBClass
{
    /// <summary>
    /// The session half of the desktop provider: the connection to the desktop program on one company
    /// file, the request message sets, the queries the retrieval methods send and the readers of their
    /// replies.
    /// </summary>
    public partial class QBProvider
    {
        /// <summary>The name this program shows the desktop program when it connects.</summary>
        public const string AppName = "eZPositivePay";

        /// <summary>The open session, or null when there is none.</summary>
        public QBSessionManager QBSessionMgr { get; private set; }

        /// <summary>The company file the session is open on.</summary>
        public string CompanyFile { get; private set; }

        /// <summary>The edition ("QuickBooks Pro", "QuickBooks Premier", "QuickBooks Enterprise", "QuickBooks Online Edition").</summary>
        public string QBVersion { get; set; }

        /// <summary>The country edition of the requests: "US", "CA" or "UK".</summary>
        public string Country { get; set; }

        /// <summary>When set, the remittance detail of a bill payment is looked up bill by bill through GetBills, which this
        /// provider does not override: the base answers no bills, so the detail stays blank.</summary>
        public bool GetBillDetails { get; set; }

        /// <summary>
        /// Opens a session on companyFile. qbVersion is the edition the company file belongs to. Throws
        /// when the file cannot be opened; QBConnected is then false.
        /// </summary>
        public QBProvider(string companyFile, string qbVersion, string country = "US")
        {
            QBVersion = qbVersion ?? string.Empty;
            Country = string.IsNullOrEmpty(country) ? "US" : country;
            Connect(companyFile);
        }

        private void Connect(string companyFile)
        {
            log.Debug("Enter:" + MethodBase.GetCurrentMethod().Name);
            var mgr = new QBSessionManager();
            try
            {
                mgr.OpenConnection("", AppName);
                mgr.BeginSession(companyFile, ENOpenMode.omDontCare);
            }
            catch (Exception e)
            {
                log.Error("Could not open the company file " + companyFile, e);
                mgr.CloseConnection();
                throw new Exception("Connection to QuickBooks failed: " + e.Message, e);
            }
            QBSessionMgr = mgr;
            CompanyFile = companyFile;
            QBConnected = true;
            log.Info("Opened company file " + companyFile);
        }

        /// <summary>Ends the session and closes the connection; the retrieval methods then need a new provider.</summary>
        public override void Disconnect()
        {
            if (QBSessionMgr != null)
            {
                QBSessionMgr.EndSession();
                QBSessionMgr.CloseConnection();
                QBSessionMgr = null;
                log.Info("Closed company file " + CompanyFile);
            }
            QBConnected = false;
        }

        /// <summary>A new message set in the newest request version the open session accepts.</summary>
        private IMsgSetRequest GetLatestMsgSetRequest()
        {
            short major = 1, minor = 0;
            foreach (string v in (string[])QBSessionMgr.QBXMLVersionsForSession)
            {
                string[] parts = v.Split('.');
                short ma, mi;
                if (parts.Length == 2 && short.TryParse(parts[0], out ma) && short.TryParse(parts[1], out mi)
                    && (ma > major || (ma == major && mi > minor)))
                {
                    major = ma;
                    minor = mi;
                }
            }
            return QBSessionMgr.CreateMsgSetRequest(Country, major, minor);
        }

        #region Queries
        /// <summary>
        /// Checks of acct dated from..to, without lines. The Online Edition takes no account filter, so
        /// there GetChecks keeps the rows of acct itself.
        /// </summary>
        private void BuildCheckQueryRq(IMsgSetRequest rqMsgSet, string acct, DateTime from, DateTime to)
        {
            ICheckQuery q = rqMsgSet.AppendCheckQueryRq();
            if (!QBVersion.Equals("QuickBooks Online Edition"))
                q.ORTxnQuery.TxnFilter.AccountFilter.ORAccountFilter.FullNameList.Add(acct);
            SetDates(q.ORTxnQuery.TxnFilter.ORDateRangeFilter, from, to);
            q.IncludeLineItems.SetValue(false);
            q.IncludeLinkedTxns.SetValue(false);
        }

        /// <summary>Bill payments by check drawn on the bank account acct, dated from..to.</summary>
        private void BuildBillPayCheckQueryRq(IMsgSetRequest rqMsgSet, string acct, DateTime from, DateTime to)
        {
            IBillPaymentCheckQuery q = rqMsgSet.AppendBillPaymentCheckQueryRq();
            q.ORTxnQuery.TxnFilter.AccountFilter.ORAccountFilter.FullNameList.Add(acct);
            SetDates(q.ORTxnQuery.TxnFilter.ORDateRangeFilter, from, to);
            q.IncludeLineItems.SetValue(false);
        }

        /// <summary>The bill payment check numbered checkNumber (of the bank account acct when one is given).</summary>
        private void BuildBillPayCheckQueryRq(IMsgSetRequest rqMsgSet, string acct, string checkNumber)
        {
            IBillPaymentCheckQuery q = rqMsgSet.AppendBillPaymentCheckQueryRq();
            if (!string.IsNullOrEmpty(acct))
                q.ORTxnQuery.TxnFilter.AccountFilter.ORAccountFilter.FullNameList.Add(acct);
            q.ORTxnQuery.TxnFilter.ORRefNumberFilter.RefNumberRangeFilter.FromRefNumber.SetValue(checkNumber);
            q.ORTxnQuery.TxnFilter.ORRefNumberFilter.RefNumberRangeFilter.ToRefNumber.SetValue(checkNumber);
            q.IncludeLineItems.SetValue(false);
        }

        /// <summary>The bill payment checks with these TxnIDs.</summary>
        private void BuildBillPayCheckQueryRq(IMsgSetRequest rqMsgSet, List<string> txnIds)
        {
            IBillPaymentCheckQuery q = rqMsgSet.AppendBillPaymentCheckQueryRq();
            foreach (string id in txnIds)
                q.ORTxnQuery.TxnIDList.Add(id);
            q.IncludeLineItems.SetValue(false);
        }

        /// <summary>Bill payments charged to the credit card account acct, dated from..to.</summary>
        private void BuildBillPayCreditCardQueryRq(IMsgSetRequest rqMsgSet, string acct, DateTime from, DateTime to)
        {
            IBillPaymentCreditCardQuery q = rqMsgSet.AppendBillPaymentCreditCardQueryRq();
            q.ORTxnQuery.TxnFilter.AccountFilter.ORAccountFilter.FullNameList.Add(acct);
            SetDates(q.ORTxnQuery.TxnFilter.ORDateRangeFilter, from, to);
            q.IncludeLineItems.SetValue(false);
        }

        private static void SetDates(ORDateRangeFilter f, DateTime from, DateTime to)
        {
            f.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.FromTxnDate.SetValue(from);
            f.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.ToTxnDate.SetValue(to);
        }
        #endregion

        #region Reply readers
        // Like ParseBillPayCheckRet, each reader stores the amount negated; the callers flip it back.

        private void ParseCheckRet(ICheckRet ret, ref CommonTables.BankTransactionsRow tran)
        {
            tran.TranType = "Check";
            if (ret.AccountRef != null && ret.AccountRef.FullName != null)
                tran.BankAcct = ret.AccountRef.FullName.GetValue();
            FillTran(tran, ret.TxnID, ret.TxnDate, ret.RefNumber, ret.Memo, ret.Amount, ret.PayeeEntityRef);
        }

        private void ParseBillPayCreditCardRet(IBillPaymentCreditCardRet ret, ref CommonTables.BankTransactionsRow tran)
        {
            tran.TranType = "Bill Payment-CC";
            if (ret.CreditCardAccountRef != null && ret.CreditCardAccountRef.FullName != null)
                tran.BankAcct = ret.CreditCardAccountRef.FullName.GetValue();
            FillTran(tran, ret.TxnID, ret.TxnDate, ret.RefNumber, ret.Memo, ret.Amount, ret.PayeeEntityRef);
        }

        private void ParseCCChargeRet(ICreditCardChargeRet ret, ref CommonTables.BankTransactionsRow tran)
        {
            tran.TranType = "Credit Card Charge";
            if (ret.AccountRef != null && ret.AccountRef.FullName != null)
                tran.BankAcct = ret.AccountRef.FullName.GetValue();
            FillTran(tran, ret.TxnID, ret.TxnDate, ret.RefNumber, ret.Memo, ret.Amount, ret.PayeeEntityRef);
        }

        private static void FillTran(CommonTables.BankTransactionsRow tran, QBValue<string> txnId, QBValue<DateTime> date,
            QBValue<string> refNumber, QBValue<string> memo, QBValue<double> amount, QBRef payee)
        {
            tran.TxnID = txnId.GetValue();
            tran.AcctSoftID = txnId.GetValue();
            tran.TranDate = date.GetValue();
            tran.RefNo = refNumber != null ? refNumber.GetValue() : string.Empty;
            tran.Memo = memo != null ? memo.GetValue() : string.Empty;
            tran.Payee = payee != null && payee.FullName != null ? payee.FullName.GetValue() : string.Empty;
            tran.Amount = amount != null ? new decimal(-amount.GetValue()) : decimal.Zero;
            tran.Status = "QB";
        }
        #endregion
    }
}
