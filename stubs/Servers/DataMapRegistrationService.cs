// Stand-in for the vendor's map-file subscription service: the SOAP web service WS_Registration that
// EVRETIX.DataMap asks for the map files a software key has subscribed (GetSubscriptions(softwarekey) answers
// one Boolean per map file). It is a billing stand-in: no key has paid for a map file, so every key gets an
// empty list.
using System;
using System.Linq;
using System.Net;
using System.Xml.Linq;

namespace StubServers
{
    public static class DataMapRegistrationService
    {
        private const string Tempuri = "http://tempuri.org/";

        public static void Register()
        {
            Server.Routes["/WebServices/ws/WS_Registration.asmx"] = Soap;
        }

        // SOAP 1.1, document/literal: <GetSubscriptions xmlns="http://tempuri.org/"><softwarekey/></GetSubscriptions>
        // -> <GetSubscriptionsResponse><GetSubscriptionsResult>(<boolean/> per map file)</GetSubscriptionsResult>.
        private static void Soap(HttpListenerContext context)
        {
            XNamespace soap = "http://schemas.xmlsoap.org/soap/envelope/", t = Tempuri;
            XElement call;
            try { call = XDocument.Parse(Server.ReadBody(context)).Descendants(soap + "Body").Elements().First(); }
            catch (Exception) { Server.Reply(context, 400, "text/plain", "A SOAP request is expected."); return; }
            if (call.Name != t + "GetSubscriptions")
            {
                Server.Reply(context, 500, "text/xml", new XElement(soap + "Envelope", new XElement(soap + "Body", new XElement(soap + "Fault",
                    new XElement("faultcode", "soap:Client"), new XElement("faultstring", "Unknown operation " + call.Name.LocalName)))).ToString());
                return;
            }
            bool[] subscribed = new bool[0];   // unpaid: no map file is subscribed, whatever the key
            var reply = new XElement(soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", soap.NamespaceName),
                new XElement(soap + "Body", new XElement(t + "GetSubscriptionsResponse",
                    new XElement(t + "GetSubscriptionsResult", subscribed.Select(s => new XElement(t + "boolean", s))))));
            Server.Reply(context, 200, "text/xml", "<?xml version=\"1.0\" encoding=\"utf-8\"?>" + reply.ToString(SaveOptions.DisableFormatting));
        }
    }
}
