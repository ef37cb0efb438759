/*
 * Builds an OpenAPI description of the web API for each call and returns it as Swagger 2.0 JSON in
 * an HTTP response. GetApiGenericDefinition reads the current request URLs and app settings to set
 * up the OAuth2 password-flow security scheme, the server URL and three top-level tags. Only when
 * one setting matches does it call a fixed sequence of Add*Methods helpers, each registering
 * operations through AddOperation on the same document. Object-specific operations come from
 * SystemObjectSettings, which LoadSystemObjectSettings caches for two hours, and their request
 * bodies are built from each object's property settings. Option lists for properties come from
 * GetOptions and are cached per object and property.
 */
using OBRIVIA.Caching;
using OBRIVIA.Data;
using OBRIVIA.Localization;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Utilities.Cryptography;
using OBRIVIA.Utilities.General;
using OBRIVIA.Web;
using Microsoft.OpenApi.Any;
using Microsoft.OpenApi.Models;
using Microsoft.OpenApi.Writers;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;

namespace OBRIVIA.UI
{
    /// <summary>
    /// Keeps no instance state and has only static members. The only state that lasts between calls
    /// lives in MyCache: the system object settings and each property's option table.
    /// </summary>
    public class WA_ApiDefinition
    {
        /// <summary>
        /// Runs in three phases: it builds the fixed parts of the document (security, server,
        /// tags), then adds operations only when the setting gate is on, then serializes. Nothing
        /// is written to the response before serialization finishes, so any exception raised while
        /// building escapes to the caller instead of producing a partial document.
        /// </summary>
        public static HttpResponseMessage GetApiGenericDefinition()
        {
            // Resolved from the service provider on every call. Its FullUrl, BaseUrl and
            // AbsoluteUri feed the token URL, the server URL and the auth-tag placeholder
            // respectively.
            ICurrent cur = (ICurrent)ServiceProvider.Provider.GetService(typeof(ICurrent));

            string sBaseUrl = cur.FullUrl;

            // The tag name and description start from the same kZ()/kz() pair that AddOperation
            // uses as the default operation tag. So when operations are generated, the first
            // top-level tag and the default operation tag match.
            bool bIsLogEnabled = false;

            string sLogTag = nu.oc.kZ();
            string sLogDescription = nu.oc.kz();

            // Gates all operation generation further down. The setting value is lower-cased before
            // the comparison. Unlike the auth and settings keys below, this key is read without a
            // ContainsKey check.
            if (Config.AppSettings[nu.oc.LA()].Value.ToString().ToLower() == nu.oc.fE())
            {
                bIsLogEnabled = true;
            }
            else
            {
                // With the gate off, no paths are added at all, and only this replacement tag
                // text, the auth tag and the settings tag describe the API.
                sLogTag = nu.oc.La();
                sLogDescription = nu.oc.LB();
            }

            sBaseUrl = sBaseUrl.Substring(0, sBaseUrl.LastIndexOf('/'));
            sBaseUrl += nu.oc.Lb();


            // Uses the password flow, with the token and refresh endpoints both set to the URL
            // built above. The name from LC() is reused as the dictionary key in
            // Components.SecuritySchemes, so the scheme can be found by that same name.
            OpenApiSecurityScheme securityScheme = new OpenApiSecurityScheme
            {
                Name = nu.oc.LC(),
                Type = SecuritySchemeType.OAuth2,
                Scheme = nu.oc.Lc(),
                Flows = new OpenApiOAuthFlows
                {
                    Password = new OpenApiOAuthFlow()
                    {
                        RefreshUrl = new Uri(sBaseUrl),
                        TokenUrl = new Uri(sBaseUrl)
                    }
                }
            };

            // Applies the same trim-and-append step to BaseUrl with a different suffix. The result
            // becomes the single server entry in the document.
            string sApiBaseUrl = cur.BaseUrl;
            sApiBaseUrl = sApiBaseUrl.Substring(0, sApiBaseUrl.LastIndexOf('/'));
            sApiBaseUrl += nu.oc.LD();

            string sAuthDescription = nu.oc.A();
            // The auth tag description stays at the A() value unless the setting exists. When it
            // does exist, a placeholder inside it is replaced with the current page address
            // trimmed to its parent path.
            if (Config.AppSettings.ContainsKey(nu.oc.Ld()))
            {
                string sCurrentAbsoluteUri = cur.AbsoluteUri;
                sCurrentAbsoluteUri = sCurrentAbsoluteUri.Substring(0, sCurrentAbsoluteUri.LastIndexOf('/'));

                sAuthDescription = Config.AppSettings[nu.oc.Ld()].Value;

                if (!string.IsNullOrEmpty(sAuthDescription))
                {
                    // The replace step is skipped when the setting is present but empty or null.
                    // This avoids calling Replace on a null value.
                    sAuthDescription = sAuthDescription.Replace(nu.oc.LE(), sCurrentAbsoluteUri);
                }
            }

            string sSettingsDescription = nu.oc.A();
            if (Config.AppSettings.ContainsKey(nu.oc.Le()))
            {
                string sIsPasswordProtect = Config.AppSettings[nu.oc.Le()].Value;

                // bool.Parse accepts only "true" or "false", in any casing, with surrounding
                // whitespace. Any other non-empty text throws FormatException and aborts the whole
                // definition.
                if (!string.IsNullOrEmpty(sIsPasswordProtect) && bool.Parse(sIsPasswordProtect))
                {
                    // These two keys and the template key below are read without ContainsKey
                    // checks. They therefore have to exist whenever the protect flag parses as
                    // true.
                    string sSettingUser = Config.AppSettings[nu.oc.LF()].Value;
                    string sSettingPassword = Config.AppSettings[nu.oc.Lf()].Value;
                    string sSettingsDialogBoxUrl = nu.oc.LG();

                    // Fills three placeholders in the settings template, in order: the user, the
                    // password and the dialog URL from LG(). If the flag is absent or false, the
                    // description stays at the A() value.
                    sSettingsDescription = Config.AppSettings[nu.oc.Lg()].Value.Replace(nu.oc.LH(), sSettingUser).Replace(nu.oc.Lh(), sSettingPassword).Replace(nu.oc.LI(), sSettingsDialogBoxUrl);
                }
            }

            // Paths starts empty and is filled only by the helpers called under the gate. The tag
            // list order, with the log/status tag first, then auth, then settings, is the order
            // written to the output.
            OpenApiDocument document = new OpenApiDocument
            {
                Info = new OpenApiInfo
                {
                    Version = GlobalVars.VersionStr,
                    Title = Config.AppSettings[nu.oc.iQ()].Value + nu.oc.Li()
                },
                Servers = new List<OpenApiServer>
                {
                    new OpenApiServer
                    {
                        Url = sApiBaseUrl
                    }
                },
                Components = new OpenApiComponents
                {
                    SecuritySchemes = new Dictionary<string, OpenApiSecurityScheme>()
                        {
                            { nu.oc.LC(), securityScheme }
                        }
                },
                Paths = new OpenApiPaths(),
                Tags = new List<OpenApiTag>()
                {
                    new OpenApiTag
                    {
                        Name=sLogTag,
                        Description=sLogDescription
                    },
                    new OpenApiTag
                    {
                        Name=nu.oc.LJ(),
                        Description=sAuthDescription
                    },
                    new OpenApiTag
                    {
                        Name=nu.oc.Lj(),
                        Description=sSettingsDescription
                    }
                }
            };

            // The helper order matters only for the order of insertion into Paths. The generic
            // helpers run before the object-driven ones, so a generated object route that equals a
            // generic route and verb would collide in AddOperation.
            if (bIsLogEnabled)
            {
                AddAuthMethods(ref document);
                AddSettingsMethods(ref document);

                AddViewDataGenericMethods(ref document);
                AddProcDataGenericMethods(ref document);
                AddTimeDataGenericMethods(ref document);
                AddManagerDataGenericMethods(ref document);
                AddReportDataGenericMethods(ref document);
                AddExportDataGenericMethods(ref document);
                AddFileMethods(ref document);

                // Opens a connection with the same v() id that LoadSystemObjectSettings passes to
                // UserConnectionCollection. It is handed to AddCustomObjectMethods so the insert
                // and edit bodies can read column metadata, and it is closed once generation
                // finishes.
                OBRIVIA.Data.DataManager DbController = new OBRIVIA.Data.DataManager(nu.oc.v(), false);
                AddCustomObjectMethods(ref document, DbController);

                if (DbController != null)
                {
                    DbController.Close();
                }
            }

            // SerializeAsV2 writes Swagger 2.0 JSON, not OpenAPI 3, even though the document is
            // built with the OpenAPI 3 model. For example, the server entry is rewritten as host
            // and basePath.
            StringWriter sw = new StringWriter();
            document.SerializeAsV2(new OpenApiJsonWriter(sw));
            // The LK() text is inserted two characters before the end of the serialized JSON, so
            // it lands ahead of the final two characters the writer emits. No status code is set,
            // so HttpResponseMessage keeps its default of 200 OK. The media type comes from Lk().
            return new HttpResponseMessage
            {
                Content = new StringContent(sw.ToString().Insert(sw.ToString().Length - 2, nu.oc.LK()), Encoding.UTF8, nu.oc.Lk())
            };

        }

        #region Generic Methods

        /// <summary>
        /// Registers one GET operation with a required path parameter Fv() and a required query
        /// parameter Lm(). The A() argument decides the tag through AddOperation's empty-controller
        /// test.
        /// </summary>
        private static void AddViewDataGenericMethods(ref OpenApiDocument openApiDocument)
        {
            #region Get View Data 
            // The LL() route is shared with the time POST, the report PUT and the file DELETE.
            // Each of these uses a different verb, so they all become operations of one path item.
            OpenApiOperation View = AddOperation(ref openApiDocument, nu.oc.LL(), nu.oc.Ll(), OperationType.Get, nu.oc.A());

            View.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.Fv(),
                Required = true,
                Description = nu.oc.LM(),
                AllowEmptyValue = false,
                In = ParameterLocation.Path,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            View.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.Lm(),
                Required = true,
                Description = nu.oc.LN(),
                AllowEmptyValue = false,
                In = ParameterLocation.Query,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            #endregion
        }
        /// <summary>
        /// Registers one GET on the Ln() route with two required path parameters, Fv() and bq().
        /// The same route also carries the export PUT and the async delete.
        /// </summary>
        private static void AddProcDataGenericMethods(ref OpenApiDocument openApiDocument)
        {
            #region Get Proc Data 
            OpenApiOperation Process = AddOperation(ref openApiDocument, nu.oc.Ln(), nu.oc.LO(), OperationType.Get, nu.oc.A());

            Process.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.Fv(),
                Required = true,
                Description = nu.oc.LM(),
                AllowEmptyValue = false,
                In = ParameterLocation.Path,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            Process.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.bq(),
                Required = true,
                Description = nu.oc.Lo(),
                AllowEmptyValue = false,
                In = ParameterLocation.Path,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            #endregion
        }
        /// <summary>
        /// Registers a POST on the shared LL() route with a single path parameter. Its body is the
        /// generic example body from AddPostRequest.
        /// </summary>
        private static void AddTimeDataGenericMethods(ref OpenApiDocument openApiDocument)
        {
            #region Get Time Data
            OpenApiOperation MyTime = AddOperation(ref openApiDocument, nu.oc.LL(), nu.oc.LP(), OperationType.Post, nu.oc.A());

            MyTime.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.Fv(),
                Required = true,
                Description = nu.oc.Lp(),
                AllowEmptyValue = false,
                In = ParameterLocation.Path,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            // AddPostRequest replaces any RequestBody already on the operation, so it must run
            // after AddOperation has returned the stored instance.
            AddPostRequest(ref MyTime);

            #endregion
        }
        /// <summary>
        /// Registers a POST on its own LQ() route with one path parameter. Its body comes from
        /// AddManagerPostRequest, which differs from the generic body only in its example text.
        /// </summary>
        private static void AddManagerDataGenericMethods(ref OpenApiDocument openApiDocument)
        {
            #region Manager Data
            OpenApiOperation DataManager = AddOperation(ref openApiDocument, nu.oc.LQ(), nu.oc.Lq(), OperationType.Post, nu.oc.A());

            DataManager.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.Fv(),
                Required = true,
                Description = nu.oc.LR(),
                AllowEmptyValue = false,
                In = ParameterLocation.Path,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            AddManagerPostRequest(ref DataManager);

            #endregion
        }
        /// <summary>
        /// Registers a PUT on the shared LL() route with the same path and query parameters as the
        /// view GET, plus the generic example body.
        /// </summary>
        private static void AddReportDataGenericMethods(ref OpenApiDocument openApiDocument)
        {
            #region Report Data
            OpenApiOperation Report = AddOperation(ref openApiDocument, nu.oc.LL(), nu.oc.Lr(), OperationType.Put, nu.oc.A());

            Report.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.Fv(),
                Required = true,
                Description = nu.oc.LM(),
                AllowEmptyValue = false,
                In = ParameterLocation.Path,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            Report.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.Lm(),
                Required = true,
                Description = nu.oc.LN(),
                AllowEmptyValue = false,
                In = ParameterLocation.Query,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });


            AddPostRequest(ref Report);

            #endregion
        }
        /// <summary>
        /// Registers a PUT on the shared Ln() route. It has the same two path parameters as the
        /// process GET and the generic example body.
        /// </summary>
        private static void AddExportDataGenericMethods(ref OpenApiDocument openApiDocument)
        {
            #region Export View Data
            OpenApiOperation ExportView = AddOperation(ref openApiDocument, nu.oc.Ln(), nu.oc.LS(), OperationType.Put, nu.oc.A());

            ExportView.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.Fv(),
                Required = true,
                Description = nu.oc.Ls(),
                AllowEmptyValue = false,
                In = ParameterLocation.Path,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            ExportView.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.bq(),
                Required = true,
                Description = nu.oc.Lo(),
                AllowEmptyValue = false,
                In = ParameterLocation.Path,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            AddPostRequest(ref ExportView);

            #endregion
        }
        /// <summary>
        /// Registers six file operations: a DELETE on LL(), a DELETE on Ln(), and POSTs on Ly(),
        /// Lu() and Lw(), each with path or query parameters, followed by a GET on Lx() with
        /// neither parameters nor body.
        /// </summary>
        private static void AddFileMethods(ref OpenApiDocument openApiDocument)
        {
            #region Delete
            // This is the fourth verb registered on the LL() route, after GET, POST and PUT.
            // Registering a second DELETE there would make the operations dictionary throw.
            OpenApiOperation DeleteFile = AddOperation(ref openApiDocument, nu.oc.LL(), nu.oc.LT(), OperationType.Delete, nu.oc.A());

            DeleteFile.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.Fv(),
                Required = true,
                Description = nu.oc.Lt(),
                AllowEmptyValue = false,
                In = ParameterLocation.Path,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            DeleteFile.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.Lm(),
                Required = true,
                Description = nu.oc.LN(),
                AllowEmptyValue = false,
                In = ParameterLocation.Query,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            #endregion

            #region Delete Async
            OpenApiOperation DeleteFileAsync = AddOperation(ref openApiDocument, nu.oc.Ln(), nu.oc.LU(), OperationType.Delete, nu.oc.A());

            DeleteFileAsync.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.Fv(),
                Required = true,
                Description = nu.oc.Lt(),
                AllowEmptyValue = false,
                In = ParameterLocation.Path,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            DeleteFileAsync.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.bq(),
                Required = true,
                Description = nu.oc.Lo(),
                AllowEmptyValue = false,
                In = ParameterLocation.Path,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            #endregion

            #region Download
            // The download operation uses the Lv() path parameter instead of Fv() and is the only
            // parameter on this route. Its body is the generic example body.
            OpenApiOperation DownloadFile = AddOperation(ref openApiDocument, nu.oc.Ly(), nu.oc.LZ(), OperationType.Post, nu.oc.A());

            DownloadFile.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.Lv(),
                Required = true,
                Description = nu.oc.LW(),
                AllowEmptyValue = false,
                In = ParameterLocation.Path,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            AddPostRequest(ref DownloadFile);
            #endregion

            #region Update
            // Combines the Lv() and Fv() path parameters with the Lm() query parameter. Its
            // summary text LV() is also reused for the process-run operations of objects that lack
            // a single key.
            OpenApiOperation UpdateFile = AddOperation(ref openApiDocument, nu.oc.Lu(), nu.oc.LV(), OperationType.Post, nu.oc.A());

            UpdateFile.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.Lv(),
                Required = true,
                Description = nu.oc.LW(),
                AllowEmptyValue = false,
                In = ParameterLocation.Path,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            UpdateFile.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.Fv(),
                Required = true,
                Description = nu.oc.Lt(),
                AllowEmptyValue = false,
                In = ParameterLocation.Path,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            UpdateFile.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.Lm(),
                Required = true,
                Description = nu.oc.LN(),
                AllowEmptyValue = false,
                In = ParameterLocation.Query,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            AddPostRequest(ref UpdateFile);

            #endregion

            #region Update Async
            // Follows the update operation but swaps the query parameter for a third path
            // parameter, bq(). Its summary LX() is reused for the keyed process-run operations.
            OpenApiOperation UpdateFileAsync = AddOperation(ref openApiDocument, nu.oc.Lw(), nu.oc.LX(), OperationType.Post, nu.oc.A());

            UpdateFileAsync.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.Lv(),
                Required = true,
                Description = nu.oc.LW(),
                AllowEmptyValue = false,
                In = ParameterLocation.Path,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            UpdateFileAsync.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.Fv(),
                Required = true,
                Description = nu.oc.Lt(),
                AllowEmptyValue = false,
                In = ParameterLocation.Path,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            UpdateFileAsync.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.bq(),
                Required = true,
                Description = nu.oc.Lo(),
                AllowEmptyValue = false,
                In = ParameterLocation.Path,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            AddPostRequest(ref UpdateFileAsync);

            #endregion

            #region Upload
            // Only the route, verb, default response and tag are registered for this operation. No
            // parameters or request body are added.
            OpenApiOperation UploadFile = AddOperation(ref openApiDocument, nu.oc.Lx(), nu.oc.LY(), OperationType.Get, nu.oc.A());

            #endregion
        }
        /// <summary>
        /// Registers two GET login routes. Both have a required Fv() path parameter and the same
        /// four optional query parameters; the second route adds a required lf() path parameter.
        /// </summary>
        private static void AddAuthMethods(ref OpenApiDocument openApiDocument)
        {
            #region Login
            OpenApiOperation Login = AddOperation(ref openApiDocument, nu.oc.Lz(), nu.oc.lA(), OperationType.Get, nu.oc.A());

            Login.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.Fv(),
                Required = true,
                Description = nu.oc.LM(),
                AllowEmptyValue = false,
                In = ParameterLocation.Path,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            // Required is not set, so the parameter is optional. Nullable and AllowEmptyValue are
            // set to true to match that.
            Login.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.Lm(),
                Description = nu.oc.la(),
                AllowEmptyValue = true,
                In = ParameterLocation.Query,
                Schema = new OpenApiSchema()
                {
                    Nullable = true,
                    Type = nu.oc.fj()
                }
            });


            // Uses the lC() schema type, which is the same value CreateDataBasedInType treats as a
            // whole number. The default of 0 is written into the document only; nothing here
            // enforces it.
            Login.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.lB(),
                Description = nu.oc.lb(),
                AllowEmptyValue = true,
                In = ParameterLocation.Query,
                Schema = new OpenApiSchema()
                {
                    Default = new OpenApiInteger(0),
                    Nullable = true,
                    Type = nu.oc.lC()
                }
            });

            // Uses the same lC() type with a documented default of 5000. This pair of integer
            // parameters is repeated unchanged on the collection and data-view GETs.
            Login.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.lc(),
                Description = nu.oc.lD(),
                AllowEmptyValue = true,
                In = ParameterLocation.Query,
                Schema = new OpenApiSchema()
                {
                    Default = new OpenApiInteger(5000),
                    Nullable = true,
                    Type = nu.oc.lC()
                }
            });


            Login.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.ld(),
                Description = nu.oc.lE(),
                AllowEmptyValue = true,
                In = ParameterLocation.Query,
                Schema = new OpenApiSchema()
                {
                    Nullable = true,
                    Type = nu.oc.fj()
                }
            });
            #endregion

            #region Login Path
            // Repeats the login parameters on a separate route with a required lf() path
            // parameter. Any change to the login query parameters has to be made in both regions.
            OpenApiOperation LoginPath = AddOperation(ref openApiDocument, nu.oc.le(), nu.oc.lF(), OperationType.Get, nu.oc.A());

            LoginPath.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.Fv(),
                Required = true,
                Description = nu.oc.LM(),
                AllowEmptyValue = false,
                In = ParameterLocation.Path,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            LoginPath.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.lf(),
                Required = true,
                Description = nu.oc.lG(),
                AllowEmptyValue = false,
                In = ParameterLocation.Path,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            LoginPath.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.Lm(),
                Description = nu.oc.la(),
                AllowEmptyValue = true,
                In = ParameterLocation.Query,
                Schema = new OpenApiSchema()
                {
                    Nullable = true,
                    Type = nu.oc.fj()
                }
            });

            LoginPath.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.lB(),
                Description = nu.oc.lb(),
                AllowEmptyValue = true,
                In = ParameterLocation.Query,
                Schema = new OpenApiSchema()
                {
                    Default = new OpenApiInteger(0),
                    Nullable = true,
                    Type = nu.oc.lC()
                }
            });

            LoginPath.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.lc(),
                Description = nu.oc.lD(),
                AllowEmptyValue = true,
                In = ParameterLocation.Query,
                Schema = new OpenApiSchema()
                {
                    Default = new OpenApiInteger(5000),
                    Nullable = true,
                    Type = nu.oc.lC()
                }
            });


            LoginPath.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.ld(),
                Description = nu.oc.lE(),
                AllowEmptyValue = true,
                In = ParameterLocation.Query,
                Schema = new OpenApiSchema()
                {
                    Nullable = true,
                    Type = nu.oc.fj()
                }
            });

            #endregion
        }
        /// <summary>
        /// Registers two settings GET routes. One takes only the Fv() path parameter; the other
        /// also takes lf(), whose description is lJ() rather than the login's lG().
        /// </summary>
        private static void AddSettingsMethods(ref OpenApiDocument openApiDocument)
        {
            #region Navigation Settings
            OpenApiOperation NavigationSettings = AddOperation(ref openApiDocument, nu.oc.lg(), nu.oc.lH(), OperationType.Get, nu.oc.A());

            NavigationSettings.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.Fv(),
                Required = true,
                Description = nu.oc.lh(),
                AllowEmptyValue = false,
                In = ParameterLocation.Path,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            #endregion

            #region MenuOption Settings
            OpenApiOperation MenuOptionSettings = AddOperation(ref openApiDocument, nu.oc.lI(), nu.oc.li(), OperationType.Get, nu.oc.A());

            MenuOptionSettings.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.Fv(),
                Required = true,
                Description = nu.oc.lh(),
                AllowEmptyValue = false,
                In = ParameterLocation.Path,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });

            MenuOptionSettings.Parameters.Add(new OpenApiParameter()
            {
                Name = nu.oc.lf(),
                Required = true,
                Description = nu.oc.lJ(),
                AllowEmptyValue = false,
                In = ParameterLocation.Path,
                Schema = new OpenApiSchema()
                {
                    Nullable = false,
                    Type = nu.oc.fj()
                }
            });
            #endregion
        }
        /// <summary>
        /// Walks every ObjectSettings in the cached system settings and emits operations according
        /// to its WebAPI flags. Objects with exactly one key field get key-in-path routes; other
        /// objects carry the key as a query parameter. Any exception for an object stops the whole
        /// generation and is rethrown with that object's name.
        /// </summary>
        private static void AddCustomObjectMethods(ref OpenApiDocument openApiDocument, DataManager objDbController)
        {
            // Comes from the shared cache when present, so each call normally sees the same
            // instance that nested-collection handling in AddPropertysBasedFromDb also loads.
            SystemObjectSettings ruleObjects = LoadSystemObjectSettings();

            foreach (ObjectSettings objectOpt in ruleObjects.Objects().Values)
            {
                try
                {
                    // Exactly one key field selects the path-key shape. An object with zero keys,
                    // or with two or more, takes the query-parameter branch.
                    bool bHasTable = (objectOpt.KeyFields.Count == 1);

                    // Insert permission produces two POSTs on separate routes. Both bodies come
                    // from the database-backed overload; the second passes isTable true, so its
                    // schema is an array of the object shape.
                    if (objectOpt.WebAPICanInsert)
                    {
                        #region Post - Add
                        OpenApiOperation PostAdd = AddOperation(ref openApiDocument, nu.oc.lU() + objectOpt.ObjectName, nu.oc.lu() + objectOpt.Description + nu.oc.lV(), OperationType.Post, objectOpt.ObjectName);
                        AddPostBasedFromDb(objectOpt.ObjectName, objectOpt.Properties, ref PostAdd, objDbController, false);
                        #endregion

                        #region Put - Edit
                        OpenApiOperation PutEdit = AddOperation(ref openApiDocument, nu.oc.lv() + objectOpt.ObjectName, nu.oc.lW() + objectOpt.Description + nu.oc.lw(), OperationType.Post, objectOpt.ObjectName);
                        AddPostBasedFromDb(objectOpt.ObjectName, objectOpt.Properties, ref PutEdit, objDbController, true);
                        #endregion
                    }

                    // In this branch the route gets the lX() suffix and a bq() path parameter
                    // whose description is the text of the single key field.
                    if (bHasTable)
                    {
                        if (objectOpt.WebAPICanView)
                        {
                            #region Get - View
                            OpenApiOperation GetView = AddOperation(ref openApiDocument, nu.oc.lU() + objectOpt.ObjectName + nu.oc.lX(), nu.oc.lx() + objectOpt.Description + nu.oc.lY(), OperationType.Get, objectOpt.ObjectName);
                            GetView.Parameters.Add(new OpenApiParameter()
                            {
                                Name = nu.oc.bq(),
                                Required = true,
                                Description = objectOpt.KeyFields[0].ToString(),
                                AllowEmptyValue = false,
                                In = ParameterLocation.Path,
                                Schema = new OpenApiSchema()
                                {
                                    Nullable = false,
                                    Type = nu.oc.fj()
                                }
                            });
                            #endregion
                        }

                        if (objectOpt.WebAPICanEdit)
                        {
                            #region Put - Update
                            OpenApiOperation PutUpdate = AddOperation(ref openApiDocument, nu.oc.lU() + objectOpt.ObjectName + nu.oc.lX(), nu.oc.ly() + objectOpt.Description + nu.oc.lY(), OperationType.Put, objectOpt.ObjectName);
                            PutUpdate.Parameters.Add(new OpenApiParameter()
                            {
                                Name = nu.oc.bq(),
                                Required = true,
                                Description = objectOpt.KeyFields[0].ToString(),
                                AllowEmptyValue = false,
                                In = ParameterLocation.Path,
                                Schema = new OpenApiSchema()

                                {
                                    Nullable = false,
                                    Type = nu.oc.fj()
                                }
                            });

                            // Update bodies use the overload without database access. They list
                            // only the object's own visible properties and never include nested
                            // collections.
                            AddPostBasedFromDb(objectOpt.ObjectName, objectOpt.Properties, ref PutUpdate);
                            #endregion
                        }

                        if (objectOpt.WebAPICanDelete)
                        {
                            #region Delete - Delete
                            OpenApiOperation DeleteDelete = AddOperation(ref openApiDocument, nu.oc.lU() + objectOpt.ObjectName + nu.oc.lX(), nu.oc.lZ() + objectOpt.Description + nu.oc.lY(), OperationType.Delete, objectOpt.ObjectName);
                            DeleteDelete.Parameters.Add(new OpenApiParameter()
                            {
                                Name = nu.oc.bq(),
                                Required = true,
                                Description = objectOpt.KeyFields[0].ToString(),
                                AllowEmptyValue = false,
                                In = ParameterLocation.Path,
                                Schema = new OpenApiSchema()

                                {
                                    Nullable = false,
                                    Type = nu.oc.fj()
                                }
                            });
                            #endregion
                        }
                    }
                    else
                    {
                        // Without a single key, the view, update and delete routes drop the lX()
                        // suffix and take a required Lm() query parameter. Their summaries end in
                        // lz() instead of lY().
                        if (objectOpt.WebAPICanView)
                        {
                            #region Get - View
                            OpenApiOperation GetView = AddOperation(ref openApiDocument, nu.oc.lU() + objectOpt.ObjectName, nu.oc.lx() + objectOpt.Description + nu.oc.lz(), OperationType.Get, objectOpt.ObjectName);
                            GetView.Parameters.Add(new OpenApiParameter()
                            {
                                Name = nu.oc.Lm(),
                                Required = true,
                                Description = nu.oc.LN(),
                                AllowEmptyValue = false,
                                In = ParameterLocation.Query,
                                Schema = new OpenApiSchema()
                                {
                                    Nullable = false,
                                    Type = nu.oc.fj()
                                }
                            });
                            #endregion
                        }

                        if (objectOpt.WebAPICanEdit)
                        {
                            #region Put - Update
                            OpenApiOperation PutUpdate = AddOperation(ref openApiDocument, nu.oc.lU() + objectOpt.ObjectName, nu.oc.ly() + objectOpt.Description + nu.oc.lz(), OperationType.Put, objectOpt.ObjectName);
                            PutUpdate.Parameters.Add(new OpenApiParameter()
                            {
                                Name = nu.oc.Lm(),
                                Required = true,
                                Description = nu.oc.LN(),
                                AllowEmptyValue = false,
                                In = ParameterLocation.Query,
                                Schema = new OpenApiSchema()
                                {
                                    Nullable = false,
                                    Type = nu.oc.fj()
                                }
                            });

                            AddPostBasedFromDb(objectOpt.ObjectName, objectOpt.Properties, ref PutUpdate);
                            #endregion
                        }

                        if (objectOpt.WebAPICanDelete)
                        {
                            #region Delete - Delete
                            OpenApiOperation DeleteDelete = AddOperation(ref openApiDocument, nu.oc.lU() + objectOpt.ObjectName, nu.oc.lZ() + objectOpt.Description + nu.oc.lz(), OperationType.Delete, objectOpt.ObjectName);
                            DeleteDelete.Parameters.Add(new OpenApiParameter()
                            {
                                Name = nu.oc.Lm(),
                                Required = true,
                                Description = nu.oc.LN(),
                                AllowEmptyValue = false,
                                In = ParameterLocation.Query,
                                Schema = new OpenApiSchema()
                                {
                                    Nullable = false,
                                    Type = nu.oc.fj()
                                }
                            });
                            #endregion
                        }
                    }

                    // View permission also adds a parameterless GET on the MA() route. This does
                    // not depend on the key shape.
                    if (objectOpt.WebAPICanView)
                    {
                        #region Get - NewItem
                        OpenApiOperation GetNewItem = AddOperation(ref openApiDocument, nu.oc.MA() + objectOpt.ObjectName, nu.oc.lx() + objectOpt.ObjectName + nu.oc.Ma(), OperationType.Get, objectOpt.ObjectName);
                        #endregion
                    }

                    // Adds a collection GET on the MB() route with the four optional query
                    // parameters also used on the login routes.
                    if (objectOpt.WebAPICanViewCollection)
                    {
                        #region Get - Collection
                        OpenApiOperation GetCollection = AddOperation(ref openApiDocument, nu.oc.MB() + objectOpt.ObjectName, nu.oc.lx() + objectOpt.ObjectName + nu.oc.Mb(), OperationType.Get, objectOpt.ObjectName);
                        GetCollection.Parameters.Add(new OpenApiParameter()
                        {
                            Name = nu.oc.Lm(),
                            Description = nu.oc.la(),
                            AllowEmptyValue = true,
                            In = ParameterLocation.Query,
                            Schema = new OpenApiSchema()
                            {
                                Nullable = true,
                                Type = nu.oc.fj()
                            }
                        });
                        GetCollection.Parameters.Add(new OpenApiParameter()
                        {
                            Name = nu.oc.lB(),
                            Description = nu.oc.lb(),
                            AllowEmptyValue = true,
                            In = ParameterLocation.Query,
                            Schema = new OpenApiSchema()
                            {
                                Default = new OpenApiInteger(0),
                                Nullable = true,
                                Type = nu.oc.lC()
                            }
                        });

                        GetCollection.Parameters.Add(new OpenApiParameter()
                        {
                            Name = nu.oc.lc(),
                            Description = nu.oc.lD(),
                            AllowEmptyValue = true,
                            In = ParameterLocation.Query,
                            Schema = new OpenApiSchema()
                            {
                                Default = new OpenApiInteger(5000),
                                Nullable = true,
                                Type = nu.oc.lC()
                            }
                        });

                        GetCollection.Parameters.Add(new OpenApiParameter()
                        {
                            Name = nu.oc.ld(),
                            Description = nu.oc.lE(),
                            AllowEmptyValue = true,
                            In = ParameterLocation.Query,
                            Schema = new OpenApiSchema()
                            {
                                Nullable = true,
                                Type = nu.oc.fj()
                            }
                        });


                        #endregion
                    }

                    // Each data view that allows viewing adds two GETs: a collection route made of
                    // MB(), the object name, bU() and the view name, and a matching MA() route
                    // with no parameters.
                    foreach (var dataViewOpt in objectOpt.DataViews.Values)
                    {
                        if (dataViewOpt.WebApiCanView)
                        {
                            #region Get - Collection View
                            OpenApiOperation GetCollectionView = AddOperation(ref openApiDocument, nu.oc.MB() + objectOpt.ObjectName + nu.oc.bU() + dataViewOpt.Name, nu.oc.lx() + objectOpt.ObjectName + nu.oc.MC() + dataViewOpt.Name + nu.oc.Mc(), OperationType.Get, objectOpt.ObjectName);

                            GetCollectionView.Parameters.Add(new OpenApiParameter()
                            {
                                Name = nu.oc.Lm(),
                                Description = nu.oc.la(),
                                AllowEmptyValue = true,
                                In = ParameterLocation.Query,
                                Schema = new OpenApiSchema()
                                {
                                    Nullable = true,
                                    Type = nu.oc.fj()
                                }
                            });
                            GetCollectionView.Parameters.Add(new OpenApiParameter()
                            {
                                Name = nu.oc.lB(),
                                Description = nu.oc.lb(),
                                AllowEmptyValue = true,
                                In = ParameterLocation.Query,
                                Schema = new OpenApiSchema()
                                {
                                    Default = new OpenApiInteger(0),
                                    Nullable = true,
                                    Type = nu.oc.lC()
                                }
                            });

                            GetCollectionView.Parameters.Add(new OpenApiParameter()
                            {
                                Name = nu.oc.lc(),
                                Description = nu.oc.lD(),
                                AllowEmptyValue = true,
                                In = ParameterLocation.Query,
                                Schema = new OpenApiSchema()
                                {
                                    Default = new OpenApiInteger(5000),
                                    Nullable = true,
                                    Type = nu.oc.lC()
                                }
                            });

                            GetCollectionView.Parameters.Add(new OpenApiParameter()
                            {
                                Name = nu.oc.ld(),
                                Description = nu.oc.lE(),
                                AllowEmptyValue = true,
                                In = ParameterLocation.Query,
                                Schema = new OpenApiSchema()
                                {
                                    Nullable = true,
                                    Type = nu.oc.fj()
                                }
                            });


                            #endregion

                            #region Get - Collection NewItem 
                            OpenApiOperation GetCollectionNewItem = AddOperation(ref openApiDocument, nu.oc.MA() + objectOpt.ObjectName + nu.oc.bU() + dataViewOpt.Name, nu.oc.lx() + objectOpt.ObjectName + nu.oc.MD() + dataViewOpt.Name + nu.oc.Mc(), OperationType.Get, objectOpt.ObjectName);
                            #endregion
                        }
                    }

                    // Processes owned by the object produce POSTs. Whether the route uses a key
                    // path parameter or an Lm() query parameter follows the same single-key test
                    // as the CRUD routes.
                    foreach (var objProcessOpt in objectOpt.ProcessCollection.Values)
                    {
                        // A ProcessConfig is built per process to read its WebApiCanView flag and
                        // its Params. Params supplies the request body properties in place of the
                        // object's own properties.
                        ProcessConfig processConfig = new ProcessConfig(objProcessOpt.ProcessName);

                        if (processConfig.WebApiCanView)
                        {
                            if (bHasTable)
                            {
                                #region Post - Process Run
                                // The route is built from the process's own ObjectName, which may
                                // differ from objectOpt.ObjectName. The tag, however, groups the
                                // operation under the object being walked.
                                OpenApiOperation PostProcess = AddOperation(ref openApiDocument, nu.oc.Md() + objProcessOpt.ProcessName + nu.oc.bU() + objProcessOpt.ObjectName + nu.oc.lX(), nu.oc.LX(), OperationType.Post, objectOpt.ObjectName);
                                PostProcess.Parameters.Add(new OpenApiParameter()
                                {
                                    Name = nu.oc.bq(),
                                    Required = true,
                                    Description = objectOpt.KeyFields[0].ToString(),
                                    AllowEmptyValue = false,
                                    In = ParameterLocation.Path,
                                    Schema = new OpenApiSchema()
                                    {
                                        Nullable = false,
                                        Type = nu.oc.fj()
                                    }
                                });

                                AddPostBasedFromDb(objProcessOpt.ProcessName, processConfig.Params, ref PostProcess);
                                #endregion                              
                            }
                            else
                            {
                                #region Post - Process Run  
                                OpenApiOperation PostProcess = AddOperation(ref openApiDocument, nu.oc.Md() + objProcessOpt.ProcessName + nu.oc.bU() + objProcessOpt.ObjectName, nu.oc.LV(), OperationType.Post, objectOpt.ObjectName);
                                PostProcess.Parameters.Add(new OpenApiParameter()
                                {
                                    Name = nu.oc.Lm(),
                                    Required = true,
                                    Description = nu.oc.LN(),
                                    AllowEmptyValue = false,
                                    In = ParameterLocation.Query,
                                    Schema = new OpenApiSchema()
                                    {
                                        Nullable = false,
                                        Type = nu.oc.fj()
                                    }
                                });

                                AddPostBasedFromDb(objProcessOpt.ProcessName, processConfig.Params, ref PostProcess);
                                #endregion
                            }
                        }

                    }

                    // Processes are also taken from the object's parent collection, looked up by
                    // ParentName and cast to ObjectSettings. A missing entry or a failed cast ends
                    // up in the catch below with this object's name.
                    foreach (var objProcessOpt in ((ObjectSettings)ruleObjects.Collections()[objectOpt.ParentName]).ProcessCollection.Values)
                    {
                        ProcessConfig processConfig = new ProcessConfig(objProcessOpt.ProcessName);

                        if (processConfig.WebApiCanView)
                        {
                            #region Post - Process Run
                            OpenApiOperation PostProcess = AddOperation(ref openApiDocument, nu.oc.Md() + objProcessOpt.ProcessName + nu.oc.bU() + objProcessOpt.ObjectName, nu.oc.ME(), OperationType.Post, objectOpt.ObjectName);
                            PostProcess.Parameters.Add(new OpenApiParameter()
                            {
                                Name = nu.oc.Lm(),
                                Required = true,
                                Description = nu.oc.LN(),
                                AllowEmptyValue = false,
                                In = ParameterLocation.Query,
                                Schema = new OpenApiSchema()
                                {
                                    Nullable = false,
                                    Type = nu.oc.fj()
                                }
                            });

                            AddPostBasedFromDb(objProcessOpt.ProcessName, processConfig.Params, ref PostProcess);
                            #endregion
                        }
                    }

                }
                catch (Exception e)
                {
                    // Only the inner message is kept: the original exception type and stack trace
                    // are replaced by a plain Exception whose text includes the object name.
                    throw new Exception(nu.oc.Me() + objectOpt.ObjectName + nu.oc.lN() + e.Message.ToString());
                }
            }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Creates the path item on first use, adds an operation for the given verb, and returns
        /// the stored instance so callers can add parameters and a body to it. The same route and
        /// verb registered twice makes the operations dictionary throw ArgumentException. The
        /// document object is changed in place and never reassigned.
        /// </summary>
        private static OpenApiOperation AddOperation(ref OpenApiDocument openApiDocument, string route, string summary, OperationType type, string controller = "")
        {
            #region Create the basic operation object
            if (!openApiDocument.Paths.ContainsKey(route))
            {
                openApiDocument.Paths.Add(route, new OpenApiPathItem { });
            }

            var resultado = openApiDocument.Paths[route].Operations;

            // Every operation starts with a single lj() response, described by lK(), and an empty
            // parameter list that callers fill in afterward.
            resultado.Add(
                type,
                new OpenApiOperation
                {
                    Summary = summary,
                    Responses = new OpenApiResponses()
                                    {
                                        { nu.oc.lj(), new OpenApiResponse(){ Description = nu.oc.lK() } }
                                    },
                    Parameters = new List<OpenApiParameter>()
                });
            #endregion

            #region Get the operation tags
            // An empty or null controller gets the shared kZ()/kz() tag. Any other value becomes a
            // bare tag named after the controller, which groups object operations by object name.
            if (string.IsNullOrEmpty(controller))
            {
                openApiDocument.Paths[route].Operations[type].Tags.Add(new OpenApiTag
                {
                    Name = nu.oc.kZ(),
                    Description = nu.oc.kz()
                });
            }
            else
            {
                openApiDocument.Paths[route].Operations[type].Tags.Add(new OpenApiTag
                {
                    Name = controller
                });
            }
            #endregion

            #region Return current APIMethod object
            return openApiDocument.Paths[route].Operations[type];
            #endregion
        }
        /// <summary>
        /// Runs the query formatted from ll() and the controller name through the caller's open
        /// DataManager. The resulting table is passed once to the recursive builder, which reuses
        /// it at every nesting depth.
        /// </summary>
        private static void AddPostBasedFromDb(string controller, Objects.Settings.ObjectPropertyCollection props, ref OpenApiOperation postMethod, DataManager dbController, bool isTable = false)
        {
            DataTable dtColumns = dbController.DataTable(string.Format(nu.oc.ll(), controller));

            OpenApiSchema postBody = AddPropertysBasedFromDb(controller, controller, props, dtColumns, isTable);

            // Replaces any body already present. The schema is registered under the Lk() media
            // type, with an encoding entry of the same type.
            postMethod.RequestBody = new OpenApiRequestBody();

            postMethod.RequestBody.Content.Add(nu.oc.Lk(), new OpenApiMediaType()
            {
                Encoding = new Dictionary<string, OpenApiEncoding>()
            {
                {nu.oc.Lk(), new OpenApiEncoding() {ContentType = nu.oc.Lk()} }
            },
                Schema = postBody
            });
        }
        /// <summary>
        /// Builds an object schema from the visible properties and then, unless isTable is set,
        /// attaches nested collection schemas found in dtColumns by recursing. mainController keys
        /// the option cache, while controller is the path used to find child rows.
        /// </summary>
        private static OpenApiSchema AddPropertysBasedFromDb(string mainController, string controller, Objects.Settings.ObjectPropertyCollection props, DataTable dtColumns, bool isTable = false)
        {
            // Required is a SortedSet, so the required names are written in sorted order and each
            // name appears at most once.
            OpenApiSchema newBody = new OpenApiSchema { Type = nu.oc.cB(), Required = new SortedSet<string>() };

            foreach (Objects.Settings.ObjectProperty modelColumn in props.Values)
            {
                try
                {
                    // Properties that fail IsValuableType or are marked WebApiHidden are skipped
                    // entirely. They never appear in the body and never count as required.
                    if (modelColumn.IsValuableType() && !modelColumn.WebApiHidden)
                    {
                        string columnType = TranslateDbDataType(modelColumn.DataType);

                        // Nullable is the inverse of IsRequired, and the default value is
                        // converted to match the translated type. The description always ends with
                        // the BZ() separator, so the option list can be appended directly.
                        OpenApiSchema propBody = new OpenApiSchema
                        {
                            Type = columnType,
                            Title = modelColumn.Label,
                            Nullable = !modelColumn.IsRequired,
                            Default = CreateDataBasedInType(modelColumn.DefaultValue, columnType),
                            Description = modelColumn.DescriptionInApi + nu.oc.BZ()
                        };

                        // For properties whose values are listed, each option row adds a line made
                        // of the value, lM() and the display text to the description. Each value
                        // is also added to Enum as a string, even when the schema type is numeric.
                        if (modelColumn.ShowValuesInApi)
                        {
                            Translator myTranslator = new Translator();

                            // The cached option table is keyed by mainController. For a nested
                            // collection this is the child object's name, not the joined path.
                            DataTable dtValues = GetOptions(mainController, modelColumn);

                            string sResults = nu.oc.BZ() + myTranslator.Translate(nu.oc.El(), eTranslation_Areas.catTranslationID_UI_Generic) + nu.oc.ka();

                            foreach (DataRow rwOption in dtValues.Rows)
                            {
                                sResults += nu.oc.BZ() + rwOption[modelColumn.SQLValueField].ToString() + nu.oc.lM() + rwOption[modelColumn.SQLDisplayField].ToString();
                                propBody.Enum.Add(new OpenApiString(rwOption[modelColumn.SQLValueField].ToString()));
                            }

                            propBody.Description += sResults;
                        }

                        // Properties.Add throws if two visible properties share a name. The catch
                        // below then rethrows with that property's name.
                        newBody.Properties.Add(modelColumn.Name, propBody);

                        if (modelColumn.IsRequired)
                        {
                            newBody.Required.Add(modelColumn.Name);
                        }
                    }
                }
                catch (Exception e)
                {
                    throw new Exception(nu.oc.lm() + modelColumn.Name + nu.oc.lN() + e.Message);
                }
            }

            // Array-shaped bodies skip nested collections, so only the top-level object of a
            // non-array body gains the lo() property.
            if (!isTable)
            {
                // Keeps only the direct children of controller: rows whose nU() value starts with
                // controller plus Bw() and contains exactly one more '|' than controller. For a
                // controller with no '|', a row value with one '|' is kept and a row value with
                // two is skipped. The deeper row is picked up later, when the recursive call runs
                // for its parent.
                EnumerableRowCollection<DataRow> dtForeingCollections = dtColumns.AsEnumerable().Where(r => r.Field<string>(nu.oc.nU()).StartsWith(controller + nu.oc.Bw()) && r.Field<string>(nu.oc.nU()).Count(cc => cc == '|') == controller.Count(cc => cc == '|') + 1);

                if (dtForeingCollections.Count() > 0)
                {
                    SystemObjectSettings ruleObjects = LoadSystemObjectSettings();
                    OpenApiSchema collectionItemsBody = new OpenApiSchema { Type = nu.oc.cB() };

                    foreach (DataRow foreingCollection in dtForeingCollections)
                    {
                        // Recurses with the child's object properties from the cached settings and
                        // the extended path as controller, so grandchildren are found one level at
                        // a time. A child object name missing from Objects() throws from the
                        // indexer.
                        OpenApiSchema postForeingBody = AddPropertysBasedFromDb(foreingCollection[nu.oc.ln()].ToString(), controller + nu.oc.Bw() + foreingCollection[nu.oc.ln()].ToString(), ruleObjects.Objects()[foreingCollection[nu.oc.ln()].ToString()].Properties, dtColumns);

                        // Each child becomes an array-typed property named from the hL() column,
                        // with the child's object schema as items.
                        collectionItemsBody.Properties.Add(foreingCollection[nu.oc.hL()].ToString(), new OpenApiSchema { Type = nu.oc.lO(), Items = postForeingBody });
                    }

                    // If a visible property already uses the lo() name, the collections schema is
                    // dropped rather than added. This avoids a duplicate-key exception.
                    if (!newBody.Properties.ContainsKey(nu.oc.lo()))
                    {
                        newBody.Properties.Add(nu.oc.lo(), collectionItemsBody);
                    }
                }
            }

            // With isTable, the whole object schema becomes the items of an array schema. This is
            // how the second insert POST describes several rows at once.
            if (isTable)
            {
                return new OpenApiSchema { Type = nu.oc.lO(), Items = newBody };
            }

            return newBody;
        }

        /// <summary>
        /// Sets a body of the cB() type with a fixed example string from lk(). Any existing body on
        /// the operation is overwritten.
        /// </summary>
        private static void AddPostRequest(ref OpenApiOperation operation)
        {
            operation.RequestBody = new OpenApiRequestBody();

            operation.RequestBody.Content.Add(nu.oc.Lk(), new OpenApiMediaType()
            {
                Encoding = new Dictionary<string, OpenApiEncoding>()
            {
                {nu.oc.Lk(), new OpenApiEncoding() {ContentType = nu.oc.Lk()} }
            },
                Schema = new OpenApiSchema()
                {
                    Type = nu.oc.cB(),
                    Example = new OpenApiString(nu.oc.lk()),
                }
            });
        }

        /// <summary>
        /// Identical to AddPostRequest except for the example text from lL().
        /// </summary>
        private static void AddManagerPostRequest(ref OpenApiOperation operation)
        {
            operation.RequestBody = new OpenApiRequestBody();

            operation.RequestBody.Content.Add(nu.oc.Lk(), new OpenApiMediaType()
            {
                Encoding = new Dictionary<string, OpenApiEncoding>()
            {
                {nu.oc.Lk(), new OpenApiEncoding() {ContentType = nu.oc.Lk()} }
            },
                Schema = new OpenApiSchema()
                {
                    Type = nu.oc.cB(),
                    Example = new OpenApiString(nu.oc.lL()),
                }
            });
        }

        /// <summary>
        /// Repeats the property loop of AddPropertysBasedFromDb without database metadata. There
        /// are no nested collections and no array wrapping, and controller doubles as the option
        /// cache key. Changes to how properties are mapped must be made in both methods.
        /// </summary>
        private static void AddPostBasedFromDb(string controller, Objects.Settings.ObjectPropertyCollection props, ref OpenApiOperation postMethod)
        {
            OpenApiSchema postBody = new OpenApiSchema { Type = nu.oc.cB(), Required = new SortedSet<string>() };

            foreach (Objects.Settings.ObjectProperty modelColumn in props.Values)
            {
                try
                {
                    if (modelColumn.IsValuableType() && !modelColumn.WebApiHidden)
                    {
                        string columnType = TranslateDbDataType(modelColumn.DataType);

                        OpenApiSchema propBody = new OpenApiSchema
                        {
                            Type = columnType,
                            Title = modelColumn.Label,
                            Nullable = !modelColumn.IsRequired,
                            Default = CreateDataBasedInType(modelColumn.DefaultValue, columnType),
                            Description = modelColumn.DescriptionInApi + nu.oc.BZ()
                        };

                        if (modelColumn.ShowValuesInApi)
                        {
                            Translator myTranslator = new Translator();

                            DataTable dtValues = GetOptions(controller, modelColumn);

                            string sResults = nu.oc.BZ() + myTranslator.Translate(nu.oc.El(), eTranslation_Areas.catTranslationID_UI_Generic) + nu.oc.ka();

                            foreach (DataRow rwOption in dtValues.Rows)
                            {
                                sResults += nu.oc.BZ() + rwOption[modelColumn.SQLValueField].ToString() + nu.oc.lM() + rwOption[modelColumn.SQLDisplayField].ToString();
                                propBody.Enum.Add(new OpenApiString(rwOption[modelColumn.SQLValueField].ToString()));
                            }

                            propBody.Description += sResults;
                        }

                        postBody.Properties.Add(modelColumn.Name, propBody);

                        if (modelColumn.IsRequired)
                        {
                            postBody.Required.Add(modelColumn.Name);
                        }
                    }
                }
                catch (Exception e)
                {
                    throw new Exception(nu.oc.lm() + modelColumn.Name + nu.oc.lN() + e.Message);
                }
            }

            // The body is attached only after every property has been processed. A failing
            // property therefore leaves the operation without a body before the exception
            // propagates.
            postMethod.RequestBody = new OpenApiRequestBody();

            postMethod.RequestBody.Content.Add(nu.oc.Lk(), new OpenApiMediaType()
            {
                Encoding = new Dictionary<string, OpenApiEncoding>()
            {
                {nu.oc.Lk(), new OpenApiEncoding() {ContentType = nu.oc.Lk()} }
            },
                Schema = postBody
            });
        }
        /// <summary>
        /// Returns the option rows for one property. It reads them from the cache under a key built
        /// from lP(), the controller, gN() and the property name, and on a miss runs the property's
        /// decrypted SQL on its own connection and caches the result.
        /// </summary>
        private static DataTable GetOptions(string controller, ObjectProperty ObjPropertySettings)
        {
            // The key does not include the connection id, so two properties with the same
            // controller and name share one cached table.
            DataTable dtValues = (System.Data.DataTable)MyCache.GetItem(nu.oc.lP() + controller + nu.oc.gN() + ObjPropertySettings.Name);
            if (dtValues == null)
            {
                OBRIVIA.Data.DataManager dbController = new OBRIVIA.Data.DataManager(ObjPropertySettings.ConnStringId, false);

                try
                {
                    Encryption cryptoTest = new Encryption();
                    // SQLSentence is decrypted just before use, and the query runs against the
                    // property's ConnStringId rather than the connection used for column metadata.
                    dtValues = dbController.DataTable(cryptoTest.DeCrypt(ObjPropertySettings.SQLSentence));
                    // The table is cached with -1 as the third argument, unlike the two-hour span
                    // used for the object settings.
                    MyCache.AddItem(nu.oc.lP() + controller + nu.oc.gN() + ObjPropertySettings.Name, dtValues, -1);
                }
                catch (Exception e)
                {
                    throw e;
                }
                finally
                {
                    // The connection opened for the option query is closed on both success and
                    // failure, because the close sits in the finally block.
                    if (dbController != null)
                    {
                        dbController.Close();
                    }
                }
            }


            return dtValues;
        }
        /// <summary>
        /// Lower-cases the database type name and picks the first matching family by substring: the
        /// lC() group, then the fC()/lq() group, then the lr()/fb()/lS()/ls() group, falling back
        /// to fj(). A name that contains markers from two groups gets the earlier group. A null
        /// type name throws on ToLower.
        /// </summary>
        private static string TranslateDbDataType(string dbEntityDataType)
        {
            dbEntityDataType = dbEntityDataType.ToLower();

            if (dbEntityDataType.Contains(nu.oc.lC()) || dbEntityDataType.Contains(nu.oc.lp()) || dbEntityDataType.Contains(nu.oc.lQ()))
            {
                return nu.oc.lC();
            }
            else if (dbEntityDataType.Contains(nu.oc.fC()) || dbEntityDataType.Contains(nu.oc.lq()))
            {
                return nu.oc.lR();
            }
            else if (dbEntityDataType.Contains(nu.oc.lr()) || dbEntityDataType.Contains(nu.oc.fb()) || dbEntityDataType.Contains(nu.oc.lS()) || dbEntityDataType.Contains(nu.oc.ls()))
            {
                return nu.oc.lT();
            }
            else
            {
                return nu.oc.fj();
            }
        }
        /// <summary>
        /// Turns a default value string into a typed OpenAPI value for the translated type. It
        /// returns null for blank input, so no default is emitted. When parsing fails it falls back
        /// to the raw string: for an integer-family type, "12.5" fails int.Parse and becomes the
        /// string "12.5".
        /// </summary>
        private static IOpenApiAny CreateDataBasedInType(string sValueToCast, string sViewControlType)
        {
            if (Util.IsBlank(sValueToCast))
            {
                return null;
            }

            IOpenApiAny result;
            // Tests the same marker groups as TranslateDbDataType, but against the already
            // translated type. An lC() result enters the integer branch and an lR() result enters
            // the boolean branch.
            if (sViewControlType.Contains(nu.oc.lC()) || sViewControlType.Contains(nu.oc.lp()) || sViewControlType.Contains(nu.oc.lQ()))
            {
                try
                {
                    // int.Parse uses the current culture and rejects values outside the Int32
                    // range. Overflowing input therefore takes the string fallback as well.
                    result = new OpenApiInteger(int.Parse(sValueToCast));
                }
                catch (Exception)
                {
                    result = new OpenApiString(sValueToCast);
                }
            }
            else if (sViewControlType.Contains(nu.oc.lR()) || sViewControlType.Contains(nu.oc.lq()))
            {
                try
                {
                    // Any exception from Util.ConvertToBoolean is caught here, and the value is
                    // kept as a string instead.
                    result = new OpenApiBoolean(Util.ConvertToBoolean(sValueToCast));
                }
                catch (Exception)
                {
                    result = new OpenApiString(sValueToCast);
                }
            }
            else if (sViewControlType.Contains(nu.oc.lr()) || sViewControlType.Contains(nu.oc.fb()) || sViewControlType.Contains(nu.oc.lS()) || sViewControlType.Contains(nu.oc.ls()))
            {
                try
                {
                    // double.Parse uses the current culture, so the decimal separator it accepts
                    // depends on the server's culture settings.
                    result = new OpenApiDouble(double.Parse(sValueToCast));
                }
                catch (Exception)
                {
                    result = new OpenApiString(sValueToCast);
                }
            }
            else
            {
                // Types outside all three groups keep the value as a plain string, without any
                // parse attempt.
                return new OpenApiString(sValueToCast);
            }

            return result;
        }
        /// <summary>
        /// Returns the system object settings from the cache, or builds them from the configuration
        /// connection and caches them under lt() for two hours with a true flag. Callers in this
        /// class share that instance.
        /// </summary>
        private static SystemObjectSettings LoadSystemObjectSettings()
        {
            // The connection collection is constructed on every call, including cache hits, even
            // though only the miss path reads its ConfConnString and ConfConnDbType.
            UserConnectionCollection connDef = new UserConnectionCollection(nu.oc.v(), nu.oc.dL());
            SystemObjectSettings objRules;

            if (MyCache.GetItem(nu.oc.lt()) == null)
            {
                objRules = new SystemObjectSettings(connDef.ConfConnString, connDef.ConfConnDbType, false);
                MyCache.AddItem(nu.oc.lt(), objRules, (new TimeSpan(2, 0, 0)), true);
            }
            else
            {
                // On a hit, the cached object is cast back to SystemObjectSettings, so anything
                // else stored under lt() would throw InvalidCastException.
                objRules = (SystemObjectSettings)MyCache.GetItem(nu.oc.lt());
            }
            return objRules;
        }
        #endregion
    }
}
