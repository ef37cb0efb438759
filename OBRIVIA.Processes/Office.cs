/*
 * Connects the application to Office through REST calls: it registers the site's redirect URI on
 * the application record, starts a user's consent, reads contacts and calendars, and sends batches
 * that add, update or delete contacts and events. Every method except AddRedirectURIs first calls
 * ReadToken, which reads a user's stored access and refresh tokens from the database and, when the
 * stored expiry has passed, exchanges the refresh token for a new pair and saves it through a
 * stored procedure. Results go back through the ProcessHelper: Success and LastException, JSCode
 * holding script for the browser, and Data holding the parts of each batch. Endpoints, parameter
 * names, queries and messages all come from ConfGeneral.GetConf() and the app settings. Almost
 * every failure is caught and turned into a false return.
 */
using System;
using System.Collections.Generic;
using NuGet.Packaging;
using OBRIVIA.Exceptions;
using OBRIVIA.Objects;
using static OBRIVIA.Processing.ProcessManager;
using OBRIVIA.Utilities.General;
using OBRIVIA.OfficeResourceTypes;
using System.Net;
using System.Diagnostics;
using RestSharp;
using OBRIVIA.Data;
using OBRIVIA.Web;
using System.Linq;
using OBRIVIA.Localization;
using OBRIVIA.Configuration.Tokens;
using static OBRIVIA.Utilities.General.ConstantFields;


namespace OBRIVIA
{
    /// <summary>
    /// Office Processes
    /// </summary>
    public class Office
    {
        // Sensitive data
        private const string AppObjectId = "00000000-0000-0000-0000-000000000000";
 
        /// <summary>
        /// Add another redirect URI.
        /// Application object
        /// </summary>
        /// <param name="Entity"></param>
        /// <param name="Ret"></param>
        /// <returns>boolean</returns>
        public static bool AddRedirectURIs(EntityObject Entity, ref ProcessHelper Ret)
        {

            // The translator is used only for the warning given when the URI is already
            // registered.
            var aTranslator = new Translator();

            // bRet starts true; the early successful returns give it while it is still true, and
            // each failure branch sets it false and falls through to the final return.
            bool bRet = true;

            // Any exception, including one from the blocking Result calls or from JSON parsing,
            // ends in the catch below, which gives false and keeps the exception in
            // Ret.LastException.
            try
            {
                // Get the Office config
                var Tenant = Config.AppSettings[ConfGeneral.GetConf().Office_Api_TenantID].Value;
                // The tenant, client id and client secret are read from app settings whose key
                // names come from the configuration.
                var ClientID = Config.AppSettings[ConfGeneral.GetConf().Office_ClientID].Value;
                var ClientSecret = Config.AppSettings[ConfGeneral.GetConf().Office_ClientSecret].Value;

                // Build app authentication token
                string token = Empty;
                // The tenant is formatted into the configured token URL, filling that template's
                // {0} placeholder.
                var authTokenUrl = string.Format(ConfGeneral.GetConf().Office_Api_AuthTokenUrlFormat, Tenant);
                var client = new RestClient(authTokenUrl);

                // An empty resource sends the request to the client's base URL; the header sets a
                // url-encoded content type, and the parameters added next are the form fields.
                var request = new RestRequest(Empty, Method.POST);
                request.AddHeader(ConfGeneral.GetConf().RestSharp_ParameterNameContentType, ConfGeneral.GetConf().Office_Api_ContentType_UrlEncoded);
                request.AddParameter(ConfGeneral.GetConf().Office_Api_ParamClientId, ClientID);
                request.AddParameter(ConfGeneral.GetConf().Office_Api_ParamScope, ConfGeneral.GetConf().Office_Api_ParamScopeDefaultData);
                request.AddParameter(ConfGeneral.GetConf().Office_Api_ParamClientSecret, ClientSecret);
                // The token is requested for the application itself, from its client id and
                // secret, with no user's token in the exchange.
                request.AddParameter(ConfGeneral.GetConf().Office_Api_ParamGrantType, ConfGeneral.GetConf().Office_Api_ParamGrantTypeClients);
                var response = (RestResponse)client.ExecuteAsync(request).Result;

                // Only a 200 counts as success; any other status gives false, with the service's
                // error text taken from the body by GetMessage.
                if (response.StatusCode == HttpStatusCode.OK)
                {
                    // The body is parsed as a string-keyed dictionary of dynamic values; if it has
                    // no access-token key, the else branch further down gives false without
                    // setting LastException.
                    var contentResult = Newtonsoft.Json.JsonConvert.DeserializeObject<Dictionary<string, dynamic>>(response.Content);
                    // Result returned
                    if (contentResult.ContainsKey(ConfGeneral.GetConf().Office_Api_ParamAccessToken))
                    {
                        token = contentResult[ConfGeneral.GetConf().Office_Api_ParamAccessToken].ToString();

                        // Conctruct then call to check if there is
                        var client2 = new RestClient(string.Format(ConfGeneral.GetConf().Office_Api_AppUrlFormat, ConfGeneral.GetConf().Office_Api_AppEndPoint));
                        var request2 = new RestRequest(Empty, Method.GET);
                        // The token goes into the authorization header exactly as it was read; no
                        // prefix is added here.
                        request2.AddHeader(ConfGeneral.GetConf().Office_Api_Header_Authorization, token);
                        var response2 = (RestResponse)client2.ExecuteAsync(request2).Result;
                        if (response2.StatusCode == HttpStatusCode.OK)
                        {
                            // The application record is parsed again; its web redirect-URI list is
                            // the one extended below.
                            contentResult = Newtonsoft.Json.JsonConvert.DeserializeObject<Dictionary<string, dynamic>>(response2.Content);
                            // Does URI Already exists ?
                            if (response2.Content.ToString().IndexOf(GlobalVars.GetPath() + ConfGeneral.GetConf().Office_RedirectReturn,
                                                        StringComparison.CurrentCultureIgnoreCase) != -1)
                            {
                                // When the URI is already present, the result is success with a
                                // translated warning and no PATCH is sent.
                                Ret.Success = true;
                                Ret.WarningMessage = aTranslator.Translate(ConfGeneral.Office_Url_Already_Exists,
                                                    Localization.eTranslation_Areas.Custom);

                                return bRet;
                            }

                            // Modify the web platform redirect URIs by appending the new URI to the application's existing list
                            // so that the user can continue using the application without interruption.

                            // Construct the PATCH with the new redirect URIs list
                            contentResult[ConfGeneral.GetConf().Office_Api_ResponseParamWeb][ConfGeneral.GetConf().Office_Api_ResponseParamRedirectUris].Add(GlobalVars.GetPath() + ConfGeneral.GetConf().Office_RedirectReturn);
                            // The extended list is turned back into its JSON array text, which the
                            // configured prefix and suffix wrap into the PATCH body.
                            string redirectUris = contentResult[ConfGeneral.GetConf().Office_Api_ResponseParamWeb][ConfGeneral.GetConf().Office_Api_ResponseParamRedirectUris].ToString();

                            // The PATCH goes to the same application address as the GET, carrying
                            // the same token.
                            var client3 = new RestClient(string.Format(ConfGeneral.GetConf().Office_Api_AppUrlFormat, ConfGeneral.GetConf().Office_Api_AppEndPoint));
                            var request3 = new RestRequest(Empty, Method.PATCH);
                            request3.AddHeader(ConfGeneral.GetConf().Office_Api_Header_Authorization, token);
                            request3.AddHeader(ConfGeneral.GetConf().RestSharp_ParameterNameContentType, ConfGeneral.GetConf().Office_Api_ContentType_Json);
                            var jsonBody = ConfGeneral.GetConf().Office_Api_RedirectUrisJsonPrefix + redirectUris + ConfGeneral.GetConf().Office_Api_RedirectUrisJsonSuffix;
                            request3.AddParameter(ConfGeneral.GetConf().Office_Api_ContentType_Json, jsonBody, ParameterType.RequestBody);
                            var response3 = (RestResponse)client3.ExecuteAsync(request3).Result;

                            // Both 200 and 204 count as an accepted update.
                            if (response3.StatusCode == HttpStatusCode.OK || response3.StatusCode == HttpStatusCode.NoContent)
                            {
                                Ret.Success = true;
                                return bRet;
                            }
                            else
                            {
                                Ret.Success = false;
                                // GetMessage pulls the error message out of the PATCH response, or
                                // its transport error, as the exception text.
                                Ret.LastException = new LocalizedException(GetMessage(response3), LocalizedException.SeverityTypes.Medium);
                                bRet = false;
                            }
                        }
                        else
                        {
                            Ret.Success = false;
                            Ret.LastException = new LocalizedException(GetMessage(response2), LocalizedException.SeverityTypes.Medium);
                            bRet = false;
                        }
                    }
                    else
                    {
                        // This branch is a 200 token response that carries no access token.
                        Ret.Success = false;
                        bRet = false;
                    }
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(GetMessage(response), LocalizedException.SeverityTypes.Medium);
                    bRet = false;
                }
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                bRet = false;
            }

            return bRet;
        }

        /// <summary>
        /// GetConsent
        /// </summary>
        /// <param name="Entity"></param>
        /// <param name="Service"></param>
        /// <returns>boolean</returns>
        public static bool GetConsent(EntityObject Entity, ref ProcessHelper Ret, string Service)
        {
            // bRet is only set false in the catch; every other path returns directly.
            bool bRet = true;
 
            try
            {
                //Get the Office config
                var Tenant = Config.AppSettings[ConfGeneral.GetConf().Office_Api_TenantID].Value;
                var ClientID = Config.AppSettings[ConfGeneral.GetConf().Office_ClientID].Value;
                // A redirect URI saved as a setting takes precedence; without it, the site path
                // plus the return suffix is used, and the block further down saves that value as
                // the setting.
                string customredirectionURI = Config.AppSettings.Contains(ConfGeneral.GetConf().Office_RedirectionURI) ? Config.AppSettings[ConfGeneral.GetConf().Office_RedirectionURI].Value : Empty;

                // The random number goes into the state parameter after the service name, so the
                // callback gets both the service and a value for this one request.
                string nonceValue = Util.RandomNumber().ToString();
                var token = Empty;
                var email = Empty;
                // The token type is eToken_Office plus the service name, and a null user id makes
                // ReadToken use the current user. The email variable receives ReadToken's error
                // message, and the returned flag is not used; only whether token is blank decides
                // what follows.
                ReadToken(ConfGeneral.GetConf().eToken_Office + Service, null, ref email, ref token, Ret.ConfToken);
                // The consent request is built only when no token came back; otherwise the method
                // reports success without a redirect. ReadToken empties the token on its
                // not-found, refresh-failed and unauthorized paths, so those all lead here.
                if (Util.IsBlank(token))
                {
                    var loginUri = ConfGeneral.GetConf().Office_Login_Url;
                    // The configured default login URL is used unless an app setting supplies one,
                    // in which the owner keyword is replaced by the tenant.
                    if (!Util.IsBlank(Config.AppSettings[ConfGeneral.GetConf().Office_Login_UrlConfName].Value))
                    {
                        loginUri = Config.AppSettings[ConfGeneral.GetConf().Office_Login_UrlConfName].Value.Replace(ConfGeneral.GetConf().Office_Owner_Keyword, Tenant);
                    }
                    //Office API call consent
                    var client = new RestClient(loginUri);

                    var request = new RestRequest(Empty, Method.GET);
                    request.AddParameter(ConfGeneral.GetConf().Office_Api_ParamClientId, ClientID);
                    request.AddParameter(ConfGeneral.GetConf().Office_Api_ParamResponse_Type, ConfGeneral.GetConf().Office_Api_ParamReponseType_Code);
                    request.AddParameter(ConfGeneral.GetConf().RestSharp_ParameterNameRedirect_uri, !Util.IsBlank(customredirectionURI)
                                                                                                    ? customredirectionURI
                                                                                                    : GlobalVars.GetPath() + ConfGeneral.GetConf().Office_RedirectReturn);
                    // The scope depends on the service; a service matching neither configured name
                    // sends no scope parameter.
                    if (Service == ConfGeneral.GetConf().Office_Service_Contacts)
                    {
                        request.AddParameter(ConfGeneral.GetConf().Office_Api_ParamScope, ConfGeneral.GetConf().Office_Api_ParamScopeUserContact);
                    }
                    else if (Service == ConfGeneral.GetConf().Office_Service_Calendars)
                    {
                        request.AddParameter(ConfGeneral.GetConf().Office_Api_ParamScope, ConfGeneral.GetConf().Office_Api_ParamScopeUserCalendars);
                    }
                    request.AddParameter(ConfGeneral.GetConf().Office_Api_ParamResponse_Mode, ConfGeneral.GetConf().Office_Api_ParamResponseModeValue);
                    // State is the service, the configured separator and the nonce, in that order.
                    request.AddParameter(ConfGeneral.GetConf().Office_Api_ParamState, Service + ConfGeneral.GetConf().Office_Api_StateSeparator + nonceValue);

                    // Register the default redirection URI as setting
                    if (Util.IsBlank(customredirectionURI))
                    {
                        // A failed save is only written to the event log; the consent flow still
                        // goes on.
                        if (!SaveSetting(ConfGeneral.GetConf().Office_RedirectionURI, GlobalVars.GetPath() + ConfGeneral.GetConf().Office_RedirectReturn,
                                         ConfGeneral.GetConf().Office_RedirectionURI_Type, ConfGeneral.GetConf().Office_RedirectionURI_Group,
                                         ConfGeneral.GetConf().Office_RedirectionURI_Description))
                        {
                            Util.LogEvent(ConfGeneral.GetConf().Office_Msg_RedirectionURI_Save_Failure, EventLogEntryType.Error,
                                          Config.AppSettings[ConfGeneral.GetConf().Office_EventLog_Source].Value);
                        }
                        // The settings are reloaded so that later reads, such as the custom-URI
                        // check above and ReadToken's refresh request, see the saved value.
                        Config.AppSettings.Reload();
                    }
                    
                    // The request is executed on the server, and ResponseUri, the address the
                    // request ended at, is what the browser is sent to.
                    var response = client.ExecuteAsync(request).Result;

                    if (response.StatusCode == HttpStatusCode.OK)
                    {
                        // The browser script sets location.href to that address, placed between
                        // single quotes as it is.
                        Ret.JSCode = "location.href = '" + response.ResponseUri + "';";
                    }
                    else
                    {
                        Ret.Success = false;
                        // A status other than OK gives false, with RestSharp's error message as
                        // the exception text.
                        Ret.LastException = new ArgumentException(response.ErrorMessage);
                        return false;
                    }
                }

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                bRet = false;
            }

            return bRet;
        }

        /// <summary>
        /// CountOfficeContacts
        /// </summary>
        /// <returns></returns>
        public static bool CountOfficeContacts(EntityObject Entity, ref ProcessHelper Ret, ref RestResponse response, object userId = null)
        {
            // bRet becomes false only in the catch; the token failure returns directly.
            bool bRet = true;

            string token = Empty;
            string errorMsg = Empty;

            try
            {
                // A null user id means the current user; another user's token is read only for the
                // admin role, as ReadToken decides.
                if (ReadToken(ConfGeneral.GetConf().eToken_Office_Contacts, userId, ref errorMsg, ref token, Ret.ConfToken))
                {

                    // string.Format with no arguments returns the configured text unchanged,
                    // provided it has no unescaped braces; otherwise it throws, and the catch
                    // gives false.
                    var client = new RestClient(string.Format(ConfGeneral.GetConf().Office_Api_Contact_Count_String));
                    var request = new RestRequest(Empty, Method.GET);
                    request.AddHeader(ConfGeneral.GetConf().Office_Api_Header_Authorization, token);
                    // The synchronous Execute result reaches the caller through the ref parameter;
                    // its status is not checked here, so Success means the request was made, not
                    // that the count came back.
                    response = (RestResponse)client.Execute(request);

                    var content = response.Content;
                }
                else
                {
                    Ret.Success = false;
                    // ReadToken's translated message becomes the exception text.
                    Ret.LastException = new LocalizedException(errorMsg, LocalizedException.SeverityTypes.Medium);

                    return false;
                }

                Ret.Success = true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                bRet = false;
            }

            return bRet;
        }

        /// <summary>
        /// GetOfficeContacts
        /// </summary>
        /// <returns></returns>
        public static bool GetOfficeContacts(EntityObject Entity, ref ProcessHelper Ret, RestResponse response = null, 
                                            object userId = null, object skipNumber = null)
        {
            // bRet is false only after a caught exception; a failed token read returns directly.
            bool bRet = true;

            string token = Empty;
            string errorMsg = Empty;
            dynamic content = null;

            try
            {
                if (ReadToken(ConfGeneral.GetConf().eToken_Office_Contacts, userId, ref errorMsg, ref token, Ret.ConfToken))
                {
                    // The count request fills response, and its own Success and LastException
                    // writes to Ret are overwritten by this method afterwards; its returned flag
                    // is not used.
                    CountOfficeContacts(Entity, ref Ret, ref response, userId);

                    // The count body is kept in content, so if no list request follows, it is this
                    // body that reaches the browser.
                    content = response.Content;

                    if (!Util.IsBlank(content))
                    {
                        dynamic countResult = Newtonsoft.Json.JsonConvert.DeserializeObject(content);
                        // The count is read from the parsed body's configured count property; a
                        // blank value gives 0.
                        dynamic total = !Util.IsBlank(countResult[ConfGeneral.GetConf().Office_Api_ResponseParamCount])
                                            ? countResult[ConfGeneral.GetConf().Office_Api_ResponseParamCount]
                                            : 0;

                        // A count of zero or less skips the list request.
                        if (total > 0)
                        {
                            string queryString = Empty;
                            if (!Util.IsBlank(skipNumber))
                            {
                                // The size placeholder gets the counted total plus one, so a count
                                // of 250 asks for 251 items, and skipNumber fills the second
                                // placeholder when given.
                                queryString = string.Format(ConfGeneral.GetConf().Office_Api_Contact_User_String_WithSkip, total + 1, skipNumber);
                            }
                            else
                            {
                                // Without a skip value, the format without an offset is used, with
                                // the same total plus one.
                                queryString = string.Format(ConfGeneral.GetConf().Office_Api_Contact_User_String, total + 1);
                            }
                            var client = new RestClient(queryString);
                            var request = new RestRequest(Empty, Method.GET);
                            request.AddHeader(ConfGeneral.GetConf().Office_Api_Header_Authorization, token);
                            // content now holds the contact list returned by the service in place
                            // of the count body.
                            response = (RestResponse)client.Execute(request);
                            content = response.Content;
                        }
                    }

                    // The content is run through SerializeObject, which turns the raw JSON text
                    // into a quoted JavaScript string literal between the two configured script
                    // fragments; the browser script has to parse it again.
                    Ret.JSCode = ConfGeneral.GetConf().Office_ReturnJSScriptWhenHasData
                                    + Newtonsoft.Json.JsonConvert.SerializeObject(content)
                                    + ConfGeneral.GetConf().Office_ReturnJSScriptWhenNoData;
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, LocalizedException.SeverityTypes.Medium);

                    return false;
                }

                Ret.Success = true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                bRet = false;
            }

            return bRet;
        }

        /// <summary>
        /// SendOfficeContacts
        /// </summary>
        /// <param name="Contacts"></param>
        /// <returns></returns>
        public static bool SendOfficeContacts(List<OfficeResourceTypes.Contact> Contacts, ref ProcessHelper Ret, ref RestResponse response,
                                                object userId = null)
        {
            // bRet becomes false only in the catch; the empty-list and blank-body checks throw so
            // that they end up there too.
            bool bRet = true;
            string token = Empty;
            string errorMsg = Empty;

            try
            {
                // The contacts token of the given user, or of the current user when none is given,
                // authorizes the batch.
                if (ReadToken(ConfGeneral.GetConf().eToken_Office_Contacts, userId, ref errorMsg, ref token, Ret.ConfToken))
                {
                    // Ret.Data is cast to Dictionary<string, object> and given the contact list,
                    // the entries, the settings and both forms of the body before the request is
                    // sent, so a caller can read them afterwards. It must already hold such a
                    // dictionary, and since Add is used, a key that is already present throws and
                    // the method returns false.
                    var officeRequestContacts = new List<OfficeResourceTypes.OfficeRequestContact>();
                    // Null properties are left out of the JSON, so each contact sends only the
                    // fields that are set.
                    var settings = new Newtonsoft.Json.JsonSerializerSettings { NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore };
                    // An empty list is refused before anything is built; the exception is caught
                    // below and its message becomes LastException.
                    if (Contacts.Count == 0)
                    {
                        throw new ArgumentException(ConfGeneral.GetConf().Google_ErrorContactList);
                    }

                    ((Dictionary<string, object>)Ret.Data).Add(ConfGeneral.GetConf().Google_ContactToProceed, Contacts);
                    foreach (var oContact in Contacts)
                    {
                        var oOfficeRequestContact = new OfficeResourceTypes.OfficeRequestContact();
                        // The entry id is the contact's one-based position in the list; IndexOf
                        // returns the first match, so one object listed twice gives both entries
                        // the same id.
                        oOfficeRequestContact.id = (Contacts.IndexOf(oContact) + 1).ToString();
                        //For Existing Contact add last path of URL else default URL configured
                        oOfficeRequestContact.url = Util.IsBlank(oContact.id) ? ConfGeneral.GetConf().Office_Api_Contact_Batch_User_Path_Request : string.Format(ConfGeneral.GetConf().Office_Api_Contact_Batch_User_Path_Request_Spec_User, oContact.id);
                        //For new Contact(Adding Contact), use Http Metghod inside Office Globals. For Existing Contact(Updating Contact), use HttpMethod for Patch
                        oOfficeRequestContact.method = Util.IsBlank(oContact.id) ? ConfGeneral.GetConf().Office_Api_Method_Post : ConfGeneral.GetConf().Office_Api_Method_Patch;
                        // The whole contact object is the entry's body; its null fields are
                        // dropped by the settings above.
                        oOfficeRequestContact.body = oContact;
                        // Each entry carries its own JSON content-type header.
                        oOfficeRequestContact.headers = new OfficeResourceTypes.OfficeHeader { ContentType = ConfGeneral.GetConf().Office_Api_ContentType_Json };
                        officeRequestContacts.Add(oOfficeRequestContact);
                    }
                    if (officeRequestContacts.Count == 0)
                    {
                        throw new ArgumentException(ConfGeneral.GetConf().Office_ErrorContactList);
                    }
                    ((Dictionary<string, object>)Ret.Data).Add(ConfGeneral.GetConf().Office_Contact_Request, officeRequestContacts);
                    // The entries are wrapped in the requests property, and the batch goes out as
                    // one POST to the configured batch URL.
                    var requestBatchContactBody = new OfficeResourceTypes.requestBatchContactBody();
                    requestBatchContactBody.requests = officeRequestContacts;
                    var client = new RestClient(string.Format(ConfGeneral.GetConf().Office_Api_Batch_User_Url));
                    var request = new RestRequest(Empty, Method.POST);
                    request.AddHeader(ConfGeneral.GetConf().Office_Api_Header_Authorization, token);
                    // After serializing, a plain text replace swaps every occurrence of the
                    // configured string for the content-type header name. It runs over the whole
                    // JSON text, so contact values containing that string are changed as well as
                    // property names.
                    var strRequestBatchContactBody = Newtonsoft.Json.JsonConvert.SerializeObject(requestBatchContactBody, settings).Replace(ConfGeneral.GetConf().Office_Api_Url_Under_Line_Replace, ConfGeneral.GetConf().RestSharp_ParameterNameContentType);
                    ((Dictionary<string, object>)Ret.Data).Add(ConfGeneral.GetConf().Office_Api_Data_Json_Settings, settings);
                    ((Dictionary<string, object>)Ret.Data).Add(ConfGeneral.GetConf().Office_Api_Data_Request_Contact_Body, requestBatchContactBody);
                    ((Dictionary<string, object>)Ret.Data).Add(ConfGeneral.GetConf().Office_Api_Data_Request_Contact_Body_Serialized, strRequestBatchContactBody);
                    //Proceed only if the serialized Batch Request is not null and empty also
                    if (Util.IsBlank(strRequestBatchContactBody) || strRequestBatchContactBody == ConfGeneral.GetConf().Office_Api_Empty_Json)
                    {
                        // A body that is blank, or equal to the configured empty-JSON text, is
                        // refused before sending.
                        throw new ArgumentException(ConfGeneral.GetConf().Office_Api_Msg_Request_Contact_Is_Empty);
                    }
                    // The serialized batch is sent as the raw request body, typed as JSON.
                    request.AddParameter(ConfGeneral.GetConf().Office_Api_ContentType_Json, strRequestBatchContactBody, ParameterType.RequestBody);
                    // The batch response goes back through the ref parameter with its status
                    // unchecked; Success below means the batch was sent, and the result of each
                    // entry is in response for the caller to read.
                    response = (RestResponse)client.ExecuteAsync(request).Result;
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, LocalizedException.SeverityTypes.Medium);

                    return false;
                }

 
                Ret.Success = true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                bRet = false;
            }

            return bRet;
        }

        /// <summary>
        /// DeleteOfficeContacts
        /// </summary>
        /// <param name="Contacts"></param>
        /// <returns></returns>
        public static bool DeleteOfficeContacts(List<OfficeResourceTypes.Contact> Contacts, 
                                                ref ProcessHelper Ret, ref RestResponse response, object userId = null)
        {
            // Follows the same path as SendOfficeContacts, except that every entry targets an
            // existing item and uses the configured delete method.
            bool bRet = true;
            string token = Empty;
            string errorMsg = Empty;

            try
            {
                // The contacts token of the given user, or of the current user when none is given,
                // authorizes the deletes.
                if (ReadToken(ConfGeneral.GetConf().eToken_Office_Contacts, 
                                    userId, ref errorMsg, ref token, Ret.ConfToken))
                {
                    var officeRequestContacts = new List<OfficeResourceTypes.OfficeRequestContact>();
                    var settings = new Newtonsoft.Json.JsonSerializerSettings { NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore };
                    // An empty list throws and is caught below, giving false with the configured
                    // message.
                    if (Contacts.Count == 0)
                    {
                        throw new ArgumentException(ConfGeneral.GetConf().Google_ErrorContactList);
                    }

                    ((Dictionary<string, object>)Ret.Data).Add(ConfGeneral.GetConf().Google_ContactToProceed, Contacts);
                    foreach (var oContact in Contacts)
                    {
                        var oOfficeRequestContact = new OfficeResourceTypes.OfficeRequestContact();
                        // As in the send method, the entry id is the one-based position of the
                        // first matching contact in the list.
                        oOfficeRequestContact.id = (Contacts.IndexOf(oContact) + 1).ToString();
                        // Every entry uses the item path formatted with the contact's id, so a
                        // contact without an id gets that path with an empty id.
                        oOfficeRequestContact.url = string.Format(ConfGeneral.GetConf().Office_Api_Contact_Batch_User_Path_Request_Spec_User
                                                                    , oContact.id);
                        oOfficeRequestContact.method = ConfGeneral.GetConf().Office_Api_Contact_Batch_User_Path_Delete_Method;
                        // The contact is still sent as the body of a delete entry; its null fields
                        // are left out.
                        oOfficeRequestContact.body = oContact;
                        oOfficeRequestContact.headers = new OfficeResourceTypes.OfficeHeader { ContentType = ConfGeneral.GetConf().Office_Api_ContentType_Json };
                        officeRequestContacts.Add(oOfficeRequestContact);
                    }
                    if (officeRequestContacts.Count == 0)
                    {
                        throw new ArgumentException(ConfGeneral.GetConf().Office_ErrorContactList);
                    }
                    ((Dictionary<string, object>)Ret.Data).Add(ConfGeneral.GetConf().Office_Contact_Request, officeRequestContacts);
                    var requestBatchContactBody = new OfficeResourceTypes.requestBatchContactBody();
                    requestBatchContactBody.requests = officeRequestContacts;
                    var client = new RestClient(string.Format(ConfGeneral.GetConf().Office_Api_Batch_User_Url));
                    var request = new RestRequest(Empty, Method.POST);
                    request.AddHeader(ConfGeneral.GetConf().Office_Api_Header_Authorization, token);
                    // The same text replace as in the send method runs over the serialized delete
                    // batch.
                    var strRequestBatchContactBody = Newtonsoft.Json.JsonConvert.SerializeObject(requestBatchContactBody, settings).Replace(ConfGeneral.GetConf().Office_Api_Url_Under_Line_Replace, ConfGeneral.GetConf().RestSharp_ParameterNameContentType);
                    ((Dictionary<string, object>)Ret.Data).Add(ConfGeneral.GetConf().Office_Api_Data_Json_Settings, settings);
                    ((Dictionary<string, object>)Ret.Data).Add(ConfGeneral.GetConf().Office_Api_Data_Request_Contact_Body, requestBatchContactBody);
                    ((Dictionary<string, object>)Ret.Data).Add(ConfGeneral.GetConf().Office_Api_Data_Request_Contact_Body_Serialized, strRequestBatchContactBody);
                    //Proceed only if the serialized Batch Request is not null and empty also
                    if (Util.IsBlank(strRequestBatchContactBody) || strRequestBatchContactBody == ConfGeneral.GetConf().Office_Api_Empty_Json)
                    {
                        throw new ArgumentException(ConfGeneral.GetConf().Office_Api_Msg_Request_Contact_Is_Empty);
                    }
                    request.AddParameter(ConfGeneral.GetConf().Office_Api_ContentType_Json, strRequestBatchContactBody, ParameterType.RequestBody);
                    // The response reaches the caller through the ref parameter, unchecked;
                    // Success only means the batch was sent.
                    response = (RestResponse)client.ExecuteAsync(request).Result;
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, LocalizedException.SeverityTypes.Medium);

                    return false;
                }


                Ret.Success = true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                bRet = false;
            }

            return bRet;
        }

        /// <summary>
        /// GetOfficeCalendar
        /// </summary>
        /// <returns></returns>
        public static bool GetOfficeCalendar(EntityObject Entity, ref ProcessHelper Ret, RestResponse response = null, object userId = null)
        {
            // The response parameter is a local copy, so what is fetched reaches the caller only
            // through JSCode.
            bool bRet = true;

            string token = Empty;
            string errorMsg = Empty;

            try
            {
                // The calendar token of the given user, or of the current user when none is given,
                // is required.
                if (ReadToken(ConfGeneral.GetConf().eToken_Office_Calendar, userId, ref errorMsg, ref token, Ret.ConfToken))
                {
                    // As with the contact count, string.Format with no arguments returns the
                    // configured URL unchanged when it has no unescaped braces.
                    var client = new RestClient(string.Format(ConfGeneral.GetConf().Office_Api_Calendar_User_String));
                    var request = new RestRequest(Empty, Method.GET);
                    request.AddHeader(ConfGeneral.GetConf().Office_Api_Header_Authorization, token);
                    response = (RestResponse)client.ExecuteAsync(request).Result;

                    // The response body is serialized into a JavaScript string literal between the
                    // calendar data fragment and the no-data fragment; the response status is not
                    // examined first.
                    Ret.JSCode = ConfGeneral.GetConf().Office_ReturnJSScriptCalendarWhenHasData
                                + Newtonsoft.Json.JsonConvert.SerializeObject(response.Content)
                                + ConfGeneral.GetConf().Office_ReturnJSScriptWhenNoData;
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, LocalizedException.SeverityTypes.Medium);

                    return false;
                }

                Ret.Success = true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                bRet = false;
            }

            return bRet;
        }

        /// <summary>
        /// SendOfficeEvents
        /// </summary>
        /// <param name="Events"></param>
        /// <returns></returns>
        public static bool SendOfficeEvents(List<OfficeResourceTypes.OfficeEvent> Events, ref ProcessHelper Ret, ref RestResponse response, object userId = null)
        {
            // bRet is false only after a caught exception.
            bool bRet = true;

            string token = Empty;
            string errorMsg = Empty;
            try
            {
                // Event batches use the calendar token, not the contacts token.
                if (ReadToken(ConfGeneral.GetConf().eToken_Office_Calendar, userId, ref errorMsg, ref token, Ret.ConfToken))
                {
                    var officeRequestEvents = new List<OfficeResourceTypes.OfficeRequestEvent>();
                    var settings = new Newtonsoft.Json.JsonSerializerSettings { NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore };

                    // Unlike the contact methods, there is no empty-list check before the loop; an
                    // empty list reaches the count check below and throws there.
                    foreach (var oEvent in Events)
                    {
                        var oOfficeRequestEvent = new OfficeResourceTypes.OfficeRequestEvent();
                        // The entry id is the one-based position of the first matching event in
                        // the list, as for contacts.
                        oOfficeRequestEvent.id = (Events.IndexOf(oEvent) + 1).ToString();
                        //For Existing Event add last path of URL else default URL configured
                        oOfficeRequestEvent.url = Util.IsBlank(oEvent.id) ? ConfGeneral.GetConf().Office_Api_Event_Batch_User_Path_Request
                                        : string.Format(ConfGeneral.GetConf().Office_Api_Event_Batch_User_Path_Request_Spec_User, oEvent.id);
                        //For new Event(Adding Event), use Http Metghod inside Office Globals. For Existing Event(Updating Event), use HttpMethod for Patch
                        oOfficeRequestEvent.method = Util.IsBlank(oEvent.id) ? ConfGeneral.GetConf().Office_Api_Method_Post : ConfGeneral.GetConf().Office_Api_Method_Patch;
                        // The event object is the entry's body, with its null properties left out.
                        oOfficeRequestEvent.body = oEvent;
                        oOfficeRequestEvent.headers = new OfficeResourceTypes.OfficeHeader {ContentType = ConfGeneral.GetConf().Office_Api_ContentType_Json};
                        officeRequestEvents.Add(oOfficeRequestEvent);
                    }
                    // The only guard against an empty event list; the exception is caught below
                    // and gives false.
                    if (officeRequestEvents.Count == 0)
                    {
                        throw new ArgumentException(ConfGeneral.GetConf().Office_ErrorEventList);
                    }
                    ((Dictionary<string, object>)Ret.Data).Add(ConfGeneral.GetConf().Office_Contact_Request, officeRequestEvents);
                    var requestBatchEventBody = new OfficeResourceTypes.requestBatchEventBody();
                    requestBatchEventBody.requests = officeRequestEvents;
                    var client = new RestClient(string.Format(ConfGeneral.GetConf().Office_Api_Batch_User_Url));
                    var request = new RestRequest(Empty, Method.POST);
                    request.AddHeader(ConfGeneral.GetConf().Office_Api_Header_Authorization, token);

                    // The same text replace as for contacts runs over the event batch JSON.
                    var strRequestBatchEventBody = Newtonsoft.Json.JsonConvert.SerializeObject(requestBatchEventBody, settings).Replace(ConfGeneral.GetConf().Office_Api_Url_Under_Line_Replace, ConfGeneral.GetConf().RestSharp_ParameterNameContentType);

                    ((Dictionary<string, object>)Ret.Data).Add(ConfGeneral.GetConf().Office_Api_Data_Request_Contact_Body, requestBatchEventBody);
                    ((Dictionary<string, object>)Ret.Data).Add(ConfGeneral.GetConf().Office_Api_Data_Request_Contact_Body_Serialized, strRequestBatchEventBody);
                    ((Dictionary<string, object>)Ret.Data).Add(ConfGeneral.GetConf().Office_Api_Data_Event_Json_Settings, settings);
                    //Proceed only if the serialized Batch Request is not null and empty also
                    if (Util.IsBlank(strRequestBatchEventBody) || strRequestBatchEventBody == ConfGeneral.GetConf().Office_Api_Empty_Json)
                    {
                        // A blank or empty-JSON body is refused with the message used for
                        // contacts.
                        throw new ArgumentException(ConfGeneral.GetConf().Office_Api_Msg_Request_Contact_Is_Empty);
                    }
                    request.AddParameter(ConfGeneral.GetConf().Office_Api_ContentType_Json, strRequestBatchEventBody, ParameterType.RequestBody);
                    // The batch response reaches the caller through the ref parameter without a
                    // status check.
                    response = (RestResponse)client.ExecuteAsync(request).Result;
                }

                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, LocalizedException.SeverityTypes.Medium);

                    return false;
                }

                Ret.Success = true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                bRet = false;
            }

            return bRet;
        }

        /// <summary>
        /// DeleteOfficeEvents
        /// </summary>
        /// <param name="Events"></param>
        /// <returns></returns>
        public static bool DeleteOfficeEvents(List<OfficeResourceTypes.OfficeEvent> Events, ref ProcessHelper Ret, ref RestResponse response, object userId = null)
        {
            // Builds the same kind of batch as SendOfficeEvents, with every entry deleting an
            // existing event.
            bool bRet = true;

            string token = Empty;
            string errorMsg = Empty;
            try
            {
                // The calendar token authorizes the deletes.
                if (ReadToken(ConfGeneral.GetConf().eToken_Office_Calendar, userId, ref errorMsg, ref token, Ret.ConfToken))
                {
                    var officeRequestEvents = new List<OfficeResourceTypes.OfficeRequestEvent>();
                    var settings = new Newtonsoft.Json.JsonSerializerSettings { NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore };

                    foreach (var oEvent in Events)
                    {
                        var oOfficeRequestEvent = new OfficeResourceTypes.OfficeRequestEvent();
                        oOfficeRequestEvent.id = (Events.IndexOf(oEvent) + 1).ToString();
                        // Each entry targets the item path formatted with the event's id.
                        oOfficeRequestEvent.url = string.Format(ConfGeneral.GetConf().Office_Api_Event_Batch_User_Path_Request_Spec_User
                                                                    , oEvent.id);
                        // The delete method name is the one configured for contacts, shared with
                        // event deletes.
                        oOfficeRequestEvent.method = ConfGeneral.GetConf().Office_Api_Contact_Batch_User_Path_Delete_Method;
                        oOfficeRequestEvent.body = oEvent;
                        oOfficeRequestEvent.headers = new OfficeResourceTypes.OfficeHeader { ContentType = ConfGeneral.GetConf().Office_Api_ContentType_Json };
                        officeRequestEvents.Add(oOfficeRequestEvent);
                    }
                    // An empty event list ends here with an exception, caught below, that gives
                    // false.
                    if (officeRequestEvents.Count == 0)
                    {
                        throw new ArgumentException(ConfGeneral.GetConf().Office_ErrorEventList);
                    }
                    ((Dictionary<string, object>)Ret.Data).Add(ConfGeneral.GetConf().Office_Contact_Request, officeRequestEvents);
                    var requestBatchEventBody = new OfficeResourceTypes.requestBatchEventBody();
                    requestBatchEventBody.requests = officeRequestEvents;
                    var client = new RestClient(string.Format(ConfGeneral.GetConf().Office_Api_Batch_User_Url));
                    var request = new RestRequest(Empty, Method.POST);
                    request.AddHeader(ConfGeneral.GetConf().Office_Api_Header_Authorization, token);

                    // The same serialize-and-replace step as in the other batch methods.
                    var strRequestBatchEventBody = Newtonsoft.Json.JsonConvert.SerializeObject(requestBatchEventBody, settings).Replace(ConfGeneral.GetConf().Office_Api_Url_Under_Line_Replace, ConfGeneral.GetConf().RestSharp_ParameterNameContentType);

                    ((Dictionary<string, object>)Ret.Data).Add(ConfGeneral.GetConf().Office_Api_Data_Request_Contact_Body, requestBatchEventBody);
                    ((Dictionary<string, object>)Ret.Data).Add(ConfGeneral.GetConf().Office_Api_Data_Request_Contact_Body_Serialized, strRequestBatchEventBody);
                    ((Dictionary<string, object>)Ret.Data).Add(ConfGeneral.GetConf().Office_Api_Data_Event_Json_Settings, settings);
                    //Proceed only if the serialized Batch Request is not null and empty also
                    if (Util.IsBlank(strRequestBatchEventBody) || strRequestBatchEventBody == ConfGeneral.GetConf().Office_Api_Empty_Json)
                    {
                        throw new ArgumentException(ConfGeneral.GetConf().Office_Api_Msg_Request_Contact_Is_Empty);
                    }
                    request.AddParameter(ConfGeneral.GetConf().Office_Api_ContentType_Json, strRequestBatchEventBody, ParameterType.RequestBody);
                    // The response goes back through the ref parameter; its status is left for the
                    // caller to check.
                    response = (RestResponse)client.ExecuteAsync(request).Result;
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, LocalizedException.SeverityTypes.Medium);

                    return false;
                }

                Ret.Success = true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                bRet = false;
            }

            return bRet;
        }

        /// <summary>
        /// GetMessage
        /// </summary>
        /// <param name="response"></param>
        /// <returns>message</returns>
        private static string GetMessage(RestSharp.RestResponse response)
        {
            // The message is chosen in this order: the error message in the JSON body, the
            // RestSharp error message, then the configured unknown-status text.
            try
            {
                if (!Util.IsBlank(response.Content))
                {
                    // A body that is not a JSON object throws here, and the catch returns that
                    // exception's text as the message.
                    var contentResult = Newtonsoft.Json.JsonConvert.DeserializeObject<Dictionary<string, dynamic>>(response.Content);
                    if (contentResult.ContainsKey(ConfGeneral.GetConf().Office_Return_Error))
                    {
                        // The message is read from inside the error object of the body; a missing
                        // inner key throws and is handled by the catch.
                        return contentResult[ConfGeneral.GetConf().Office_Return_Error][ConfGeneral.GetConf().Office_Return_Message].ToString();
                    }

                    // A JSON body without an error object gives the unknown-status text, even when
                    // an ErrorMessage is set.
                    return ConfGeneral.GetConf().Office_Error_Status_Unknown;
                }
                else if (!Util.IsBlank(response.ErrorMessage))
                {
                    return response.ErrorMessage.ToString();
                }
                else
                {
                    return ConfGeneral.GetConf().Office_Error_Status_Unknown;
                }
            }
            catch (Exception ex)
            {
                return ex.ToString();
            }
        }

        /// <summary>
        /// ReadToken
        /// </summary>
        /// <param name="tokenType"></param>
        /// <param name="userId"></param>
        /// <param name="errorMsg"></param>
        /// <param name="token"></param>
        /// <param name="aConfToken"></param>
        /// <returns></returns>
        public static bool ReadToken(string tokenType, object userId, ref string errorMsg, ref string token, ConfToken aConfToken)
        {
            // Returns true when token holds a usable access token. On false, errorMsg holds a
            // translated message, and on most false paths token is emptied.
            bool bRet = true;
            // The connection opened here is closed in the finally block on every path, including
            // the early returns.
            DataManager DM = new DataManager(ConfGeneral.GetConf().Database_ConnectString_SourceName);
            var aTranslator = new Translator();

            try
            {
                //Get the Office config
                ICurrent current = (ICurrent)ServiceProvider.Provider.GetService(typeof(ICurrent));
                var Tenant = Config.AppSettings[ConfGeneral.GetConf().Office_Api_TenantID].Value;
                var ClientID = Config.AppSettings[ConfGeneral.GetConf().Office_ClientID].Value;
                var ClientSecret = Config.AppSettings[ConfGeneral.GetConf().Office_ClientSecret].Value;
                // The refresh request reuses the consent flow's redirect URI, the saved custom one
                // when present.
                string customredirectionURI = Config.AppSettings.Contains(ConfGeneral.GetConf().Office_RedirectionURI) ? Config.AppSettings[ConfGeneral.GetConf().Office_RedirectionURI].Value : Empty;

                // Use the device account
                if (Util.IsBlank(userId))
                {
                    // A blank user id means the current user.
                    userId = aConfToken.UserSecurity.UserId;
                }

                // Compare the 2
                // Only administrator can get the token for other users
                if (userId.ToString() == aConfToken.UserSecurity.UserId || aConfToken.UserSecurity.RoleId == ConfGeneral.GetConf().Office_Role_Admin)
                {
                    // Reached only when the id is the caller's own or the caller's role equals the
                    // configured admin role; each single quote is doubled before the id and the
                    // token type are formatted into the query text.
                    string safeUserId = userId.ToString().Replace("'", "''");
                    string safeTokenType = tokenType?.Replace("'", "''");

                    // Read Latest token from Database
                    token = DM.GetValue(string.Format(ConfGeneral.GetConf().Office_BuildToken_Query, safeUserId, safeTokenType), null).ToString();
                    // Read expiry token from Database
                    var expire = (DateTime)DM.GetValue(string.Format(ConfGeneral.GetConf().Office_GetToken_Query_CheckExpiry, safeUserId, safeTokenType), null);

                    // Read Refresh token from Database
                    var refreshtoken = DM.GetValue(string.Format(ConfGeneral.GetConf().Office_GetToken_Query, safeUserId, safeTokenType), null);
                    // Both the access token and the refresh token must be present; otherwise the
                    // result is false with the not-exists message.
                    if (!Util.IsBlank(token) && !Util.IsBlank(refreshtoken))
                    {
                        // Search the latest access token from latest refresh token
                        if (DateTime.Compare(expire, DateTime.Now) < 0)
                        {
                            var tokenUrl = ConfGeneral.GetConf().Office_Refresh_Token_Url;
                            // An app setting can override the refresh URL, with the owner keyword
                            // replaced by the tenant.
                            if (!Util.IsBlank(Config.AppSettings[ConfGeneral.GetConf().Office_RefreshTokenUrlConfName].Value))
                            {
                                tokenUrl = Config.AppSettings[ConfGeneral.GetConf().Office_RefreshTokenUrlConfName].Value.Replace(ConfGeneral.GetConf().Office_Owner_Keyword, Tenant);
                            }

                            var clientToken = new RestClient(tokenUrl);
                            var requestToken = new RestRequest(Empty, Method.POST);
                            requestToken.AddHeader(ConfGeneral.GetConf().RestSharp_ParameterNameContentType, ConfGeneral.GetConf().Office_Api_ContentType_UrlEncoded);

                            // MS Office
                            requestToken.AddParameter(ConfGeneral.GetConf().Office_Api_ParamClientId, ClientID);
                            // The scope follows the token type; other token types send no scope.
                            if (tokenType == ConfGeneral.GetConf().eToken_Office_Contacts)
                            {
                                requestToken.AddParameter(ConfGeneral.GetConf().Office_Api_ParamScope, ConfGeneral.GetConf().Office_Api_ParamScopeUserContact);
                            }
                            else if (tokenType == ConfGeneral.GetConf().eToken_Office_Calendar)
                            {
                                requestToken.AddParameter(ConfGeneral.GetConf().Office_Api_ParamScope, ConfGeneral.GetConf().Office_Api_ParamScopeUserCalendars);
                            }
                            requestToken.AddParameter(ConfGeneral.GetConf().Office_Api_ParamRefreshToken, refreshtoken.ToString());
                            requestToken.AddParameter(ConfGeneral.GetConf().RestSharp_ParameterNameRedirect_uri, !Util.IsBlank(customredirectionURI)
                                                                                                                ? customredirectionURI
                                                                                                                : GlobalVars.GetPath() + ConfGeneral.GetConf().Office_RedirectReturn);
                            // The grant type is the configured refresh-token parameter name, the
                            // same value used as the field name two lines above.
                            requestToken.AddParameter(ConfGeneral.GetConf().Office_Api_ParamGrantType, ConfGeneral.GetConf().Office_Api_ParamRefreshToken);
                            requestToken.AddParameter(ConfGeneral.GetConf().Office_Api_ParamClientSecret, ClientSecret);

                            // The response status is not checked; the body alone decides success,
                            // through the access-token key looked up below.
                            var responseToken = clientToken.ExecuteAsync(requestToken).Result;

                            var contentToken = responseToken.Content;

                            // Parse the response and save to database
                            var myDeserializedClass = Newtonsoft.Json.JsonConvert.DeserializeObject<Dictionary<string, dynamic>>(contentToken);

                            // Check then save the Access token
                            if (myDeserializedClass.ContainsKey(ConfGeneral.GetConf().Office_Api_ParamAccessToken))
                            {
                                // The new access token is returned at once; the refresh token from
                                // the same response is saved with it, and a missing refresh-token
                                // key throws into the catch.
                                token = myDeserializedClass[ConfGeneral.GetConf().Office_Api_ParamAccessToken].ToString();
                                BaseCollection parameters = new BaseCollection();
                                (parameters).Add(ConfGeneral.GetConf().Database_SaveToken_UseriId, userId);
                                (parameters).Add(ConfGeneral.GetConf().Database_SaveToken_Type, tokenType);
                                (parameters).Add(ConfGeneral.GetConf().Database_SaveToken_Access, myDeserializedClass[ConfGeneral.GetConf().Office_Api_ParamAccessToken].ToString());
                                (parameters).Add(ConfGeneral.GetConf().Database_SaveToken_Refresh, myDeserializedClass[ConfGeneral.GetConf().Office_Api_ParamRefreshToken].ToString());
                                // The token-type column takes a value per token type; other types
                                // add no such parameter.
                                if (tokenType == ConfGeneral.GetConf().eToken_Office_Contacts)
                                {
                                    (parameters).Add(ConfGeneral.GetConf().Database_SaveToken_Token_Type, ConfGeneral.GetConf().Office_Token_Type_Contacts);
                                }
                                else if (tokenType == ConfGeneral.GetConf().eToken_Office_Calendar)
                                {
                                    (parameters).Add(ConfGeneral.GetConf().Database_SaveToken_Token_Type, ConfGeneral.GetConf().Office_Api_ParamScopeUserCalendars);
                                }
                                (parameters).Add(ConfGeneral.GetConf().Database_SaveToken_Expire, DateTime.Now.AddSeconds(Convert.ToDouble(myDeserializedClass[ConfGeneral.GetConf().Office_Api_ParamExpiresIn])));
                                (parameters).Add(ConfGeneral.GetConf().Database_SaveToken_Iddtoken, DBNull.Value);
                                // The new expiry is now plus the expires-in seconds from the
                                // response, so 3600 gives one hour from now. If the save reports
                                // failure, the result is false while token already holds the new
                                // value.
                                if (!DM.ExecuteStored(ConfGeneral.GetConf().Office_SP_SaveToken, parameters))
                                {
                                    errorMsg = aTranslator.Translate(ConfGeneral.Customization_Tbl_Token_Save_Failure, Localization.eTranslation_Areas.Custom);

                                    return false;
                                }
                            }
                            else
                            {
                                // A refresh response without an access token counts as a missing
                                // refresh token, and token is emptied.
                                errorMsg = aTranslator.Translate(ConfGeneral.Customization_Tbl_Refresh_Token_Not_Found, Localization.eTranslation_Areas.Custom);

                                token = Empty;
                                return false;
                            }
                        }
                    }
                    else
                    {
                        errorMsg = aTranslator.Translate(ConfGeneral.Customization_Tbl_Token_Not_Exists, Localization.eTranslation_Areas.Custom);

                        token = Empty;
                        return false;
                    }
                }
                else
                {
                    // Any other caller asking for another user's token is refused.
                    errorMsg = aTranslator.Translate(ConfGeneral.Customization_Tbl_Unauthorized_Operation, Localization.eTranslation_Areas.Custom);

                    token = Empty;
                    return false;
                }

                // Reached with either the stored token or the freshly saved one.
                return bRet;
            }
            catch (Exception)
            {
                // Any exception gives the generic token error message and false; token is not
                // emptied here and may hold a value read before the exception.
                errorMsg = aTranslator.Translate(ConfGeneral.Customization_Tbl_Token_Error, Localization.eTranslation_Areas.Custom);

                bRet = false;
            }
            finally
            {
                // DM is closed on every path, including the early returns above.
                DM?.Close();
            }

            return bRet;
        }

        /// <summary>
        /// SaveSetting
        /// </summary>
        /// <param name="settingName"></param>
        /// <param name="settingValue"></param>
        /// <param name="settingType"></param>
        /// <param name="settingGroup"></param>
        /// <param name="settingDescrip"></param>
        /// <returns></returns>
        private static bool SaveSetting(string settingName, string settingValue, string settingType, string settingGroup, string settingDescrip)
        {
            // The connection is closed in the finally block whether the call succeeds or throws.
            DataManager DM = new DataManager(ConfGeneral.GetConf().Database_ConnectString_SourceName);
            try
            {
                BaseCollection iDBPS = new BaseCollection();
                (iDBPS).Add(ConfGeneral.GetConf().Database_SaveSetting_Name, settingName);
                (iDBPS).Add(ConfGeneral.GetConf().Database_SaveSetting_Value, settingValue);
                (iDBPS).Add(ConfGeneral.GetConf().Database_SaveSetting_Type, settingType);
                (iDBPS).Add(ConfGeneral.GetConf().Database_SaveSetting_Group, settingGroup);
                (iDBPS).Add(ConfGeneral.GetConf().Database_SaveSetting_Descrip, settingDescrip);
                // The stored procedure's returned flag is not used, so the result is true whenever
                // no exception is thrown.
                DM.ExecuteStored(ConfGeneral.GetConf().Office_SP_SaveSetting, iDBPS);
                return true;
            }
            catch (Exception)
            {
                // An exception gives false, which the caller in GetConsent only writes to the
                // event log.
                return false;
            }
            finally
            {
                DM.Close();
            }
        }
    }
}
