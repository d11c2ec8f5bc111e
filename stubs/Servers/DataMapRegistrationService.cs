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
        public static void Register()
        {
            Server.Routes["/WebServices/ws/WS_Registration.asmx"] = Soap;
        }

        // SOAP GetSubscriptions(softwarekey): one Boolean per subscribed map file; unpaid, so none for any key.
        private static void Soap(HttpListenerContext context) => Server.Soap(context, "GetSubscriptions", call => null);
    }
}
