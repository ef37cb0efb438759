// Stand-in for the push service (AhoraPushService, a relay to Firebase Cloud Messaging), which can't be
// reached here: an HttpListener on 127.0.0.1 that answers the SOAP call SendMessageFCM of OBRIVIA.Processes'
// PushService client. It records each push it is sent (tokens, platform, id, title, message, script,
// sync flag, application's push token) and numbers the sends; it refuses a push without the application's
// token or without devices, and does not send to an empty device token.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;

namespace OBRIVIA.Stubs.Push
{
    public class PushStandIn : ListenerStandIn
    {
        private static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
        private static readonly XNamespace Service = "http://tempuri.org/";
        private static readonly XNamespace Contract = "http://schemas.datacontract.org/2004/07/AhoraPushService";
        private static readonly XNamespace Arrays = "http://schemas.microsoft.com/2003/10/Serialization/Arrays";
        private static readonly XNamespace Instance = "http://www.w3.org/2001/XMLSchema-instance";
        private readonly List<Sent> sent = new List<Sent>();

        /// <summary>A push sent to one device.</summary>
        public class Sent
        {
            public int Number;
            public string Token, Platform, MessageId, Title, Message, JavaFunction, PushToken;
            public bool CausesSync;
        }

        /// <summary>Listens on the prefix, e.g. http://127.0.0.1:5094/.</summary>
        public PushStandIn(string prefix)
        {
            Listen(prefix);
        }

        /// <summary>The pushes sent, in order.</summary>
        public List<Sent> Pushes
        {
            get { lock (sent) { return sent.ToList(); } }
        }

        protected override void Answer(HttpListenerContext context)
        {
            XElement answer;
            try
            {
                XElement call = XDocument.Load(context.Request.InputStream).Root.Element(Soap + "Body").Element(Service + "SendMessageFCM")
                    ?? throw new ArgumentException("Only SendMessageFCM is served.");
                answer = Send(call);
            }
            catch (Exception e)
            {
                context.Response.StatusCode = 500;
                answer = new XElement(Soap + "Fault", new XElement("faultcode", "s:Client"), new XElement("faultstring", e.Message));
            }
            var envelope = new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "s", Soap), new XElement(Soap + "Body", answer));
            Reply(context.Response, "text/xml; charset=utf-8", envelope.ToString(SaveOptions.DisableFormatting));
        }

        private XElement Send(XElement call)
        {
            string Value(string name) => (string)call.Element(Service + name);
            var tokens = call.Element(Service + "sToken")?.Elements(Arrays + "string").Select(t => (string)t).ToList() ?? new List<string>();
            var numbers = new List<int>();
            bool canSend = !string.IsNullOrEmpty(Value("sPushToken")) && tokens.Count > 0;
            string error = string.IsNullOrEmpty(Value("sPushToken")) ? "The application's push token is missing." : tokens.Count == 0 ? "No device to send to." : null;
            if (canSend)
            {
                lock (sent)
                {
                    foreach (string token in tokens.Where(t => !string.IsNullOrEmpty(t)))
                    {
                        sent.Add(new Sent { Number = sent.Count + 1, Token = token, Platform = Value("sPlatform"), MessageId = Value("sNotId"), Title = Value("sTitle"), Message = Value("sMessage"),
                            JavaFunction = Value("sJavaFunction"), CausesSync = (bool)call.Element(Service + "sCausesSync"), PushToken = Value("sPushToken") });
                        numbers.Add(sent.Count);
                    }
                }
                error = numbers.Count < tokens.Count ? "An empty device token was not sent to." : null;
            }
            return new XElement(Service + "SendMessageFCMResponse", new XElement(Service + "SendMessageFCMResult",
                new XAttribute(XNamespace.Xmlns + "a", Contract), new XAttribute(XNamespace.Xmlns + "i", Instance),
                new XElement(Contract + "CanSend", canSend),
                error == null ? new XElement(Contract + "ErrorMsg", new XAttribute(Instance + "nil", true)) : new XElement(Contract + "ErrorMsg", error),
                new XElement(Contract + "IsSent", error == null),
                new XElement(Contract + "Response", new XAttribute(XNamespace.Xmlns + "b", Arrays), numbers.Select(n => new XElement(Arrays + "int", n)))));
        }
    }
}
