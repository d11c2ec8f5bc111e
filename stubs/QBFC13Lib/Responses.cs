// Stand-in for the response side of QBFC13Lib, the desktop accounting program's COM request library:
// the reply to a message set, its status per query, and the transaction records (…Ret) read from the
// company file's elements.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;

namespace QBFC13Lib
{
    /// <summary>
    /// Only these five kinds exist here. Response parses "rt" + kind + "QueryRs" into this enum, so
    /// a query of any other kind throws ArgumentException. The real enum has a member for every
    /// qbXML response.
    /// </summary>
    public enum ENResponseType { rtBillPaymentCheckQueryRs, rtBillPaymentCreditCardQueryRs, rtCheckQueryRs, rtCreditCardChargeQueryRs, rtTransferQueryRs }

    /// <summary>
    /// Only seven transaction types exist here. LinkedTxn.TxnType throws ArgumentException for any
    /// other TxnType text, such as a deposit or an invoice. The real enum has a member for each of
    /// these.
    /// </summary>
    public enum ENTxnType { ttBill, ttBillPaymentCheck, ttBillPaymentCreditCard, ttCheck, ttCreditCardCharge, ttTransfer, ttVendorCredit }

    public interface IMsgSetResponse
    {
        IResponseList ResponseList { get; }
        string ToXMLString();
    }

    /// <summary>
    /// There is no Count here, unlike the real response list, which also gives Count. A caller must
    /// index only the responses it knows it asked for.
    /// </summary>
    public interface IResponseList
    {
        IResponse GetAt(int index);
    }

    /// <summary>
    /// Only StatusCode, Detail and Type are offered, while the real interface also gives
    /// StatusMessage and StatusSeverity. Here the severity and message handed to Response reach a
    /// caller only through ToXMLString.
    /// </summary>
    public interface IResponse
    {
        int StatusCode { get; }
        /// <summary>The …RetList of a query that found something, else null.</summary>
        object Detail { get; }
        QBValue<ENResponseType> Type { get; }
    }

    /// <summary>A reference to a list entry (account, payee) by its full name.</summary>
    public class QBRef
    {
        /// <summary>
        /// Only FullName is offered, while the real reference also carries ListID.
        /// </summary>
        public QBValue<string> FullName { get; internal set; }
    }

    public class QBList<T>
    {
        private readonly List<T> items;
        internal QBList(IEnumerable<T> items) { this.items = items.ToList(); }
        public int Count { get { return items.Count; } }
        public T GetAt(int index) { return items[index]; }
    }

    /// <summary>A bill (or other transaction) that a bill payment pays, with the credits linked to it.</summary>
    public class AppliedToTxnRet
    {
        private readonly XElement e;
        internal AppliedToTxnRet(XElement e) { this.e = e; }
        public QBValue<string> TxnID { get { return Xv.Str(e, "TxnID"); } }
        public QBValue<DateTime> TxnDate { get { return Xv.Date(e, "TxnDate"); } }
        public QBValue<string> RefNumber { get { return Xv.Str(e, "RefNumber"); } }
        public QBValue<double> Amount { get { return Xv.Amt(e, "Amount"); } }
        public QBValue<double> DiscountAmount { get { return Xv.Amt(e, "DiscountAmount"); } }
        public QBList<LinkedTxn> LinkedTxnList { get { return Xv.List(e, "LinkedTxn", x => new LinkedTxn(x)); } }
    }

    public class LinkedTxn
    {
        private readonly XElement e;
        internal LinkedTxn(XElement e) { this.e = e; }
        public QBValue<ENTxnType> TxnType
        {
            get
            {
                string t = (string)e.Element("TxnType");
                return t == null ? null : new QBValue<ENTxnType>((ENTxnType)Enum.Parse(typeof(ENTxnType), "tt" + t));
            }
        }
        public QBValue<DateTime> TxnDate { get { return Xv.Date(e, "TxnDate"); } }
        public QBValue<string> RefNumber { get { return Xv.Str(e, "RefNumber"); } }
        public QBValue<double> Amount { get { return Xv.Amt(e, "Amount"); } }
    }

    public interface ICheckRet
    {
        QBValue<string> TxnID { get; }
        QBValue<DateTime> TxnDate { get; }
        QBValue<string> RefNumber { get; }
        QBValue<string> Memo { get; }
        QBValue<double> Amount { get; }
        QBRef AccountRef { get; }
        QBRef PayeeEntityRef { get; }
    }

    public interface ICreditCardChargeRet
    {
        QBValue<string> TxnID { get; }
        QBValue<DateTime> TxnDate { get; }
        QBValue<string> RefNumber { get; }
        QBValue<string> Memo { get; }
        QBValue<double> Amount { get; }
        QBRef AccountRef { get; }
        QBRef PayeeEntityRef { get; }
    }

    public interface IBillPaymentCheckRet
    {
        QBValue<string> TxnID { get; }
        QBValue<DateTime> TxnDate { get; }
        QBValue<string> RefNumber { get; }
        QBValue<string> Memo { get; }
        QBValue<double> Amount { get; }
        QBRef PayeeEntityRef { get; }
        QBRef APAccountRef { get; }
        QBList<AppliedToTxnRet> AppliedToTxnRetList { get; }
    }

    public interface IBillPaymentCreditCardRet
    {
        QBValue<string> TxnID { get; }
        QBValue<DateTime> TxnDate { get; }
        QBValue<string> RefNumber { get; }
        QBValue<string> Memo { get; }
        QBValue<double> Amount { get; }
        QBRef PayeeEntityRef { get; }
        QBRef CreditCardAccountRef { get; }
    }

    public interface ITransferRet
    {
        QBValue<string> TxnID { get; }
        QBValue<int> TxnNumber { get; }
        QBValue<DateTime> TxnDate { get; }
        QBValue<double> Amount { get; }
        QBRef TransferFromAccountRef { get; }
        QBRef TransferToAccountRef { get; }
    }

    public interface ICheckRetList { int Count { get; } ICheckRet GetAt(int index); }
    public interface IBillPaymentCheckRetList { int Count { get; } IBillPaymentCheckRet GetAt(int index); }
    public interface IBillPaymentCreditCardRetList { int Count { get; } IBillPaymentCreditCardRet GetAt(int index); }
    public interface ICreditCardChargeRetList { int Count { get; } ICreditCardChargeRet GetAt(int index); }
    public interface ITransferRetList { int Count { get; } ITransferRet GetAt(int index); }

    /// <summary>One transaction element of the company file (CheckRet, TransferRet, ...); a missing element reads as null.</summary>
    internal class TxnRet : ICheckRet, ICreditCardChargeRet, IBillPaymentCheckRet, IBillPaymentCreditCardRet, ITransferRet
    {
        private readonly XElement e;
        internal TxnRet(XElement e) { this.e = e; }
        public QBValue<string> TxnID { get { return Xv.Str(e, "TxnID"); } }
        public QBValue<int> TxnNumber { get { var s = Xv.Str(e, "TxnNumber"); return s == null ? null : new QBValue<int>(int.Parse(s.GetValue(), CultureInfo.InvariantCulture)); } }
        public QBValue<DateTime> TxnDate { get { return Xv.Date(e, "TxnDate"); } }
        public QBValue<string> RefNumber { get { return Xv.Str(e, "RefNumber"); } }
        public QBValue<string> Memo { get { return Xv.Str(e, "Memo"); } }
        public QBValue<double> Amount { get { return Xv.Amt(e, "Amount"); } }
        public QBRef AccountRef { get { return Xv.Ref(e, "AccountRef"); } }
        public QBRef PayeeEntityRef { get { return Xv.Ref(e, "PayeeEntityRef"); } }
        public QBRef APAccountRef { get { return Xv.Ref(e, "APAccountRef"); } }
        public QBRef CreditCardAccountRef { get { return Xv.Ref(e, "CreditCardAccountRef"); } }
        public QBRef TransferFromAccountRef { get { return Xv.Ref(e, "TransferFromAccountRef"); } }
        public QBRef TransferToAccountRef { get { return Xv.Ref(e, "TransferToAccountRef"); } }
        public QBList<AppliedToTxnRet> AppliedToTxnRetList { get { return Xv.List(e, "AppliedToTxnRet", x => new AppliedToTxnRet(x)); } }
    }

    internal class RetList : ICheckRetList, IBillPaymentCheckRetList, IBillPaymentCreditCardRetList, ICreditCardChargeRetList, ITransferRetList
    {
        private readonly List<TxnRet> items;
        internal RetList(IEnumerable<XElement> rets) { items = rets.Select(x => new TxnRet(x)).ToList(); }
        public int Count { get { return items.Count; } }
        ICheckRet ICheckRetList.GetAt(int i) { return items[i]; }
        IBillPaymentCheckRet IBillPaymentCheckRetList.GetAt(int i) { return items[i]; }
        IBillPaymentCreditCardRet IBillPaymentCreditCardRetList.GetAt(int i) { return items[i]; }
        ICreditCardChargeRet ICreditCardChargeRetList.GetAt(int i) { return items[i]; }
        ITransferRet ITransferRetList.GetAt(int i) { return items[i]; }
    }

    internal class Response : IResponse
    {
        public int StatusCode { get; }
        public object Detail { get; }
        public QBValue<ENResponseType> Type { get; }
        internal readonly XElement Xml;

        internal Response(int requestId, string kind, int code, string severity, string message, List<XElement> rets)
        {
            StatusCode = code;
            Type = new QBValue<ENResponseType>((ENResponseType)Enum.Parse(typeof(ENResponseType), "rt" + kind + "QueryRs"));
            if (rets != null) Detail = new RetList(rets);
            Xml = new XElement(kind + "QueryRs", new XAttribute("requestID", requestId), new XAttribute("statusCode", code),
                new XAttribute("statusSeverity", severity), new XAttribute("statusMessage", message),
                rets == null ? null : rets.Select(r => new XElement(r)));
        }
    }

    internal class MsgSetResponse : IMsgSetResponse, IResponseList
    {
        private readonly List<Response> responses;
        internal MsgSetResponse(List<Response> responses) { this.responses = responses; }
        public IResponseList ResponseList { get { return this; } }
        public IResponse GetAt(int index) { return responses[index]; }

        public string ToXMLString()
        {
            return "<?xml version=\"1.0\" ?>\n" + new XElement("QBXML", new XElement("QBXMLMsgsRs", responses.Select(r => r.Xml)));
        }
    }

    /// <summary>Reads values out of company-file elements; an element that is not there gives null.</summary>
    internal static class Xv
    {
        public static QBValue<string> Str(XElement e, string name)
        {
            var c = e.Element(name);
            return c == null ? null : new QBValue<string>(c.Value);
        }

        public static QBValue<double> Amt(XElement e, string name)
        {
            var c = e.Element(name);
            return c == null ? null : new QBValue<double>(double.Parse(c.Value, NumberStyles.Number, CultureInfo.InvariantCulture));
        }

        public static QBValue<DateTime> Date(XElement e, string name)
        {
            var c = e.Element(name);
            return c == null ? null : new QBValue<DateTime>(DateTime.ParseExact(c.Value, "yyyy-MM-dd", CultureInfo.InvariantCulture));
        }

        public static QBRef Ref(XElement e, string name)
        {
            var c = e.Element(name);
            return c == null ? null : new QBRef { FullName = Str(c, "FullName") };
        }

        public static string RefName(XElement e, string name)
        {
            var r = e.Element(name);
            return r == null ? null : (string)r.Element("FullName");
        }

        public static QBList<T> List<T>(XElement e, string name, Func<XElement, T> make)
        {
            var items = e.Elements(name).ToList();
            return items.Count == 0 ? null : new QBList<T>(items.Select(make));
        }
    }
}
