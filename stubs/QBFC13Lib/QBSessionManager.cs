// Stand-in for QBFC13Lib's QBSessionManager (the desktop accounting program's COM session object) and
// for the desktop program behind it: a session opens a company file (an XML file of accounts and
// transactions, see data/ExampleCompany.xml) and each message set is answered from that file.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;

namespace QBFC13Lib
{
    /// <summary>
    /// The company file: a CompanyFile root holding AccountRet elements (FullName, AccountType) and
    /// the transactions CheckRet, BillPaymentCheckRet, BillPaymentCreditCardRet, CreditCardChargeRet
    /// and TransferRet, written as the qbXML replies write them.
    /// </summary>
    internal class CompanyFile
    {
        private readonly XElement root;
        internal CompanyFile(XElement root) { this.root = root; }

        internal IEnumerable<XElement> Rets(string kind) { return root.Elements(kind + "Ret"); }

        internal bool HasAccount(string fullName)
        {
            return root.Elements("AccountRet").Any(a => string.Equals((string)a.Element("FullName"), fullName, StringComparison.OrdinalIgnoreCase));
        }
    }

    public class QBSessionManager
    {
        /// <summary>The request versions (qbXML) this library and the program behind it understand.</summary>
        private static readonly string[] Versions = Enumerable.Range(1, 13).Select(v => v + ".0").ToArray();

        private bool connected;
        private CompanyFile company;

        public void OpenConnection(string appID, string appName)
        {
            if (string.IsNullOrEmpty(appName)) throw new COMException("An application name is required to open a connection.");
            connected = true;
        }

        /// <summary>Opens the company file qbFile. The open mode does not matter here: one program reads it.</summary>
        public void BeginSession(string qbFile, ENOpenMode openMode)
        {
            if (!connected) throw new COMException("A connection must be opened before a session begins.");
            if (company != null) throw new COMException("A session is already open.");
            if (string.IsNullOrEmpty(qbFile) || !File.Exists(qbFile))
                throw new COMException(string.Format("Could not find the company file \"{0}\".", qbFile));
            XElement root;
            try { root = XElement.Load(qbFile); }
            catch (Exception e) { throw new COMException(string.Format("The company file \"{0}\" could not be read: {1}", qbFile, e.Message)); }
            if (root.Name.LocalName != "CompanyFile")
                throw new COMException(string.Format("\"{0}\" is not a company file.", qbFile));
            company = new CompanyFile(root);
        }

        /// <summary>A string[] of the request versions the open session accepts, oldest first.</summary>
        public object QBXMLVersionsForSession
        {
            get { RequireSession(); return Versions.Clone(); }
        }

        public IMsgSetRequest CreateMsgSetRequest(string Country, short qbXMLMajorVersion, short qbXMLMinorVersion)
        {
            if (Country != "US" && Country != "CA" && Country != "UK")
                throw new COMException(string.Format("The country \"{0}\" is not supported.", Country));
            if (!Versions.Contains(qbXMLMajorVersion + "." + qbXMLMinorVersion))
                throw new COMException(string.Format("The request version {0}.{1} is not supported.", qbXMLMajorVersion, qbXMLMinorVersion));
            return new MsgSetRequest(qbXMLMajorVersion, qbXMLMinorVersion);
        }

        /// <summary>
        /// Answers each query in turn: status 0 with the matches, 1 when nothing matched, or an error
        /// status; after an error the rest are skipped unless the set says roeContinue.
        /// </summary>
        public IMsgSetResponse DoRequests(IMsgSetRequest request)
        {
            RequireSession();
            var rq = (MsgSetRequest)request;
            var responses = new List<Response>();
            for (int i = 0; i < rq.Requests.Count; i++)
            {
                QueryRq q = rq.Requests[i];
                try
                {
                    var rets = q.Select(company).ToList();
                    responses.Add(rets.Count > 0
                        ? new Response(i + 1, q.Kind, 0, "Info", "Status OK", rets)
                        : new Response(i + 1, q.Kind, 1, "Info", "A query request did not find a matching object in QuickBooks", null));
                }
                catch (QBStatusException e)
                {
                    responses.Add(new Response(i + 1, q.Kind, e.Code, "Error", e.Message, null));
                    if (rq.Attributes.OnError != ENRqOnError.roeContinue) break;
                }
            }
            return new MsgSetResponse(responses);
        }

        public void EndSession() { company = null; }

        public void CloseConnection()
        {
            company = null;
            connected = false;
        }

        private void RequireSession()
        {
            if (company == null) throw new COMException("No session is open: call BeginSession with a company file first.");
        }
    }
}
