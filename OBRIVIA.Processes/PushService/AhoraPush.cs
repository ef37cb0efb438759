using System.ServiceModel;
using OBRIVIA.Exceptions;
using OBRIVIA.Interfaces.Push;

namespace OBRIVIA.PushService
{
    /// <summary>
    /// Sends push notifications through the push service's client (AhoraPushServiceFCMClient) at the address
    /// it is given (the PushServiceUrl setting); the web start registers it as the IPush.
    /// </summary>
    public class AhoraPush : IPush
    {
        private readonly string address;

        public AhoraPush(string address)
        {
            this.address = address;
        }

        /// <summary>Answers the service's numbers of the sends, separated by commas; a push it refuses or doesn't send throws its error.</summary>
        public string sendMessage(string[] deviceTokens, string platform, string messageId, string title, string text, string jsCode, bool causesSync, string pushToken, long expiryTime, bool allUsers)
        {
            var client = new AhoraPushServiceFCMClient(new BasicHttpBinding(), new EndpointAddress(address));
            try
            {
                returnClass result = client.SendMessageFCM(deviceTokens, platform, messageId, title, text, jsCode, causesSync, pushToken, expiryTime, allUsers);
                client.Close();
                if (!result.CanSend || !result.IsSent)
                {
                    throw new LocalizedException(result.ErrorMsg ?? "The push was not sent.", LocalizedException.SeverityTypes.Error);
                }
                return string.Join(",", result.Response ?? new int[0]);
            }
            catch (CommunicationException)
            {
                client.Abort();
                throw;
            }
        }
    }
}
