// Stand-in for AhoraMind, the chat-assistant library, which no registry here serves: an assistant's
// settings are those of its setting id with the defaults given (by name) over them; none are stored.
using System;
using System.Linq;
using AhoraMind.Assistant;
using OBRIVIA.Utilities.General;

namespace Obrivia
{
    public static class AhoraMindProvider
    {
        public static ChatGPTAssistant LoadAssistantSettings(string settingId, object context, KeyValuePairs[] defaults)
        {
            if (string.IsNullOrWhiteSpace(settingId))
            {
                throw new ArgumentException("An assistant's setting id is required.");
            }
            var assistant = new ChatGPTAssistant { SettingId = settingId, Name = settingId };
            foreach (KeyValuePairs pair in defaults ?? new KeyValuePairs[0])
            {
                var property = typeof(ChatGPTAssistant).GetProperties().FirstOrDefault(p => p.Name.Equals(pair.Key, StringComparison.OrdinalIgnoreCase))
                    ?? throw new ArgumentException("An assistant has no setting " + pair.Key + ".");
                property.SetValue(assistant, Convert.ChangeType(pair.Value, property.PropertyType, System.Globalization.CultureInfo.InvariantCulture));
            }
            return assistant;
        }
    }
}
