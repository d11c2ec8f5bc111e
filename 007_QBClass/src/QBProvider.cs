/*
 * Pulls payment-side bank activity out of QuickBooks through the QBFC13 request/response API and
 * turns each returned transaction into a row of the shared BankTransactions table. The public
 * methods share one path: check that QBSessionMgr is connected, build a message set from
 * GetLatestMsgSetRequest, send it with DoRequests, read only the first response, and map each
 * returned record into a new row, usually through a Parse helper. They then adjust the sign of
 * Amount and, for most kinds, set TranType. ParseBillPayCheckRet is the one parser defined here;
 * it also flattens the bills each payment paid into the row's TranItems string. Errors in the
 * public methods are logged and swallowed, while the parser rethrows so that its caller's catch
 * ends the loop.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using System.Windows.Forms;
using System.Xml.Schema;
using VelvoTix.CommonClasses;
using QBFC13Lib;
using AcctingBaseClass;
using log4net.Config;
using log4net;
using Microsoft.VisualBasic.CompilerServices;
using System.Diagnostics;
using System.Linq;

namespace QBClass
{
    public partial class QBProvider : AcctSoftBaseClass
    {
		#region Retrieval Methods		
        /// <summary>
        /// Appends the checks QuickBooks returns for the account and date range to bankTranList and
        /// returns that same table. On any exception, including the missing-connection case thrown
        /// below, the error is logged and null is returned; rows added before the failure stay in
        /// bankTranList. The request itself is shaped by BuildCheckQueryRq.
        /// </summary>
        public override CommonTables.BankTransactionsDataTable GetChecks(ref CommonTables.BankTransactionsDataTable bankTranList, string iAcctName, DateTime iStartDate, DateTime iEndDate)
        {
            // Stays null unless the whole try block completes, so callers must treat null as
            // failure rather than as an empty result.
            CommonTables.BankTransactionsDataTable result = default;
            log.Debug("Enter:" + MethodBase.GetCurrentMethod().Name);

            try
            {
                if (QBSessionMgr != null)
                {
                    QBFC13Lib.IMsgSetRequest rqMsgSet = GetLatestMsgSetRequest();
                    // roeContinue tells QuickBooks to keep processing the remaining requests in
                    // the set if one fails; here the set holds a single check query.
                    rqMsgSet.Attributes.OnError = ENRqOnError.roeContinue;
                    BuildCheckQueryRq(rqMsgSet, iAcctName, iStartDate, iEndDate);

                    // DoRequests sends the message set over the open session and waits for the
                    // reply; the reply's XML is logged at debug level for tracing.
                    IMsgSetResponse responseMsgSet = QBSessionMgr.DoRequests(rqMsgSet);
                    log.Debug(responseMsgSet.ToXMLString());
                    // Only the first response is read, which matches the single query appended
                    // above.
                    QBFC13Lib.IResponse lResponse = responseMsgSet.ResponseList.GetAt(0);
                    // A nonzero StatusCode, a null Detail or an unexpected response type adds no
                    // rows, yet the method still returns bankTranList as a success.
                    if (lResponse.StatusCode == 0)
                    {
                        if (lResponse.Detail != null)
                        {
                            ENResponseType responseType = lResponse.Type.GetValue();
                            if (responseType == ENResponseType.rtCheckQueryRs)
                            {
                                ICheckRetList checkRetList = (ICheckRetList)lResponse.Detail;
                                int i;
                                // Using Count - 1 as the inclusive upper bound makes the loop run
                                // zero times when the list is empty.
                                int loopTo = checkRetList.Count - 1;
                                for (i = 0; i <= loopTo; i++)
                                {
                                    // NewBankTransactionsRow only creates a detached row with the
                                    // table's schema; a row never passed to AddBankTransactionsRow
                                    // is discarded.
                                    var iRow = bankTranList.NewBankTransactionsRow();
                                    ParseCheckRet(checkRetList.GetAt(i), ref iRow);
                                    // Online Edition rows keep the amount and TranType that
                                    // ParseCheckRet produced, and are added only when their bank
                                    // account equals iAcctName exactly, with case counting.
                                    if (QBVersion.Equals("QuickBooks Online Edition"))
                                    {
                                        if (iRow.BankAcct.Equals(iAcctName))
                                        {
                                            bankTranList.AddBankTransactionsRow(iRow);
                                        }
                                    }
                                    else
                                    {
                                        // check transaction amount is stored as a negative value.
                                        iRow.Amount = decimal.Multiply(iRow.Amount, decimal.MinusOne);
                                        // After the sign flip, a check whose amount converts to
                                        // exactly 0 is labelled Void; any other amount, such as
                                        // 150.25, is labelled Check.
                                        if (Convert.ToDouble(iRow.Amount) == 0d)
                                            iRow.TranType = "Void";
                                        // check if a void                      
                                        else
                                        {
                                            iRow.TranType = "Check";
                                        }

                                        // In this branch every parsed row is added, with no
                                        // comparison of BankAcct against iAcctName.
                                        bankTranList.AddBankTransactionsRow(iRow);
                                    }
                                }
                            }
                        }
                    }

                    // Returns the same table instance the caller passed in, not a copy.
                    result = bankTranList;
                }
                else
                    throw new Exception("Connection to QB required for retrieval of bank account transactions retrieval");
            }
            catch (Exception ex)
            {
                // SetProjectError and ClearProjectError record and then clear the exception in the
                // Visual Basic runtime's Err state; the exception itself goes no further than the
                // log.
                ProjectData.SetProjectError(ex);
                var e = ex;
                log.Error("Error setting transaction clearing status. ", e);
                ProjectData.ClearProjectError();
            }

            return result;
        }		

		/// <summary>
		/// Collects outgoing money for a date range into a new table by sending four separate
		/// queries in turn: plain checks, bill payments by check, bill payments by credit card and
		/// credit card charges. No account filter is applied, so rows from every account are
		/// returned. The result is null if any step throws, even when earlier queries succeeded,
		/// because p is only handed back after all four blocks run.
		/// </summary>
		public override CommonTables.BankTransactionsDataTable GetPayments(DateTime startDate, DateTime endDate)
        {
            CommonTables.BankTransactionsDataTable result = default;
            log.Debug("Enter Get Payments");
            try
            {
                int i;
                // p is local, so nothing from an earlier call carries over; the caller receives it
                // only through result.
                CommonTables.BankTransactionsDataTable p = new CommonTables.BankTransactionsDataTable();
                if (QBSessionMgr != null)
                {

                    QBFC13Lib.IMsgSetRequest rqMsgSet = GetLatestMsgSetRequest();
                    rqMsgSet.Attributes.OnError = ENRqOnError.roeContinue;
                    CommonTables.BankTransactionsRow iRow;

                    // Get Checks
                    ICheckQuery CheckQueryRq = rqMsgSet.AppendCheckQueryRq();
                    // Each query in this method uses the same TxnDate range taken straight from
                    // startDate and endDate, with no time-of-day adjustment.
                    CheckQueryRq.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.FromTxnDate.SetValue(startDate);
                    CheckQueryRq.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.ToTxnDate.SetValue(endDate);
                    // The check query asks QuickBooks to omit line items and linked transactions,
                    // so the response carries only transaction headers.
                    CheckQueryRq.IncludeLineItems.SetValue(false);
                    CheckQueryRq.IncludeLinkedTxns.SetValue(false);

                    log.Info("GetPayments-Getting Checks");
                    // The first of four round trips; if this one throws, the later queries never
                    // run and null is returned.
                    IMsgSetResponse responseMsgSet = QBSessionMgr.DoRequests(rqMsgSet);
                    log.Debug(responseMsgSet.ToXMLString());
                    QBFC13Lib.IResponse lResponse = responseMsgSet.ResponseList.GetAt(0);
                    if (lResponse.StatusCode == 0)
                    {
                        if (lResponse.Detail != null)
                        {
                            ENResponseType responseType = lResponse.Type.GetValue();
                            if (responseType == ENResponseType.rtCheckQueryRs)
                            {
                                ICheckRetList checkRetList = (ICheckRetList)lResponse.Detail;
                                // Logs the count QuickBooks returned before any row is built,
                                // which helps compare it against the rows added.
                                log.Info(string.Format("GetPayments-Getting Checks returned: {0}", checkRetList.Count));
                                int loopTo = checkRetList.Count - 1;
                                for (i = 0; i <= loopTo; i++)
                                {
                                    iRow = p.NewBankTransactionsRow();
                                    ParseCheckRet(checkRetList.GetAt(i), ref iRow);
                                    // The sign flip is applied to every check, and a result of
                                    // exactly 0 marks the check as Void; otherwise it is Issued.
                                    iRow.Amount = decimal.Multiply(iRow.Amount, decimal.MinusOne);
                                    if (Convert.ToDouble(iRow.Amount) == 0d)
                                        iRow.TranType = "Void";
                                    // check if a void
                                    else
                                    {
                                        iRow.TranType = "Issued";
                                    }

                                    p.AddBankTransactionsRow(iRow);
                                }
                            }
                        }
                    }

                    // A fresh message set is taken for each query, so each query is a separate
                    // DoRequests round trip and GetAt(0) always refers to the query just appended.
                    // A failed status on one query skips only its own block.
                    rqMsgSet = GetLatestMsgSetRequest();
                    rqMsgSet.Attributes.OnError = ENRqOnError.roeContinue;
                    // Get Bill Payments
                    IBillPaymentCheckQuery billPaymentChQueryRq = rqMsgSet.AppendBillPaymentCheckQueryRq();
                    billPaymentChQueryRq.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.FromTxnDate.SetValue(startDate);
                    billPaymentChQueryRq.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.ToTxnDate.SetValue(endDate);
                    billPaymentChQueryRq.IncludeLineItems.SetValue(false);

                    log.Info("GetPayments-Getting Bill Payments");
                    responseMsgSet = QBSessionMgr.DoRequests(rqMsgSet);
                    log.Debug(responseMsgSet.ToXMLString());
                    // GetAt(0) now refers to the bill payment query, the only request in the new
                    // set.
                    lResponse = responseMsgSet.ResponseList.GetAt(0);
                    if (lResponse.StatusCode == 0)
                    {
                        if (lResponse.Detail != null)
                        {
                            ENResponseType responseType2 = lResponse.Type.GetValue();
                            if (responseType2 == ENResponseType.rtBillPaymentCheckQueryRs)
                            {
                                IBillPaymentCheckRetList billPayCheckRetList = (IBillPaymentCheckRetList)lResponse.Detail;
                                log.Info(string.Format("GetPayments-BillPayment Checks returned: {0}", billPayCheckRetList.Count));
                                int loopTo1 = billPayCheckRetList.Count - 1;
                                for (i = 0; i <= loopTo1; i++)
                                {
                                    iRow = p.NewBankTransactionsRow();
                                    int amt = i;
                                    ParseBillPayCheckRet(billPayCheckRetList.GetAt(amt), ref iRow);
                                    // ParseBillPayCheckRet stores the negated payment amount, so
                                    // this flip restores the original sign: a 125.50 payment is
                                    // parsed as -125.50 and ends here as 125.50.
                                    iRow.Amount = decimal.Multiply(iRow.Amount, decimal.MinusOne);
                                    if (Convert.ToDouble(iRow.Amount) == 0d)
                                        iRow.TranType = "Void";
                                    // check if a void
                                    else
                                    {
                                        // Non-zero bill payments by check get TranType Bill
                                        // Payment, replacing the Check value set by the parser.
                                        iRow.TranType = "Bill Payment";
                                    }

                                    p.AddBankTransactionsRow(iRow);
                                }
                            }
                        }
                    }

                    // Get BillPaymentCreditCards
                    rqMsgSet = GetLatestMsgSetRequest();
                    // Credit card bill payments follow the same pattern with their own parser and
                    // the label Bill Payment-CC.
                    rqMsgSet.Attributes.OnError = ENRqOnError.roeContinue;
                    IBillPaymentCreditCardQuery billPaymentCCQueryRq = rqMsgSet.AppendBillPaymentCreditCardQueryRq();


                    billPaymentCCQueryRq.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.FromTxnDate.SetValue(startDate);
                    billPaymentCCQueryRq.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.ToTxnDate.SetValue(endDate);

                    billPaymentCCQueryRq.IncludeLineItems.SetValue(false);

                    log.Info("GetPayments-Getting Bill Payment Credit Cards");
                    responseMsgSet = QBSessionMgr.DoRequests(rqMsgSet);
                    log.Debug(responseMsgSet.ToXMLString());
                    lResponse = responseMsgSet.ResponseList.GetAt(0);
                    if (lResponse.StatusCode == 0)
                    {
                        if (lResponse.Detail != null)
                        {
                            ENResponseType responseType3 = lResponse.Type.GetValue();
                            if (responseType3 == ENResponseType.rtBillPaymentCreditCardQueryRs)
                            {
                                IBillPaymentCreditCardRetList billPaymentCCretList = (IBillPaymentCreditCardRetList)lResponse.Detail;
                                log.Info(string.Format("GetPayments-Getting CC BilPayments returned: {0}", billPaymentCCretList.Count));
                                int loopTo2 = billPaymentCCretList.Count - 1;
                                for (i = 0; i <= loopTo2; i++)
                                {
                                    iRow = p.NewBankTransactionsRow();
                                    int amt = i;
                                    ParseBillPayCreditCardRet(billPaymentCCretList.GetAt(amt), ref iRow);
                                    iRow.Amount = decimal.Multiply(iRow.Amount, decimal.MinusOne);
                                    if (Convert.ToDouble(iRow.Amount) == 0d)
                                        iRow.TranType = "Void";
                                    // check if a void
                                    else
                                    {
                                        iRow.TranType = "Bill Payment-CC";
                                    }

                                    p.AddBankTransactionsRow(iRow);
                                }
                            }
                        }
                    }
                    // Get creditCardCharges
                    rqMsgSet = GetLatestMsgSetRequest();
                    rqMsgSet.Attributes.OnError = ENRqOnError.roeContinue;
                    // Credit card charges are queried last; unlike the other three blocks, rows
                    // are never labelled Void or given a TranType here, so they keep whatever
                    // ParseCCChargeRet set.
                    ICreditCardChargeQuery creditCardChargeQueryRq = rqMsgSet.AppendCreditCardChargeQueryRq();
                    creditCardChargeQueryRq.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.FromTxnDate.SetValue(startDate);
                    creditCardChargeQueryRq.ORTxnQuery.TxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.ToTxnDate.SetValue(endDate);
                    creditCardChargeQueryRq.IncludeLineItems.SetValue(false);
                    // Only this query logs its outgoing request XML as well as the response.
                    log.Debug(rqMsgSet.ToXMLString());
                    log.Info("GetPayments-Getting CC Charges");
                    responseMsgSet = QBSessionMgr.DoRequests(rqMsgSet);
                    log.Debug(responseMsgSet.ToXMLString());
                    lResponse = responseMsgSet.ResponseList.GetAt(0);
                    if (lResponse.StatusCode == 0)
                    {
                        if (lResponse.Detail != null)
                        {
                            ENResponseType responseType4 = lResponse.Type.GetValue();
                            if (responseType4 == ENResponseType.rtCreditCardChargeQueryRs)
                            {
                                ICreditCardChargeRetList ccRetList = (ICreditCardChargeRetList)lResponse.Detail;
                                log.Info(string.Format("GetPayments-Getting CC Charges returned: {0}", ccRetList.Count));
                                int loopTo3 = ccRetList.Count - 1;
                                for (i = 0; i <= loopTo3; i++)
                                {
                                    iRow = p.NewBankTransactionsRow();
                                    int amt = i;
                                    ParseCCChargeRet(ccRetList.GetAt(amt), ref iRow);
                                    // decimal.Negate gives the same result as the multiplication
                                    // by MinusOne used in the other blocks.
                                    iRow.Amount = decimal.Negate(iRow.Amount);
                                    p.AddBankTransactionsRow(iRow);
                                }
                            }
                        }
                    }
                    // Reached only when all four queries ran without throwing.
                    result = p;
                }
                else
                    throw new Exception("Connection to QB required for retrieval of payments");
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                var e = ex;
                log.Error("Error Get Payments", e);

                ProjectData.ClearProjectError();
            }

            // Null when the connection was missing or any query or parse threw.
            return result;
        }
		
        /// <summary>
        /// Appends credit card bill payments for the account and date range to bankTranList, with
        /// the query filters built by BuildBillPayCreditCardQueryRq. Nothing is returned; failures
        /// are logged and swallowed, leaving any rows already added in place.
        /// </summary>
        public override void GetBillPayCreditCard(ref CommonTables.BankTransactionsDataTable bankTranList, string iAcctName, DateTime iStartDate, DateTime iEndDate)
        {
            log.Debug("Enter:" + MethodBase.GetCurrentMethod().Name);

            try
            {
                if (QBSessionMgr != null)
                {
                    QBFC13Lib.IMsgSetRequest rqMsgSet = GetLatestMsgSetRequest();
                    rqMsgSet.Attributes.OnError = ENRqOnError.roeContinue;
                    BuildBillPayCreditCardQueryRq(rqMsgSet, iAcctName, iStartDate, iEndDate);

                    IMsgSetResponse responseMsgSet = QBSessionMgr.DoRequests(rqMsgSet);
                    log.Debug(responseMsgSet.ToXMLString());

                    // Only the first response is examined; a nonzero status, a null Detail or
                    // another response type leaves bankTranList unchanged.
                    QBFC13Lib.IResponse lResponse = responseMsgSet.ResponseList.GetAt(0);
                    if (lResponse.StatusCode == 0)
                    {
                        if (lResponse.Detail != null)
                        {
                            ENResponseType responseType = lResponse.Type.GetValue();
                            if (responseType == ENResponseType.rtBillPaymentCreditCardQueryRs)
                            {
                                IBillPaymentCreditCardRetList checkRetList = (IBillPaymentCreditCardRetList)lResponse.Detail;
                                int i;
                                int loopTo = checkRetList.Count - 1;
                                for (i = 0; i <= loopTo; i++)
                                {
                                    var iRow = bankTranList.NewBankTransactionsRow();
                                    ParseBillPayCreditCardRet(checkRetList.GetAt(i), ref iRow);
                                    // The sign is flipped after parsing; an amount of exactly 0
                                    // becomes Void, and any other becomes Issued.
                                    iRow.Amount = decimal.Multiply(iRow.Amount, decimal.MinusOne);
                                    if (Convert.ToDouble(iRow.Amount) == 0d)
                                        iRow.TranType = "Void";
                                    // check if a void
                                    else
                                    {
                                        iRow.TranType = "Issued";
                                    }

                                    // Every parsed row is added; no check against iAcctName is
                                    // made here.
                                    bankTranList.AddBankTransactionsRow(iRow);
                                }

                            }
                        }
                    }
                }
                else
                    throw new Exception("Connection to QB required for retrieval of bank account transactions retrieval");
                // Reached only on the normal path, so a missing Exit entry in the log points to a
                // caught failure.
                log.Debug("Exit:" + MethodBase.GetCurrentMethod().Name);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                var e = ex;
                log.Error("Error setting transaction clearing status. ", e);
                ProjectData.ClearProjectError();
            }
        }
		
		/// <summary>
		/// Appends transfers whose source account matches iAcctName to bankTranList. The table is
		/// passed by value, but it is a reference type, so rows added here are visible to the
		/// caller. The query is filtered only by date, so every transfer in the range comes back
		/// and the account match is done row by row below.
		/// </summary>
		public override void GetTransfers(CommonTables.BankTransactionsDataTable bankTranList, string iAcctName, DateTime startDate, DateTime endDate)
        {
            log.Debug("Enter:" + MethodBase.GetCurrentMethod().Name);

            try
            {
                if (QBSessionMgr != null)
                {
                    QBFC13Lib.IMsgSetRequest rqMsgSet = GetLatestMsgSetRequest();
                    rqMsgSet.Attributes.OnError = ENRqOnError.roeContinue;
                    // Unlike the other queries, no account filter goes into the request;
                    // QuickBooks returns transfers for all accounts within the dates.
                    ITransferQuery TransferQueryRq = rqMsgSet.AppendTransferQueryRq();
                    TransferQueryRq.ORTransferTxnQuery.TransferTxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.FromTxnDate.SetValue(startDate);
                    TransferQueryRq.ORTransferTxnQuery.TransferTxnFilter.ORDateRangeFilter.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter.ToTxnDate.SetValue(endDate);
                    IMsgSetResponse responseMsgSet = QBSessionMgr.DoRequests(rqMsgSet);
                    log.Debug(responseMsgSet.ToXMLString());
                    QBFC13Lib.IResponse lResponse = responseMsgSet.ResponseList.GetAt(0);
                    if (lResponse.StatusCode == 0)
                    {
                        if (lResponse.Detail != null)
                        {
                            ENResponseType responseType = lResponse.Type.GetValue();
                            if (responseType == ENResponseType.rtTransferQueryRs)
                            {
                                ITransferRetList tRetList = (ITransferRetList)lResponse.Detail;
                                log.Info(string.Format("Retrieved Transferss. QB Count {0} ", tRetList.Count.ToString()));
                                int i;
                                int loopTo = tRetList.Count - 1;
                                for (i = 0; i <= loopTo; i++)
                                {
                                    var iRow = bankTranList.NewBankTransactionsRow();
                                    ITransferRet checkRet = tRetList.GetAt(i);
                                    // The amount is read as its string form, parsed as a decimal
                                    // and negated, so a transfer of 200.00 out of the account
                                    // becomes -200.00.
                                    iRow.Amount = (decimal)decimal.Negate(decimal.Parse(checkRet.Amount.GetAsString())); ;
                                    // BankAcct is the account the money left, and Account is the
                                    // account it went to.
                                    iRow.BankAcct = checkRet.TransferFromAccountRef.FullName.GetValue();
                                    iRow.Account = checkRet.TransferToAccountRef.FullName.GetValue();
                                    iRow.TranDate = checkRet.TxnDate.GetValue();
                                    // TxnID receives the transaction number as text, while
                                    // AcctSoftID holds the QuickBooks TxnID string.
                                    iRow.TxnID = checkRet.TxnNumber.GetValue().ToString();
                                    iRow.AcctSoftID = checkRet.TxnID.GetValue();
                                    iRow.TranType = "Transfer";
                                    // Keeps only rows whose source account matches iAcctName
                                    // ignoring case, so "Operating" matches "OPERATING". Transfers
                                    // into iAcctName are dropped because only
                                    // TransferFromAccountRef is compared.
                                    if (iRow.BankAcct.ToLower().Equals(iAcctName.ToLower()))
                                        bankTranList.AddBankTransactionsRow(iRow);
                                }
                            }
                        }
                    }
                }
                else
                    throw new Exception("Connection to QB required for retrieval of transfer transactions retrieval");
                log.Debug("Exit:" + MethodBase.GetCurrentMethod().Name);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                var e = ex;
                log.Error("Error Getting Transfers. ", e);
                ProjectData.ClearProjectError();
            }
        }
        #endregion

        #region Private functions
		
        /// <summary>
        /// Fills tran from one bill payment check: header fields, the negated payment amount, and a
        /// TranItems string with one segment per bill the payment was applied to. When
        /// GetBillDetails is set, each bill is looked up with GetBills to recover its memo,
        /// description and any credit; otherwise a vendor credit linked to the bill supplies the
        /// credit. Any exception not handled inside the per-bill lookups is logged and rethrown,
        /// which ends the calling method's loop.
        /// </summary>
        private void ParseBillPayCheckRet(IBillPaymentCheckRet iCheckRet, ref CommonTables.BankTransactionsRow tran)
        {
            log.Debug("Exit" + MethodBase.GetCurrentMethod().Name);
            try
            {
                var bank_tran1 = new CommonStructs.BankTransaction();
                bank_tran1.ClearBankTran();
                bank_tran1.TRNID = iCheckRet.TxnID.GetValue();
                // BankAcct comes from the accounts payable account reference when its FullName is
                // present; GetBillPayChecks by date overwrites it afterwards.
                if (iCheckRet.APAccountRef.FullName != null)
                    tran.BankAcct = iCheckRet.APAccountRef.FullName.GetValue();
                // Check is provisional; GetPayments and the GetBillPay methods in this class
                // replace it after flipping the sign.
                tran.TranType = "Check";
                if (iCheckRet.PayeeEntityRef != null)
                    tran.Payee = iCheckRet.PayeeEntityRef.FullName.GetValue();            
                // The double amount is negated before conversion to decimal, so a 300.00 payment
                // is stored as -300.00; callers multiply by -1 to get back to a positive value.
                if (iCheckRet.Amount != null)
                    tran.Amount = new decimal(-iCheckRet.Amount.GetValue());
                if (iCheckRet.Memo != null)
                    tran.Memo = iCheckRet.Memo.GetValue();
                if (iCheckRet.RefNumber != null)
                    tran.RefNo = iCheckRet.RefNumber.GetValue();
                // Each applied-to entry is one bill this payment settled, and each adds one
                // segment to TranItems.
                if (iCheckRet.AppliedToTxnRetList != null)
                {
                    string invDate;
                    string invAmt;
                    string invNbr;
                    string invDiscount;
                    string invMemo;
                    string refNo = string.Empty;
                    string txnId;
                    string invType;
                    decimal credit;
                    decimal orgAmt;
                    CommonTables.BillsDataTable blList = new CommonTables.BillsDataTable();
                    log.Debug(string.Format("Getting {0} bills For check.Details Flag {1}", iCheckRet.AppliedToTxnRetList.Count, GetBillDetails));
                    int i;
                    int loopTo = iCheckRet.AppliedToTxnRetList.Count - 1;
                    for (i = 0; i <= loopTo; i++)
                    {
                        // credit and orgAmt are reset for every bill so that a credit found on one
                        // bill is not carried to the next.
                        credit = new decimal(0);
                        orgAmt = new decimal(0);
                        txnId = "";
                        // The non-short-circuit | evaluates both operands, so TxnID.GetValue()
                        // runs even when RefNumber is present.
                        if (iCheckRet.AppliedToTxnRetList.GetAt(i).RefNumber != null | iCheckRet.AppliedToTxnRetList.GetAt(i).TxnID.GetValue() != null)
                        {


                            // refNo holds the bill's TxnID only for the lookup below; after this
                            // block it is replaced by the bill's reference number.
                            refNo = iCheckRet.AppliedToTxnRetList.GetAt(i).TxnID.GetValue();
                            if (GetBillDetails)
                            {
                                try
                                {
                                    // GetBills is asked for bills matching this TxnID; the view
                                    // below then narrows the result to rows whose TxnId matches
                                    // it.
                                    blList = (CommonTables.BillsDataTable)GetBills("TxnId", refNo);
                                    log.Debug(string.Format("GotBills for TxnId: {0}", refNo));
                                    DataView view = new DataView(blList);
                                    // With no wildcard in the pattern, the Like filter keeps rows
                                    // whose TxnId equals the bill's TxnID.
                                    view.RowFilter = string.Format("TxnId Like '{0}'", iCheckRet.AppliedToTxnRetList.GetAt(i).TxnID.GetValue().ToString());
                                    // Details are used only when exactly one bill matches; zero or
                                    // several matches fall back to an empty memo and type.
                                    if (view.Count == 1)
                                    {
                                        invMemo = view[0]["Memo"].ToString();
                                        invType = view[0]["Description"].ToString();
                                        if (string.IsNullOrEmpty(view[0]["Amount"].ToString()))
                                            orgAmt = new decimal(0);
                                        else
                                            orgAmt = decimal.Parse(view[0]["Amount"].ToString());
                                        if (!string.IsNullOrWhiteSpace(invType))
                                            if (invType.Contains("TotalAmount"))
                                            {
                                                // IndexOf("TotalAmount:") + 12 skips the
                                                // 12-character label, and the value runs up to the
                                                // next "~": from "...~TotalAmount:25~Date:x|" this
                                                // yields "25" and a credit of -25. A value without a
                                                // following "~" makes Substring throw, which the
                                                // catch below absorbs.
                                                string amt = invType.Substring(invType.IndexOf("TotalAmount:") + 12);
                                                amt = amt.Substring(0, amt.IndexOf("~"));
                                                credit = decimal.Negate(decimal.Parse(amt));
                                            }
                                    }
                                    else
                                    {
                                        invMemo = "";
                                        invType = "";
                                        orgAmt = new decimal(0);
                                    }
                                }
                                catch (Exception e)
                                {
                                    // A failed lookup or parse leaves this bill with an empty memo
                                    // and type; credit keeps its current value, normally 0, and
                                    // the bill is still written out below.
                                    ProjectData.SetProjectError(e);
                                    var ex = e;
                                    invMemo = "";
                                    invType = "";
                                    ProjectData.ClearProjectError();
                                }
                            }
                            else
                            {
                                // Without bill details, the credit comes only from vendor credits
                                // linked to the bill.
                                invMemo = "";
                                refNo = "";
                                invType = "";
                                try
                                {
                                    var bl = iCheckRet.AppliedToTxnRetList.GetAt(i);
                                    if (bl.LinkedTxnList != null)
                                    {
                                        int j;
                                        int loopTo1 = bl.LinkedTxnList.Count - 1;
                                        for (j = 0; j <= loopTo1; j++)
                                        {
                                            var tnList = bl.LinkedTxnList.GetAt(j);
                                            var iq = tnList.TxnType.GetValue();
                                            // Only vendor credit links are used; when there are
                                            // several, each one overwrites credit and invType, so
                                            // the last one wins.
                                            if (iq == ENTxnType.ttVendorCredit)
                                            {
                                                double v = tnList.Amount.GetValue();
                                                string rf = string.Empty;
                                                if (tnList.RefNumber != null)
                                                    rf = tnList.RefNumber.GetValue();
                                                credit = decimal.Negate(decimal.Parse(v.ToString()));
                                                // Builds a segment in the same ~Field:value layout
                                                // the details path reads, ending with | so it can
                                                // follow the bill's own segment in TranItems.
                                                invType = "~Type:VendorCredit~InvoiceNbr:" + rf + "~Memo:" + "~TotalAmount:" + v.ToString() + "~Date:" + tnList.TxnDate.GetValue().ToString() + "|";
                                            }
                                        }
                                    }
                                }
                                catch (Exception e)
                                {
                                    // Errors while walking the linked transactions clear the memo
                                    // and type; the bill is still written out below.
                                    ProjectData.SetProjectError(e);
                                    var ex = e;
                                    invMemo = "";
                                    invType = "";
                                    ProjectData.ClearProjectError();
                                }
                            }
                        }
                        else
                        {
                            // When there is neither a reference number nor a TxnID, the bill is
                            // written without any lookup data.
                            invMemo = "";
                            refNo = "";
                            invType = "";
                        }

                        // refNo is overwritten here with the bill's reference number or an empty
                        // string, whatever the lookup set.
                        if (iCheckRet.AppliedToTxnRetList.GetAt(i).RefNumber != null)
                            refNo = iCheckRet.AppliedToTxnRetList.GetAt(i).RefNumber.GetValue();
                        else
                            refNo = "";
                        if (iCheckRet.AppliedToTxnRetList.GetAt(i).TxnDate != null)
                            invDate = iCheckRet.AppliedToTxnRetList.GetAt(i).TxnDate.GetValue().ToShortDateString();
                        else
                            invDate = "";
                        // invAmt must end up numeric; an empty string here makes decimal.Parse
                        // below throw, and the outer catch logs and rethrows.
                        if (iCheckRet.AppliedToTxnRetList.GetAt(i).Amount != null)
                            invAmt = iCheckRet.AppliedToTxnRetList.GetAt(i).Amount.GetValue().ToString();
                        else
                            invAmt = "";
                        if (iCheckRet.AppliedToTxnRetList.GetAt(i).DiscountAmount != null)
                            invDiscount = iCheckRet.AppliedToTxnRetList.GetAt(i).DiscountAmount.GetValue().ToString();
                        else
                            invDiscount = "";
                        if (iCheckRet.AppliedToTxnRetList.GetAt(i).RefNumber != null)
                            invNbr = iCheckRet.AppliedToTxnRetList.GetAt(i).RefNumber.GetValue().ToString();
                        else
                            invNbr = "";
                        // Discount defaults to 0 when QuickBooks sent none.
                        var discount = new decimal(0);
                        if (invDiscount != null)
                            if (!string.IsNullOrWhiteSpace(invDiscount)) discount = decimal.Parse(invDiscount);
                        // TotalAmount is the amount paid plus the discount plus the negative
                        // credit: paying 100 with a 2 discount and a 25 credit gives 100 + 2 - 25
                        // = 77, and AmountWithOutCredit is 100 - 25 = 75.
                        orgAmt = decimal.Add(decimal.Add(decimal.Parse(invAmt), discount), credit);
                        var amtNoC = decimal.Add(decimal.Parse(invAmt), credit);
                        // Each bill appends its Date, InvoiceNbr, AmountWithOutCredit, Amount,
                        // Type, TotalAmount, Discount and Memo fields joined by ~ and closed by |,
                        // then any invType text, which is either the looked-up description or a
                        // synthesized vendor credit segment.
                        tran.TranItems = tran.TranItems + "Date:" + invDate + "~InvoiceNbr:" + invNbr + "~AmountWithOutCredit:" + amtNoC + "~Amount:" + invAmt + "~Type:BillPayment~TotalAmount: " + orgAmt + "~Discount:" + invDiscount + "~Memo:" + invMemo + "|" + invType;
                    }

                    // Drops the last character of TranItems, which is the closing | when the last
                    // bill's invType is empty or a synthesized vendor credit segment.
                    if (tran.TranItems.Length > 0)
                        tran.TranItems = tran.TranItems.Substring(0, tran.TranItems.Length - 1);
                }

                // Both TxnID and AcctSoftID hold the QuickBooks TxnID, and Status is set to the
                // literal QB.
                tran.TranDate = iCheckRet.TxnDate.GetValue();
                tran.TxnID = iCheckRet.TxnID.GetValue();
                tran.AcctSoftID = iCheckRet.TxnID.GetValue();
                tran.Status = "QB";
                log.Debug("Exit" + MethodBase.GetCurrentMethod().Name);
            }
            catch (Exception e)
            {
                ProjectData.SetProjectError(e);
                var ex = e;
                log.Error("Error reading check information ", ex);
                // Rethrown so the calling method's catch logs it and stops adding rows; rows added
                // before this one remain in the table.
                throw ex;
            }
        }

        /// <summary>
        /// Appends bill payments by check in the date range to bankTranList, with filters built by
        /// BuildBillPayCheckQueryRq. Every row's BankAcct is set to iAcctName, overriding the
        /// accounts payable name the parser stored.
        /// </summary>
        public override void GetBillPayChecks(ref CommonTables.BankTransactionsDataTable bankTranList, string iAcctName, DateTime iStartDate, DateTime iEndDate)
        {
            log.Debug("Enter:" + MethodBase.GetCurrentMethod().Name);

            try
            {
                if (QBSessionMgr != null)
                {
                    QBFC13Lib.IMsgSetRequest rqMsgSet = GetLatestMsgSetRequest();
                    rqMsgSet.Attributes.OnError = ENRqOnError.roeContinue;
                    BuildBillPayCheckQueryRq(rqMsgSet, iAcctName, iStartDate, iEndDate);

                    IMsgSetResponse responseMsgSet = QBSessionMgr.DoRequests(rqMsgSet);
                    log.Debug(responseMsgSet.ToXMLString());
                    QBFC13Lib.IResponse lResponse = responseMsgSet.ResponseList.GetAt(0);
                    if (lResponse.StatusCode == 0)
                    {
                        if (lResponse.Detail != null)
                        {
                            ENResponseType responseType = lResponse.Type.GetValue();
                            if (responseType == QBFC13Lib.ENResponseType.rtBillPaymentCheckQueryRs)
                            {
                                IBillPaymentCheckRetList checkRetList = (IBillPaymentCheckRetList)lResponse.Detail;
                                log.Info(string.Format("Retrieved Bill Payment Checks. QB Count {0} ", checkRetList.Count.ToString()));
                                int i;
                                int loopTo = checkRetList.Count - 1;
                                for (i = 0; i <= loopTo; i++)
                                {
                                    var iRow = bankTranList.NewBankTransactionsRow();
                                    ParseBillPayCheckRet(checkRetList.GetAt(i), ref iRow);
                                    // Restores the positive payment amount; exactly 0 after this
                                    // means Void, and anything else means Issued.
                                    iRow.Amount = decimal.Multiply(iRow.Amount, decimal.MinusOne);
                                    // Overrides the accounts payable account name set by
                                    // ParseBillPayCheckRet, so the rows carry the bank account the
                                    // caller asked for.
                                    iRow.BankAcct = iAcctName;

                                    if (Convert.ToDouble(iRow.Amount) == 0d)
                                        iRow.TranType = "Void";
                                    // check if a void
                                    else
                                    {
                                        iRow.TranType = "Issued";
                                    }

                                    bankTranList.AddBankTransactionsRow(iRow);
                                }

                            }
                        }
                    }
                }
                else
                    throw new Exception("Connection to QB required for retrieval of bank account transactions retrieval");
                log.Debug("Exit:" + MethodBase.GetCurrentMethod().Name);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                var e = ex;
                log.Error("Error Getting Bill Payment Checks. ", e);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Follows the same flow as the date-range overload, but the query comes from
        /// BuildBillPayCheckQueryRq with a check number. BankAcct is left as the parser set it, so
        /// rows carry the accounts payable account name rather than iAcctName.
        /// </summary>
        public override void GetBillPayChecks(ref CommonTables.BankTransactionsDataTable bankTranList, string iAcctName, string checkNumber)
        {
            log.Debug("Enter:" + MethodBase.GetCurrentMethod().Name);

            try
            {
                if (QBSessionMgr != null)
                {
                    QBFC13Lib.IMsgSetRequest rqMsgSet = GetLatestMsgSetRequest();
                    rqMsgSet.Attributes.OnError = ENRqOnError.roeContinue;
                    BuildBillPayCheckQueryRq(rqMsgSet, iAcctName, checkNumber);

                    IMsgSetResponse responseMsgSet = QBSessionMgr.DoRequests(rqMsgSet);
                    log.Debug(responseMsgSet.ToXMLString());
                    QBFC13Lib.IResponse lResponse = responseMsgSet.ResponseList.GetAt(0);
                    if (lResponse.StatusCode == 0)
                    {
                        if (lResponse.Detail != null)
                        {
                            ENResponseType responseType = lResponse.Type.GetValue();
                            if (responseType == QBFC13Lib.ENResponseType.rtBillPaymentCheckQueryRs)
                            {
                                IBillPaymentCheckRetList checkRetList = (IBillPaymentCheckRetList)lResponse.Detail;
                                int i;
                                int loopTo = checkRetList.Count - 1;
                                for (i = 0; i <= loopTo; i++)
                                {
                                    var iRow = bankTranList.NewBankTransactionsRow();
                                    ParseBillPayCheckRet(checkRetList.GetAt(i), ref iRow);
                                    iRow.Amount = decimal.Multiply(iRow.Amount, decimal.MinusOne);
                                    if (Convert.ToDouble(iRow.Amount) == 0d)
                                        iRow.TranType = "Void";
                                    // check if a void
                                    else
                                    {
                                        iRow.TranType = "Issued";
                                    }

                                    bankTranList.AddBankTransactionsRow(iRow);
                                }

                            }
                        }
                    }
                }
                else
                    throw new Exception("Connection to QB required for retrieval of bank account transactions retrieval");
                log.Debug("Exit:" + MethodBase.GetCurrentMethod().Name);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                var e = ex;
                log.Error("Error setting transaction clearing status. ", e);
                ProjectData.ClearProjectError();
            }
        }
        /// <summary>
        /// Fetches the bill payment checks named by txnidList through one query built by
        /// BuildBillPayCheckQueryRq and appends them to bankTranList with the same sign flip and
        /// Void or Issued labelling. Only the first response is read, and failures are logged
        /// without rethrowing.
        /// </summary>
        public override void GetBillPaymentChecks(ref CommonTables.BankTransactionsDataTable bankTranList, List<string> txnidList)
        {
            log.Debug("Enter:" + MethodBase.GetCurrentMethod().Name);

            try
            {
                if (QBSessionMgr != null)
                {
                    QBFC13Lib.IMsgSetRequest rqMsgSet = GetLatestMsgSetRequest();
                    rqMsgSet.Attributes.OnError = ENRqOnError.roeContinue;
                    BuildBillPayCheckQueryRq(rqMsgSet, txnidList);

                    IMsgSetResponse responseMsgSet = QBSessionMgr.DoRequests(rqMsgSet);
                    log.Debug(responseMsgSet.ToXMLString());
                    QBFC13Lib.IResponse lResponse = responseMsgSet.ResponseList.GetAt(0);
                    if (lResponse.StatusCode == 0)
                    {
                        if (lResponse.Detail != null)
                        {
                            ENResponseType responseType = lResponse.Type.GetValue();
                            if (responseType == QBFC13Lib.ENResponseType.rtBillPaymentCheckQueryRs)
                            {
                                IBillPaymentCheckRetList checkRetList = (IBillPaymentCheckRetList)lResponse.Detail;
                                int i;
                                int loopTo = checkRetList.Count - 1;
                                for (i = 0; i <= loopTo; i++)
                                {
                                    var iRow = bankTranList.NewBankTransactionsRow();
                                    ParseBillPayCheckRet(checkRetList.GetAt(i), ref iRow);
                                    // As in the other bill payment methods, this yields a positive
                                    // amount, and exactly 0 marks the row as Void.
                                    iRow.Amount = decimal.Multiply(iRow.Amount, decimal.MinusOne);
                                    if (Convert.ToDouble(iRow.Amount) == 0d)
                                        iRow.TranType = "Void";
                                    // check if a void
                                    else
                                    {
                                        iRow.TranType = "Issued";
                                    }

                                    bankTranList.AddBankTransactionsRow(iRow);
                                }

                            }
                        }
                    }
                }
                else
                    throw new Exception("Connection to QB required for retrieval of bank account transactions retrieval");
                log.Debug("Exit:" + MethodBase.GetCurrentMethod().Name);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                var e = ex;
                log.Error("Error setting transaction clearing status. ", e);
                ProjectData.ClearProjectError();
            }
        }
		
		
        #endregion
    }
}
