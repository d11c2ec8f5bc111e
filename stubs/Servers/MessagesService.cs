// Stand-in for the vendor's message service: the SOAP web service WS_Messages (HasMessages(businessid,
// softwarekey) answers the number of messages for the business) and the message centre page
// /cs/Messages/ViewMsgList.aspx (a POST of FSPID, BusinessID and SoftwareKey lists them), both from the
// data file data/messages.json.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Web;
using System.Xml.Linq;
using Newtonsoft.Json;

namespace StubServers
{
    public static class MessagesService
    {
        private const string Tempuri = "http://tempuri.org/";

        public class Message
        {
            public int BusinessID;
            public string Date, Subject, Body;
        }

        public static void Register()
        {
            Server.Routes["/WebServices/ws/WS_Messages.asmx"] = Soap;
            Server.Routes["/cs/Messages/ViewMsgList.aspx"] = MessageList;
        }

        private static List<Message> For(int businessId)
        {
            string file = Path.Combine(Server.DataFolder, "messages.json");
            var all = File.Exists(file) ? JsonConvert.DeserializeObject<List<Message>>(File.ReadAllText(file)) : new List<Message>();
            return all.Where(m => m.BusinessID == businessId).ToList();
        }

        // SOAP 1.1, document/literal: <HasMessages xmlns="http://tempuri.org/"><businessid/><softwarekey/></HasMessages>.
        private static void Soap(HttpListenerContext context)
        {
            XNamespace soap = "http://schemas.xmlsoap.org/soap/envelope/", t = Tempuri;
            XElement call;
            try { call = XDocument.Parse(Server.ReadBody(context)).Descendants(soap + "Body").Elements().First(); }
            catch (Exception) { Server.Reply(context, 400, "text/plain", "A SOAP request is expected."); return; }
            if (call.Name != t + "HasMessages")
            {
                Server.Reply(context, 500, "text/xml", new XElement(soap + "Envelope", new XElement(soap + "Body", new XElement(soap + "Fault",
                    new XElement("faultcode", "soap:Client"), new XElement("faultstring", "Unknown operation " + call.Name.LocalName)))).ToString());
                return;
            }
            int businessId;
            int.TryParse((string)call.Element(t + "businessid"), out businessId);
            var reply = new XElement(soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", soap.NamespaceName),
                new XElement(soap + "Body", new XElement(t + "HasMessagesResponse", new XElement(t + "HasMessagesResult", For(businessId).Count))));
            Server.Reply(context, 200, "text/xml", "<?xml version=\"1.0\" encoding=\"utf-8\"?>" + reply.ToString(SaveOptions.DisableFormatting));
        }

        private static void MessageList(HttpListenerContext context)
        {
            var f = Server.Form(context);
            int businessId;
            int.TryParse(f["BusinessID"], out businessId);
            List<Message> messages = For(businessId);
            var b = new StringBuilder("<!DOCTYPE html><html><head><title>Message Center</title></head><body><h2>Message Center</h2>");
            b.Append("<p>Business ID ").Append(businessId).Append(": ").Append(messages.Count).Append(messages.Count == 1 ? " message" : " messages").Append("</p>");
            foreach (Message m in messages)
                b.Append("<div><h4>").Append(HttpUtility.HtmlEncode(m.Subject)).Append("</h4><p>").Append(HttpUtility.HtmlEncode(m.Date))
                 .Append("</p><p>").Append(HttpUtility.HtmlEncode(m.Body)).Append("</p></div>");
            Server.Reply(context, 200, "text/html", b.Append("</body></html>").ToString());
        }
    }
}
