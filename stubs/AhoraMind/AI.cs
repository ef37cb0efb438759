// Stand-in for AhoraMind, the chat-assistant library, which no registry here serves, nor a language model
// to answer: it keeps each conversation's messages in memory and answers each request with a reply that
// says so and echoes the last message, for the assistant, conversation and type it is given.
using System;
using System.Collections.Generic;
using System.Linq;
using AhoraMind.Assistant;
using Newtonsoft.Json.Linq;

namespace OBRIVIA
{
    public static class AI
    {
        private static readonly Dictionary<string, List<JObject>> conversations = new Dictionary<string, List<JObject>>();

        /// <summary>Messages: a text, or a JSON array of {role, content}. Answers the conversation with the reply added.</summary>
        public static JObject RequestChatGPT(ChatGPTAssistant assistant, string messages, string conversationId, string conversationType, bool keepHistory)
        {
            if (assistant == null || string.IsNullOrWhiteSpace(messages))
            {
                throw new ArgumentException("An assistant and a message are required.");
            }
            var sent = messages.TrimStart().StartsWith("[") ? JArray.Parse(messages).Cast<JObject>().ToList() : new List<JObject> { new JObject { ["role"] = "user", ["content"] = messages } };
            conversationId = string.IsNullOrEmpty(conversationId) ? Guid.NewGuid().ToString("N") : conversationId;
            lock (conversations)
            {
                if (!conversations.TryGetValue(conversationId, out var history) || !keepHistory)
                {
                    conversations[conversationId] = history = new List<JObject>();
                }
                history.AddRange(sent);
                var reply = new JObject { ["role"] = "assistant", ["content"] = "(" + (assistant.Name ?? assistant.SettingId) + ", no language model here) " + (string)sent.Last()["content"] };
                history.Add(reply);
                return new JObject { ["ConversationId"] = conversationId, ["ConversationType"] = conversationType, ["Model"] = assistant.Model, ["Reply"] = reply["content"], ["Messages"] = new JArray(history) };
            }
        }
    }
}
