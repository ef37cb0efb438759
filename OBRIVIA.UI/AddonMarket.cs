/*
 * Queries a module's remote addon catalogue, marks which entries are already installed or have a
 * newer release by comparing them with the local Modules table, and downloads a chosen addon
 * archive into App_Data/Addons. GetAddons and DownloadAddon both read the module's base Path from
 * the global environment settings and stop with an error when it is blank. GetAddons returns
 * installed addons first, then the rest by title. DownloadAddon takes an id and version, like
 * those GetAddons returns, and writes {id}-{version}.zip. Every exception is rethrown wrapped in a
 * LocalizedException.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net.Http;
using Newtonsoft.Json.Linq;
using OBRIVIA.Web;
using OBRIVIA.Environment;
using OBRIVIA.Exceptions;
using OBRIVIA.Localization;
using OBRIVIA.Utilities.General;
using OBRIVIA.Data;

namespace OBRIVIA.UI
{
    public class AddonMarket
    {
        /// <summary>
        /// Serializable wrapper for the filtered, sorted list that GetAddons builds.
        /// </summary>
        [Serializable]
        public class AddonMarketHelper
        {
            public List<AddonInfo> Addons { get; set; }
        }

        /// <summary>
        /// One catalogue entry. Installed is set when Id exactly matches a ModuleName row. Update
        /// is set only when the entry is installed and its remote Version is greater than the
        /// installed one.
        /// </summary>
        public class AddonInfo
        {
            public string Id { get; set; }
            public string Description { get; set; }
            public string Title { get; set; }
            public string Version { get; set; }
            public List<string> Authors { get; set; }
            public List<string> Tags { get; set; }
            public string IconUrl { get; set; }
            public bool Installed { get; set; }
            public bool Update { get; set; }
        }

        public static AddonMarketHelper GetAddons(string moduleName)
        {
            // Abrimos conexión global para todos los módulos
            DataManager dmUserSec = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings[Constants.INTERNAL_CONNECTION]);
            // The connection is created before the try, so the finally closes it on every path
            // after this point, including when the catalogue call or version parsing fails.
            try
            {
                // 1) env info
                ModuleDefinition mdl = GlobalVars.ConfToken.EnvironmentSettings.GetModule(moduleName);
                if (Util.IsBlank(mdl.Path))
                    throw new LocalizedException("Controller is Empty", LocalizedException.SeverityTypes.Error);

                var current = (ICurrent)ServiceProvider.Provider.GetService(typeof(ICurrent));
                // The current product name is lowercased and a fixed prefix is removed. For
                // example, a key of "global" gives the filter {"global"}, while any other key k
                // gives {k, "global"}.
                string appKey = current.LGetCurrentProduct().ToLower().Replace("syncbim ", "");
                string[] tagsFilter = appKey != "global" ? new[] { appKey, "global" } : new[] { appKey };

                var result = new AddonMarketHelper { Addons = new List<AddonInfo>() };

                // URLs y timeout
                string marketUrl = mdl.Path.TrimEnd('/') + "/api/modules?limit=100&page=0&sortMode=last_release&tags=SyncBIM&compatibility=90";

                // Llamada a la API externa
                using (var client = new HttpClient())
                {
                    // The query asks for at most 100 modules from page 0, so entries beyond that
                    // are never listed. The call blocks until the response arrives.
                    var resp = client.GetAsync(marketUrl).Result;

                    // A non-success status does not throw here. The method then returns an empty
                    // list.
                    if (resp.IsSuccessStatusCode)
                    {
                        var root = JObject.Parse(resp.Content.ReadAsStringAsync().Result);
                        var modules = (JArray)root["modules"];

                        // The Modules table is queried only when the catalogue returned at least
                        // one entry.
                        if (modules != null && modules.Count > 0)
                        {
                            string sql = @"SELECT ModuleName, Version
                                    FROM Modules";
                            // ToDictionary uses the default case-sensitive string comparer, so a
                            // catalogue Id must match ModuleName exactly. Two rows with the same
                            // ModuleName make ToDictionary throw, and the catch wraps that
                            // exception.
                            var dtModules = dmUserSec.DataTable(sql);

                            // --- 2) Construimos el diccionario ModuleName → Version ---
                            var installedModules = dtModules
                                .AsEnumerable()
                                .ToDictionary(
                                    row => row.Field<string>("ModuleName"),
                                    row => row.Field<string>("Version")
                                );

                            // --- 3) Ahora recorremos los módulos de la API ---
                            foreach (JToken tk in modules)
                            {
                                // Each entry must be a JSON object with id, name and version keys.
                                // If one of those keys is missing, the indexer yields null and
                                // ToString throws. Description, authors, tags and iconUrl may be
                                // absent.
                                var obj = (JObject)tk;

                                // Construir AddonInfo
                                var info = new AddonInfo
                                {
                                    Id = obj[Constants.ID].ToString(),
                                    Description = obj["description"]?.ToString(),
                                    Title = obj["name"].ToString(),
                                    Version = obj[Constants.VERSION].ToString(),
                                    Authors = obj["authors"]?.ToObject<List<string>>(),
                                    Tags = obj["tags"]?.ToObject<List<string>>(),
                                    IconUrl = obj["iconUrl"]?.ToString()
                                };

                                // Filtrar por tags
                                if (info.Tags == null ||
                                    !tagsFilter.Any(f => info.Tags.Any(t => t.Equals(f, StringComparison.OrdinalIgnoreCase))))
                                {
                                    // An entry is skipped when it has no tags or when none of its
                                    // tags equals a filter value, ignoring case. For example, tags
                                    // ["Tools","GLOBAL"] pass the filter {"x","global"}.
                                    continue;
                                }

                                // --- 4) Mirar si está instalado y comparar versiones ---
                                if (installedModules.TryGetValue(info.Id, out var installedVersion))
                                {
                                    info.Installed = true;

                                    // System.Version needs two to four numeric parts, so the
                                    // comparison is numeric per part: installed "1.2" against
                                    // remote "1.10" sets Update, because 10 > 2. A value such as
                                    // "1.0-beta" throws a FormatException, and a null installed
                                    // version throws an ArgumentNullException; both are wrapped
                                    // below.
                                    var installedVer = new Version(installedVersion);
                                    if (new Version(info.Version) > installedVer)
                                    {
                                        info.Update = true;
                                    }
                                }

                                // Añadir al resultado
                                result.Addons.Add(info);
                            }
                        }
                    }
                }

                // Ordenar: primero instalados, después el resto alfabéticamente
                result.Addons = result.Addons
                    .OrderByDescending(a => a.Installed).ThenBy(a => a.Title, StringComparer.OrdinalIgnoreCase)
                    .ToList();

                // OrderByDescending on a bool places true first, so installed entries lead and
                // each group is ordered by title, ignoring case.
                return result;
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
            finally
            {
                dmUserSec?.Close();
            }
        }

        /// <summary>
        /// Returns true on success. Every failure throws instead, so false is never returned.
        /// </summary>
        public static bool DownloadAddon(string moduleName, string id, string version)
        {
            try
            {
                // 1) Verificar módulo en environment
                ModuleDefinition mdl = GlobalVars.ConfToken.EnvironmentSettings.GetModule(moduleName);
                if (Util.IsBlank(mdl.Path))
                    throw new LocalizedException("Controller is Empty", LocalizedException.SeverityTypes.Error);

                // 2) Construir URL de descarga
                using (var client = new HttpClient())
                {
                    // For example, id "abc" and version "1.2.0" give Path +
                    // "/api/module/abc/1.2.0/abc-1.2.0.zip".
                    var dlUrl = mdl.Path.TrimEnd('/') + "/api/module/" + id + "/" + version + "/" + id + "-" + version + ".zip";

                    var resp = client.GetAsync(dlUrl).Result;
                    if (!resp.IsSuccessStatusCode)
                        throw new LocalizedException($"Error downloading '{id}'. Código {resp.StatusCode}", LocalizedException.SeverityTypes.Error);

                    // 4) Guardar ZIP
                    string zipDir = GlobalVars.ConfToken.MapPath(System.IO.Path.Combine("App_Data", "Addons"));
                    string fileName = $"{id}-{version}.zip";
                    // GetFileName removes any directory part. If id or version contains a path
                    // separator, the name changes and is rejected, which keeps the file inside
                    // zipDir.
                    if (fileName != System.IO.Path.GetFileName(fileName))
                        throw new LocalizedException($"Invalid addon '{id}'", LocalizedException.SeverityTypes.Error);
                    string fullPath = System.IO.Path.Combine(zipDir, fileName);

                    if (!System.IO.Directory.Exists(zipDir))
                        System.IO.Directory.CreateDirectory(zipDir);

                    // FileMode.Create overwrites an earlier archive with the same name. The copy
                    // is awaited synchronously before the stream is disposed.
                    using (var fs = new System.IO.FileStream(fullPath, System.IO.FileMode.Create))
                        resp.Content.CopyToAsync(fs).Wait();
                    
                    return true;
                }
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }
    }
}
