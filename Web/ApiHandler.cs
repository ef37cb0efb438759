/*
 * Answers JSON calls over HTTP. The body is read as a JSON object of named arguments. A
 * two-segment path ending in login goes to LogIn, and any other path names a class and method that
 * Call finds and invokes by reflection. Results go out as JSON, or as the status, content type and
 * bytes of an HttpResponseMessage. Errors go out as a JSON Message.
 */
using System;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Web;
using System.Web.Compilation;
using System.Web.SessionState;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using OBRIVIA.Objects;
using OBRIVIA.Processing;
using OBRIVIA.Web;

namespace OBRIVIA.WebStart
{
    /// <summary>
    /// POST /api/login {"UserName": ...} logs the user in (a sign-in stand-in, no password);
    /// POST /api/{Class}/{Method} {named arguments} calls the public static method of OBRIVIA.UI.{Class}.
    /// </summary>
    public class ApiHandler : IHttpHandler, IRequiresSessionState
    {
        public bool IsReusable => true;

        public void ProcessRequest(HttpContext context)
        {
            var response = context.Response;
            response.ContentType = "application/json";
            try
            {
                var path = context.Request.Path.Trim('/').Split('/');
                // A blank body counts as {}, so a method with no required arguments needs no body;
                // a body that is not a JSON object makes Parse throw into the catch below.
                var args = JObject.Parse(new StreamReader(context.Request.InputStream).ReadToEnd() is var body && body.Trim() != "" ? body : "{}");
                // After trimming slashes, /api/login splits to [api, login], and
                // /api/WA_Entity/Save splits to [api, WA_Entity, Save], which becomes
                // Call("WA_Entity", "Save", args).
                var result = path.Length == 2 && path[1].Equals("login", StringComparison.OrdinalIgnoreCase) ? LogIn((string)args["UserName"]) : Call(path[1], path[2], args);
                if (result is HttpResponseMessage message)
                {
                    response.StatusCode = (int)message.StatusCode;
                    // A message without content ends the response with its status and an empty
                    // body.
                    if (message.Content == null) return;
                    response.ContentType = message.Content.Headers.ContentType?.ToString() ?? response.ContentType;
                    response.BinaryWrite(message.Content.ReadAsByteArrayAsync().Result);
                }
                else response.Write(JsonConvert.SerializeObject(result));
            }
            catch (Exception e)
            {
                // Invoke wraps whatever the called method throws in a TargetInvocationException,
                // so unwrapping it reports the method's own message.
                if (e is TargetInvocationException && e.InnerException != null) e = e.InnerException;
                // 401 while no ConfToken is set, that is before a successful login, and 500
                // otherwise.
                response.StatusCode = GlobalVars.ConfToken == null ? 401 : 500;
                response.Write(JsonConvert.SerializeObject(new { e.Message }));
            }
        }

        static bool LogIn(string userName)
        {
            var confToken = new ConfToken(new UserConnectionCollection("ConfConnectionString", "DataConnectionString"), userName);
            if (!Utilities.General.Util.IsBlank(Config.AppSettings["AfterLoginProcess"].Value))
            {
                var result = new ProcessManager(Config.AppSettings["AfterLoginProcess"].Value, confToken)
                    .run(new EntityObject("sysUser", $"UserName='{userName.Replace("'", "''")}'", confToken), true);
                if (!result.Success) throw result.LastException;
            }
            // The token is set only after the after-login process has succeeded, so a failed
            // process stores no new token.
            GlobalVars.SetConfToken(confToken);
            return true;
        }

        static object Call(string className, string methodName, JObject args)
        {
            // Every referenced assembly is searched for the class name, ignoring case, and the
            // first match wins.
            var type = BuildManager.GetReferencedAssemblies().Cast<Assembly>().Select(a => a.GetType("OBRIVIA.UI." + className, false, true)).FirstOrDefault(t => t != null)
                ?? throw new MissingMemberException("OBRIVIA.UI", className);
            // A candidate must match the name ignoring case and have a parameter for every JSON
            // property; the one with the fewest parameters wins. With {"id": 5}, both Get(id) and
            // Get(id, token) fit, so Get(id) is called.
            var method = type.GetMethods(BindingFlags.Public | BindingFlags.Static)
                .Where(m => m.Name.Equals(methodName, StringComparison.OrdinalIgnoreCase) && args.Properties().All(a => m.GetParameters().Any(p => p.Name.Equals(a.Name, StringComparison.OrdinalIgnoreCase))))
                .OrderBy(m => m.GetParameters().Length).FirstOrDefault() ?? throw new MissingMemberException(type.FullName, methodName);
            // Values follow the method's parameter order for Invoke: the JSON value converted to
            // the parameter's type, else the logged-in ConfToken for a ConfToken parameter, else
            // the declared default, else an error.
            var values = method.GetParameters().Select(p =>
                args.TryGetValue(p.Name, StringComparison.OrdinalIgnoreCase, out var value) ? value.ToObject(p.ParameterType)
                : p.ParameterType == typeof(ConfToken) ? GlobalVars.ConfToken
                : p.HasDefaultValue ? p.DefaultValue
                : throw new ArgumentException("Missing argument " + p.Name)).ToArray();
            return method.Invoke(null, values);
        }
    }
}
