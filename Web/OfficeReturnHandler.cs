/*
 * Completes the authorization-code sign-in for the logged-in user. It takes the code and the
 * service named in the state, and picks the contacts scope for the contacts service or the
 * calendars scope otherwise. It posts the code with the client id, secret and redirect URI to the
 * tenant's token URL. The returned access and refresh tokens are saved through a stored procedure,
 * and then the browser is redirected to the application. Missing login, a missing code or a
 * refused code get plain-text 401 or 400 answers.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Net;
using System.Text;
using System.Web;
using System.Web.SessionState;
using Newtonsoft.Json;
using OBRIVIA.Utilities.General;
using OBRIVIA.Web;

namespace OBRIVIA.WebStart
{
    /// <summary>
    /// GET /OfficeReturn.aspx?code=...&amp;state=... is where Office's sign-in sends the user back (the redirect URI of
    /// Office.GetConsent): the code is exchanged for the logged-in user's tokens of the service named in the state,
    /// asked for and saved as Office.ReadToken does with a refresh token, and the browser goes back to the application.
    /// </summary>
    public class OfficeReturnHandler : IHttpHandler, IRequiresSessionState
    {
        public bool IsReusable => true;

        public void ProcessRequest(HttpContext context)
        {
            var conf = ConfGeneral.GetConf();
            var confToken = GlobalVars.ConfToken;
            string code = context.Request.QueryString[conf.Office_Api_ParamReponseType_Code];
            // Only the first character of the separator is used, and the service is the state's
            // first part: with separator ";", the state "A;B" gives "A". A missing state gives "",
            // which selects the calendars scope.
            string service = (context.Request.QueryString[conf.Office_Api_ParamState] ?? "").Split(conf.Office_Api_StateSeparator[0])[0];
            string scope = service == conf.Office_Service_Contacts ? conf.Office_Api_ParamScopeUserContact : conf.Office_Api_ParamScopeUserCalendars;
            context.Response.ContentType = "text/plain";
            // Both checks come before any call to the token URL.
            if (confToken == null || Util.IsBlank(code))
            {
                context.Response.StatusCode = confToken == null ? 401 : 400;
                context.Response.Write("No token was saved: " + (confToken == null ? "no one is logged in." : "the sign-in sent no code back."));
                return;
            }

            // A configured redirect URI wins; otherwise it is built from the application path and
            // Office_RedirectReturn.
            string redirectUri = Config.AppSettings[conf.Office_RedirectionURI].Value;
            var form = new NameValueCollection
            {
                { conf.Office_Api_ParamClientId, Config.AppSettings[conf.Office_ClientID].Value },
                { conf.Office_Api_ParamScope, scope },
                { conf.Office_Api_ParamReponseType_Code, code },
                { conf.RestSharp_ParameterNameRedirect_uri, !Util.IsBlank(redirectUri) ? redirectUri : GlobalVars.GetPath() + conf.Office_RedirectReturn },
                { conf.Office_Api_ParamGrantType, "authorization_code" },
                { conf.Office_Api_ParamClientSecret, Config.AppSettings[conf.Office_ClientSecret].Value }
            };
            Dictionary<string, object> tokens;
            try
            {
                using (var client = new WebClient())
                {
                    string tokenUrl = string.Format(conf.Office_Api_AuthTokenUrlFormat, Config.AppSettings[conf.Office_Api_TenantID].Value);
                    // UploadValues posts the form URL-encoded, and the reply's bytes are read as
                    // UTF-8 JSON.
                    tokens = JsonConvert.DeserializeObject<Dictionary<string, object>>(Encoding.UTF8.GetString(client.UploadValues(tokenUrl, form)));
                }
            }
            catch (WebException e) when (e.Response != null)
            {
                // Only a WebException that carries a response is caught here, and its body is
                // passed back to the browser; other failures propagate out of ProcessRequest.
                context.Response.StatusCode = 400;
                context.Response.Write("No token was saved: the sign-in's code was refused. " + new StreamReader(e.Response.GetResponseStream()).ReadToEnd());
                return;
            }

            // The token type saved is the service prefixed with eToken_Office. The expiry is local
            // time plus expires_in seconds, so 3600 gives one hour from now.
            var parameters = new BaseCollection
            {
                { conf.Database_SaveToken_UseriId, confToken.UserSecurity.UserId },
                { conf.Database_SaveToken_Type, conf.eToken_Office + service },
                { conf.Database_SaveToken_Access, tokens[conf.Office_Api_ParamAccessToken].ToString() },
                { conf.Database_SaveToken_Refresh, tokens[conf.Office_Api_ParamRefreshToken].ToString() },
                { conf.Database_SaveToken_Token_Type, scope },
                { conf.Database_SaveToken_Expire, DateTime.Now.AddSeconds(Convert.ToDouble(tokens[conf.Office_Api_ParamExpiresIn])) },
                { conf.Database_SaveToken_Iddtoken, DBNull.Value }
            };
            var data = new Data.DataManager(conf.Database_ConnectString_SourceName);
            try
            {
                if (!data.ExecuteStored(conf.Office_SP_SaveToken, parameters))
                {
                    throw data.LastException;
                }
            }
            finally
            {
                // The connection is closed even when the procedure fails and its LastException is
                // rethrown.
                data.Close();
            }
            // With false, the redirect does not abort the thread, and the request finishes
            // normally.
            context.Response.Redirect(GlobalVars.GetPath(), false);
        }
    }
}
