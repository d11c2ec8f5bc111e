/*
 * Reads bills and vendor credits from the remote accounting API into BillsDataTable rows, posts
 * credit-card bill payments built from bank transactions, and turns XML list replies into
 * DataTables. Both Get methods follow the same path: build a where clause from filter pairs, ask a
 * count query how many records match, then page through the data query, with each XML reply loaded
 * into an inferred DataSet and copied into the result table. The posting and journal code resolve
 * names to IDs by setting RowFilter on the shared views dvAccounts, dvCheckPayees and dvClasses,
 * and those filters stay set after each call. The list parsers treat a reply that holds a Fault
 * table as an error and add no rows.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Web;
using System.Xml;
using AcctingBaseClass;
using VelvoTix.CommonClasses;
using VelvoTix.CommonClasses.CommonFucntions;
using static VelvoTix.CommonClasses.CommonTables;

namespace QuickBooksOnline
{
    public partial class QBOProviderOAuth2 : AcctSoftBaseClass
    {
        /// <summary>
        /// Get a list of bills for active filters.
        /// </summary>
        /// <returns></returns>
        public BillsDataTable GetBills(string[] filters, string[] filtervalues)
        {
            // The count and data queries below share one where clause, so the two always select
            // the same records.
            Logger.log.Debug("Getting Invoices");
            BillsDataTable dt = new BillsDataTable();

            string whereClause = string.Empty;
            // filters and filtervalues are paired by index, so filtervalues must be at least as
            // long as filters; filter names the switch does not know are skipped.
            for (int i = 0; i < filters.Length; i++)
            {
                switch (filters[i].ToLower())
                {
                    case "startdate":
                        // DateTime.Parse uses the current culture and throws on bad text; GetBills
                        // has no catch, so that exception reaches the caller. Both date bounds use
                        // strict comparisons, so records dated on a bound are left out.
                        whereClause += $" TxnDate > '{DateTime.Parse(filtervalues[i]).ToString("yyyy-MM-dd")}' and ";
                        break;
                    case "enddate":
                        whereClause += $" TxnDate < '{DateTime.Parse(filtervalues[i]).ToString("yyyy-MM-dd")}' and ";
                        break;
                    case "refnumber":
                        // Single quotes are escaped with a backslash so a value cannot end the
                        // quoted literal; a null value becomes an empty pattern, since null
                        // interpolates as an empty string.
                        whereClause += $" DocNumber like '{filtervalues[i]?.Replace("'", "\\'")}' and ";
                        break;
                    case "txnid":
                        whereClause += $" Id like '{filtervalues[i]?.Replace("'", "\\'")}' and ";
                        break;
                    case "balance":
                        // The balance filter ignores its value and only keeps records with an open
                        // balance.
                        whereClause += $" Balance > '0' and ";
                        break;
                    case "customerref":
                        whereClause += $" CustomerRef like '{filtervalues[i]?.Replace("'", "\\'")}' and ";
                        break;
                }
            }

            // Each clause ends in "and ", so cutting the last four characters drops the final
            // connector. For example, the single pair refnumber = AB'1 builds " DocNumber like
            // 'AB\'1' and ", which becomes " DocNumber like 'AB\'1' ". With no known filters, the
            // like '%' clause matches every record.
            if (whereClause.Length > 0)
                whereClause = whereClause.Substring(0, whereClause.Length - 4);
            else
                whereClause = " docnumber like '%' ";

            // GetReturnCount reads the total from the reply to the count query, and that total
            // bounds the paging loop below.
            string urlCount = string.Format(BILLQUERYCOUNT, _realmId, whereClause, string.Empty);
            string billCountResponse = QboApiCall(urlCount).ToString();

            var returnResultCount = GetReturnCount(billCountResponse);

            Logger.log.Info("Getting Invoices-Retrieving:" + returnResultCount);

            var startPosistion = 1;

            // The loop runs until the table holds as many rows as the count query reported.
            // startPosistion is passed into the query, so each pass requests the rows after those
            // already added. If a pass adds no rows, the loop ends.
            while (dt.Count < returnResultCount)
            {
                // Positions are 1-based, so the next page starts one past the rows already held.
                // For example, after a first page of 100 rows the second request asks for position
                // 101.
                startPosistion = dt.Count + 1;
                string url = string.Format(BILLQUERY, _realmId, whereClause, string.Empty, startPosistion);
                Logger.log.Debug("Getting GetBills-URL:" + url);
                // Characters that XmlConvert.IsXmlChar rejects are removed so that DataSet.ReadXml
                // in the parser does not fail on them.
                string xmlResponse = new string(QboApiCall(url).ToString().Where(ch => XmlConvert.IsXmlChar(ch)).ToArray());
                Logger.log.Debug("Getting Bills-Response:" + Environment.NewLine + xmlResponse);
                ParseBillResponse(xmlResponse, dt);
                if (dt.Count < startPosistion) break;
            }

            Logger.log.Info("Getting Bills-Returned:" + dt.Count);

            return dt;
        }

        /// <summary>
        /// Adds one BillsDataTable row per Bill element in the reply. Parse errors inside the try
        /// are logged and swallowed, so GetBills simply sees no new rows.
        /// </summary>
        private static void ParseBillResponse(string xmlResponse, BillsDataTable table)
        {
            Logger.log.Debug("Enter Parse Bill Response");
            using (XmlTextReader reader = new XmlTextReader(new StringReader(xmlResponse)))
            {
                var ds = new DataSet();
                // ReadXml infers a schema: nested elements such as VendorRef become child tables
                // linked to Bill by relations named Parent_Child, which is where Bill_VendorRef
                // and Bill_APAccountRef come from. This call is outside the try, so malformed XML
                // throws to GetBills.
                ds.ReadXml(reader);
                ds.AcceptChanges();

                try
                {
                    // A Fault reply is logged and leaves the table unchanged. In GetBills, the
                    // caller's loop then ends, because the count did not grow.
                    if (!ds.Tables.Contains("Fault"))
                    {
                        // When the reply has no Bill table, indexing it gives null and the loop
                        // throws; the catch below logs it and the table stays as it was.
                        foreach (DataRow row in ds.Tables["Bill"].Rows)
                        {
                            var bill = table.NewBillsRow();

                            bill.TxnID = row["Id"].ToString();
                            bill.DateAdd = row["TxnDate"].ToString();
                            // DocNumber and PrivateNote are optional in the reply, so their
                            // columns exist only when at least one bill carried them.
                            bill.RefNo = row.Table.Columns.Contains("DocNumber") ? row["DocNumber"].ToString() : string.Empty;
                            // decimal.Parse uses the current culture; if it fails, rows added
                            // before this one stay in the table but AcceptChanges is skipped.
                            bill.Amount = decimal.Parse(row["TotalAmt"].ToString());
                            if (row.Table.Columns.Contains("PrivateNote"))
                            {
                                bill.Memo = row["PrivateNote"].ToString();
                            }
                            // The first VendorRef child supplies the vendor's Name; bills without
                            // one leave Vendor unset.
                            if (row.GetChildRows(ds.Relations["Bill_VendorRef"]).Length != 0)
                                bill.Vendor = row.GetChildRows(ds.Relations["Bill_VendorRef"])[0]["Name"].ToString();
                            if (row.GetChildRows(ds.Relations["Bill_APAccountRef"]).Length != 0)
                                bill.APAccount = row.GetChildRows(ds.Relations["Bill_APAccountRef"])[0]["Name"].ToString();

                            table.Rows.Add(bill);
                        }

                        // Accepting changes marks the added rows as unchanged, so they do not show
                        // as pending inserts.
                        table.AcceptChanges();
                    }
                    else
                    {
                        Logger.log.Error("Fault found returned by QBO");
                    }
                }
                catch (Exception ex)
                {
                    Logger.log.Error("Error parsing result.", ex);
                }
            }

        }

        /// <summary>
        /// Get a vendor credits for active filters.
        /// </summary>
        /// <returns></returns>
        public BillsDataTable GetVendorCredits(string[] filters, string[] filtervalues)
        {
            Logger.log.Debug("Getting Invoices");
            BillsDataTable dt = new BillsDataTable();

            // The filter grammar matches GetBills, except that vendorref takes the place of
            // customerref.
            string whereClause = string.Empty;
            for (int i = 0; i < filters.Length; i++)
            {
                switch (filters[i].ToLower())
                {
                    case "startdate":
                        whereClause += $" TxnDate > '{DateTime.Parse(filtervalues[i]).ToString("yyyy-MM-dd")}' and ";
                        break;
                    case "enddate":
                        whereClause += $" TxnDate < '{DateTime.Parse(filtervalues[i]).ToString("yyyy-MM-dd")}' and ";
                        break;
                    case "refnumber":
                        whereClause += $" DocNumber like '{filtervalues[i]?.Replace("'", "\\'")}' and ";
                        break;
                    case "txnid":
                        whereClause += $" Id like '{filtervalues[i]?.Replace("'", "\\'")}' and ";
                        break;
                    case "balance":
                        whereClause += $" Balance > '0' and ";
                        break;
                    case "vendorref":
                        whereClause += $" VendorRef like '{filtervalues[i]?.Replace("'", "\\'")}' and ";
                        break;
                }
            }

            if (whereClause.Length > 0)
                whereClause = whereClause.Substring(0, whereClause.Length - 4);
            else
                whereClause = " docnumber like '%' ";

            // The count and page queries use the vendor-credit query formats but the same where
            // clause and paging as GetBills.
            string urlCount = string.Format(VENDORCREDITQUERYCOUNT, _realmId, whereClause, string.Empty);
            string billCountResponse = QboApiCall(urlCount).ToString();

            var returnResultCount = GetReturnCount(billCountResponse);

            Logger.log.Info("Getting VendorCredits-Retrieving:" + returnResultCount);

            var startPosistion = 1;

            while (dt.Count < returnResultCount)
            {
                // Unlike GetBills, each pass is wrapped: ParseVendorCreditResponse rethrows, and
                // malformed XML also surfaces here.
                try
                {
                    startPosistion = dt.Count + 1;
                    string url = string.Format(VENDORCREDITQUERY, _realmId, whereClause, string.Empty, startPosistion);
                    Logger.log.Debug("Getting GetVendorCredit-URL:" + url);
                    string xmlResponse = new string(QboApiCall(url).ToString().Where(ch => XmlConvert.IsXmlChar(ch)).ToArray());
                    Logger.log.Debug("Getting VendorCredits-Response:" + Environment.NewLine + xmlResponse);
                    ParseVendorCreditResponse(xmlResponse, dt);
                    // The table did not grow this pass, so the remaining records are not reachable
                    // by position.
                    if (dt.Count < startPosistion) break;
                }
                catch (Exception e)
                {
                    log.Error("Error Parsing Vendor Credit.  Setting Number return count to exit.  ");
                    // Setting the target count to zero ends the loop on its next check; rows
                    // parsed before the failure are still returned.
                    returnResultCount = 0; // get us out of loop
                }
                                
            }

            Logger.log.Info("Getting VendorCredits-Returned:" + dt.Count);

            return dt;
        }

        /// <summary>
        /// Returns true as soon as any TimeActivity in the reply agrees with rowToMatch on rounded
        /// duration, on class name when rowToMatch has one, and on employee name when the reply
        /// carries employee refs. rowToMatch must hold a TimeSpan Duration and an Employee column.
        /// A Fault reply, a reply without TimeActivity and any exception all yield false.
        /// </summary>
        private bool TimeActivityMatch(string xmlResponse, DataRow rowToMatch)
        {
            Logger.log.Debug("Enter Parse Bill Response");
            bool returnResult = true;

            try
            {
                using (XmlTextReader reader = new XmlTextReader(new StringReader(xmlResponse)))
                {
                    var ds = new DataSet();
                    ds.ReadXml(reader);
                    ds.AcceptChanges();

                    // The Fault check comes first because a Fault reply has no TimeActivity
                    // records to compare.
                    if (!ds.Tables.Contains("Fault") && ds.Tables.Contains("TimeActivity"))
                    {
                        foreach (DataRow row in ds.Tables["TimeActivity"].Rows)
                        {
                            double hoursUploaded = 0.0;
                            double minutesUploaded = 0.0;
                            // The flag is reset for each record, so a mismatch on an earlier
                            // record does not block a later match.
                            returnResult = true;

                            if (row.Table.Columns.Contains("Hours") && !string.IsNullOrEmpty(row["Hours"].ToString()))
                            {
                                hoursUploaded = double.Parse(row["Hours"].ToString());
                            }

                            if (row.Table.Columns.Contains("Minutes") && !string.IsNullOrEmpty(row["Minutes"].ToString()))
                            {
                                minutesUploaded = double.Parse(row["Minutes"].ToString());
                            }

                            // Duration is rounded to whole minutes, with 30 seconds or more
                            // rounding up. For example, 1 day 2:14:35 gives 15 minutes here and 26
                            // hours on the next line, and the uploaded Hours and Minutes must
                            // equal those values exactly.
                            double durationMinutes = ((TimeSpan)rowToMatch["Duration"]).Seconds >= 30
                                ? ((TimeSpan)rowToMatch["Duration"]).Minutes + 1
                                : ((TimeSpan)rowToMatch["Duration"]).Minutes;

                            // Days are folded into hours because the reply stores hours and
                            // minutes only.
                            double durationHours = ((TimeSpan)rowToMatch["Duration"]).Hours + ((TimeSpan)rowToMatch["Duration"]).Days * 24;

                            if (durationHours != hoursUploaded || durationMinutes != minutesUploaded)
                            {
                                returnResult = false;
                            }

                            // The class is compared only when rowToMatch names one; an uploaded
                            // record with no ClassRef child then gives an empty name, which does
                            // not match.
                            if (rowToMatch.Table.Columns.Contains("ClassRef") && !string.IsNullOrEmpty(rowToMatch["ClassRef"].ToString()))
                            {
                                string className = string.Empty;
                                if (row.GetChildRows("TimeActivity_ClassRef").Length != 0)
                                    className = row.GetChildRows("TimeActivity_ClassRef")[0]["Name"].ToString();
                                if (!className.Equals(rowToMatch["ClassRef"].ToString()))
                                    returnResult = false;
                            }


                            // The employee check runs only when the reply holds any EmployeeRef
                            // elements at all; a record without one compares an empty name.
                            if (ds.Relations.Contains("TimeActivity_EmployeeRef"))
                            {
                                string employeeName = string.Empty;
                                if (row.GetChildRows("TimeActivity_EmployeeRef").Length != 0)
                                    employeeName = row.GetChildRows("TimeActivity_EmployeeRef")[0]["Name"].ToString();
                                if (!employeeName.Equals(rowToMatch["Employee"].ToString()))
                                    returnResult = false;
                            }


                            // The first record that passes every check ends the search.
                            if (returnResult)
                            {
                                return returnResult;
                            }
                        }
                    }
                    else
                    {
                        returnResult = false;
                    }
                }


            }
            catch (Exception ex)
            {
                Logger.log.Error("Error parsing result.", ex);
                // Any parse or cast failure counts as no match.
                returnResult = false;
            }
            return returnResult;
        }

        /// <summary>
        /// Adds one BillsDataTable row per VendorCredit element, mapping fields the same way as
        /// ParseBillResponse. Unlike that parser, it rethrows parse errors so GetVendorCredits can
        /// stop paging.
        /// </summary>
        private static void ParseVendorCreditResponse(string xmlResponse, BillsDataTable table)
        {
            Logger.log.Debug("Enter Parse Bill Response");
            using (XmlTextReader reader = new XmlTextReader(new StringReader(xmlResponse)))
            {
                var ds = new DataSet();
                ds.ReadXml(reader);
                ds.AcceptChanges();

                try
                {
                    // A Fault reply is only logged and adds no rows, which stops the caller's loop
                    // through its row-count check.
                    if (!ds.Tables.Contains("Fault"))
                    {
                        foreach (DataRow row in ds.Tables["VendorCredit"].Rows)
                        {
                            var credit = table.NewBillsRow();

                            credit.TxnID = row["Id"].ToString();
                            credit.DateAdd = row["TxnDate"].ToString();
                            // Id, TxnDate and TotalAmt are read without a column check, so a reply
                            // missing any of them throws into the catch below.
                            credit.Amount = decimal.Parse(row["TotalAmt"].ToString());
                            Logger.log.Info("VendorCredit-Parsed Amount");
                            if (row.Table.Columns.Contains("DocNumber"))
                            {
                                credit.RefNo = row["DocNumber"].ToString();
                                Logger.log.Info("VendorCredit-Parsed DocNumber");
                            }
                            if (row.Table.Columns.Contains("PrivateNote"))
                            {
                                credit.Memo = row["PrivateNote"].ToString();
                                Logger.log.Info("VendorCredit-Parsed PrivateNote");
                            }
                            // The relation is checked before use because the reply may carry no
                            // such child elements; the names used are those ReadXml gives to
                            // VendorRef and APAccountRef children under a Bill table.
                            if (ds.Relations.Contains("Bill_VendorRef"))
                            {
                                if (row.GetChildRows(ds.Relations["Bill_VendorRef"]).Length != 0)
                                {
                                    credit.Vendor = row.GetChildRows(ds.Relations["Bill_VendorRef"])[0]["Name"].ToString();
                                    Logger.log.Info("VendorCredit-Parsed Bill_VendorRef");
                                }
                            }
                            if (ds.Relations.Contains("Bill_APAccountRef"))
                            {
                                if (row.GetChildRows(ds.Relations["Bill_APAccountRef"]).Length != 0)
                                {
                                    credit.APAccount = row.GetChildRows(ds.Relations["Bill_APAccountRef"])[0]["Name"].ToString();
                                    Logger.log.Info("VendorCredit-Parsed Bill_APAccountRef");
                                }
                            }

                            table.Rows.Add(credit);
                        }

                        table.AcceptChanges();
                    }
                    else
                    {
                        Logger.log.Error("Fault found returned by QBO");
                    }
                }
                catch (Exception ex)
                {
                    Logger.log.Error("Error parsing result.", ex);
                    // Rethrowing hands the error to GetVendorCredits, which logs it and stops
                    // paging.
                    throw;
                }
            }

        }

        /// <summary>
        /// Posts one credit-card BillPayment for the transaction and, on success, stores the new ID
        /// in AcctSoftID and sets Status to Imported. Any failure, such as an account or payee name
        /// with no matching view row, is caught and only the exception message is stored on the
        /// transaction.
        /// </summary>
        private void AddCCBillPayment(ref BankTransactionsRow transaction)
        {
            string strXML = string.Empty;
            string strAccountName = string.Empty;
            int lIDAccount = 0;
            string strPayeeName = string.Empty;
            int lIDPayee = 0;

            Logger.log.Info("Adding CC Bill Payment to Purchase:" + transaction.TranDate.ToShortDateString() + "-" + transaction.Amount.ToString("C2") + "-" + transaction.Payee);

            // The payment total is always positive: an Amount of -125.50 and one of 125.50 both
            // post 125.50.
            decimal lcDebitAmount = transaction.Amount > 0 ? transaction.Amount : transaction.Amount * -1;

            try
            {
                // The bank account's full name picks its row in dvAccounts; FilterSafeString
                // prepares the name for the RowFilter expression, and the first matching row's ID
                // becomes CCAccountRef.
                dvAccounts.RowFilter = "FullName like '" + CommonFunctions.FilterSafeString(transaction.BankAcct) + "'";
                strAccountName = transaction.BankAcct;
                lIDAccount = int.Parse(dvAccounts[0]["ID"].ToString());
                strXML = "<BillPayment xmlns=\"http://schema.intuit.com/finance/v3\" sparse=\"false\">" + Environment.NewLine;

                strXML = strXML + "<PaymentType>CreditCard</PaymentType>" + Environment.NewLine;

                strXML = strXML + $"<CreditCardPayment><CCAccountRef name=\"{HttpUtility.HtmlEncode(strAccountName)}\">{lIDAccount}</CCAccountRef></CreditCardPayment>" + Environment.NewLine;

                // The payee is looked up in dvCheckPayees by full name and its ListID becomes the
                // VendorRef value.
                dvCheckPayees.RowFilter = "FullName like '" + CommonFunctions.FilterSafeString(transaction.Payee) + "'";
                strPayeeName = transaction.Payee;
                lIDPayee = int.Parse(dvCheckPayees[0]["ListID"].ToString());

                strXML = strXML + $"<VendorRef name=\"{HttpUtility.HtmlEncode(strPayeeName)}\">{lIDPayee}</VendorRef>" + Environment.NewLine;

                strXML = strXML + $"<DocNumber>{transaction.RefNo}</DocNumber>" + Environment.NewLine;
                strXML = strXML + $"<TotalAmt>{lcDebitAmount.ToString("F2")}</TotalAmt>" + Environment.NewLine;
                strXML = strXML + $"<TxnDate>{transaction.TranDate.ToString("yyyy-MM-dd")}</TxnDate>" + Environment.NewLine;

                if (!string.IsNullOrEmpty(transaction.Memo)) strXML = strXML + $"<PrivateNote>{HttpUtility.HtmlEncode(transaction.Memo)}</PrivateNote>" + Environment.NewLine;

                // The Line elements link this payment to the bills it pays, built from the
                // transaction's TranItems XML.
                strXML += BuildBillPaymentLines(transaction);

                strXML = strXML + "</BillPayment>" + Environment.NewLine;

                // CurrentRequestId is part of the add URL and goes out with each post.
                string url = string.Format(BILLPAYMENTADD, _realmId, CurrentRequestId.ToString(), string.Empty);

                string xmlResponse = PostXML(strXML, url);

                var listResult = new BankTransactionsDataTable();
                // The reply is parsed as a BillPayment; if it yields no row, indexing the first
                // row throws and the catch records the message.
                ParseBillPaymentResponse(xmlResponse, "BillPayment", listResult);

                transaction.AcctSoftID = listResult[0]["TxnId"].ToString();
                transaction.Status = "Imported";
            }
            catch (Exception ex)
            {
                Logger.log.Error("Error adding CC transaction.", ex);
                transaction.Message = ex.Message;
            }
        }
        /// <summary>
        /// Builds one Line element per row of the first table in TranItems, which must have AMT and
        /// TXNID columns. For example, two item rows give two Lines, each with an Amount and a
        /// LinkedTxn of type Bill.
        /// </summary>
        private static string BuildBillPaymentLines(BankTransactionsRow transaction)
        {
            DataSet ds = new DataSet();
            string lines = string.Empty;

            using (System.IO.StringReader reader = new System.IO.StringReader(transaction.TranItems))
            {
                ds.ReadXml(reader);
            }

            for (int i = 0; i < ds.Tables[0].Rows.Count; i++)
            {
                lines += "<Line>";
                // XmlConvert.DecodeName turns _xHHHH_ escape sequences back into the characters
                // they encode.
                var amount = XmlConvert.DecodeName(ds.Tables[0].Rows[i]["AMT"].ToString());
                lines += $"<Amount>{amount}</Amount>";
                var accountId = XmlConvert.DecodeName(ds.Tables[0].Rows[i]["TXNID"].ToString());
                lines += $"<LinkedTxn><TxnId>{accountId}</TxnId><TxnType>Bill</TxnType></LinkedTxn>";
                lines += "</Line>";
            }

            return lines;

        }

        /// <summary>
        /// These overrides report to the base class that this provider handles bill payments but
        /// not payments or undeposited funds.
        /// </summary>
        public override bool SupportsBillPayments()
        {
            return true;
        }

        public override bool SupportsPayments()
        {
            return false;
        }

        public override bool SupportsUndepositedFunds()
        {
            return false;
        }
        /// <summary>
        /// Concatenates one journal line per row, numbering them from 1 in table order and
        /// resolving account and class names to IDs first. A name with no matching view row throws
        /// an index exception to the caller, since there is no catch.
        /// </summary>
        private string BuildJournalLines(JournalLineDataTable journallines)
        {
            log.Debug("Enter:" + MethodBase.GetCurrentMethod().Name);

            string lines = string.Empty;

            double debitAmount = 0;

            string acctRef = string.Empty;
            string memo = string.Empty;
            string description = string.Empty;
            string classRef = string.Empty;
            int AccountId = 0;
            string classId = string.Empty;
            int classAmount = 0;
            bool inBalance = false;
            int seqNo = 1;
            foreach (JournalLineRow row in journallines)
            {
                // Debits go out as negative and credits as positive: a DebitAmount of 40.00 gives
                // -40.0, and a row with no debit gives its CreditAmount, which is zero when both
                // are zero.
                debitAmount = row.DebitAmount > 0.0M ? (double)-row.DebitAmount : (double)row.CreditAmount;
                if (!string.IsNullOrEmpty(row.ClassRef))
                {
                    classRef = row.ClassRef;
                    // The class view is filtered by full name and the first row's Id is used; that
                    // filter stays set on dvClasses after this method returns.
                    dvClasses.RowFilter = "FullName like '" + CommonFunctions.FilterSafeString(classRef) + "'";
                    classId = dvClasses[0]["Id"].ToString();
                }
                else
                {
                    // Lines without a class get the ID "0" and an empty class name.
                    classId = "0";
                    classRef = string.Empty;
                }

                acctRef = row.AccountRef;
                dvAccounts.RowFilter = "FullName like '" + CommonFunctions.FilterSafeString(acctRef) + "'";
                AccountId = int.Parse(dvAccounts[0]["ID"].ToString());

                // Text values are HTML-encoded here, so BuildJournalLine receives them already
                // escaped for XML.
                lines += BuildJournalLine(debitAmount, seqNo, HttpUtility.HtmlEncode(row.Memo), 
                    HttpUtility.HtmlEncode(acctRef), AccountId, HttpUtility.HtmlEncode(description), 
                    classAmount, HttpUtility.HtmlEncode(classRef), classId);

                seqNo++;

            }

            log.Debug("Exit:" + MethodBase.GetCurrentMethod().Name);
            return lines;
        }


        /// <summary>
        /// Copies each record of tableName into table through rowMapper, where each row of the
        /// array pairs a target column (index 0) with a source column (index 1). Pairs whose source
        /// or target column is missing are skipped. Errors are logged and swallowed, so rows added
        /// before a failure remain.
        /// </summary>
        private static void ParseResponse(string xmlResponse, string tableName, DataTable table, string[,] rowMapper)
        {
            Logger.log.Debug("Enter Parse Response");
            using (XmlTextReader reader = new XmlTextReader(new StringReader(xmlResponse)))
            {
                var ds = new DataSet();
                ds.ReadXml(reader);

                try
                {
                    if (!ds.Tables.Contains("Fault"))
                    {
                        int i = 0;
                        foreach (DataRow odr in ds.Tables[tableName].Rows)
                        {
                            var newrow = table.NewRow();
                            // Length counts every cell of the two-column array, so half of it is
                            // the number of pairs: a mapper with 3 pairs has Length 6.
                            for (int j = 0; j < (rowMapper.Length / 2); j++)
                            {
                                if (ds.Tables[tableName].Columns.Contains(rowMapper[j, 1]) &&
                                    newrow.Table.Columns.Contains(rowMapper[j, 0]))
                                {
                                    newrow[rowMapper[j, 0]] = odr[rowMapper[j, 1]];
                                }
                            }
                            if (table.Columns.Contains("SubLevel"))
                            {
                                // SubLevel is the number of colons in FullName:
                                // "Assets:Bank:Checking" gives 2, and a table with no FullName
                                // column gives 0.
                                newrow["SubLevel"] = table.Columns.Contains("FullName") ? newrow["FullName"].ToString().Split(':').Length - 1 : 0;
                            }

                            if (newrow.Table.Columns.Contains("CreationDate"))
                            {
                                // MetaData rows are taken by position, so the i-th MetaData row is
                                // paired with the i-th record.
                                newrow["CreationDate"] = ds.Tables["MetaData"].Rows[i]["CreateTime"];
                            }
                            if (newrow.Table.Columns.Contains("ModificationDate"))
                            {
                                newrow["ModificationDate"] = ds.Tables["MetaData"].Rows[i]["LastUpdatedTime"];
                            }
                            i++;
                            table.Rows.Add(newrow);
                        }
                        table.AcceptChanges();
                    }
                    else
                    {
                        Logger.log.Error("Fault found returned by QBO");
                    }
                }
                catch (Exception ex)
                {
                    Logger.log.Error("Error parsing result.", ex);
                }
            }

        }

        /// <summary>
        /// Works like ParseResponse for employee replies, adding the employee number, email, phone,
        /// address and metadata read through the child relations that ReadXml infers under
        /// Employee. The target table must have Email and Phone columns; otherwise the outer catch
        /// ends parsing after logging.
        /// </summary>
        private static void ParseEmployeeResponse(string xmlResponse, string tableName, DataTable table, string[,] rowMapper)
        {
            Logger.log.Debug("Enter Parse Response");
            using (XmlTextReader reader = new XmlTextReader(new StringReader(xmlResponse)))
            {
                var ds = new DataSet();
                ds.ReadXml(reader);

                try
                {
                    if (!ds.Tables.Contains("Fault"))
                    {
                        int i = 0;
                        foreach (DataRow odr in ds.Tables[tableName].Rows)
                        {
                            var newrow = table.NewRow();
                            for (int j = 0; j < (rowMapper.Length / 2); j++)
                            {
                                if (ds.Tables[tableName].Columns.Contains(rowMapper[j, 1]) &&
                                    newrow.Table.Columns.Contains(rowMapper[j, 0]))
                                {
                                    newrow[rowMapper[j, 0]] = odr[rowMapper[j, 1]];
                                }
                            }
                            // The employee number is stored in the target's AccountNumber column.
                            if (ds.Tables[tableName].Columns.Contains("EmployeeNumber") &&
                                    newrow.Table.Columns.Contains("AccountNumber"))
                            {
                                newrow["AccountNumber"] = odr["EmployeeNumber"];
                            }
                            if (table.Columns.Contains("SubLevel"))
                            {
                                newrow["SubLevel"] = table.Columns.Contains("FullName") ? newrow["FullName"].ToString().Split(':').Length - 1 : 0;
                            }

                            // Metadata is read from the employee's own MetaData child, not by
                            // position as in ParseResponse.
                            if (odr.GetChildRows(ds.Relations["Employee_MetaData"]).Length != 0)
                            {
                                if (newrow.Table.Columns.Contains("CreationDate"))
                                {
                                    newrow["CreationDate"] = odr.GetChildRows(ds.Relations["Employee_MetaData"])[0]["CreateTime"];
                                }
                                if (newrow.Table.Columns.Contains("ModificationDate"))
                                {
                                    newrow["ModificationDate"] = odr.GetChildRows(ds.Relations["Employee_MetaData"])[0]["LastUpdatedTime"];
                                }
                            }
                            if (odr.GetChildRows(ds.Relations["Employee_PrimaryEmailAddr"]).Length != 0)
                                newrow["Email"] = odr.GetChildRows(ds.Relations["Employee_PrimaryEmailAddr"])[0]["Address"];
                            if (odr.GetChildRows(ds.Relations["Employee_PrimaryPhone"]).Length != 0)
                                newrow["Phone"] = odr.GetChildRows(ds.Relations["Employee_PrimaryPhone"])[0]["FreeFormNumber"];
                            if (odr.GetChildRows(ds.Relations["Employee_PrimaryAddr"]).Length != 0)
                            {
                                // Errors while copying address parts are swallowed so the employee
                                // row is still added.
                                try
                                {
                                    // Address Line1 and Line2 are stored in Addr2 and Addr3; each
                                    // part missing from the reply becomes an empty string.
                                    if (odr.GetChildRows(ds.Relations["Employee_PrimaryAddr"])[0].Table.Columns.Contains("Line1"))
                                        newrow["Addr2"] = odr.GetChildRows(ds.Relations["Employee_PrimaryAddr"])[0]["Line1"];
                                    else
                                        newrow["Addr2"] = string.Empty;

                                    if (odr.GetChildRows(ds.Relations["Employee_PrimaryAddr"])[0].Table.Columns.Contains("Line2"))
                                        newrow["Addr3"] = odr.GetChildRows(ds.Relations["Employee_PrimaryAddr"])[0]["Line2"];
                                    else
                                        newrow["Addr3"] = string.Empty;

                                    if (odr.GetChildRows(ds.Relations["Employee_PrimaryAddr"])[0].Table.Columns.Contains("City"))
                                        newrow["City"] = odr.GetChildRows(ds.Relations["Employee_PrimaryAddr"])[0]["City"];
                                    else
                                        newrow["City"] = string.Empty;

                                    if (odr.GetChildRows(ds.Relations["Employee_PrimaryAddr"])[0].Table.Columns.Contains("CountrySubDivisionCode"))
                                        newrow["State"] = odr.GetChildRows(ds.Relations["Employee_PrimaryAddr"])[0]["CountrySubDivisionCode"];
                                    else
                                        newrow["State"] = string.Empty;

                                    if (odr.GetChildRows(ds.Relations["Employee_PrimaryAddr"])[0].Table.Columns.Contains("PostalCode"))
                                        newrow["PostalCode"] = odr.GetChildRows(ds.Relations["Employee_PrimaryAddr"])[0]["PostalCode"];
                                    else
                                        newrow["PostalCode"] = string.Empty;
                                }
                                catch (Exception)
                                {
                                }

                            }
                            else
                            {
                                // An employee with no primary address gets empty address fields.
                                newrow["Addr1"] = string.Empty;
                                newrow["Addr2"] = string.Empty;
                                newrow["City"] = string.Empty;
                                newrow["State"] = string.Empty;
                                newrow["PostalCode"] = string.Empty;
                            }

                            if (newrow.Table.Columns.Contains("CreationDate"))
                            {
                                newrow["CreationDate"] = odr.GetChildRows(ds.Relations["Employee_MetaData"])[0]["CreateTime"];
                            }
                            if (newrow.Table.Columns.Contains("ModificationDate"))
                            {
                                newrow["ModificationDate"] = odr.GetChildRows(ds.Relations["Employee_MetaData"])[0]["LastUpdatedTime"];
                            }

                            i++;
                            table.Rows.Add(newrow);
                        }
                        table.AcceptChanges();
                    }
                    else
                    {
                        Logger.log.Error("Fault found returned by QBO");
                    }
                }
                catch (Exception ex)
                {
                    // Rows added before the failure stay in the table, but AcceptChanges is not
                    // called for them.
                    Logger.log.Error("Error parsing result.", ex);
                }
            }
        }

    }
}
