// Stand-in for the Google Translate API (v2), which can't be reached here: an HttpListener on 127.0.0.1 that
// answers POST ?key=..&target=..&q=.. (form fields) with {"data":{"translations":[{"translatedText":..}]}},
// each text translated by the glossary it holds for the target language, or given back as it is, as a
// machine translation gives back a term it does not know. A request without a key is refused (400).
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Net;
using System.Text;
using Newtonsoft.Json.Linq;

namespace OBRIVIA.Stubs.GoogleTranslate
{
    public class TranslateStandIn : ListenerStandIn
    {
        private readonly ConcurrentDictionary<string, string> glossary = new ConcurrentDictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        /// <summary>Listens on the prefix, e.g. http://127.0.0.1:5094/.</summary>
        public TranslateStandIn(string prefix)
        {
            Listen(prefix);
        }

        /// <summary>The text's translation into the language (e.g. "fr").</summary>
        public void AddTranslation(string text, string language, string translation)
        {
            glossary[language + "\n" + text] = translation;
        }

        protected override void Answer(HttpListenerContext context)
        {
            string body;
            using (var reader = new System.IO.StreamReader(context.Request.InputStream, Encoding.UTF8))
                body = reader.ReadToEnd();
            var form = Fields(body);
            string key = Fields(context.Request.Url.Query.TrimStart('?')).Where(f => f.Key == "key").Select(f => f.Value).FirstOrDefault();
            string target = form.Where(f => f.Key == "target").Select(f => f.Value).FirstOrDefault();
            string answer;
            if (string.IsNullOrEmpty(key) || string.IsNullOrEmpty(target))
            {
                context.Response.StatusCode = 400;
                answer = "{\"error\":{\"code\":400,\"message\":\"Missing key or target.\"}}";
            }
            else
            {
                var translations = new JArray(form.Where(f => f.Key == "q").Select(f =>
                    new JObject { ["translatedText"] = glossary.TryGetValue(target + "\n" + f.Value, out string translated) ? translated : f.Value }));
                answer = new JObject { ["data"] = new JObject { ["translations"] = translations } }.ToString();
            }
            Reply(context.Response, "application/json", answer);
        }

        /// <summary>The name=value pairs of a form or query, in order, decoded.</summary>
        private static System.Collections.Generic.List<System.Collections.Generic.KeyValuePair<string, string>> Fields(string text)
        {
            return text.Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries).Select(field => field.Split(new[] { '=' }, 2))
                .Select(pair => new System.Collections.Generic.KeyValuePair<string, string>(Decode(pair[0]), pair.Length > 1 ? Decode(pair[1]) : "")).ToList();
        }

        private static string Decode(string text) => Uri.UnescapeDataString(text.Replace('+', ' '));
    }
}
