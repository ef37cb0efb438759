using System.Collections.Concurrent;
using System.Security.Principal;
using System.Web;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;

namespace OBRIVIA.Web
{
    /// <summary>The values of the current session.</summary>
    public static class GlobalVars
    {
        /// <summary>The name of the configuration database's connection.</summary>
        public static string ConnStringConfig => ConfToken?.ConnStringId ?? ConfToken.ConfConnStringIdDefault;

        /// <summary>The token of the current session, or null when no one is logged in.</summary>
        public static ConfToken ConfToken => MySession.Contains("ConfToken") ? (ConfToken)MySession.Get("ConfToken") : null;

        /// <summary>The name of the main (configuration) connection: the session's, or the config file's.</summary>
        public static string MainConnStringId => ConnStringConfig;

        /// <summary>Script lines the pages of every session start with, by name.</summary>
        public static ConcurrentDictionary<string, string> GlobalData { get; } = new ConcurrentDictionary<string, string>();

        public static bool IsLoggedIn => ConfToken != null;

        /// <summary>The UI's skins, as the application holds them (changed values are kept until saved).</summary>
        public static Environment.SkinCollection Skins { get; } = new Environment.SkinCollection();

        /// <summary>The name of the connection to the configuration shared by all (the designer's changes go there).</summary>
        public static string CommonConfigDatabaseId => ConnStringConfig;
        /// <summary>The application's version (the core's assembly version).</summary>
        public static string VersionStr => typeof(GlobalVars).Assembly.GetName().Version.ToString();

        /// <summary>The application's base URL (ending in /) in a request, else empty.</summary>
        public static string GetPath()
        {
            var request = HttpContext.Current?.Request;
            return request == null ? "" : request.Url.GetLeftPart(System.UriPartial.Authority) + (HttpRuntime.AppDomainAppVirtualPath ?? "").TrimEnd('/') + "/";
        }

        public static void SetConfToken(ConfToken confToken)
        {
            MySession.Set("ConfToken", confToken);
        }

        /// <summary>A new token of the user of that name, as a login makes it.</summary>
        public static ConfToken CreateConfToken(string userName)
        {
            return new ConfToken(new UserConnectionCollection(ConfToken.ConfConnStringIdDefault, "DataConnectionString"), userName);
        }
    }

    /// <summary>The ASP.NET session of HttpContext.Current.</summary>
    public static class MySession
    {
        public static bool Contains(string key) => HttpContext.Current?.Session?[key] != null;

        public static object Get(string key) => HttpContext.Current?.Session?[key];

        public static void Set(string key, object value)
        {
            HttpContext.Current.Session[key] = value;
        }

        /// <summary>Clears what the session keeps, but its user's token: the user stays logged in.</summary>
        public static void Clear()
        {
            object confToken = Get("ConfToken");
            HttpContext.Current?.Session?.Clear();
            if (confToken != null)
            {
                Set("ConfToken", confToken);
            }
        }

        private static readonly ConcurrentDictionary<string, ConcurrentDictionary<string, object>> userSessions = new ConcurrentDictionary<string, ConcurrentDictionary<string, object>>();

        /// <summary>Values kept per user token outside any request (e.g. for scheduled jobs).</summary>
        public static ConcurrentDictionary<string, object> UserSession(string token) => userSessions.GetOrAdd(token, _ => new ConcurrentDictionary<string, object>());
    }

    /// <summary>Puts a context in place of HttpContext.Current outside a request.</summary>
    public static class HttpContextManager
    {
        public static HttpContext Current => HttpContext.Current;

        public static void SetCurrentContext(HttpContext context, string userName)
        {
            context.User = new GenericPrincipal(new GenericIdentity(userName ?? string.Empty), new string[0]);
            HttpContext.Current = context;
        }
    }
}
