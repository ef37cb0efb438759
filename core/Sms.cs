using System;
using System.Net;
using Newtonsoft.Json.Linq;
using OBRIVIA.Objects;
using OBRIVIA.Utilities.General;
using static OBRIVIA.Processing.ProcessManager;

namespace OBRIVIA
{
    /// <summary>
    /// Sends SMS through the gateway that the SmsGatewayUrl setting names: each message is POSTed there as
    /// JSON {"to": phone, "text": message}.
    /// </summary>
    public static class Sms
    {
        /// <summary>Sends the message to the phone; on failure, false with the error in Ret.LastException.</summary>
        public static bool AbhSendSms(EntityObject Entity, string phone, string message, ref ProcessHelper Ret)
        {
            try
            {
                string gateway = Config.AppSettings["SmsGatewayUrl"].Value;
                if (Util.IsBlank(gateway))
                {
                    throw new InvalidOperationException("The SMS gateway is not set (SmsGatewayUrl)");
                }
                if (Util.IsBlank(phone))
                {
                    throw new ArgumentException("The SMS has no telephone");
                }
                using (var client = new WebClient())
                {
                    client.Headers[HttpRequestHeader.ContentType] = "application/json";
                    client.UploadString(gateway, new JObject { ["to"] = phone, ["text"] = message }.ToString());
                }
                return true;
            }
            catch (Exception ex)
            {
                Ret.LastException = ex;
                return false;
            }
        }
    }
}
