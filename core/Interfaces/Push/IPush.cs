namespace OBRIVIA.Interfaces.Push
{
    /// <summary>Sends push notifications to the mobile apps' devices; the host registers it in ServiceProvider.</summary>
    public interface IPush
    {
        /// <summary>Sends the message to the devices; answers the push service's identification of the send.</summary>
        string sendMessage(string[] deviceTokens, string platform, string messageId, string title, string text, string jsCode, bool causesSync, string pushToken, long expiryTime, bool allUsers);
    }
}
