// Stand-in for the request side of QBFC13Lib, the desktop accounting program's COM request library:
// message sets, the transaction queries the desktop provider (007_QBClass) appends to them, and their
// filters. Each query renders itself as qbXML and picks its matches from a company file.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;

namespace QBFC13Lib
{
    /// <summary>
    /// Builds message sets of transaction queries and answers them from a company file. Each Append
    /// call adds a TxnQueryRq or TransferQueryRq to MsgSetRequest.Requests, and the caller then
    /// fills that query's nested filter objects. ToXMLString renders every query with a requestID
    /// counted from 1, and the session manager calls Select on each query in turn. Filter values
    /// sit in QBValue&lt;T&gt;, which records whether a value was set, so an unset filter writes no
    /// element and excludes nothing.
    /// </summary>
    public enum ENRqOnError { roeStop, roeRollback, roeContinue }

    public enum ENOpenMode { omSingleUser, omMultiUser, omDontCare }

    /// <summary>A value that a request sets or a reply carries. GetValue throws when nothing is set.</summary>
    public class QBValue<T>
    {
        private T value;
        private bool isSet;

        public QBValue() { }
        internal QBValue(T v) { SetValue(v); }

        public void SetValue(T v) { value = v; isSet = true; }
        public bool IsSet() { return isSet; }

        public T GetValue()
        {
            if (!isSet) throw new InvalidOperationException("The value is not set.");
            return value;
        }

        /// <summary>The value as qbXML writes it: dates as yyyy-MM-dd, amounts with two decimals.</summary>
        public string GetAsString()
        {
            if (!isSet) return "";
            object v = value;
            if (v is DateTime) return ((DateTime)v).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
            if (v is double) return ((double)v).ToString("0.00", CultureInfo.InvariantCulture);
            if (v is bool) return (bool)v ? "true" : "false";
            return Convert.ToString(v, CultureInfo.InvariantCulture);
        }

        internal XElement ToXml(string name) { return isSet ? new XElement(name, GetAsString()) : null; }
    }

    public class BSTRList
    {
        internal readonly List<string> Items = new List<string>();
        public void Add(string value) { Items.Add(value); }
    }

    public class TxnDateFilter
    {
        public QBValue<DateTime> FromTxnDate { get; } = new QBValue<DateTime>();
        public QBValue<DateTime> ToTxnDate { get; } = new QBValue<DateTime>();
    }
    public class ORTxnDateRangeFilter { public TxnDateFilter TxnDateFilter { get; } = new TxnDateFilter(); }
    public class TxnDateRangeFilter { public ORTxnDateRangeFilter ORTxnDateRangeFilter { get; } = new ORTxnDateRangeFilter(); }
    public class ORDateRangeFilter { public TxnDateRangeFilter TxnDateRangeFilter { get; } = new TxnDateRangeFilter(); }
    public class ORAccountFilter { public BSTRList FullNameList { get; } = new BSTRList(); }
    public class AccountFilter { public ORAccountFilter ORAccountFilter { get; } = new ORAccountFilter(); }
    public class RefNumberRangeFilter
    {
        public QBValue<string> FromRefNumber { get; } = new QBValue<string>();
        public QBValue<string> ToRefNumber { get; } = new QBValue<string>();
    }
    public class ORRefNumberFilter { public RefNumberRangeFilter RefNumberRangeFilter { get; } = new RefNumberRangeFilter(); }
    public class TxnFilter
    {
        public AccountFilter AccountFilter { get; } = new AccountFilter();
        public ORDateRangeFilter ORDateRangeFilter { get; } = new ORDateRangeFilter();
        public ORRefNumberFilter ORRefNumberFilter { get; } = new ORRefNumberFilter();
    }
    public class TransferTxnFilter { public ORDateRangeFilter ORDateRangeFilter { get; } = new ORDateRangeFilter(); }
    public class ORTxnQuery
    {
        public BSTRList TxnIDList { get; } = new BSTRList();
        public TxnFilter TxnFilter { get; } = new TxnFilter();
    }
    public class ORTransferTxnQuery { public TransferTxnFilter TransferTxnFilter { get; } = new TransferTxnFilter(); }

    public interface ICheckQuery
    {
        ORTxnQuery ORTxnQuery { get; }
        QBValue<bool> IncludeLineItems { get; }
        QBValue<bool> IncludeLinkedTxns { get; }
    }
    public interface IBillPaymentCheckQuery
    {
        ORTxnQuery ORTxnQuery { get; }
        QBValue<bool> IncludeLineItems { get; }
    }
    public interface IBillPaymentCreditCardQuery
    {
        ORTxnQuery ORTxnQuery { get; }
        QBValue<bool> IncludeLineItems { get; }
    }
    public interface ICreditCardChargeQuery
    {
        ORTxnQuery ORTxnQuery { get; }
        QBValue<bool> IncludeLineItems { get; }
    }
    public interface ITransferQuery { ORTransferTxnQuery ORTransferTxnQuery { get; } }

    public class RqMsgSetAttributes { public ENRqOnError OnError { get; set; } = ENRqOnError.roeStop; }

    public interface IMsgSetRequest
    {
        RqMsgSetAttributes Attributes { get; }
        ICheckQuery AppendCheckQueryRq();
        IBillPaymentCheckQuery AppendBillPaymentCheckQueryRq();
        IBillPaymentCreditCardQuery AppendBillPaymentCreditCardQueryRq();
        ICreditCardChargeQuery AppendCreditCardChargeQueryRq();
        ITransferQuery AppendTransferQueryRq();
        string ToXMLString();
    }

    /// <summary>A request the company file cannot answer: its status code and message go into the reply.</summary>
    internal class QBStatusException : Exception
    {
        public readonly int Code;
        public QBStatusException(int code, string message) : base(message) { Code = code; }
    }

    /// <summary>One query of a message set. Kind names the transaction: Check gives CheckQueryRq and CheckRet.</summary>
    internal abstract class QueryRq
    {
        public readonly string Kind;
        protected QueryRq(string kind) { Kind = kind; }

        internal abstract XElement ToXml(int requestId);
        internal abstract IEnumerable<XElement> Select(CompanyFile company);

        protected static XElement Dates(ORDateRangeFilter f)
        {
            var d = f.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter;
            if (!d.FromTxnDate.IsSet() && !d.ToTxnDate.IsSet()) return null;
            return new XElement("TxnDateRangeFilter", d.FromTxnDate.ToXml("FromTxnDate"), d.ToTxnDate.ToXml("ToTxnDate"));
        }

        protected static bool InDates(XElement ret, ORDateRangeFilter f)
        {
            var d = f.TxnDateRangeFilter.ORTxnDateRangeFilter.TxnDateFilter;
            DateTime date = Xv.Date(ret, "TxnDate").GetValue().Date;
            return (!d.FromTxnDate.IsSet() || date >= d.FromTxnDate.GetValue().Date)
                && (!d.ToTxnDate.IsSet() || date <= d.ToTxnDate.GetValue().Date);
        }
    }

    /// <summary>CheckQueryRq, BillPaymentCheckQueryRq, BillPaymentCreditCardQueryRq and CreditCardChargeQueryRq.</summary>
    internal class TxnQueryRq : QueryRq, ICheckQuery, IBillPaymentCheckQuery, IBillPaymentCreditCardQuery, ICreditCardChargeQuery
    {
        public ORTxnQuery ORTxnQuery { get; } = new ORTxnQuery();
        public QBValue<bool> IncludeLineItems { get; } = new QBValue<bool>();
        public QBValue<bool> IncludeLinkedTxns { get; } = new QBValue<bool>();

        public TxnQueryRq(string kind) : base(kind) { }

        /// <summary>The reference that names the transaction's own account (bank or card), the one AccountFilter matches.</summary>
        private string AccountElement
        {
            get
            {
                switch (Kind)
                {
                    case "BillPaymentCheck": return "BankAccountRef";
                    case "BillPaymentCreditCard": return "CreditCardAccountRef";
                    default: return "AccountRef";
                }
            }
        }

        internal override XElement ToXml(int requestId)
        {
            var f = ORTxnQuery.TxnFilter;
            var r = f.ORRefNumberFilter.RefNumberRangeFilter;
            var x = new XElement(Kind + "QueryRq", new XAttribute("requestID", requestId),
                ORTxnQuery.TxnIDList.Items.Select(id => new XElement("TxnID", id)));
            if (ORTxnQuery.TxnIDList.Items.Count == 0)
                x.Add(f.AccountFilter.ORAccountFilter.FullNameList.Items.Count == 0 ? null :
                        new XElement("AccountFilter", f.AccountFilter.ORAccountFilter.FullNameList.Items.Select(n => new XElement("FullName", n))),
                      Dates(f.ORDateRangeFilter),
                      r.FromRefNumber.IsSet() || r.ToRefNumber.IsSet() ? new XElement("RefNumberRangeFilter", r.FromRefNumber.ToXml("FromRefNumber"), r.ToRefNumber.ToXml("ToRefNumber")) : null);
            x.Add(IncludeLineItems.ToXml("IncludeLineItems"), IncludeLinkedTxns.ToXml("IncludeLinkedTxns"));
            return x;
        }

        /// <summary>
        /// Here the query picks its own matches from the loaded company file, unlike the real
        /// library, whose request objects only describe the query and leave the matching to the
        /// desktop program that receives it.
        /// </summary>
        internal override IEnumerable<XElement> Select(CompanyFile company)
        {
            var rets = company.Rets(Kind);
            if (ORTxnQuery.TxnIDList.Items.Count > 0) return rets.Where(r => ORTxnQuery.TxnIDList.Items.Contains((string)r.Element("TxnID")));
            var f = ORTxnQuery.TxnFilter;
            var names = f.AccountFilter.ORAccountFilter.FullNameList.Items;
            foreach (string n in names)
                if (!company.HasAccount(n))
                    throw new QBStatusException(3120, string.Format("Object \"{0}\" specified in the request cannot be found.", n));
            var refs = f.ORRefNumberFilter.RefNumberRangeFilter;
            return rets.Where(ret =>
                (names.Count == 0 || names.Any(n => string.Equals(n, Xv.RefName(ret, AccountElement), StringComparison.OrdinalIgnoreCase)))
                && InDates(ret, f.ORDateRangeFilter)
                && (!refs.FromRefNumber.IsSet() || CompareRef((string)ret.Element("RefNumber"), refs.FromRefNumber.GetValue()) >= 0)
                && (!refs.ToRefNumber.IsSet() || CompareRef((string)ret.Element("RefNumber"), refs.ToRefNumber.GetValue()) <= 0));
        }

        /// <summary>Reference numbers compare as numbers when both are numbers, else as text; a missing one sorts first.</summary>
        private static int CompareRef(string a, string b)
        {
            if (a == null) return -1;
            decimal x, y;
            if (decimal.TryParse(a, NumberStyles.Number, CultureInfo.InvariantCulture, out x) && decimal.TryParse(b, NumberStyles.Number, CultureInfo.InvariantCulture, out y))
                return x.CompareTo(y);
            return string.Compare(a, b, StringComparison.OrdinalIgnoreCase);
        }
    }

    internal class TransferQueryRq : QueryRq, ITransferQuery
    {
        public ORTransferTxnQuery ORTransferTxnQuery { get; } = new ORTransferTxnQuery();

        public TransferQueryRq() : base("Transfer") { }

        internal override XElement ToXml(int requestId)
        {
            return new XElement("TransferQueryRq", new XAttribute("requestID", requestId),
                Dates(ORTransferTxnQuery.TransferTxnFilter.ORDateRangeFilter));
        }

        internal override IEnumerable<XElement> Select(CompanyFile company)
        {
            return company.Rets(Kind).Where(ret => InDates(ret, ORTransferTxnQuery.TransferTxnFilter.ORDateRangeFilter));
        }
    }

    internal class MsgSetRequest : IMsgSetRequest
    {
        internal readonly short Major, Minor;
        internal readonly List<QueryRq> Requests = new List<QueryRq>();

        public RqMsgSetAttributes Attributes { get; } = new RqMsgSetAttributes();

        internal MsgSetRequest(short major, short minor) { Major = major; Minor = minor; }

        private T Append<T>(T q) where T : QueryRq { Requests.Add(q); return q; }
        public ICheckQuery AppendCheckQueryRq() { return Append(new TxnQueryRq("Check")); }
        public IBillPaymentCheckQuery AppendBillPaymentCheckQueryRq() { return Append(new TxnQueryRq("BillPaymentCheck")); }
        public IBillPaymentCreditCardQuery AppendBillPaymentCreditCardQueryRq() { return Append(new TxnQueryRq("BillPaymentCreditCard")); }
        public ICreditCardChargeQuery AppendCreditCardChargeQueryRq() { return Append(new TxnQueryRq("CreditCardCharge")); }
        public ITransferQuery AppendTransferQueryRq() { return Append(new TransferQueryRq()); }

        public string ToXMLString()
        {
            string onError = Attributes.OnError == ENRqOnError.roeContinue ? "continueOnError"
                : Attributes.OnError == ENRqOnError.roeRollback ? "rollbackOnError" : "stopOnError";
            var x = new XElement("QBXML", new XElement("QBXMLMsgsRq", new XAttribute("onError", onError),
                Requests.Select((q, i) => q.ToXml(i + 1))));
            return string.Format("<?xml version=\"1.0\" ?>\n<?qbxml version=\"{0}.{1}\"?>\n{2}", Major, Minor, x);
        }
    }
}
