/*
 * Wraps calls to Google's contacts and calendar APIs for the current user or a given user. Each
 * public operation first calls ReadToken to fetch that user's stored access token from the
 * database; ReadToken refreshes the token through a POST when its stored expiry has passed. The
 * operation then builds HeaderApi and ParamApi lists and sends them through APIActions, which maps
 * them onto a RestSharp request. Results come back through the ProcessHelper passed by ref:
 * Success, LastException and, for reads, a JSCode string that wraps the response. Calendar
 * operations first resolve a calendar id through GetCalendarId, which caches that id in the
 * database, and GetEventBody turns event lists into one batch body.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Data;
using System.Linq;
using OBRIVIA.Configuration;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.GoogleResourceTypes;
using OBRIVIA.Localization;
using OBRIVIA.Objects;
using OBRIVIA.Processing;
using OBRIVIA.Utilities.General;
using OBRIVIA.Web;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using RestSharp;

namespace OBRIVIA
{
    /// <summary>
    /// Holds no fields and every member is static, so state moves only through ref parameters, the
    /// ProcessHelper and the database.
    /// </summary>
    public class Google
    {
        /// <summary>
        /// Request API consent
        /// </summary>
        /// <param name="Entity">Object entity.</param>
        /// <param name="Ret">Response object.</param>
        /// <param name="Service">Service API</param>
        /// <returns></returns>
        public static bool GetConsent(EntityObject Entity,
            ref ProcessManager.ProcessHelper Ret, string Service)
        {
            // The client id comes from app settings under a key from oa.oi and becomes the first
            // format argument of the consent URL below.
            string VARS_CLIENT_ID = Config.AppSettings[oa.oi.cH()].Value;
            string VARS_CLIENT_SECRET = Config.AppSettings[oa.oi.ch()].Value;
            // The application path plus a suffix becomes the second format argument of the consent
            // URL.
            string path = GlobalVars.GetPath() + oa.oi.cI();
            string access_token = oa.oi.a();

            try
            {
                List<HeaderApi> headers = new List<HeaderApi>();
                HeaderApi header;
                List<ParamApi> parameters = new List<ParamApi>();
                RestResponse response;

                string refreshToken = oa.oi.a();
                string user_email = oa.oi.a();

                // The token type is a prefix joined with Service. Because userId is null,
                // ReadToken falls back to the user in Ret.ConfToken. On failure ReadToken writes
                // its message into refreshToken. Its bool result is not used here: the blank check
                // on access_token decides what happens next.
                ReadToken(oa.oi.ci() + Service, null, ref refreshToken, ref access_token, Ret.ConfToken);

                /*Primero debe de realizarse la consulta si el token esta expirado*/
                if (Util.IsBlank(access_token))
                {
                    // Service selects the value placed into user_email, the fourth argument of the
                    // consent URL. A Service matching neither branch keeps the value assigned when
                    // user_email was declared.
                    if (Service == oa.oi.cJ())
                    {
                        user_email = oa.oi.cj();
                    }
                    else if (Service == oa.oi.cK())
                    {
                        user_email = oa.oi.ck();
                    }

                    // The only header on the consent request.
                    header = new HeaderApi
                    {
                        Name = oa.oi.CC(),
                        Value = oa.oi.cL()
                    };
                    headers.Add(header);

                    //se crea el request web api
                    string API_URL_APROVED = string.Format(oa.oi.cl(), VARS_CLIENT_ID, path, oa.oi.cM(),
                                       user_email, oa.oi.cm(), oa.oi.cN());
                    // The request method comes from oa.oi.CK(). APIActions compares it with its
                    // POST and PUT values and sends GET for anything else.
                    response = APIActions(API_URL_APROVED, headers, parameters, oa.oi.CK());

                    // Only a 200 status counts as success. Any other status, redirects included,
                    // returns false with RestSharp's error message wrapped in an
                    // ArgumentException.
                    if (response.StatusCode == HttpStatusCode.OK)
                    {
                        // The consent URL is wrapped between two oa.oi strings and handed back
                        // through Ret.JSCode.
                        Ret.JSCode = oa.oi.cn() + API_URL_APROVED + oa.oi.cO();
                    }
                    else
                    {
                        Ret.Success = false;
                        Ret.LastException = new ArgumentException(response.ErrorMessage);
                        return false;
                    }
                }
                // Reached in two cases: a stored token already existed and no request was made, or
                // the consent request returned 200.
                Ret.Success = true;
                return true;
            }
            catch (Exception ex)
            {
                // Only exceptions raised inside the try arrive here. The settings and path lookups
                // above run before it.
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
        }

        /*Funci贸n para obtener un contacto en la API de google*/
        /// <summary>
        /// Get the details contact from api google.
        /// </summary>
        /// <param name="Ret">Response object.</param>
        /// <param name="userId">Object userId.</param>
        /// <param name="response">Response object API, contains the object contact.</param>
        /// <param name="resourceName">identifier of object to obtain.</param>
        /// <param name="readFields">Fields to obtain of the contacts.</param>
        /// <returns></returns>
        public static bool GetGoogleContact(ref ProcessManager.ProcessHelper Ret, string userId, ref RestResponse response, string resourceName,string readFields = null)
        {
            string access_token = oa.oi.a();
            string refreshToken = oa.oi.a();

            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> parameters = new List<ParamApi>();
            try
            {
                // A blank userId is replaced by the current user's id. ReadToken would apply the
                // same fallback, but resolving it here means the id is fixed before the call.
                if (Util.IsBlank(userId))
                {
                    userId = Ret.ConfToken.UserSecurity.UserId;
                }

                // When ReadToken fails, it writes a translated message into refreshToken, and that
                // text becomes the LocalizedException below.
                if (ReadToken(oa.oi.co(), userId, ref refreshToken, ref access_token, Ret.ConfToken))
                {
                    //HTTP header
                    header = new HeaderApi
                    {
                        Name = oa.oi.CX(),
                        Value = string.Format(oa.oi.cP(), access_token)
                    };
                    headers.Add(header);

                    ParamApi param;
                    string fields = oa.oi.a();

                    // A blank readFields uses the default field list from oa.oi.cp(). Any other
                    // value is sent unchanged.
                    if (Util.IsBlank(readFields))
                    {
                        fields = oa.oi.cp();
                    }
                    else
                    {
                        fields = readFields;
                    }

                    // This name is not one of the three names APIActions treats as body content,
                    // so RestSharp sends it as an ordinary parameter.
                    param = new ParamApi
                    {
                        Name = oa.oi.cQ(),
                        Value = fields
                    };
                    parameters.Add(param);

                    //se crea el request web api
                    string API_URL_CONTACTS_RESOURCENAME = oa.oi.cq() + resourceName;

                    // resourceName is appended directly to the base URL. The ref response carries
                    // the raw result back. Success below means only that the request completed, so
                    // the caller must read the HTTP status from response.
                    response = APIActions(API_URL_CONTACTS_RESOURCENAME, headers, parameters, oa.oi.CK());
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(refreshToken, LocalizedException.SeverityTypes.Error);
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

        /*Funci贸n para obtener todos los contactos del usuario*/
        /// <summary>
        /// Get all contact of user. 
        /// </summary>
        /// <param name="Entity">object entity.</param>
        /// <param name="Ret">response object.</param>
        /// <param name="response">Response object API, contains the object contact.</param>
        /// <param name="userId">Object userId.</param>
        /// <param name="readFields">fields to obtain of the contacts.</param>
        /// <returns></returns>
        public static bool GetGoogleContacts(EntityObject Entity,
            ref ProcessManager.ProcessHelper Ret, RestResponse response = null, object userId = null, object readFields = null)
        {
            string access_token = oa.oi.a();
            string refreshToken = oa.oi.a();
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> parameters = new List<ParamApi>();
            try
            {
                // userId is typed as object here; when blank it is replaced by the current user's
                // id before the token lookup.
                if (Util.IsBlank(userId))
                {
                    userId = Ret.ConfToken.UserSecurity.UserId;
                }

                if (ReadToken(oa.oi.co(), userId, ref refreshToken, ref access_token, Ret.ConfToken))
                {
                    //HTTP header
                    header = new HeaderApi
                    {
                        Name = oa.oi.CX(),
                        Value = string.Format(oa.oi.cP(), access_token)
                    };
                    headers.Add(header);

                    ParamApi param;
                    string fields = oa.oi.a();

                    // readFields is an object, so a non-blank value is turned into text with
                    // ToString.
                    if (Util.IsBlank(readFields))
                    {
                        fields = oa.oi.cp();
                    }
                    else
                    {
                        fields = readFields.ToString();
                    }

                    param = new ParamApi
                    {
                        Name = oa.oi.cQ(),
                        Value = fields
                    };
                    parameters.Add(param);

                    //se crea el request web api
                    string API_URL_CONTACTS = oa.oi.cR();

                    // response is a by-value parameter, so this assignment stays local. The
                    // content reaches the caller only through Ret.JSCode below.
                    response = APIActions(API_URL_CONTACTS, headers, parameters, oa.oi.CK());
                    // Content is already a string, so SerializeObject turns it into a quoted,
                    // escaped JSON literal; for example {"a":1} becomes "{\"a\":1}". That literal
                    // is then wrapped between two oa.oi strings.
                    Ret.JSCode = oa.oi.cr() + JsonConvert.SerializeObject(response.Content) + oa.oi.CB();
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(refreshToken, LocalizedException.SeverityTypes.Error);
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

        /*Funci贸n para crear un contacto*/
        /// <summary>
        /// Create contacts from google api.
        /// </summary>
        /// <param name="ContactsRequest">Contacts to create.</param>
        /// <param name="Ret">Response object.</param>
        /// <param name="userId">Entity userId.</param>
        /// <param name="response">Response object API, contains the object contact.</param>
        /// <returns></returns>
        public static bool CreateContactsToGoogleApi(GoogleContactCreateRequest ContactsRequest, ref ProcessManager.ProcessHelper Ret, string userId, ref RestResponse response)
        {
            string access_token = oa.oi.a();
            string refreshToken = oa.oi.a();
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> parameters = new List<ParamApi>();
            ParamApi param;

            // Null properties are left out of the serialized body rather than written as null.
            JsonSerializerSettings serializationSettings = new JsonSerializerSettings
            {
                NullValueHandling = NullValueHandling.Ignore,
            };

            try
            {
                // If Util.IsBlank reports the request blank, no call is made and the method still
                // sets Success and returns true.
                if (!Util.IsBlank(ContactsRequest))
                {
                    // An empty contacts list throws, and the catch below turns that into Success
                    // false. A null list ends the same way through a NullReferenceException.
                    if (ContactsRequest.contacts.Count == 0)
                    {
                        throw new ArgumentException(oa.oi.cS());
                    }

                    // userId is passed through unchanged; ReadToken replaces a blank id with the
                    // current user's id.
                    if (ReadToken(oa.oi.co(), userId, ref refreshToken, ref access_token, Ret.ConfToken))
                    {
                        // The first header uses the same oa.oi.Cc() value that names the body
                        // parameter below.
                        header = new HeaderApi
                        {
                            Name = oa.oi.CC(),
                            Value = oa.oi.Cc()
                        };
                        headers.Add(header);

                        //HTTP header
                        header = new HeaderApi
                        {
                            Name = oa.oi.CX(),
                            Value = string.Format(oa.oi.cP(), access_token)
                        };
                        // This header carries the access token, formatted through oa.oi.cP(),
                        // exactly as in the read operations.
                        headers.Add(header);

                        // The parameter name oa.oi.Cc() is one of the names APIActions sends as
                        // the raw request body instead of as a form field.
                        string body = JsonConvert.SerializeObject(ContactsRequest, serializationSettings);
                        param = new ParamApi
                        {
                            Name = oa.oi.Cc(),
                            Value = body.ToString()
                        };
                        parameters.Add(param);

                        //se crea el request web api
                        string API_URL_CONTACTS_CREATE = oa.oi.cs();

                        // oa.oi.Cb() is the value APIActions maps to POST.
                        response = APIActions(API_URL_CONTACTS_CREATE, headers, parameters, oa.oi.Cb());
                    }
                    else
                    {
                        Ret.Success = false;
                        Ret.LastException = new LocalizedException(refreshToken, LocalizedException.SeverityTypes.Error);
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
                return false;
            }
        }

        /*FUNCI脫 PARA ACTUALIZAR UN CONTACTO*/
        /// <summary>
        /// Update contacts on google api.
        /// </summary>
        /// <param name="ContactsRequest">Contacts to update</param>
        /// <param name="Ret">Response object.</param>
        /// <param name="userId">Entity userId.</param>
        /// <param name="response">Response object API, contains the object contact.</param>
        /// <returns></returns>
        public static bool UpdateContactsToGoogleApi(GoogleContactUpdateRequest ContactsRequest, ref ProcessManager.ProcessHelper Ret, string userId, ref RestResponse response)
        {
            string access_token = oa.oi.a();
            string refreshToken = oa.oi.a();
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> parameters = new List<ParamApi>();
            ParamApi param;

            // Same settings as the create path, so null fields on the update request are omitted.
            JsonSerializerSettings serializationSettings = new JsonSerializerSettings
            {
                NullValueHandling = NullValueHandling.Ignore,
            };

            try
            {
                if (!Util.IsBlank(ContactsRequest))
                {
                    // The same empty-list guard as the create path, with the same error text from
                    // oa.oi.cS().
                    if (ContactsRequest.contacts.Count == 0)
                    {
                        throw new ArgumentException(oa.oi.cS());
                    }

                    if (ReadToken(oa.oi.co(), userId, ref refreshToken, ref access_token, Ret.ConfToken))
                    {
                        header = new HeaderApi
                        {
                            Name = oa.oi.CC(),
                            Value = oa.oi.Cc()
                        };
                        headers.Add(header);

                        //HTTP header
                        header = new HeaderApi
                        {
                            Name = oa.oi.CX(),
                            Value = string.Format(oa.oi.cP(), access_token)
                        };
                        headers.Add(header);

                        // The update request is sent as a body parameter named oa.oi.Cc(), the
                        // same shape as create; only the URL differs.
                        string body = JsonConvert.SerializeObject(ContactsRequest, serializationSettings);
                        param = new ParamApi
                        {
                            Name = oa.oi.Cc(),
                            Value = body.ToString()
                        };

                        parameters.Add(param);

                        //se crea el request web api
                        string API_URL_CONTACTS_UPDATE = oa.oi.cT();
                        // POSTs to the update endpoint from oa.oi.cT(). The caller reads the
                        // outcome from the ref response.
                        response = APIActions(API_URL_CONTACTS_UPDATE, headers, parameters, oa.oi.Cb());
                    }
                    else
                    {
                        Ret.Success = false;
                        Ret.LastException = new LocalizedException(refreshToken, LocalizedException.SeverityTypes.Error);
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
                return false;
            }
        }

        /*FUNCI脫 PARA ELIMINAR CONTACTOS*/
        /// <summary>
        /// Delete contacts on google api.
        /// </summary>
        /// <param name="ContactsToDelete">Contacts to delete.</param>
        /// <param name="Ret">Response object.</param>
        /// <param name="userId">Entity userId.</param>
        /// <param name="response">Response object API, contains the object contact.</param>
        /// <returns></returns>
        public static bool DeleteContactsToGoogleApi(ContactsResource ContactsToDelete, ref ProcessManager.ProcessHelper Ret, string userId, ref RestResponse response)
        {
            string access_token = oa.oi.a();
            string refreshToken = oa.oi.a();
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> parameters = new List<ParamApi>();
            ParamApi param;

            JsonSerializerSettings serializationSettings = new JsonSerializerSettings
            {
                NullValueHandling = NullValueHandling.Ignore,
            };

            try
            {
                if (!Util.IsBlank(ContactsToDelete))
                {
                    // Here the guard checks resourceNames, the list of ids to delete, rather than
                    // a contacts list.
                    if (ContactsToDelete.resourceNames.Count == 0)
                    {
                        throw new ArgumentException(oa.oi.cS());
                    }

                    if (ReadToken(oa.oi.co(), userId, ref refreshToken, ref access_token, Ret.ConfToken))
                    {
                        header = new HeaderApi
                        {
                            Name = oa.oi.CC(),
                            Value = oa.oi.Cc()
                        };
                        headers.Add(header);

                        //HTTP header
                        header = new HeaderApi
                        {
                            Name = oa.oi.CX(),
                            Value = string.Format(oa.oi.cP(), access_token)
                        };
                        headers.Add(header);

                        // The ContactsResource itself becomes the JSON body, with null members
                        // dropped.
                        string body = JsonConvert.SerializeObject(ContactsToDelete, serializationSettings);
                        param = new ParamApi
                        {
                            Name = oa.oi.Cc(),
                            Value = body.ToString()
                        };
                        parameters.Add(param);

                        //se crea el request web api
                        string API_URL_CONTACTS_UPDATE = oa.oi.ct();

                        // The delete also goes out as a POST with a JSON body, to the URL from
                        // oa.oi.ct().
                        response = APIActions(API_URL_CONTACTS_UPDATE, headers, parameters, oa.oi.Cb());
                    }
                    else
                    {
                        Ret.Success = false;
                        Ret.LastException = new LocalizedException(refreshToken, LocalizedException.SeverityTypes.Error);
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
                return false;
            }
        }

        /*FUNCI脫 PARA OBTENER LOS ACONTECIMIENTOS DE CALENDAR*/
        /// <summary>
        /// Get all calendar event of user.
        /// </summary>
        /// <param name="Entity">Entity object.</param>
        /// <param name="Ret">Response object.</param>
        /// <param name="response">Response object API, contains the object contact.</param>
        /// <param name="userId">Entity userId.</param>
        /// <returns></returns>
        public static bool GetGoogleCalendar(EntityObject Entity,
            ref ProcessManager.ProcessHelper Ret, RestResponse response = null, object userId = null)
        {
            string access_token = oa.oi.a();
            string refreshToken = oa.oi.a();
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> parameters = new List<ParamApi>();

            try
            {
                // The token is read with the calendar token type before the userId fallback below.
                // ReadToken applies its own fallback, so both steps end up with the same user.
                if (ReadToken(oa.oi.cU(), userId, ref refreshToken, ref access_token, Ret.ConfToken))
                {
                    if (Util.IsBlank(userId))
                    {
                        userId = Ret.ConfToken.UserSecurity.UserId;
                    }

                    string calendarId = oa.oi.a();

                    // The bool result of GetCalendarId is not checked. If the lookup fails,
                    // calendarId keeps its initial value, and the Success and LastException it set
                    // are overwritten further down.
                    GetCalendarId(userId.ToString(), ref Ret, ref calendarId);

                    //HTTP header
                    header = new HeaderApi
                    {
                        Name = oa.oi.CX(),
                        Value = string.Format(oa.oi.cP(), access_token)
                    };
                    headers.Add(header);

                    //se crea el request web api
                    string API_URL_CALENDAR = string.Format(oa.oi.cu(), calendarId);

                    // The calendar id is formatted into the events URL, and the request carries
                    // only the token header.
                    response = APIActions(API_URL_CALENDAR, headers, parameters, oa.oi.CK());
                    // Like the contacts list, the content is serialized again as a JSON string
                    // literal and wrapped for Ret.JSCode.
                    Ret.JSCode = oa.oi.cV() + JsonConvert.SerializeObject(response.Content) + oa.oi.CB();
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(refreshToken, LocalizedException.SeverityTypes.Error);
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
        /// Search account idexing on backend flx.
        /// </summary>
        /// <param name="userId">Entity userId.</param>
        /// <param name="Ret">Response object.</param>
        /// <param name="calendarId">Return parameter account Indexing.</param>
        /// <returns></returns>
        public static bool GetCalendarId(string userId, ref ProcessManager.ProcessHelper Ret, ref string calendarId)
        {
            // conn serves both the cached-id lookup and the store after an API lookup.
            DataManager conn = new DataManager(oa.oi.x(), false);
            DataManager conn2 = new DataManager(oa.oi.cv(), false);
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> parameters = new List<ParamApi>();

            string access_token = oa.oi.a();
            string refreshToken = oa.oi.a();
            try
            {
                // The token is needed only when the id is not cached, but it is read first in
                // every case. A failed read stops the method before the database lookup.
                if (ReadToken(oa.oi.cU(), userId, ref refreshToken, ref access_token, Ret.ConfToken))
                {
                    // userId is bound as NVarChar(128), the same size ReadToken uses for its user
                    // parameter.
                    var Parameters = new List<System.Data.Common.DbParameter>()
                {
                    new System.Data.SqlClient.SqlParameter(oa.oi.cW(), SqlDbType.NVarChar, 128) { Value = userId }
                };
                    // A calendar id already stored for the user is returned without any API call.
                    var response = conn.GetValue(oa.oi.cw(), Parameters);
                    if (!Util.IsBlank(response))
                    {
                        calendarId = response.ToString();
                    }
                    else
                    {
                        //HTTP header
                        header = new HeaderApi
                        {
                            Name = oa.oi.CX(),
                            Value = string.Format(oa.oi.cP(), access_token)
                        };
                        headers.Add(header);

                        // Otherwise the calendar list is fetched: the content is deserialized,
                        // turned back into text and parsed as a JObject, and the array under
                        // oa.oi.cx() is scanned. The first item whose oa.oi.cY() field equals
                        // oa.oi.cy() supplies the id from oa.oi.cZ().
                        foreach (JToken item in JObject.Parse(JsonConvert.DeserializeObject(APIActions(oa.oi.cX(), headers,
                                    parameters, oa.oi.CK()).Content).ToString())[oa.oi.cx()])
                        {
                            if (item[oa.oi.cY()].ToString() == oa.oi.cy())
                            {
                                calendarId = item[oa.oi.cZ()].ToString();
                                // Stops at the first match, so later matching items are ignored.
                                break;
                            }
                        }
                        // The id is stored even when no item matched, in which case the value
                        // passed in is what gets saved.
                        var p = new List<System.Data.Common.DbParameter>()
                    {
                        new System.Data.SqlClient.SqlParameter(oa.oi.cz(), SqlDbType.NVarChar, 255) { Value = calendarId },
                        new System.Data.SqlClient.SqlParameter(oa.oi.cW(), SqlDbType.NVarChar, 128) { Value = userId }
                    };

                        // Saving the id makes the next call for this user take the cached branch
                        // above.
                        conn.ExecuteSql(oa.oi.DA(), p);
                    }
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(refreshToken, LocalizedException.SeverityTypes.Error);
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

        /*FUNCI脫 UTILIZADA PARA ENVIAR EVENTOS A LA API DE GOOGLE*/
        /// <summary>
        /// Create, update or delete events in calendar of user.
        /// </summary>
        /// <param name="Events">Events to send to api google.</param>
        /// <param name="Ret">Response object.</param>
        /// <param name="userId">Entity userId.</param>
        /// <param name="response">Response object API, contains the object contact.</param>
        /// <param name="isdelete">indicates if the events are to delete.</param>
        /// <returns></returns>
        public static bool SendEventsToGoogleApi(List<GoogleEvent> Events, ref ProcessManager.ProcessHelper Ret, string userId, ref Object response, bool isdelete = false)
        {
            string access_token = oa.oi.a();
            string refreshToken = oa.oi.a();
            List<HeaderApi> headers = new List<HeaderApi>();
            HeaderApi header;
            List<ParamApi> parameters = new List<ParamApi>();

            try
            {
                // An empty list throws and the catch turns it into false. A null list fails the
                // same way through a NullReferenceException.
                if (Events.Count == 0)
                {
                    throw new ArgumentException(oa.oi.Da());
                }

                if (ReadToken(oa.oi.cU(), userId, ref refreshToken, ref access_token, Ret.ConfToken))
                {
                    string calendarId = oa.oi.a();
                    // The calendar id is resolved before the body is built, because both the batch
                    // URL and every part of the body contain it.
                    GetCalendarId(userId, ref Ret, ref calendarId);

                    // Three headers: a content header whose value matches the body parameter name,
                    // the access-token header, and one more fixed pair from oa.oi.
                    header = new HeaderApi
                    {
                        Name = oa.oi.CC(),
                        Value = oa.oi.DB()
                    };
                    headers.Add(header);

                    //HTTP header
                    header = new HeaderApi
                    {
                        Name = oa.oi.CX(),
                        Value = string.Format(oa.oi.cP(), access_token)
                    };
                    headers.Add(header);

                    header = new HeaderApi
                    {
                        Name = oa.oi.Db(),
                        Value = oa.oi.DC()
                    };
                    headers.Add(header);

                    //Archivo body para el envio de eventos
                    ParamApi param;
                    // oa.oi.DB() is one of the names APIActions sends as the raw request body.
                    // That is how the multipart text from GetEventBody is sent unchanged.
                    param = new ParamApi
                    {
                        Name = oa.oi.DB(),
                        Value = GetEventBody(Events, calendarId, isdelete)
                    };
                    parameters.Add(param);

                    //se crea el request web api
                    string API_URL_BATCH = string.Format(oa.oi.Dc(), calendarId);

                    // POST to the batch URL for this calendar. Only Content is handed back through
                    // response, where GetJsonResponseEvent can pull JSON out of it.
                    var RestResponse = APIActions(API_URL_BATCH, headers, parameters, oa.oi.Cb());
                    response = RestResponse.Content;
                }
                else
                {
                    Ret.Success = false;
                    Ret.LastException = new LocalizedException(refreshToken, LocalizedException.SeverityTypes.Error);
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

        /*FUNCIÓN PARA OBTENER LA ESTRUCTURA DE UN EVENTO PARA ENVIAR A LA API DE GOOGLE*/
        /// <summary>
        /// Method that returns the object of type body that has the account indexing and the events to be sent.
        /// </summary>
        /// <param name="Events">Events to send to google api.</param>
        /// <param name="calendarId">Indexing Account.</param>
        /// <param name="deleteEvent">Indicator that the events are to be deleted.</param>
        /// <returns></returns>
        public static string GetEventBody(List<GoogleEvent> Events, string calendarId, bool deleteEvent = false)
        {
            string bodyCreate = oa.oi.a();
            // Numbers each part of the batch starting at 1. Every event adds exactly one part, so
            // three events produce parts 1, 2 and 3, each labelled through oa.oi.DE() together
            // with calendarId.
            int contador = 1;

            JsonSerializerSettings serializationSettings = new JsonSerializerSettings
            {
                NullValueHandling = NullValueHandling.Ignore,
            };

            foreach (GoogleEvent GoogleEvent in Events)
            {
                // A delete part is written only when deleteEvent is set and the event has an id.
                // An event without an id falls through to the create branch even in delete mode.
                if (deleteEvent && !Util.IsBlank(GoogleEvent.id))
                {
                    /*DELETE*/
                    bodyCreate = bodyCreate + oa.oi.DD() + System.Environment.NewLine + oa.oi.Dd() + System.Environment.NewLine +
                                 string.Format(oa.oi.DE(), contador, calendarId) + System.Environment.NewLine +
                                 System.Environment.NewLine + oa.oi.De() + calendarId + oa.oi.DF() +
                                 GoogleEvent.id + oa.oi.Cg() + System.Environment.NewLine + System.Environment.NewLine;
                }
                else
                {
                    // dateTime is parsed with the current culture and rewritten in the oa.oi.Df()
                    // format on the caller's own object. A value that cannot be parsed throws
                    // FormatException out of this method, and SendEventsToGoogleApi catches it.
                    if (!Util.IsBlank(GoogleEvent.start))
                    {
                        GoogleEvent.start.dateTime = DateTime.Parse(GoogleEvent.start.dateTime)
                            .ToString(oa.oi.Df());
                    }

                    if (!Util.IsBlank(GoogleEvent.end))
                    {
                        GoogleEvent.end.dateTime = DateTime.Parse(GoogleEvent.end.dateTime).ToString(oa.oi.Df());
                    }

                    // IdFlx is cleared on a clone, so it is left out of the JSON while the
                    // caller's event keeps its value.
                    GoogleEvent GoogleEventClone = GoogleEvent.Clone();
                    GoogleEventClone.IdFlx = null;

                    string body = JsonConvert.SerializeObject(GoogleEventClone, serializationSettings); //objeto sin el idflx
                    // No id means the event is new and gets a create part; an event with an id
                    // gets a patch part addressed by calendarId and that id.
                    if (Util.IsBlank(GoogleEvent.id))
                    {
                        /*CREATE*/
                        bodyCreate = bodyCreate + oa.oi.DD() + System.Environment.NewLine + oa.oi.Dd() +
                                     System.Environment.NewLine + string.Format(oa.oi.DE(), contador, calendarId) +
                                     System.Environment.NewLine + System.Environment.NewLine + oa.oi.DG() + calendarId +
                                     oa.oi.Dg() + System.Environment.NewLine + oa.oi.DH() + System.Environment.NewLine +
                                     System.Environment.NewLine + body + System.Environment.NewLine + System.Environment.NewLine;
                    }
                    else
                    {
                        /*PATH*/
                        bodyCreate = bodyCreate + oa.oi.DD() + System.Environment.NewLine + oa.oi.Dd() +
                                     System.Environment.NewLine + string.Format(oa.oi.DE(), contador, calendarId) +
                                     System.Environment.NewLine + System.Environment.NewLine + oa.oi.Dh() + calendarId +
                                     oa.oi.DF() + GoogleEvent.id + System.Environment.NewLine + oa.oi.DI() +
                                     System.Environment.NewLine + System.Environment.NewLine + body + System.Environment.NewLine +
                                     System.Environment.NewLine;
                    }
                }

                contador++;
            }

            // A closing delimiter is appended once, after all the parts.
            bodyCreate += oa.oi.Di();

            return bodyCreate;
        }

        /*FUNCIÓN PARA SERIALIZAR EL JSON CONTENADO EN UN BATCH RESPONSE*/
        /// <summary>
        /// Function to serialize the string that is in the body of the google batch response.
        /// </summary>
        /// <param name="str">Response string of google api.</param>
        /// <returns></returns>
        public static Object GetJsonResponseEvent(string str)
        {
            // -1 marks a delimiter that was not found; either index staying at -1 makes the method
            // return null.
            int inicio = -1;
            int fin = -1;

            char[] charArray = str.ToArray(); //arra de caracteres                
            // fin counts positions from the end of the string because it is found by scanning this
            // reversed copy.
            var charArrayReverse = str.Reverse().ToArray(); //cadena en reversa                
            // Setting j to the length ends the loop after the first match; if no match exists the
            // index stays at -1.
            for (int j = 0; j < str.Length; j++)
            {
                if (charArray[j].ToString() == oa.oi.DJ())
                {
                    inicio = j;
                    j = charArrayReverse.Length;
                }
            }

            for (int j = 0; j < str.Length; j++)
            {
                // Finds the last occurrence of the closing character by taking the first match in
                // the reversed array.
                if (charArrayReverse[j].ToString() == oa.oi.Dj())
                {
                    fin = j;
                    j = charArrayReverse.Length;
                }
            }

            if (inicio < 0 || fin < 0)
            {
                return null;
            }
            // The end index is Length-1-fin. For example, with length 10, inicio 2 and fin 1, the
            // substring starts at 2 with length (10-1)-2 = 7, covering indexes 2 through 8. If the
            // last closing character comes before the first opening one, the length is negative
            // and Substring throws.
            return JsonConvert.DeserializeObject(str.Substring(inicio, (charArrayReverse.Length - fin) - inicio));
        }

        /// <summary>
        /// Function that replaces a reserved sequence in the content for view it on section notes of google.
        /// </summary>
        /// <param name="content">Section contact.</param>
        /// <returns></returns>
        public static string GetFormatXML(string content)
        {
            // Replaces every occurrence of the oa.oi.DK() sequence. A null content throws
            // NullReferenceException.
            return content.Replace(oa.oi.DK(), oa.oi.Bo());
        }

        /// <summary>
        /// Fuction to add tags on sections of google api
        /// </summary>
        /// <param name="contactSection">Section  contact of get contact api.</param>
        /// <param name="section">Contact section, always to add section flx.</param>
        /// <param name="properties">Properties contact to add to new section.</param>
        /// <param name="labels">Labels to add.</param>
        /// <returns></returns>
        public static string GetSectionContactXML(object contactSection, 
            string section, List<string> properties,
            List<string> labels)
        {
            string properties_Use = oa.oi.a();
            string labels_Use = oa.oi.a();

            // A blank section object produces the oa.oi.a() value, and no property or label is
            // read.
            if (!Util.IsBlank(contactSection))
            {
                // The JSON round trip turns any input type into a JObject keyed by property name,
                // so the names in properties and labels are looked up as JSON keys.
                JObject JsonObject = JObject.Parse(JsonConvert.DeserializeObject(JsonConvert.SerializeObject(contactSection)).ToString());

                foreach (var item in properties)
                {
                    // Each property is appended as a separator, its name and its formatted value.
                    // A name missing from the object gives a null token, and ToString on it
                    // throws.
                    properties_Use = properties_Use + oa.oi.Cg() + item + oa.oi.Dk() + GetFormatXML(JsonObject[item].ToString());
                }

                foreach (var item in labels)
                {
                    // Each label becomes a segment that opens and closes with the label name
                    // around its formatted value, in the order of the list.
                    labels_Use = labels_Use + oa.oi.DL() + item + oa.oi.Dl() + GetFormatXML(JsonObject[item].ToString()) + oa.oi.DM() + item + oa.oi.Dl();
                }

                // When section equals oa.oi.Dm(), labels are built but not used: the inner content
                // comes from the field named by oa.oi.DN().
                if (section == oa.oi.Dm())
                {
                    return oa.oi.DL() + section + properties_Use + oa.oi.Dl() + GetFormatXML(JsonObject[oa.oi.DN()].ToString()) + oa.oi.DM() + section + oa.oi.Dl();
                }
                else
                {
                    return oa.oi.DL() + section + properties_Use + oa.oi.Dl() + labels_Use + oa.oi.DM() + section + oa.oi.Dl();
                }
            }
            else
            {
                return oa.oi.a();
            }
        }

        /// <summary>
        /// Method to make requests to the google api.
        /// </summary>
        /// <param name="API_URL">EndPoint api.</param>
        /// <param name="headers">HEaders to be sent</param>
        /// <param name="params">Parameters to be sent.</param>
        /// <param name="MethodType">Metodo http type.</param>
        /// <returns></returns>
        public static RestResponse APIActions(string API_URL, List<Google.HeaderApi> headers, List<Google.ParamApi> @params, string MethodType = "GET")
        {
            // A new client is built per call with the full URL, so the request itself has no
            // resource path.
            RestClient client = new RestClient(API_URL);
            RestRequest request = new RestRequest();

            // Only the POST and PUT values from oa.oi are recognized; every other MethodType,
            // including the default "GET", sends GET.
            if (MethodType == oa.oi.Cb())
            {
                request.Method = Method.POST;
            }
            else if (MethodType == oa.oi.CD())
            {
                request.Method = Method.PUT;
            }
            else
            {
                request.Method = Method.GET;
            }

            // Headers are added in list order, exactly as the caller built them.
            foreach (var item in headers)
            {
                request.AddHeader(item.Name, item.Value);
            }

            // List.ToString returns the type name rather than the contents, so this test does not
            // depend on how many parameters the list holds.
            if (@params.ToString() != oa.oi.CF())
            {
                foreach (var item in @params)
                {
                    // Three parameter names mark body content and are added as RequestBody. All
                    // others become default parameters, which RestSharp places in the query string
                    // for GET and in the form body for POST.
                    if (item.Name == oa.oi.Cc() || item.Name == oa.oi.Dn() || item.Name == oa.oi.DB())
                    {
                        request.AddParameter(item.Name, item.Value, ParameterType.RequestBody);
                    }
                    else
                    {
                        request.AddParameter(item.Name, item.Value);
                    }
                }
            }

            // The call blocks on Result until the response arrives, so the method returns a
            // completed response.
            var charsResponse = client.ExecuteAsync(request);
            var response = (RestResponse)charsResponse.Result;
            return response;
        }

        /// <summary>
        /// Read the token from base.
        /// </summary>
        /// <param name="tokenType">Token type to search.</param>
        /// <param name="userId">Entity userId.</param>
        /// <param name="errorMsg">Result from the operation.</param>
        /// <param name="token">Token found.</param>
        /// <param name="aConfToken">Token settings.</param>
        /// <returns></returns>
        public static bool ReadToken(string tokenType, Object userId, ref string errorMsg, ref string token, ConfToken aConfToken)
        {
            // The connection is closed in the finally block on every exit path, including the
            // early returns.
            DataManager conn = new DataManager(oa.oi.x(), false);
            Translator transl = new Translator();
            try
            {
                // The client id and secret are sent only in the refresh request below.
                string VARS_CLIENT_ID = Config.AppSettings[oa.oi.cH()].Value;
                string VARS_CLIENT_SECRET = Config.AppSettings[oa.oi.ch()].Value;

                if (Util.IsBlank(userId))
                {
                    userId = aConfToken.UserSecurity.UserId;
                }

                // The token is read only for the calling user, or for any user when the caller's
                // RoleId equals oa.oi.DO(). Otherwise the message from oa.oi.DZ() is returned and
                // token is cleared.
                if (object.Equals(userId, aConfToken.UserSecurity.UserId) || aConfToken.UserSecurity.RoleId == oa.oi.DO())
                {
                    var tokenParams = new List<System.Data.Common.DbParameter>()
                {
                    new System.Data.SqlClient.SqlParameter(oa.oi.cW(), SqlDbType.NVarChar, 128) { Value = userId },
                    new System.Data.SqlClient.SqlParameter(oa.oi.Do(), SqlDbType.NVarChar, 64) { Value = tokenType }
                };

                    // Three lookups share the same user and token-type pair: the stored token, its
                    // expiry and the refresh value. A null token result makes ToString throw,
                    // which ends in the catch below.
                    token = conn.GetValue(oa.oi.DP(), tokenParams).ToString();

                    var tokenParams2 = new List<System.Data.Common.DbParameter>()
                {
                    new System.Data.SqlClient.SqlParameter(oa.oi.cW(), SqlDbType.NVarChar, 128) { Value = userId },
                    new System.Data.SqlClient.SqlParameter(oa.oi.Do(), SqlDbType.NVarChar, 64) { Value = tokenType }
                };
                    // The expiry must come back as a DateTime. A database null fails this cast and
                    // goes to the catch.
                    DateTime invalidExceptionOnRead = (DateTime)conn.GetValue(oa.oi.Dp(), tokenParams2);
                    var tokenParams3 = new List<System.Data.Common.DbParameter>()
                {
                    new System.Data.SqlClient.SqlParameter(oa.oi.cW(), SqlDbType.NVarChar, 128) { Value = userId },
                    new System.Data.SqlClient.SqlParameter(oa.oi.Do(), SqlDbType.NVarChar, 64) { Value = tokenType }
                };
                    var refr = conn.GetValue(oa.oi.DQ(), tokenParams3);
                    // Both the stored token and the refresh value must be present. If either is
                    // blank, the oa.oi.Dy() message is returned and token is cleared.
                    if (!Util.IsBlank(token) && !Util.IsBlank(refr))
                    {

                        // Refresh happens only when the expiry is earlier than now. A token that
                        // has not expired is returned as read.
                        if (DateTime.Compare(invalidExceptionOnRead, DateTime.Now) < 0)
                        {
                            // The refresh request is a form POST with the client id, the refresh
                            // value, a grant-type field and the client secret.
                            RestClient client = new RestClient(oa.oi.Dq());
                            RestRequest request = new RestRequest(oa.oi.a(), Method.POST);
                            request.AddHeader(oa.oi.CC(), oa.oi.cL());
                            request.AddParameter(oa.oi.DR(), VARS_CLIENT_ID);
                            request.AddParameter(oa.oi.Dr(), refr.ToString());
                            request.AddParameter(oa.oi.DS(), oa.oi.Dr());
                            request.AddParameter(oa.oi.Ds(), VARS_CLIENT_SECRET);
                            var charsResponse = client.ExecuteAsync(request);
                            var response = charsResponse.Result;
                            //obtnener el token de google
                            var dic = JsonConvert.DeserializeObject<Dictionary<string, dynamic>>(response.Content);
                            //se actualiza el token de response
                            if (dic.ContainsKey(oa.oi.DT()))
                            {
                                // The new token replaces the stale one in the ref parameter before
                                // it is saved. If the save below fails, the caller still holds the
                                // refreshed value, even though the method returns false.
                                token = dic[oa.oi.DT()].ToString();
                                //Parametros a ingrasar 
                                BaseCollection param = new BaseCollection();
                                param.Add(oa.oi.ar(), userId);
                                param.Add(oa.oi.Dt(), tokenType);
                                param.Add(oa.oi.DU(), dic[oa.oi.DT()].ToString());
                                param.Add(oa.oi.Du(), refr);

                                // The token type decides which extra value is stored alongside it,
                                // with the same two values GetConsent chooses between.
                                if (tokenType == oa.oi.co())
                                {
                                    param.Add(oa.oi.DV(), oa.oi.cj());
                                }
                                else if (tokenType == oa.oi.cU())
                                {
                                    param.Add(oa.oi.DV(), oa.oi.ck());
                                }

                                // The new expiry is now plus the lifetime in seconds from the
                                // reply. For example, 3600 stores an expiry one hour ahead.
                                param.Add(oa.oi.Dv(), DateTime.Now.AddSeconds(Convert.ToDouble(dic[oa.oi.DW()])));
                                // This parameter is explicitly stored as a database null.
                                param.Add(oa.oi.Dw(), DBNull.Value);
                                if (!conn.ExecuteStored(oa.oi.DX(), param))
                                {
                                    errorMsg = transl.Translate(oa.oi.Dx(), eTranslation_Areas.UserInterface);
                                    return false;
                                }
                            }
                            else
                            {
                                // A reply without a token leaves the stored row unchanged, clears
                                // token and returns the oa.oi.DY() message.
                                errorMsg = transl.Translate(oa.oi.DY(), eTranslation_Areas.UserInterface);
                                token = oa.oi.a();
                                return false;
                            }
                        }
                    }
                    else
                    {
                        errorMsg = transl.Translate(oa.oi.Dy(), eTranslation_Areas.UserInterface);
                        token = oa.oi.a();
                        return false;
                    }
                }
                else
                {
                    errorMsg = transl.Translate(oa.oi.DZ(), eTranslation_Areas.UserInterface);
                    token = oa.oi.a();
                    return false;
                }
                return true;
            }
            catch (Exception)
            {
                // token is not cleared here, so it can still hold the value read before the
                // failure.
                errorMsg = transl.Translate(oa.oi.Dz(), eTranslation_Areas.UserInterface);
                return false;
            }
            finally
            {
                if (conn != null)
                    conn.Close();
            }
        }

        /// <summary>
        /// Object consumer api for the response headers.
        /// </summary>
        public class HeaderApi
        {
            private string _Name;
            /// <summary>
            /// The header name, which APIActions passes to AddHeader unchanged.
            /// </summary>
            public string Name
            {
                get { return this._Name; }
                set { this._Name = value; }
            }
            private string _Value;
            /// <summary>
            /// The header value, already formatted by the caller, for example with the access token
            /// inserted through oa.oi.cP().
            /// </summary>
            public string Value
            {
                get { return _Value; }
                set { _Value = value; }
            }
        }

        /// <summary>
        /// Object consumer api for the response params.
        /// </summary>
        public class ParamApi
        {
            private string _Name;
            /// <summary>
            /// APIActions checks this name to decide whether Value is sent as the raw request body
            /// or as an ordinary parameter.
            /// </summary>
            public string Name
            {
                get { return this._Name; }
                set { this._Name = value; }
            }
            private string _Value;
            /// <summary>
            /// Holds either a short field value or a whole serialized JSON or batch body, depending
            /// on Name.
            /// </summary>
            public string Value
            {
                get { return _Value; }
                set { _Value = value; }
            }
        }
    }
}
