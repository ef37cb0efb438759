/*
 * Gathers the texts of the Office 365 integration: Graph request addresses, setting names, token
 * table queries, stored procedure and parameter names, OAuth field names and messages. Instance
 * members are reached through the one shared instance that GetConf returns, and the class keeps no
 * state of its own. Properties built on Setting read the application settings again on each
 * access, so a changed setting is seen at the next read, and a blank one falls back to the default
 * given.
 */
namespace OBRIVIA.Utilities.General
{
    public static class ConstantFields
    {
        public const string Empty = "";
    }

    /// <summary>
    /// The names, texts and addresses of the Office 365 (Microsoft Graph) integration. The service's
    /// addresses come from the settings OfficeGraphUrl and OfficeTokenUrl / OfficeLoginUrl (where
    /// {tenant} stands for the tenant), else Microsoft's own.
    /// </summary>
    public class ConfGeneral
    {
        static readonly ConfGeneral conf = new ConfGeneral();
        /// <summary>
        /// Every call returns the same instance held in conf.
        /// </summary>
        public static ConfGeneral GetConf() => conf;

        /// <summary>
        /// These messages are const, so unlike the properties below they are reached through the
        /// class name, not through the instance.
        /// </summary>
        public const string Office_Url_Already_Exists = "The redirection URI is already registered";
        public const string Customization_Tbl_Refresh_Token_Not_Found = "The refresh token was not found";
        public const string Customization_Tbl_Token_Error = "The token could not be read";
        public const string Customization_Tbl_Token_Not_Exists = "There is no token for this user";
        public const string Customization_Tbl_Token_Save_Failure = "The token could not be saved";
        public const string Customization_Tbl_Unauthorized_Operation = "Only an administrator may use another user's token";

        /// <summary>
        /// Returns the setting's value, or unset when that value is null, DBNull or white space
        /// (Util.IsBlank); nothing is cached, so each call reads the settings again.
        /// </summary>
        static string Setting(string name, string unset)
        {
            var value = Config.AppSettings[name].Value;
            return Util.IsBlank(value) ? unset : value;
        }

        /// <summary>
        /// Base of the Graph addresses that follow; with OfficeGraphUrl unset it is the default
        /// shown, to which each address appends its own path, such as /$batch.
        /// </summary>
        string Graph => Setting("OfficeGraphUrl", "https://graph.microsoft.com/v1.0");
        public string Office_Api_Batch_User_Url => Graph + "/$batch";
        public string Office_Api_Contact_Count_String => Graph + "/me/contacts?$count=true&$top=1";
        /// <summary>
        /// Composite format strings for string.Format: {0} fills $top and {1} fills $skip, so the
        /// arguments 50 and 100 give a contacts path ending in ?$top=50&amp;$skip=100.
        /// </summary>
        public string Office_Api_Contact_User_String => Graph + "/me/contacts?$top={0}";
        public string Office_Api_Contact_User_String_WithSkip => Graph + "/me/contacts?$top={0}&$skip={1}";
        public string Office_Api_Calendar_User_String => Graph + "/me/events";
        public string Office_Api_AppUrlFormat => Graph + "/applications/{0}";
        /// <summary>
        /// Read straight from OfficeAppObjectId, without Setting's fallback, so a blank value comes
        /// back as it is.
        /// </summary>
        public string Office_Api_AppEndPoint => Config.AppSettings["OfficeAppObjectId"].Value;
        /// <summary>
        /// Reads the setting named by Office_RefreshTokenUrlConfName, else
        /// Office_Refresh_Token_Url, and turns {tenant} into {0}. A setting with {tenant} in its
        /// path thus becomes a format string that takes the tenant id, while the default has no
        /// {tenant}, passes string.Format unchanged and keeps common.
        /// </summary>
        public string Office_Api_AuthTokenUrlFormat => Setting(Office_RefreshTokenUrlConfName, Office_Refresh_Token_Url).Replace(Office_Owner_Keyword, "{0}");
        public string Office_Login_Url => "https://login.microsoftonline.com/common/oauth2/v2.0/authorize";
        public string Office_Refresh_Token_Url => "https://login.microsoftonline.com/common/oauth2/v2.0/token";
        public string Office_Login_UrlConfName => "OfficeLoginUrl";
        public string Office_RefreshTokenUrlConfName => "OfficeTokenUrl";
        public string Office_Owner_Keyword => "{tenant}";

        /// <summary>
        /// These return the names of settings, not the settings' values.
        /// </summary>
        public string Office_Api_TenantID => "OfficeTenantId";
        public string Office_ClientID => "OfficeClientId";
        public string Office_ClientSecret => "OfficeClientSecret";
        public string Office_RedirectionURI => "OfficeRedirectionURI";
        public string Office_RedirectionURI_Type => "string";
        public string Office_RedirectionURI_Group => "Office";
        public string Office_RedirectionURI_Description => "Office 365 redirection URI";
        public string Office_RedirectReturn => "OfficeReturn.aspx";
        public string Office_EventLog_Source => "EventLogSource";
        public string Office_Msg_RedirectionURI_Save_Failure => "The Office redirection URI could not be saved";

        /// <summary>
        /// The prefix that begins both token names below.
        /// </summary>
        public string eToken_Office => "office-";
        public string eToken_Office_Contacts => "office-contacts";
        public string eToken_Office_Calendar => "office-calendar";
        public string Office_Service_Contacts => "contacts";
        public string Office_Service_Calendars => "calendar";
        public int Office_Role_Admin => 1;

        public string Database_ConnectString_SourceName => "ConfConnectionString";
        /// <summary>
        /// Composite format strings: {0} takes the user's Id and {1} the token type, both inside
        /// quotes. The first query prepends 'Bearer ', so the value it reads is already in the form
        /// of an Authorization header value (Office_Api_Header_Authorization).
        /// </summary>
        public string Office_BuildToken_Query => "select 'Bearer ' + AccessToken from AspNetUsers_Tokens where Id = '{0}' and TokenType = '{1}'";
        public string Office_GetToken_Query_CheckExpiry => "select ExpiryDate from AspNetUsers_Tokens where Id = '{0}' and TokenType = '{1}'";
        public string Office_GetToken_Query => "select RefreshToken from AspNetUsers_Tokens where Id = '{0}' and TokenType = '{1}'";
        /// <summary>
        /// The stored procedure that saves a token, followed by the names of its parameters.
        /// </summary>
        public string Office_SP_SaveToken => "AspNetUsers_SaveToken";
        public string Database_SaveToken_UseriId => "@Id";
        public string Database_SaveToken_Type => "@TokenType";
        public string Database_SaveToken_Access => "@AccessToken";
        public string Database_SaveToken_Refresh => "@RefreshToken";
        public string Database_SaveToken_Token_Type => "@Scope";
        public string Database_SaveToken_Expire => "@ExpiryDate";
        public string Database_SaveToken_Iddtoken => "@IdToken";
        /// <summary>
        /// The contacts token type is the contacts scope text itself, so TokenType holds that
        /// scope.
        /// </summary>
        public string Office_Token_Type_Contacts => Office_Api_ParamScopeUserContact;
        public string Office_SP_SaveSetting => "SaveSetting";
        public string Database_SaveSetting_Name => "@SettingName";
        public string Database_SaveSetting_Value => "@SettingValue";
        public string Database_SaveSetting_Type => "@SettingType";
        public string Database_SaveSetting_Group => "@SettingGroup";
        public string Database_SaveSetting_Descrip => "@Description";

        public string Office_Api_Header_Authorization => "Authorization";
        public string RestSharp_ParameterNameContentType => "Content-Type";
        public string RestSharp_ParameterNameRedirect_uri => "redirect_uri";
        public string Office_Api_Url_Under_Line_Replace => "ContentType";
        public string Office_Api_ContentType_Json => "application/json";
        public string Office_Api_ContentType_UrlEncoded => "application/x-www-form-urlencoded";
        public string Office_Api_Method_Post => "POST";
        public string Office_Api_Method_Patch => "PATCH";
        public string Office_Api_Contact_Batch_User_Path_Delete_Method => "DELETE";
        public string Office_Api_Contact_Batch_User_Path_Request => "/me/contacts";
        public string Office_Api_Contact_Batch_User_Path_Request_Spec_User => "/me/contacts/{0}";
        public string Office_Api_Event_Batch_User_Path_Request => "/me/events";
        public string Office_Api_Event_Batch_User_Path_Request_Spec_User => "/me/events/{0}";

        /// <summary>
        /// Form field names of the OAuth 2.0 token and login requests, together with the fixed
        /// values some of them take.
        /// </summary>
        public string Office_Api_ParamClientId => "client_id";
        public string Office_Api_ParamClientSecret => "client_secret";
        public string Office_Api_ParamScope => "scope";
        public string Office_Api_ParamScopeDefaultData => "https://graph.microsoft.com/.default";
        /// <summary>
        /// offline_access in these scopes asks for a refresh token in addition to the access token.
        /// </summary>
        public string Office_Api_ParamScopeUserContact => "offline_access https://graph.microsoft.com/Contacts.ReadWrite";
        public string Office_Api_ParamScopeUserCalendars => "offline_access https://graph.microsoft.com/Calendars.ReadWrite";
        public string Office_Api_ParamGrantType => "grant_type";
        public string Office_Api_ParamGrantTypeClients => "client_credentials";
        public string Office_Api_ParamRefreshToken => "refresh_token";
        public string Office_Api_ParamAccessToken => "access_token";
        public string Office_Api_ParamExpiresIn => "expires_in";
        public string Office_Api_ParamResponse_Type => "response_type";
        public string Office_Api_ParamReponseType_Code => "code";
        public string Office_Api_ParamResponse_Mode => "response_mode";
        public string Office_Api_ParamResponseModeValue => "query";
        public string Office_Api_ParamState => "state";
        public string Office_Api_StateSeparator => "|";
        public string Office_Api_ResponseParamCount => "@odata.count";
        public string Office_Api_ResponseParamWeb => "web";
        public string Office_Api_ResponseParamRedirectUris => "redirectUris";
        /// <summary>
        /// Prefix and suffix wrap a JSON array into the web.redirectUris body: prefix + ["x"] +
        /// suffix gives {"web":{"redirectUris":["x"]}}.
        /// </summary>
        public string Office_Api_RedirectUrisJsonPrefix => "{\"web\":{\"redirectUris\":";
        public string Office_Api_RedirectUrisJsonSuffix => "}}";
        public string Office_Return_Error => "error";
        public string Office_Return_Message => "message";
        public string Office_Error_Status_Unknown => "Unknown error";

        public string Google_ContactToProceed => "ContactToProceed";
        public string Google_ErrorContactList => "The contact list is empty";
        public string Office_ErrorContactList => "The contact list is empty";
        public string Office_ErrorEventList => "The event list is empty";
        public string Office_Contact_Request => "Request";
        public string Office_Api_Data_Json_Settings => "JsonSettings";
        public string Office_Api_Data_Event_Json_Settings => "EventJsonSettings";
        public string Office_Api_Data_Request_Contact_Body => "RequestBody";
        public string Office_Api_Data_Request_Contact_Body_Serialized => "RequestBodySerialized";
        public string Office_Api_Empty_Json => "{}";
        public string Office_Api_Msg_Request_Contact_Is_Empty => "The batch request is empty";
        /// <summary>
        /// Each prefix ends with an opening parenthesis, and Office_ReturnJSScriptWhenNoData's );
        /// closes the call, so prefix + data + ); forms a complete script call such as
        /// obrivia.crm.showOfficeContacts([...]);.
        /// </summary>
        public string Office_ReturnJSScriptWhenHasData => "obrivia.crm.showOfficeContacts(";
        public string Office_ReturnJSScriptCalendarWhenHasData => "obrivia.crm.showOfficeEvents(";
        public string Office_ReturnJSScriptWhenNoData => ");";
    }
}
