/*
 * Tests a provider that reads transactions from a company XML file. Each test gets a fresh
 * instance: the constructor writes the fixture XML to a uniquely named temp file and opens the
 * provider on it with a version string, and Dispose closes the provider and deletes the file. A
 * test fills a BankTransactionsDataTable through one query method, then finds rows by AcctSoftID
 * with Row. The fixture mixes accounts, kinds of payment and dates, so each query must drop
 * records of other accounts, kinds or ranges.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using QBClass;
using VelvoTix.CommonClasses;
using Xunit;

namespace QBClass.Tests
{
    public class QBProviderTests : IDisposable
    {
        /// <summary>
        /// C3 and P3 belong to Savings and C4 falls after March31, so Checking range queries must
        /// drop them. C2 and P2 have zero amounts and come back as voids. P1 pays two bills, one
        /// with a discount and one with a linked vendor credit; these feed the remittance string
        /// asserted in the bill-pay test.
        /// </summary>
        private const string Company = @"<CompanyFile>
  <AccountRet><FullName>Checking</FullName><AccountType>Bank</AccountType></AccountRet>
  <AccountRet><FullName>Savings</FullName><AccountType>Bank</AccountType></AccountRet>
  <AccountRet><FullName>Visa</FullName><AccountType>CreditCard</AccountType></AccountRet>
  <CheckRet><TxnID>C1</TxnID><TxnDate>2026-03-02</TxnDate><RefNumber>101</RefNumber><AccountRef><FullName>Checking</FullName></AccountRef>
    <PayeeEntityRef><FullName>Acme</FullName></PayeeEntityRef><Amount>150.25</Amount><Memo>Paper</Memo></CheckRet>
  <CheckRet><TxnID>C2</TxnID><TxnDate>2026-03-05</TxnDate><RefNumber>102</RefNumber><AccountRef><FullName>Checking</FullName></AccountRef>
    <PayeeEntityRef><FullName>Harbor</FullName></PayeeEntityRef><Amount>0.00</Amount><Memo>VOID:</Memo></CheckRet>
  <CheckRet><TxnID>C3</TxnID><TxnDate>2026-03-06</TxnDate><RefNumber>7001</RefNumber><AccountRef><FullName>Savings</FullName></AccountRef>
    <Amount>40.00</Amount></CheckRet>
  <CheckRet><TxnID>C4</TxnID><TxnDate>2026-04-01</TxnDate><RefNumber>103</RefNumber><AccountRef><FullName>Checking</FullName></AccountRef>
    <Amount>9.00</Amount></CheckRet>
  <BillPaymentCheckRet><TxnID>P1</TxnID><TxnDate>2026-03-10</TxnDate><RefNumber>104</RefNumber>
    <PayeeEntityRef><FullName>Northwind</FullName></PayeeEntityRef><APAccountRef><FullName>Accounts Payable</FullName></APAccountRef>
    <BankAccountRef><FullName>Checking</FullName></BankAccountRef><Amount>435.00</Amount>
    <AppliedToTxnRet><TxnID>B1</TxnID><TxnDate>2026-03-01</TxnDate><RefNumber>INV-1</RefNumber><Amount>295.00</Amount><DiscountAmount>5.00</DiscountAmount></AppliedToTxnRet>
    <AppliedToTxnRet><TxnID>B2</TxnID><TxnDate>2026-03-03</TxnDate><RefNumber>INV-2</RefNumber><Amount>140.00</Amount>
      <LinkedTxn><TxnID>V1</TxnID><TxnType>VendorCredit</TxnType><TxnDate>2026-03-04</TxnDate><RefNumber>CR-1</RefNumber><Amount>20.00</Amount></LinkedTxn></AppliedToTxnRet>
  </BillPaymentCheckRet>
  <BillPaymentCheckRet><TxnID>P2</TxnID><TxnDate>2026-03-12</TxnDate><RefNumber>105</RefNumber>
    <PayeeEntityRef><FullName>Bayside</FullName></PayeeEntityRef><APAccountRef><FullName>Accounts Payable</FullName></APAccountRef>
    <BankAccountRef><FullName>Checking</FullName></BankAccountRef><Amount>0.00</Amount></BillPaymentCheckRet>
  <BillPaymentCheckRet><TxnID>P3</TxnID><TxnDate>2026-03-12</TxnDate><RefNumber>7002</RefNumber>
    <PayeeEntityRef><FullName>Bayside</FullName></PayeeEntityRef><APAccountRef><FullName>Accounts Payable</FullName></APAccountRef>
    <BankAccountRef><FullName>Savings</FullName></BankAccountRef><Amount>60.00</Amount></BillPaymentCheckRet>
  <BillPaymentCreditCardRet><TxnID>K1</TxnID><TxnDate>2026-03-15</TxnDate><PayeeEntityRef><FullName>Northwind</FullName></PayeeEntityRef>
    <APAccountRef><FullName>Accounts Payable</FullName></APAccountRef><CreditCardAccountRef><FullName>Visa</FullName></CreditCardAccountRef><Amount>210.00</Amount></BillPaymentCreditCardRet>
  <CreditCardChargeRet><TxnID>G1</TxnID><TxnDate>2026-03-16</TxnDate><AccountRef><FullName>Visa</FullName></AccountRef><Amount>64.20</Amount></CreditCardChargeRet>
  <TransferRet><TxnID>T1</TxnID><TxnNumber>51</TxnNumber><TxnDate>2026-03-20</TxnDate><TransferFromAccountRef><FullName>Checking</FullName></TransferFromAccountRef>
    <TransferToAccountRef><FullName>Savings</FullName></TransferToAccountRef><Amount>500.00</Amount></TransferRet>
  <TransferRet><TxnID>T2</TxnID><TxnNumber>52</TxnNumber><TxnDate>2026-03-21</TxnDate><TransferFromAccountRef><FullName>Savings</FullName></TransferFromAccountRef>
    <TransferToAccountRef><FullName>Checking</FullName></TransferToAccountRef><Amount>200.00</Amount></TransferRet>
</CompanyFile>";

        /// <summary>
        /// Both bounds are shared by every range query; no record in the fixture sits on either
        /// boundary.
        /// </summary>
        private static readonly DateTime March1 = new DateTime(2026, 3, 1), March31 = new DateTime(2026, 3, 31);
        /// <summary>
        /// xUnit creates the class once per test, so each test gets its own file and provider.
        /// </summary>
        private readonly string file = Path.Combine(Path.GetTempPath(), "qbclass-" + Guid.NewGuid().ToString("N") + ".xml");
        private readonly QBProvider qb;

        public QBProviderTests()
        {
            File.WriteAllText(file, Company);
            // Tests read QBVersion to pick the edition path; one test changes it after
            // construction.
            qb = new QBProvider(file, "QuickBooks Pro");
        }

        public void Dispose()
        {
            // The provider is disposed before the file is deleted.
            qb.Dispose();
            File.Delete(file);
        }

        private static CommonTables.BankTransactionsRow Row(CommonTables.BankTransactionsDataTable t, string txnId)
        {
            // Single throws when the id is missing or appears twice, so every lookup also asserts
            // exactly one such row.
            return t.Rows.Cast<CommonTables.BankTransactionsRow>().Single(r => r.AcctSoftID == txnId);
        }

        [Fact]
        public void GetChecks_GivesTheAccountsIssuedAndVoidedChecksInTheRange()
        {
            var t = new CommonTables.BankTransactionsDataTable();
            // GetChecks fills the table passed by ref and returns it; Assert.Same checks that no
            // new table is substituted.
            Assert.Same(t, qb.GetChecks(ref t, "Checking", March1, March31));

            // Only C1 and C2 remain: C3 belongs to Savings and C4 is after the range. The expected
            // order follows the order of the records in the file.
            Assert.Equal(new[] { "C1", "C2" }, t.Rows.Cast<CommonTables.BankTransactionsRow>().Select(r => r.AcctSoftID));
            var issued = Row(t, "C1");
            Assert.Equal(150.25m, issued.Amount);
            Assert.Equal("Check", issued.TranType);
            Assert.Equal(new object[] { "Checking", "101", "Acme", "Paper", new DateTime(2026, 3, 2) },
                new object[] { issued.BankAcct, issued.RefNo, issued.Payee, issued.Memo, issued.TranDate });
            // The zero-amount check with a "VOID:" memo is reported with TranType "Void" and
            // amount 0.
            Assert.Equal(0m, Row(t, "C2").Amount);
            Assert.Equal("Void", Row(t, "C2").TranType);
        }

        [Fact]
        public void GetChecks_OnlineEditionKeepsOnlyTheAccountsRows()
        {
            // With the online edition string set, the count assertion shows that only the Savings
            // check is returned.
            qb.QBVersion = "QuickBooks Online Edition";
            var t = new CommonTables.BankTransactionsDataTable();
            qb.GetChecks(ref t, "Savings", March1, March31);
            Assert.Equal("C3", Row(t, "C3").AcctSoftID);
            Assert.Equal(1, t.Rows.Count);
        }

        [Fact]
        public void GetChecks_OfAnAccountTheCompanyLacksAddsNothing()
        {
            var t = new CommonTables.BankTransactionsDataTable();
            // For an unknown account the same table is returned, empty rather than null.
            Assert.Same(t, qb.GetChecks(ref t, "Petty Cash", March1, March31));
            Assert.Equal(0, t.Rows.Count);
        }

        [Fact]
        public void GetBillPayChecks_ByDateRangeGivesIssuedAndVoidWithRemittanceDetail()
        {
            var t = new CommonTables.BankTransactionsDataTable();
            qb.GetBillPayChecks(ref t, "Checking", March1, March31);

            // P3 is dropped for its Savings bank account and K1 because it is a credit-card
            // payment.
            Assert.Equal(new[] { "P1", "P2" }, t.Rows.Cast<CommonTables.BankTransactionsRow>().Select(r => r.AcctSoftID));
            var p = Row(t, "P1");
            Assert.Equal(new object[] { 435m, "Issued", "Checking", "Northwind", "104", "QB" },
                new object[] { p.Amount, p.TranType, p.BankAcct, p.Payee, p.RefNo, p.Status });
            // Bill dates come out through ToShortDateString, so the expected text follows the
            // current culture, just as the provider's output does.
            string d1 = new DateTime(2026, 3, 1).ToShortDateString(), d2 = new DateTime(2026, 3, 3).ToShortDateString();
            // Bills are separated by "|" and fields by "~". For INV-1, the amount 295 plus the
            // discount 5 gives TotalAmount 300, and with no credit AmountWithOutCredit stays 295.
            // For INV-2, the amount 140 minus the linked credit 20 gives AmountWithOutCredit 120
            // and TotalAmount 120, and its Discount is empty. The credit is then appended as its
            // own VendorCredit entry, with its date in DateTime's default format.
            Assert.Equal("Date:" + d1 + "~InvoiceNbr:INV-1~AmountWithOutCredit:295~Amount:295~Type:BillPayment~TotalAmount: 300~Discount:5~Memo:|"
                + "Date:" + d2 + "~InvoiceNbr:INV-2~AmountWithOutCredit:120~Amount:140~Type:BillPayment~TotalAmount: 120~Discount:~Memo:|"
                + "~Type:VendorCredit~InvoiceNbr:CR-1~Memo:~TotalAmount:20~Date:" + new DateTime(2026, 3, 4), p.TranItems);
            Assert.Equal(new object[] { 0m, "Void" }, new object[] { Row(t, "P2").Amount, Row(t, "P2").TranType });
        }

        [Fact]
        public void GetBillPayChecks_ByCheckNumberFindsOnlyThatCheckOfTheAccount()
        {
            var t = new CommonTables.BankTransactionsDataTable();
            // Check 105 is P2 on Checking. Check 7002 is P3, which is on Savings, so the second
            // call adds no row.
            qb.GetBillPayChecks(ref t, "Checking", "105");
            qb.GetBillPayChecks(ref t, "Checking", "7002");

            var p = Row(t, "P2");
            Assert.Equal(1, t.Rows.Count);
            // In this lookup BankAcct carries the AP account name, not the bank account that the
            // date-range query reports.
            Assert.Equal(new object[] { "Void", "Accounts Payable" }, new object[] { p.TranType, p.BankAcct });
        }

        [Fact]
        public void GetBillPaymentChecks_ByIdsFindsThoseInAnyAccount()
        {
            var t = new CommonTables.BankTransactionsDataTable();
            // The ids are matched in any account: the unknown X9 adds nothing, and rows come back
            // in file order whatever order the ids were given in.
            qb.GetBillPaymentChecks(ref t, new List<string> { "P3", "P1", "X9" });

            Assert.Equal(new[] { "P1", "P3" }, t.Rows.Cast<CommonTables.BankTransactionsRow>().Select(r => r.AcctSoftID));
            Assert.Equal(60m, Row(t, "P3").Amount);
            Assert.Equal("Issued", Row(t, "P3").TranType);
        }

        [Fact]
        public void GetTransfers_GivesTransfersOutOfTheAccountAsNegativeAmounts()
        {
            var t = new CommonTables.BankTransactionsDataTable();
            // The account name is given in lower case and still matches. T1 leaves Checking and
            // comes back as -500; T2 goes into Checking and is not returned.
            qb.GetTransfers(t, "checking", March1, March31);

            var r = t.Rows.Cast<CommonTables.BankTransactionsRow>().Single();
            // TxnID holds the transfer's TxnNumber (51), while AcctSoftID holds its TxnID (T1).
            Assert.Equal(new object[] { -500m, "Transfer", "Checking", "Savings", "51", "T1" },
                new object[] { r.Amount, r.TranType, r.BankAcct, r.Account, r.TxnID, r.AcctSoftID });
        }

        [Fact]
        public void GetPayments_GathersEveryKindOfPaymentOfAllAccounts()
        {
            // GetPayments creates and returns its own table, covering every account.
            var t = qb.GetPayments(March1, March31);

            // The invariant culture keeps the decimal point fixed, so "150.25" does not depend on
            // the machine's locale.
            var kinds = t.Rows.Cast<CommonTables.BankTransactionsRow>().ToDictionary(r => r.AcctSoftID, r => r.TranType + " " + r.Amount.ToString(System.Globalization.CultureInfo.InvariantCulture));
            // The labels differ from the per-account queries: a check is "Issued" here rather than
            // "Check", and a bill-payment check is "Bill Payment" rather than "Issued". C4 and
            // both transfers are absent.
            Assert.Equal(new Dictionary<string, string> {
                { "C1", "Issued 150.25" }, { "C2", "Void 0" }, { "C3", "Issued 40" }, { "P1", "Bill Payment 435" }, { "P2", "Void 0" },
                { "P3", "Bill Payment 60" }, { "K1", "Bill Payment-CC 210" }, { "G1", "Credit Card Charge 64.2" } }, kinds);
        }

        [Fact]
        public void GetBillPayCreditCard_GivesTheCardsBillPayments()
        {
            var t = new CommonTables.BankTransactionsDataTable();
            qb.GetBillPayCreditCard(ref t, "Visa", March1, March31);

            var r = t.Rows.Cast<CommonTables.BankTransactionsRow>().Single();
            Assert.Equal(new object[] { "K1", 210m, "Issued", "Visa" }, new object[] { r.AcctSoftID, r.Amount, r.TranType, r.BankAcct });
        }

        [Fact]
        public void AfterDisconnectTheReadsFailSoftly()
        {
            // After Disconnect, QBConnected is false and the query methods return null instead of
            // throwing.
            qb.Disconnect();
            var t = new CommonTables.BankTransactionsDataTable();
            Assert.False(qb.QBConnected);
            Assert.Null(qb.GetChecks(ref t, "Checking", March1, March31));
            Assert.Null(qb.GetPayments(March1, March31));
        }

        [Fact]
        public void OpeningAMissingCompanyFileFails()
        {
            // Assert.Throws matches the exact type, so the constructor must throw a plain
            // Exception whose message names the missing path.
            var e = Assert.Throws<Exception>(() => new QBProvider(file + ".missing", "QuickBooks Pro"));
            Assert.Contains(".missing", e.Message);
        }
    }
}
