using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net;
using System.Text;
using Newtonsoft.Json.Linq;
using OBRIVIA.Data;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Localization
{
    /// <summary>
    /// Machine translation through the Google Translate API (v2, its address from the TranslationUrl setting):
    /// of given texts, and of the sysTranslation entries that a language still lacks.
    /// </summary>
    public static class GoogleTranslate
    {
        /// <summary>The texts translated into the language, one a line.</summary>
        public static string TranslateText(List<string> texts, string language, string apiKey)
        {
            return string.Join("\n", Translate(texts, language, apiKey));
        }

        /// <summary>
        /// Translates each text of sysTranslation that has no translation yet into the culture (e.g. "fr"), and
        /// stores it; the number stored. sysTranslation keeps no origin of its entries, so originId selects none.
        /// </summary>
        public static int TranslateAllEmptyEntriesForCulture(string culture, string apiKey, int originId)
        {
            var dm = new DataManager();
            var language = new BaseCollection { { "@Language", culture } };
            DataTable empty = dm.DataTable("select distinct t.Area, t.Text from sysTranslation t where not exists (select 1 from sysTranslation l " +
                "where l.Area = t.Area and l.Text = t.Text and l.Language = @Language and l.Translation is not null and l.Translation <> '') order by t.Area, t.Text", language)
                ?? throw dm.LastException;
            List<DataRow> rows = empty.Rows.Cast<DataRow>().ToList();
            if (rows.Count == 0)
            {
                return 0;
            }
            List<string> translations = Translate(rows.Select(row => row["Text"].ToString()).ToList(), culture, apiKey);
            for (int i = 0; i < rows.Count; i++)
            {
                var values = new BaseCollection { { "@Area", rows[i]["Area"] }, { "@Text", rows[i]["Text"] }, { "@Language", culture }, { "@Translation", translations[i] } };
                if (!dm.ExecuteSql("delete from sysTranslation where Area = @Area and Text = @Text and Language = @Language; " +
                    "insert into sysTranslation (Area, Text, Language, Translation) values (@Area, @Text, @Language, @Translation)", values))
                {
                    throw dm.LastException;
                }
            }
            return rows.Count;
        }

        private static List<string> Translate(List<string> texts, string language, string apiKey)
        {
            string form = "target=" + WebUtility.UrlEncode(language) + "&format=text" + string.Concat(texts.Select(text => "&q=" + WebUtility.UrlEncode(text)));
            using (var client = new WebClient { Encoding = Encoding.UTF8 })
            {
                client.Headers[HttpRequestHeader.ContentType] = "application/x-www-form-urlencoded";
                string answer = client.UploadString(Config.AppSettings["TranslationUrl"].Value + "?key=" + WebUtility.UrlEncode(apiKey), form);
                return JObject.Parse(answer)["data"]["translations"].Select(t => WebUtility.HtmlDecode((string)t["translatedText"])).ToList();
            }
        }
    }
}
