/*
 * Wraps calls to the Sendinblue v3 REST service as static methods for contacts, lists, contact
 * attributes, senders, SMTP templates, transactional email and email campaigns. Every public call
 * follows the same path. It first asks CheckApiKey for the configured key, then builds a list of
 * HeaderApi entries and a list of ParamApi entries, and hands both to APIActions. APIActions turns
 * them into one RestSharp request and blocks until the response arrives. The raw RestResponse goes
 * back through a ref parameter, while the shared ProcessManager.ProcessHelper carries Success and
 * LastException. No state survives between calls: each method rebuilds its key, headers,
 * parameters and client from scratch.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using RestSharp;
using System;
using System.Collections.Generic;
using System.Web;
using System.Linq;
using OBRIVIA.Objects;
using OBRIVIA.Processing;
using OBRIVIA.Exceptions;
using OBRIVIA.Utilities.General;
using OBRIVIA;
using OBRIVIA.Localization;
using OBRIVIA.Security;
using System.Net.Http;

namespace OBRIVIA
{
    public class SendinBlue
    {
        #region Helpers


        /// <summary>
        /// Name/value pair that APIActions copies unchanged into a request header. Headers are
        /// added in the order they appear in the list, so the lists built below always send Accept
        /// first and api-key last.
        /// </summary>
        public class HeaderApi
        {
            private string _name;
            private string _value;

            public string Name { get { return _name; } set { _name = value; } }
            public string Value { get { return _value; } set { _value = value; } }
        }

        /// <summary>
        /// One request part for APIActions. Name does double duty. The names "application/json" and
        /// "fileBody" send the entry as the request body, from Value or ValueBytes respectively.
        /// Any other name makes it an ordinary named parameter whose text is Value.
        /// </summary>
        public class ParamApi
        {
            private string _name;
            private string _value;
            /// <summary>
            /// Raw body bytes, read by APIActions only when Name is "fileBody". For every other
            /// name this field is ignored and Value is used instead.
            /// </summary>
            private Byte[] _bytes;

            public string Name { get { return _name; } set { _name = value; } }
            public string Value { get { return _value; } set { _value = value; } }
            public Byte[] ValueBytes { get { return _bytes; } set { _bytes = value; } }
        }

        #endregion

        /// <param name="Entity">Entity Object of each model</param>
        /// <param name="Ret">Process helper with information about possible errors</param>
        public static bool HelpDemo(EntityObject Entity, ref ProcessManager.ProcessHelper Ret)
        {
            // Starts null so that, if GetEmailCampaigns fails before assigning it, the blank check
            // below skips building JSCode rather than reading a missing response.
            RestResponse response = null;

            try
            {
                // Passed to GetEmailCampaigns, which turns each property into a query parameter.
                // The value is sent as the text shown.
                JObject parameters = new JObject() { { "folder_id", "359487" } };

                // Returns true once the request was made without throwing, whatever HTTP status
                // came back. The service reply is then in response.
                if (SendinBlue.GetEmailCampaigns(ref Ret, ref response, parameters)) //Helper demo get campaigns
                {
                    if (!Util.IsBlank(response))
                    {
                        // response.Content is a string, so SerializeObject quotes and escapes it
                        // instead of nesting it as an object. A body of {"count":0} becomes
                        // {"response":"{\"count\":0}"}, and a consumer of JSCode must parse the
                        // inner string a second time.
                        Ret.JSCode = "{\"response\":" + JsonConvert.SerializeObject(response.Content) + "}";
                    }
                }
                else
                {
                    // GetEmailCampaigns has already stored its failure in Ret.LastException.
                    // Either that is a LocalizedException from the key check or the caught
                    // exception, so only the flag and return value are set here.
                    Ret.Success = false;
                    Ret.LastException = Ret.LastException;
                    return false;
                }

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                // Reached only by exceptions thrown here, mainly while building JSCode.
                // GetEmailCampaigns catches its own exceptions and reports them through Ret.
                Ret.LastException = ex;
                return false;
            }
        }


        #region SendinBlue.ContactsApi 


        /// <summary>
        /// Returns all the contacts of user as per the limit
        /// </summary>
        public static bool GetContacts(ref ProcessManager.ProcessHelper Ret, ref RestResponse response, JObject options)
        {
            // Stays empty unless CheckApiKey succeeds. It then holds the value sent in the api-key
            // header.
            string sbApiKey = string.Empty;
            // Receives a translated message from CheckApiKey when the key check fails. That
            // message becomes the text of the LocalizedException stored in Ret.
            string errorMsg = Constants.strEmpty;
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> Params = new List<ParamApi>();

            try
            {
                // CheckApiKey never touches Ret itself, so this branch must turn its false result
                // into Ret fields. When it fails, no request is made and response keeps whatever
                // the caller passed in.
                if (SendinBlue.CheckApiKey(ref sbApiKey, ref errorMsg, ref Ret))
                {
                    //Set all the headers of the API
                    header = new HeaderApi() { Name = "Accept", Value = "application/json" };
                    headers.Add(header);
                    // The key from CheckApiKey is the only credential these requests carry. It
                    // goes out as a plain header on every call in this class.
                    header = new HeaderApi() { Name = "api-key", Value = sbApiKey };
                    headers.Add(header);

                    //Set query params
                    foreach (KeyValuePair<string,JToken> param in options)
                    {
                        // Each top-level property of options becomes one named parameter.
                        // JToken.ToString gives the bare value for scalars, so
                        // {"limit":10,"offset":5} yields limit=10 and offset=5. A nested object or
                        // array would be sent as its indented JSON text. A null options makes the
                        // foreach throw, which the catch records as the failure.
                        ParamApi query_param = new ParamApi() { Name = param.Key, Value = param.Value.ToString() };
                        Params.Add(query_param);
                    }

                    // No method is passed, so APIActions issues a GET and the named parameters
                    // travel as query-string values.
                    response = SendinBlue.APIActions(@"https://api.sendinblue.com/v3/contacts", headers, Params);
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, Exceptions.LocalizedException.SeverityTypes.Error);
                    return false;
                }

                // True means the key was available and a response came back without an exception.
                // The HTTP status and body are only in response, and the caller must inspect them
                // to know whether the service accepted the request.
                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                // Catches anything thrown while building or sending the request, including an
                // exception surfaced by the blocking wait inside APIActions. In that case response
                // keeps its previous value.
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        /// <summary>
        /// Create or Updates an Existing Contact
        /// </summary>
        public static bool CreateOrUpdateContact(ref ProcessManager.ProcessHelper Ret, ref RestResponse response, SendinBlueResourcesTypes.SBContact nContact)
        {
            string sbApiKey = string.Empty;
            string errorMsg = Constants.strEmpty;
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> Params = new List<ParamApi>();
            ParamApi query_param;
            // NullValueHandling.Ignore leaves every null property of the contact out of the JSON.
            // Fields the caller never set are therefore absent from the request rather than sent
            // as null.
            JsonSerializerSettings jsonSettings = new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore };

            try
            {
                if (SendinBlue.CheckApiKey(ref sbApiKey, ref errorMsg, ref Ret))
                {
                    //Set all the headers of the API
                    header = new HeaderApi() { Name = "Accept", Value = "application/json" };
                    headers.Add(header);
                    // Declares the body as JSON. APIActions additionally uses the body parameter's
                    // name as its content type, so both agree on application/json.
                    header = new HeaderApi() { Name = "content-type", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "api-key", Value = sbApiKey };
                    headers.Add(header);

                    //Serialize new contact
                    string sendContact = JsonConvert.SerializeObject(nContact, jsonSettings);

                    //Set query params
                    query_param = new ParamApi() { Name = "application/json", Value = sendContact.ToString() };
                    // The name "application/json" is the marker APIActions looks for. It sends
                    // Value as the raw request body instead of as a query or form field, and the
                    // serialized JSON is not altered on the way.
                    Params.Add(query_param);

                    // POST to the contacts collection with the serialized contact as body. Whether
                    // this creates or updates is decided by the service from the contact data, not
                    // by any branch here.
                    response = SendinBlue.APIActions(@"https://api.sendinblue.com/v3/contacts", headers, Params, "POST");
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, Exceptions.LocalizedException.SeverityTypes.Error);
                    return false;
                }

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        /// <summary>
        /// Delete a contact.
        /// </summary>
        public static bool DeleteContact(ref ProcessManager.ProcessHelper Ret, ref RestResponse response, string contactEmail = null, string contactId = null)
        {
            string sbApiKey = string.Empty;
            string errorMsg = Constants.strEmpty;
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> Params = new List<ParamApi>();

            try
            {
                if (SendinBlue.CheckApiKey(ref sbApiKey, ref errorMsg, ref Ret))
                {
                    //Check if email isnt blank
                    string identifier = Constants.strEmpty;

                    // Email takes precedence over id. When both are supplied only the email is
                    // used, and contactId is read only when contactEmail is blank.
                    if (Util.IsBlank(contactEmail))
                    {
                        identifier = contactId; //Grab ID
                    }
                    else
                    {
                        identifier = HttpUtility.UrlEncode(contactEmail);
                    }

                    //Check if blank
                    if (Util.IsBlank(identifier))
                    {
                        // Thrown inside the try, so it never reaches the caller directly. The
                        // catch below stores it in Ret.LastException, sets Success to false and
                        // returns false before any request is sent.
                        throw new ArgumentException("Contact identifier required: either email or id");
                    }

                    //Set all the headers of the API
                    header = new HeaderApi() { Name = "Accept", Value = "application/json" };
                    // A DELETE carries no body, so only Accept and the key are sent. Params stays
                    // empty.
                    headers.Add(header);
                    header = new HeaderApi() { Name = "api-key", Value = sbApiKey };
                    headers.Add(header);

                    //Execute API with identifier
                    response = SendinBlue.APIActions(string.Format(@"https://api.sendinblue.com/v3/contacts/{0}", identifier), headers, Params, "DELETE");
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, Exceptions.LocalizedException.SeverityTypes.Error);
                    return false;
                }

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        #endregion

        #region SendinBlue.ContactsFoldersApi

        /// <summary>
        /// Returns the list of folders that have been created in your account.
        /// </summary>
        public static bool GetTemplates(ref ProcessManager.ProcessHelper Ret, ref RestResponse response, JObject options)
        {
            string sbApiKey = string.Empty;
            string errorMsg = Constants.strEmpty;
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> Params = new List<ParamApi>();

            try
            {
                // Same key check and failure handling as the contact calls. A false result here
                // means no request and a LocalizedException in Ret.
                if (SendinBlue.CheckApiKey(ref sbApiKey, ref errorMsg, ref Ret))
                {
                    //Set all the headers of the API
                    header = new HeaderApi() { Name = "Accept", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "api-key", Value = sbApiKey };
                    headers.Add(header);

                    //Set query params
                    foreach (KeyValuePair<string, JToken> param in options)
                    {
                        // Each property of options becomes one query parameter, with scalars sent
                        // as bare text. For example {"limit":50} gives limit=50.
                        ParamApi query_param = new ParamApi() { Name = param.Key, Value = param.Value.ToString() };
                        Params.Add(query_param);
                    }

                    // GET on the SMTP templates collection. Despite the region label, this
                    // endpoint lists templates, not folders, and the reply is left unparsed in
                    // response.
                    response = SendinBlue.APIActions(@"https://api.sendinblue.com/v3/smtp/templates", headers, Params);
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, Exceptions.LocalizedException.SeverityTypes.Error);
                    return false;
                }

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        #endregion

        #region SendinBlue.ContactsListsApi

        /// <summary>
        /// Returns all the lists, 10 lists/row (per page) by default
        /// </summary>
        public static bool GetLists(ref ProcessManager.ProcessHelper Ret, ref RestResponse response, JObject options, int? folderId = null)
        {
            string sbApiKey = string.Empty;
            string errorMsg = Constants.strEmpty;
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> Params = new List<ParamApi>();

            try
            {
                if (SendinBlue.CheckApiKey(ref sbApiKey, ref errorMsg, ref Ret))
                {
                    //Set all the headers of the API
                    header = new HeaderApi() { Name = "Accept", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "api-key", Value = sbApiKey };
                    headers.Add(header);

                    //Set query params
                    foreach (KeyValuePair<string, JToken> param in options)
                    {
                        // Query parameters are built the same way for both endpoints below. For
                        // example {"limit":10,"offset":20} pages the listing by those values
                        // whichever path is chosen.
                        ParamApi query_param = new ParamApi() { Name = param.Key, Value = param.Value.ToString() };
                        Params.Add(query_param);
                    }

                    // Always replaced by one of the two branches below. The empty starting value
                    // never reaches APIActions.
                    string endpoint = Constants.strEmpty;
                    // The nullable folderId selects the endpoint. When Util.IsBlank does not treat
                    // it as blank, the lists of that folder are requested; otherwise all lists of
                    // the account are requested.
                    if (!Util.IsBlank(folderId))
                    {
                        // Folder-scoped path with the folder id formatted as a decimal integer.
                        // For example, folderId 7 puts 7 in the path segment after folders.
                        endpoint = string.Format(@"https://api.sendinblue.com/v3/contacts/folders/{0}/lists?", folderId);
                    }
                    else
                    {
                         endpoint = @"https://api.sendinblue.com/v3/contacts/lists";
                    }

                    response = SendinBlue.APIActions(endpoint, headers, Params);
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, Exceptions.LocalizedException.SeverityTypes.Error);
                    return false;
                }

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        /// <summary>
        /// Create a list in a folder
        /// </summary>
        public static bool CreateList(ref ProcessManager.ProcessHelper Ret, ref RestResponse response, string listName, int folderId)
        {
            string sbApiKey = string.Empty;
            string errorMsg = Constants.strEmpty;
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> Params = new List<ParamApi>();

            try
            {
                if (SendinBlue.CheckApiKey(ref sbApiKey, ref errorMsg, ref Ret))
                {
                    //Create custom object
                    JObject list_options = new JObject() { { "name", listName }, { "folderId", folderId } };

                    //Set all the headers of the API
                    header = new HeaderApi() { Name = "Accept", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "content-type", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "api-key", Value = sbApiKey };
                    headers.Add(header);

                    //Set query params
                    ParamApi query_param = new ParamApi() { Name = "application/json", Value = list_options.ToString() };
                    // The JObject text becomes the body. For example, name "News" and folderId 3
                    // give an indented {"name": "News", "folderId": 3}.
                    Params.Add(query_param);

                    // POST to the lists collection. The id of the new list comes back only inside
                    // response, and this method does not read it.
                    response = SendinBlue.APIActions(@"https://api.sendinblue.com/v3/contacts/lists", headers, Params, "POST");
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, Exceptions.LocalizedException.SeverityTypes.Error);
                    return false;
                }

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        /// <summary>
        /// Update a list
        /// </summary>
        public static bool UpdateList(ref ProcessManager.ProcessHelper Ret, ref RestResponse response, int listId, string newListName, int newFolderId)
        {
            string sbApiKey = string.Empty;
            string errorMsg = Constants.strEmpty;
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> Params = new List<ParamApi>();

            try
            {
                if (SendinBlue.CheckApiKey(ref sbApiKey, ref errorMsg, ref Ret))
                {
                    //Create custom object
                    JObject list_options = new JObject() { { "name", newListName }, { "folderId", newFolderId } };

                    //Set all the headers of the API
                    header = new HeaderApi() { Name = "Accept", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "content-type", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "api-key", Value = sbApiKey };
                    headers.Add(header);

                    //Set query params
                    ParamApi query_param = new ParamApi() { Name = "application/json", Value = list_options.ToString() };
                    Params.Add(query_param);

                    // PUT to the list's own path. listId is formatted into the URL, while the new
                    // name and folder travel in the JSON body.
                    response = SendinBlue.APIActions(string.Format(@"https://api.sendinblue.com/v3/contacts/lists/{0}", listId), headers, Params, "PUT");
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, Exceptions.LocalizedException.SeverityTypes.Error);
                    return false;
                }

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        /// <summary>
        /// Delete a list
        /// </summary>
        public static bool DeleteList(ref ProcessManager.ProcessHelper Ret, ref RestResponse response, int listId)
        {
            string sbApiKey = string.Empty;
            string errorMsg = Constants.strEmpty;
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> Params = new List<ParamApi>();

            try
            {
                if (SendinBlue.CheckApiKey(ref sbApiKey, ref errorMsg, ref Ret))
                {
                    //Set all the headers of the API
                    header = new HeaderApi() { Name = "Accept", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "api-key", Value = sbApiKey };
                    headers.Add(header);

                    // DELETE on the list's path with no body. Params is empty, so APIActions adds
                    // no parameters at all.
                    response = SendinBlue.APIActions(string.Format(@"https://api.sendinblue.com/v3/contacts/lists/{0}", listId), headers, Params, "DELETE");
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, Exceptions.LocalizedException.SeverityTypes.Error);
                    return false;
                }

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        /// <summary>
        /// Add existing contacts to a list
        /// </summary>
        public static bool AddContactsToList(ref ProcessManager.ProcessHelper Ret, ref RestResponse response, int listId, SendinBlueResourcesTypes.SBContactIds IdsContacts = null, SendinBlueResourcesTypes.SBContactEmails emailsContacts = null)
        {
            string sbApiKey = string.Empty;
            string errorMsg = Constants.strEmpty;
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> Params = new List<ParamApi>();
            ParamApi query_param;
            JsonSerializerSettings jsonSettings = new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore };
            // Filled below from whichever identifier set is chosen. It stays empty only if an
            // exception is thrown first, in which case no request is sent.
            string sendContacts = Constants.strEmpty;

            try
            {
                if (SendinBlue.CheckApiKey(ref sbApiKey, ref errorMsg, ref Ret))
                {
                    //Check parameters
                    if (Util.IsBlank(IdsContacts) && Util.IsBlank(emailsContacts))
                    {
                        // Raised when neither ids nor emails are supplied. The catch turns it into
                        // Ret.LastException and a false return before any request is made.
                        throw new ArgumentException("Contact identifier required: either email or id");
                    }

                    //Create custom object
                    if (!Util.IsBlank(IdsContacts))
                    {
                        // Ids take precedence: if both sets are given, only the ids are serialized
                        // and the emails are ignored. Null properties are dropped by jsonSettings.
                        sendContacts = JsonConvert.SerializeObject(IdsContacts, jsonSettings);
                    }
                    else
                    {
                        sendContacts = JsonConvert.SerializeObject(emailsContacts, jsonSettings);
                    }

                    //Set all the headers of the API
                    header = new HeaderApi() { Name = "Accept", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "content-type", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "api-key", Value = sbApiKey };
                    headers.Add(header);

                    //Set query params
                    query_param = new ParamApi() { Name = "application/json", Value = sendContacts.ToString() };
                    Params.Add(query_param);

                    // POST to the list's add path with the chosen identifier set as JSON body.
                    // listId appears only in the URL.
                    response = SendinBlue.APIActions(string.Format(@"https://api.sendinblue.com/v3/contacts/lists/{0}/contacts/add", listId), headers, Params, "POST");
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, Exceptions.LocalizedException.SeverityTypes.Error);
                    return false;
                }

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        /// <summary>
        /// Delete contacts from a list
        /// </summary>
        public static bool DeleteContactsFromList(ref ProcessManager.ProcessHelper Ret, ref RestResponse response, int listId, SendinBlueResourcesTypes.SBContactIds IdsContacts = null, SendinBlueResourcesTypes.SBContactEmails emailsContacts = null, bool deleteAll = false)
        {
            string sbApiKey = string.Empty;
            string errorMsg = Constants.strEmpty;
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> Params = new List<ParamApi>();
            ParamApi query_param;
            JsonSerializerSettings jsonSettings = new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore };
            string sendContacts = Constants.strEmpty;

            try
            {
                if (SendinBlue.CheckApiKey(ref sbApiKey, ref errorMsg, ref Ret))
                {
                    // deleteAll bypasses the identifier checks entirely. The body is just {"all":
                    // true}, and any ids or emails passed alongside are ignored.
                    if (deleteAll)
                    {
                        sendContacts = new JObject() { { "all", true } }.ToString();
                    }
                    else
                    {
                        //Check parameters
                        if (Util.IsBlank(IdsContacts) && Util.IsBlank(emailsContacts))
                        {
                            // Only reached when deleteAll is false. Missing identifiers end up in
                            // Ret through the catch, with no request made.
                            throw new ArgumentException("Contact identifier required: either email or id");
                        }

                        //Create custom object
                        if (!Util.IsBlank(IdsContacts))
                        {
                            // As in AddContactsToList, ids win over emails when both are supplied.
                            sendContacts = JsonConvert.SerializeObject(IdsContacts, jsonSettings);
                        }
                        else
                        {
                            sendContacts = JsonConvert.SerializeObject(emailsContacts, jsonSettings);
                        }
                    }
                    

                    //Set all the headers of the API
                    header = new HeaderApi() { Name = "Accept", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "content-type", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "api-key", Value = sbApiKey };
                    headers.Add(header);

                    //Set query params
                    query_param = new ParamApi() { Name = "application/json", Value = sendContacts.ToString() };
                    Params.Add(query_param);

                    // POST to the list's remove path. The body comes from one of three sources:
                    // the all flag, the ids or the emails.
                    response = SendinBlue.APIActions(string.Format(@"https://api.sendinblue.com/v3/contacts/lists/{0}/contacts/remove", listId), headers, Params, "POST");
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, Exceptions.LocalizedException.SeverityTypes.Error);
                    return false;
                }

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        #endregion

        #region SendinBlue.ContactsAttributesApi

        /// <summary>
        /// Returns all the contact attributes available in your account. This is a very critical webservice as all the attributes here will be considered for all the email activities to be performed.
        /// </summary>
        public static bool GetContactAttributes(ref ProcessManager.ProcessHelper Ret, ref RestResponse response)
        {
            string sbApiKey = string.Empty;
            string errorMsg = Constants.strEmpty;
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> Params = new List<ParamApi>();

            try
            {
                if (SendinBlue.CheckApiKey(ref sbApiKey, ref errorMsg, ref Ret))
                {
                    //Set all the headers of the API
                    header = new HeaderApi() { Name = "Accept", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "api-key", Value = sbApiKey };
                    headers.Add(header);

                    // GET with no query parameters. The whole attribute set comes back unparsed in
                    // response.
                    response = SendinBlue.APIActions(@"https://api.sendinblue.com/v3/contacts/attributes", headers, Params);
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, Exceptions.LocalizedException.SeverityTypes.Error);
                    return false;
                }

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        /// <summary>
        /// Create a contact attribute in the given category.
        /// </summary>
        public static bool CreateContactAttribute(ref ProcessManager.ProcessHelper Ret, ref RestResponse response, string attributeCategory, string attributeName, SendinBlueResourcesTypes.SBContactAttribute attributeOptions)
        {
            string sbApiKey = string.Empty;
            string errorMsg = Constants.strEmpty;
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> Params = new List<ParamApi>();
            ParamApi query_param;
            JsonSerializerSettings jsonSettings = new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore };

            try
            {
                if (SendinBlue.CheckApiKey(ref sbApiKey, ref errorMsg, ref Ret))
                {
                    //Set all the headers of the API
                    header = new HeaderApi() { Name = "Accept", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "content-type", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "api-key", Value = sbApiKey };
                    headers.Add(header);

                    //Serialize attribute options
                    string sbAttributes = JsonConvert.SerializeObject(attributeOptions, jsonSettings);

                    //Set query params
                    query_param = new ParamApi() { Name = "application/json", Value = sbAttributes.ToString() };
                    Params.Add(query_param);

                    // Category and name are formatted into the path as given, category first, for
                    // example category/name. The options object is the JSON body.
                    response = SendinBlue.APIActions(string.Format(@"https://api.sendinblue.com/v3/contacts/attributes/{0}/{1}", attributeCategory, attributeName), headers, Params, "POST");
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, Exceptions.LocalizedException.SeverityTypes.Error);
                    return false;
                }

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        #endregion

        #region SendinBlue.SendersApi

        /// <summary>
        /// Returns all the existing senders
        /// </summary>
        public static bool GetSenders(ref ProcessManager.ProcessHelper Ret, ref RestResponse response)
        {
            string sbApiKey = string.Empty;
            string errorMsg = Constants.strEmpty;
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> Params = new List<ParamApi>();

            try
            {
                if (SendinBlue.CheckApiKey(ref sbApiKey, ref errorMsg, ref Ret))
                {
                    //Set all the headers of the API
                    header = new HeaderApi() { Name = "Accept", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "api-key", Value = sbApiKey };
                    headers.Add(header);

                    // GET on the senders collection with no parameters. The caller reads the
                    // sender list from response.
                    response = SendinBlue.APIActions(@"https://api.sendinblue.com/v3/senders", headers, Params);
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, Exceptions.LocalizedException.SeverityTypes.Error);
                    return false;
                }

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }


        #endregion

        #region SendinBlue.SMTPApi

        #region Transactional

        /// <summary>
        /// Send a transactional email to one or more recipients (To: TO, CC, BCC). The maximum number of recipients cannot exceed 50.
        /// </summary>
        public static bool SendTransactionalEmail(ref ProcessManager.ProcessHelper Ret, ref RestResponse response, SendinBlueResourcesTypes.SBTransactionalEmail nTransactionalEmail)
        {
            string sbApiKey = string.Empty;
            string errorMsg = Constants.strEmpty;
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> Params = new List<ParamApi>();
            ParamApi query_param;
            // Null properties of the email object are left out of the JSON, so optional parts such
            // as copy recipients are only sent when set.
            JsonSerializerSettings jsonSettings = new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore };

            try
            {
                if (SendinBlue.CheckApiKey(ref sbApiKey, ref errorMsg, ref Ret))
                {
                    //Set all the headers of the API
                    header = new HeaderApi() { Name = "Accept", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "content-type", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "api-key", Value = sbApiKey };
                    headers.Add(header);

                    //Serialize transactional email
                    string sendContact = JsonConvert.SerializeObject(nTransactionalEmail, jsonSettings).Replace("isTransactional", "isTransactional").Replace("isTransactional", "isTransactional");

                    //Set query params
                    query_param = new ParamApi() { Name = "application/json", Value = sendContact.ToString() };
                    // The serialized email becomes the raw JSON body through the
                    // "application/json" marker name.
                    Params.Add(query_param);

                    // POST to the SMTP email endpoint. Any message id returned by the service is
                    // only available in response.
                    response = SendinBlue.APIActions(@"https://api.sendinblue.com/v3/smtp/email", headers, Params, "POST");
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, Exceptions.LocalizedException.SeverityTypes.Error);
                    return false;
                }

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        #endregion

        #region Campaign

        /// <summary>
        /// Returns all the email campaigns.
        /// </summary>
        public static bool GetEmailCampaigns(ref ProcessManager.ProcessHelper Ret, ref RestResponse response, JObject options)
        {
            string sbApiKey = string.Empty;
            string errorMsg = Constants.strEmpty;
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> Params = new List<ParamApi>();

            try
            {
                if (SendinBlue.CheckApiKey(ref sbApiKey, ref errorMsg, ref Ret))
                {
                    //Set all the headers of the API
                    header = new HeaderApi() { Name = "Accept", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "api-key", Value = sbApiKey };
                    headers.Add(header);

                    //Set query params
                    foreach (KeyValuePair<string, JToken> param in options)
                    {
                        // Each property of options becomes one query parameter. HelpDemo, for
                        // instance, sends folder_id this way.
                        ParamApi query_param = new ParamApi() { Name = param.Key, Value = param.Value.ToString() };
                        Params.Add(query_param);
                    }

                    // GET on the campaigns collection. The same query-parameter rules apply as in
                    // GetContacts.
                    response = SendinBlue.APIActions(@"https://api.sendinblue.com/v3/emailCampaigns", headers, Params);
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, Exceptions.LocalizedException.SeverityTypes.Error);
                    return false;
                }

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        /// <summary>
        /// Get email campaign report.
        /// </summary>
        public static bool GetEmailCampaignsReport(ref ProcessManager.ProcessHelper Ret, ref RestResponse response, int campaignId)
        {
            string sbApiKey = string.Empty;
            string errorMsg = Constants.strEmpty;
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> Params = new List<ParamApi>();

            try
            {
                if (SendinBlue.CheckApiKey(ref sbApiKey, ref errorMsg, ref Ret))
                {
                    //Set all the headers of the API
                    header = new HeaderApi() { Name = "Accept", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "api-key", Value = sbApiKey };
                    headers.Add(header);

                    // GET on the single-campaign path for campaignId, with no query parameters.
                    // The campaign data returned is left unparsed in response.
                    response = SendinBlue.APIActions(string.Format(@"https://api.sendinblue.com/v3/emailCampaigns/{0}", campaignId), headers, Params);
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, Exceptions.LocalizedException.SeverityTypes.Error);
                    return false;
                }

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        /// <summary>
        /// Create an email campaign.
        /// </summary>
        public static bool CreateEmailCampaign(ref ProcessManager.ProcessHelper Ret, ref RestResponse response, SendinBlueResourcesTypes.SBEmailCampaign nEmailCampaign)
        {
            string sbApiKey = string.Empty;
            string errorMsg = Constants.strEmpty;
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> Params = new List<ParamApi>();
            ParamApi query_param;
            // Null properties of the campaign object are dropped from the JSON, so unset options
            // are not sent.
            JsonSerializerSettings jsonSettings = new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore };

            try
            {
                if (SendinBlue.CheckApiKey(ref sbApiKey, ref errorMsg, ref Ret))
                {
                    //Set all the headers of the API
                    header = new HeaderApi() { Name = "Accept", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "content-type", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "api-key", Value = sbApiKey };
                    headers.Add(header);

                    //Serialize email campaign
                    string sendEmailCampaign = JsonConvert.SerializeObject(nEmailCampaign, jsonSettings);

                    //Set query params
                    query_param = new ParamApi() { Name = "application/json", Value = sendEmailCampaign.ToString() };
                    Params.Add(query_param);

                    // POST to the campaigns collection. The new campaign's id, if returned, is
                    // only in response.
                    response = SendinBlue.APIActions(@"https://api.sendinblue.com/v3/emailCampaigns", headers, Params, "POST");
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, Exceptions.LocalizedException.SeverityTypes.Error);
                    return false;
                }

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        ///<summary>
        ///Update the selected campign
        ///</summary> 
        public static bool UpdateEmailCampaign(ref ProcessManager.ProcessHelper Ret, ref RestResponse response, int emailCampaignId, SendinBlueResourcesTypes.SBEmailCampaign nEmailCampaign)
        {
            string sbApiKey = string.Empty;
            string errorMsg = Constants.strEmpty;
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> Params = new List<ParamApi>();
            ParamApi query_param;
            JsonSerializerSettings jsonSettings = new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore };

            try
            {
                if (SendinBlue.CheckApiKey(ref sbApiKey, ref errorMsg, ref Ret))
                {
                    //Set all the headers of the API
                    header = new HeaderApi() { Name = "Accept", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "content-type", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "api-key", Value = sbApiKey };
                    headers.Add(header);

                    //Serialize email campaign
                    string sendEmailCampaign = JsonConvert.SerializeObject(nEmailCampaign, jsonSettings);

                    //Set query params
                    query_param = new ParamApi() { Name = "application/json", Value = sendEmailCampaign.ToString() };
                    // The campaign object is serialized with nulls omitted. Only the fields the
                    // caller filled in reach the service.
                    Params.Add(query_param);

                    // Sends the body to the campaign's own path for emailCampaignId, using POST as
                    // passed here.
                    response = SendinBlue.APIActions(string.Format(@"https://api.sendinblue.com/v3/emailCampaigns/{0}", emailCampaignId), headers, Params, "POST");
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, Exceptions.LocalizedException.SeverityTypes.Error);
                    return false;
                }

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        /// <summary>
        /// Update status for an email campaign.
        /// </summary>
        public static bool UpdateEmailCampaignStatus(ref ProcessManager.ProcessHelper Ret, ref RestResponse response, int emailCampaignId, string status)
        {
            string sbApiKey = string.Empty;
            string errorMsg = Constants.strEmpty;
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> Params = new List<ParamApi>();
            ParamApi query_param;
            JsonSerializerSettings jsonSettings = new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore };

            try
            {
                if (SendinBlue.CheckApiKey(ref sbApiKey, ref errorMsg, ref Ret))
                {
                    //Create custom object
                    JObject emailBody = new JObject() { { "status", status } };

                    //Set all the headers of the API
                    header = new HeaderApi() { Name = "Accept", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "content-type", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "api-key", Value = sbApiKey };
                    headers.Add(header);

                    //Set query params
                    query_param = new ParamApi() { Name = "application/json", Value = emailBody.ToString() };
                    Params.Add(query_param);

                    // PUT to the campaign's status path, with the single-property JSON object as
                    // body.
                    response = SendinBlue.APIActions(string.Format(@"https://api.sendinblue.com/v3/emailCampaigns/{0}/status", emailCampaignId), headers, Params, "PUT");
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, Exceptions.LocalizedException.SeverityTypes.Error);
                    return false;
                }

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        /// <summary>
        /// Send a campaign now
        /// </summary>
        public static bool EmailCampaignSendNow(ref ProcessManager.ProcessHelper Ret, ref RestResponse response, int emailCampaignId)
        {
            string sbApiKey = string.Empty;
            string errorMsg = Constants.strEmpty;
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> Params = new List<ParamApi>();
            JsonSerializerSettings jsonSettings = new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore };

            try
            {
                if (SendinBlue.CheckApiKey(ref sbApiKey, ref errorMsg, ref Ret))
                {
                    //Set all the headers of the API
                    header = new HeaderApi() { Name = "Accept", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "api-key", Value = sbApiKey };
                    headers.Add(header);

                    // POST with no body. Params is empty and no content-type header is added, so
                    // only Accept and api-key go out.
                    response = SendinBlue.APIActions(string.Format(@"https://api.sendinblue.com/v3/emailCampaigns/{0}/sendNow", emailCampaignId), headers, Params, "POST");
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, Exceptions.LocalizedException.SeverityTypes.Error);
                    return false;
                }

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        /// <summary>
        /// Delete an email campaign.
        /// </summary>
        public static bool DeleteEmailCampaign(ref ProcessManager.ProcessHelper Ret, ref RestResponse response, int emailCampaignId)
        {
            string sbApiKey = string.Empty;
            string errorMsg = Constants.strEmpty;
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> Params = new List<ParamApi>();

            try
            {
                if (SendinBlue.CheckApiKey(ref sbApiKey, ref errorMsg, ref Ret))
                {
                    //Set all the headers of the API
                    header = new HeaderApi() { Name = "Accept", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "api-key", Value = sbApiKey };
                    headers.Add(header);

                    // DELETE on the campaign's path with no body or parameters.
                    response = SendinBlue.APIActions(string.Format(@"https://api.sendinblue.com/v3/emailCampaigns/{0}", emailCampaignId), headers, Params, "DELETE");
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, Exceptions.LocalizedException.SeverityTypes.Error);
                    return false;
                }

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        /// <summary>
        /// To send a test or a preview of a campaign before sending it to your contacts.
        /// </summary>
        public static bool SendEmailCampaignReport(ref ProcessManager.ProcessHelper Ret, ref RestResponse response, int campaignId, SendinBlueResourcesTypes.SBSendReport emails)
        {
            string sbApiKey = string.Empty;
            string errorMsg = Constants.strEmpty;
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> Params = new List<ParamApi>();
            ParamApi query_param;
            JsonSerializerSettings jsonSettings = new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore };

            try
            {
                if (SendinBlue.CheckApiKey(ref sbApiKey, ref errorMsg, ref Ret))
                {
                    //Set all the headers of the API
                    header = new HeaderApi() { Name = "Accept", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "content-type", Value = "application/json" };
                    headers.Add(header);
                    header = new HeaderApi() { Name = "api-key", Value = sbApiKey };
                    headers.Add(header);

                    //Serialize test recipients
                    string sendEmailCampaign = JsonConvert.SerializeObject(emails, jsonSettings);

                    //Set query params
                    query_param = new ParamApi() { Name = "application/json", Value = sendEmailCampaign.ToString() };
                    Params.Add(query_param);

                    // POST to the campaign's test-send path. Only the listed recipients are
                    // targeted by this request, not the campaign's contact lists.
                    response = SendinBlue.APIActions(string.Format(@"https://api.sendinblue.com/v3/emailCampaigns/{0}/sendTest", campaignId), headers, Params, "POST");
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(errorMsg, Exceptions.LocalizedException.SeverityTypes.Error);
                    return false;
                }

                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }


        #endregion

        #endregion


        public static bool CheckApiKey(ref string sbApiKey, ref string errorMsg, ref ProcessManager.ProcessHelper Ret)
        {
            // Created before the try so that both failure paths, the disabled check and the catch,
            // can build a localized message.
            Translator loTranslator = new Translator();

            try
            {
                // Both settings are read before any decision is made. An exception while reading
                // either one is handled by the catch below.
                var lcConfigEnabled = Config.AppSettings["SendinBlue:Enabled"].Value;

                var lcAPIToken = Config.AppSettings["SendinBlue:Api_Key"].Value;

                // Both conditions must hold: Enabled must convert to true and the key must not be
                // blank. Convert.ToBoolean accepts "true" or "false" in any letter case and
                // returns false for null. It throws FormatException for other text such as "yes",
                // which then takes the catch path.
                if (Convert.ToBoolean(lcConfigEnabled) && !Util.IsBlank(lcAPIToken))
                {
                    // The key is written only on success. On either failure sbApiKey keeps the
                    // caller's starting value, which every caller in this class sets to an empty
                    // string.
                    sbApiKey = lcAPIToken;
                }
                else
                { 
                    // Covers both a disabled setting and a blank key with the same translated
                    // message. Callers cannot tell these two cases apart.
                    errorMsg = loTranslator.Translate("Sendinblue:Not_Enabled", Localization.eTranslation_Areas.ErrorMessages);
                    return false;
                }

                return true;


            }
            catch (Exception)
            {
                // Any exception is swallowed and replaced by a translated message. The exception
                // itself is not passed on, so callers see only errorMsg, and Ret is untouched.
                errorMsg = loTranslator.Translate("Sendinblue:Error_Verifying", Localization.eTranslation_Areas.ErrorMessages);
                return false;
            }
        }

        public static RestResponse APIActions(string API_URL, List<HeaderApi> headers, List<ParamApi> Params, string MethodType = "GET")
        {
            // A new client is built for each call with the full endpoint as its base URL. The
            // request has no resource path of its own, so the URL is used exactly as passed.
            RestClient client = new RestClient(API_URL);
            RestRequest request = new RestRequest();

            // The comparison is exact and case-sensitive. Any other text, such as "post", "PATCH"
            // or the default, produces a GET.
            if (MethodType == "POST")
            {
                request.Method = Method.POST;
            }
            else if (MethodType == "PUT")
            {
                request.Method = Method.PUT;
            }
            else if (MethodType == "DELETE")
            {
                request.Method = Method.DELETE;
            }
            else
            {
                request.Method = Method.GET;
            }

            // Every entry is added in list order. A null headers list would throw here and be
            // recorded by the calling method's catch.
            foreach (var header in headers)
            {
                request.AddHeader(header.Name, header.Value);
            }

            if (Params.ToString() != Constants.strEmptyJson)
            {
                // Each entry is routed by its Name. The body markers fill the request body;
                // everything else becomes a named parameter.
                foreach (var param in Params)
                {
                    if (param.Name == "application/json")
                    {
                        // RestSharp uses a request-body parameter's name as its content type. The
                        // JSON text in Value therefore goes out as an application/json body.
                        request.AddParameter(param.Name, param.Value, ParameterType.RequestBody);
                    }
                    else if (param.Name == "fileBody")
                    {
                        // Same body handling, but with the raw bytes from ValueBytes instead of
                        // the text in Value.
                        request.AddParameter(param.Name, param.ValueBytes, ParameterType.RequestBody);
                    }
                    else
                    {
                        // Default parameter type. For the GET calls in this class these values go
                        // into the query string.
                        request.AddParameter(param.Name, param.Value);
                    }
                }
            }

            // Blocks the calling thread until the asynchronous call completes. An exception from
            // the task surfaces wrapped in an AggregateException, which each calling method's
            // catch stores in Ret.LastException. The cast expects the returned response to be a
            // RestResponse instance.
            var response = (RestResponse)client.ExecuteAsync(request).Result;

            return response;
        }


    }
}
