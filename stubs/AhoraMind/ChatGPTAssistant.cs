// Stand-in for AhoraMind, the chat-assistant library, which no registry here serves (and with it no
// language model can be reached): an assistant's settings, as Offline and SysProcess.ObriviaAuth use them.
namespace AhoraMind.Assistant
{
    public class ChatGPTAssistant
    {
        public string SettingId { get; set; }
        public string Name { get; set; }
        public string Model { get; set; }
        public string Instructions { get; set; }
        public double Temperature { get; set; }
    }
}
