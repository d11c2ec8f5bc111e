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

        // SOAP HasMessages(businessid, softwarekey): the number of messages of the business.
        private static void Soap(HttpListenerContext context) => Server.Soap(context, "HasMessages", call =>
        {
            int businessId;
            int.TryParse((string)call.Element(Server.Tempuri + "businessid"), out businessId);
            return For(businessId).Count;
        });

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
