/*
 * Installs and removes addons that arrive as NuGet packages holding a Config/Addon.json manifest,
 * code files and optional dacpac schemas. InstallAddon reads the package id and version, then
 * checks the dont_modify flag, the previously logged version and file locks before it extracts to
 * a temp folder. ValidateAndDeploy then generates and runs one schema script per target connection
 * inside an open transaction, swaps the staged code into App\Agents\<id> with a backup for
 * restore, and commits only after the files are in place. It then writes Addon_Log rows and runs
 * the manifest's post processes. UninstallAddon reloads the manifest stored in Addon_Log, drops
 * tables per connection in transactions, removes the code folder and deletes the entity. Both
 * public methods catch their own exceptions and report through the ref ProcessHelper.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using Microsoft.SqlServer.Dac;
using OBRIVIA.Objects;
using OBRIVIA.Exceptions;
using OBRIVIA.Utilities.Extensions;
using OBRIVIA.Data;
using OBRIVIA.Localization;
using OBRIVIA.Web;
using OBRIVIA.Utilities.General;
using OBRIVIA.Objects.Settings;
using Newtonsoft.Json;
using NuGet.Packaging;
using NuGet.Packaging.Core;
using NuGet.Versioning;
using OBRIVIA.Processing;

namespace OBRIVIA
{
    public class Addons
    {
        /// <summary>
        /// Shape of Config/Addon.json as read by Newtonsoft.Json. The same JSON text is also saved
        /// to the Addon_Log config column, and UninstallAddon deserializes it back into this class.
        /// </summary>
        [Serializable]
        public class AddonConfig
        {
            public string Name {get; set;}
            public string Type {get; set;}
            /// <summary>
            /// Blank means no bound. Otherwise the text is parsed with System.Version in
            /// CheckVersion, so it must look like "2", "2.1" or "2.1.3". A value such as "2.1-beta"
            /// makes the Version constructor throw, which aborts the install.
            /// </summary>
            public string ObriviaVersionMin { get; set; }
            public string ObriviaVersionMax { get; set; }
            /// <summary>
            /// Same rules as the Obrivia bounds, but checked against the running product's version,
            /// and only after the Obrivia range has passed.
            /// </summary>
            public string ProductVersionMin { get; set; }
            public string ProductVersionMax { get; set; }

            /// <summary>
            /// ValidateAndDeploy and UninstallAddon both loop over this list directly, so the
            /// manifest has to supply it, even as an empty array.
            /// </summary>
            public List<Resource> Resources {get; set;}

            /// <summary>
            /// Optional. When blank, ValidateAndDeploy skips the post-process stage and logs
            /// success straight away.
            /// </summary>
            public List<PostProcess> PostProcess {get; set;}
        }

        [Serializable]
        public class Resource
        {
            /// <summary>
            /// Relative to the package root; forward slashes are converted to the local separator.
            /// For a resource not scoped "application", a path containing "_" is split into a
            /// folder and a file pattern, which is searched recursively. For example,
            /// "Data/Views/App_*.html" searches Data/Views for App_*.html. Any other path names one
            /// file.
            /// </summary>
            public string Path {get; set;}
            /// <summary>
            /// Compared to "application" in any letter case. Any other value, null included, makes
            /// the resource a file that is copied into the addon folder.
            /// </summary>
            public string Scope { get; set;}

            /// <summary>
            /// Key into UserSecurity.ConnectionStrings, and required for application scope. On
            /// uninstall, the key "datasource" (any case) also runs DropResourcesLegacy before the
            /// prefix drop.
            /// </summary>
            public string TargetConnectionString { get; set;}
            /// <summary>
            /// Used only by UninstallAddon. When non-blank, it is passed to DropTablesWithPrefix
            /// for this resource's connection.
            /// </summary>
            public string UninstallPrefix {get; set;}
        }

        [Serializable]
        public class PostProcess
        {
            /// <summary>
            /// Post processes run in ascending Order. LINQ OrderBy is stable, so entries with equal
            /// Order keep their manifest order.
            /// </summary>
            public int Order {get; set;}

            public string ProcessName {get; set;}

            /// <summary>
            /// Only keys that the target process declares in its own Config.Params are used. Each
            /// value is converted to that declared DataType; keys the process does not declare are
            /// dropped.
            /// </summary>
            public Dictionary<string, object> Params {get; set;}
        }

        /// <summary>
        /// Per-connection deployment slot for ValidateAndDeploy. It holds the connection key, the
        /// path of the generated SQL script (passed in as addonName and read back by
        /// ExecuteSqlScript) and the DataManager whose transaction spans steps 4 to 6.
        /// </summary>
        private class db
        {
            private readonly string ConnectionName;
            private string AddonName;
            private DataManager DM;

            /// <summary>
            /// Getters and same-named setter overloads wrap the three fields. Only addonName and dm
            /// have setters; ConnectionName is fixed at construction.
            /// </summary>
            public string connectionName() {
                return ConnectionName;
            }
            public string addonName() {
                return AddonName;
            }
            public void addonName(string value) {
                AddonName = value;
            }
            public DataManager dm() {
                return DM;
            }
            public void dm(DataManager value) {
                DM = value;
            }
            public db(string connectionName, string addonName, DataManager dataManager) {
                ConnectionName = connectionName;
                this.addonName(addonName);
                this.dm(dataManager);
            }
        }

        /// <summary>
        /// Returns true only after deployment, cache reload and the optional domain reload all
        /// succeed. Any exception is logged to Addon_Log as not executed and not successful, stored
        /// in Ret.LastException, and turned into a false return. The uploaded package at the mapped
        /// nuget path and the temp extraction folder are both deleted in the finally block,
        /// whatever the outcome.
        /// </summary>
        public static bool InstallAddon(IEntity Entity, string nuget, ref ProcessManager.ProcessHelper Ret)
        {
            // A random name gives every call its own extraction folder, so two installs running at
            // once cannot share files.
            string tempExtractPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            string zipPath = GlobalVars.ConfToken.MapPath(nuget);
            // These start empty so that the catch block can still call LogInstall when the failure
            // happens before the package metadata has been read.
            string addonName = "";
            string addonVersion = "";
            string configContent = "";

            try
            {
                // Only the nuspec metadata is read here. The using block releases the archive
                // before ZipFile extracts it and the finally block deletes it. ToNormalizedString
                // pads versions, so "1.2" becomes "1.2.0", and that form is what gets compared and
                // logged.
                using (var nuspecReader = new PackageArchiveReader(zipPath))
                {
                    var nSpec = nuspecReader.NuspecReader;
                    addonName = nSpec.GetId();
                    addonVersion = nSpec.GetVersion().ToNormalizedString();
                }

                // The id becomes a folder name under App\Agents and the lookup key in vEntity and
                // Addon_Log, so it must pass NuGet's package id rules first.
                if (!PackageIdValidator.IsValidPackageId(addonName))
                {
                    throw new LocalizedException("The package id '{0}' is not a valid addon name.", addonName);
                }

                if (IsDontModifyAddon(addonName))
                {
                    throw new LocalizedException("You do not have the neccessary permission to update default addon.", LocalizedException.SeverityTypes.Error);
                }

                // Throws when a successful resource install already exists at the same or a higher
                // version. A first install finds no row and passes.
                CheckAddonUpgradeVer(addonName, addonVersion);
                // Captured before ValidateAndDeploy writes its own log rows, so it reflects the
                // state before this install. It decides whether the web.config reload runs at the
                // end.
                bool isAlreadyInstalled = IsInstalled(addonName);

                string folder = GlobalVars.ConfToken.MapPath("\\App\\Agents\\" + addonName);

                // The lock check runs before extraction and before any database change, so a file
                // held open stops the install while nothing has been altered yet.
                if (Directory.Exists(folder))
                {
                    if (IsFolderLocked(folder))
                        throw new LocalizedException("Cannot install/update this addon as some files in the Addon folder are being locked. Please close Visual Studio or other programs and try again.", LocalizedException.SeverityTypes.Error);
                }

                Directory.CreateDirectory(tempExtractPath);
                ZipFile.ExtractToDirectory(zipPath, tempExtractPath);

                // The manifest has to sit at Config/Addon.json inside the package root.
                string configPath = Path.Combine(tempExtractPath, "Config", "Addon.json");
                if (!File.Exists(configPath))
                {
                    throw new LocalizedException("Config file (Addon.json) is not found", LocalizedException.SeverityTypes.Error);
                }

                // The raw text is kept for logging, so both successful and failed attempts record
                // the manifest that was used.
                configContent = File.ReadAllText(configPath);

                // Its bool result is not used here. Every failure inside it arrives as an
                // exception, which the catch below handles.
                ValidateAndDeploy(configContent, tempExtractPath, addonName, addonVersion, Ret);

                SysProcess.ReloadQuietCache(null, ref Ret);

                // Only upgrades force the web application to reload, so that already loaded
                // definitions pick up the replaced code files.
                if (isAlreadyInstalled)
                {
                    CopyReplaceResourceDefinition(ref Ret);
                }

                Ret.Success = true;
                Ret.JSCode = "window.top.showCloudAlert('Addon is installed/updated successfully.', 'c');";
                return true;
            }
            catch (Exception ex)
            {
                // Logged with executed=false and success=false, plus the full exception text and
                // whatever manifest text had been read by then.
                LogInstall(addonName, addonVersion, false, false, configContent, ex.ToString());

                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
            finally
            {
                if (Directory.Exists(tempExtractPath)) Directory.Delete(tempExtractPath, true);
                if (File.Exists(zipPath)) File.Delete(zipPath);
            }
        }

        /// <summary>
        /// Needs Entity.CanDelete. It takes the addon name and a version from the entity, loads the
        /// manifest stored for that exact version, and drops tables for each application-scoped
        /// resource inside one transaction per connection. It then deletes the code folder,
        /// commits, and removes the entity row. Any exception rolls back every open transaction and
        /// returns false with Ret.LastException set; connections are closed in finally.
        /// </summary>
        public static bool UninstallAddon(EntityObject Entity, ref ProcessManager.ProcessHelper Ret)
        {
            // The permission check returns before any connection is opened or file is touched.
            if (!Entity.CanDelete)
            {
                Ret.LastException = new LocalizedException("You do not have the neccessary permission to delete addon.", LocalizedException.SeverityTypes.Error);
                return false;
            }
            // The addon name, which is used both as the folder name under App\Agents and as the
            // Addon_Log lookup key.
            string result = Entity["Name"].ToString();
            string addonVersion = Entity["Addon.json"].ToString();

            // Key = tenant/connection name, Value = DataManager
            var targetDataManagers = new Dictionary<string, DataManager>();
            try
            {
                if (IsDontModifyAddon(result))
                {
                    throw new LocalizedException("You do not have the neccessary permission to update default addon.", LocalizedException.SeverityTypes.Error);
                }

                string appAddonsPath = Path.Combine(GlobalVars.ConfToken.MapPath("\\App\\Agents\\"), result);

                if (Directory.Exists(appAddonsPath))
                {
                    if (IsFolderLocked(appAddonsPath))
                        throw new LocalizedException("Cannot uninstall this addon as some files are being locked. Please close Visual Studio or other programs and try again.", LocalizedException.SeverityTypes.Error);
                }

                // Throws a LocalizedException when no successful Addon_Log row matches both the
                // name and the version, so nothing is dropped in that case.
                var config = JsonConvert.DeserializeObject<AddonConfig>(GetCurrentAddonVer(result, addonVersion));

                foreach (var res in config.Resources)
                {
                    var connectionName = res.TargetConnectionString;
                    var uninstallPrefix = res.UninstallPrefix;
                    // Only application-scoped resources with a connection key touch a database.
                    // File resources disappear later, when the whole folder is deleted.
                    if (res.Scope?.ToLower() != "application")
                        continue;
                    if (Util.IsBlank(connectionName))
                        continue;

                    // Verification check
                    if (!Ret.ConfToken.UserSecurity.ConnectionStrings.ContainsKey(connectionName))
                        throw new LocalizedException("This addon requires a tenant/connection called '{0}', but this tenant is not found in your Global.config. Please register the tenant first.", connectionName);

                    // Initialize DataManager for this tenant if not already done
                    if (!targetDataManagers.ContainsKey(connectionName))
                    {
                        // One DataManager and one transaction per distinct connection key.
                        // Resources that share a connection share its transaction, and all
                        // transactions are committed together after the code folder has gone.
                        targetDataManagers[connectionName] = new DataManager(Ret.ConfToken.UserSecurity.ConnectionStrings[connectionName]);
                        targetDataManagers[connectionName].BeginTrans();
                    }

                    // Support mix legacy of both suffix & prefix in diff connection
                    if (connectionName.ToLower() == "datasource")
                    {
                        // On the "datasource" connection, the legacy drop runs first. The
                        // prefix-based removal and the removal of the addon_uninstall_purge_json
                        // procedure follow only when a prefix is configured.
                        DropResourcesLegacy(targetDataManagers[connectionName], result);
                        if (!Util.IsBlank(uninstallPrefix))
                        {
                            DropTablesWithPrefix(targetDataManagers[connectionName], uninstallPrefix);

                            string deleteProcSql = "DROP PROCEDURE IF EXISTS [dbo].[addon_uninstall_purge_json]";
                            List<DbParameter> pars = new List<DbParameter>()
                                { targetDataManagers[connectionName]._connector.GetDbParameter("@result", System.Data.DbType.String, 128) };
                            pars[0].Value = uninstallPrefix;
                            targetDataManagers[connectionName].ExecuteSql(deleteProcSql, pars);
                            // DataManager reports SQL errors through LastException rather than by
                            // throwing, so it is checked and rethrown to reach the rollback path.
                            if (!Util.IsBlank(targetDataManagers[connectionName].LastException))
                                throw targetDataManagers[connectionName].LastException;
                        }
                    }
                    else if (!Util.IsBlank(uninstallPrefix))
                    {
                        DropTablesWithPrefix(targetDataManagers[connectionName], uninstallPrefix);
                    }
                }

                string backupCodePath = appAddonsPath + "_BACKUP";
                try
                {
                    // A leftover backup is removed first, because CopyDirectory merges into an
                    // existing folder and would otherwise keep stale files.
                    if (Directory.Exists(backupCodePath))
                    {
                        Directory.Delete(backupCodePath, true);
                    }
                    if (Directory.Exists(appAddonsPath))
                    {
                        CopyDirectory(new DirectoryInfo(appAddonsPath), new DirectoryInfo(backupCodePath));
                    }

                    try
                    {
                        // If the delete fails partway, the backup is copied back over what remains
                        // so the folder is whole again, and the error is rethrown.
                        if (Directory.Exists(appAddonsPath)) Directory.Delete(appAddonsPath, true);
                    }
                    catch
                    {
                        if (Directory.Exists(backupCodePath))
                            CopyDirectory(new DirectoryInfo(backupCodePath), new DirectoryInfo(appAddonsPath));
                        throw;
                    }
                }
                catch (Exception ex)
                {
                    // Any file failure becomes a localized message. Because the database
                    // transactions are still open at this point, the outer catch rolls them back
                    // as well.
                    throw new LocalizedException(ex, "Cannot remove code files (files might be locked).", LocalizedException.SeverityTypes.Error);
                } finally
                {
                    // The backup is removed whether the deletion succeeded or was restored.
                    if (Directory.Exists(backupCodePath)) Directory.Delete(backupCodePath, true);
                }

                // Commits happen only after the code folder has been removed, so a locked folder
                // leaves the database untouched.
                foreach (var dm in targetDataManagers.Values)
                {
                    if (dm != null && dm.InTrans)
                        dm.CommitTrans();
                }
                // The entity row is deleted only after the commits, so a failure before this point
                // leaves the addon listed.
                Entity.DeleteProcess(Entity.TableName, ObjectSettings.eUpdateType.Standard, "");
                SysProcess.ReloadQuietCache(null, ref Ret);

                Ret.Success = true;
                Ret.JSCode = "window.top.showCloudAlert('Addon is installed/updated successfully.', 'c');";
                return true;
            }
            catch (Exception ex)
            {
                foreach (var dm in targetDataManagers.Values)
                {
                    if (dm != null && dm.InTrans)
                        dm.RollbackTrans();
                }

                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
            finally
            {
                foreach (var dm in targetDataManagers.Values)
                    dm?.Close();
            }
        }

        #region Validation
        /// <summary>
        /// Runs the install in a fixed order: version check, staging, scanning each resource
        /// (generating SQL or copying files), running the scripts in open transactions, swapping
        /// the code folder, committing, logging and then post processes. Failures before the commit
        /// roll back every open transaction and rethrow to InstallAddon. The staging folder is
        /// removed and all connections are closed in finally. The method either returns true or
        /// throws.
        /// </summary>
        private static bool ValidateAndDeploy(string configContent, string addonRootPath, string addonName, string addonVersion, ProcessManager.ProcessHelper Ret)
        {
            var config = JsonConvert.DeserializeObject<AddonConfig>(configContent);
            var deployedDMs = new Dictionary<string, db>();
            string currentFolder = GlobalVars.ConfToken.MapPath("\\App\\Agents\\");
            string appAddonsPath = Path.Combine(currentFolder, addonName);
            // A sibling of the target folder named after the version, for example
            // App\Agents\MyAddon_INSTALLING_1.2.0. Files are collected here before the live folder
            // is touched.
            string stagingCodePath = appAddonsPath + "_INSTALLING_" + addonVersion;

            try
            {
                // Runs before any folder is created or database is touched, so an unsupported
                // version changes nothing.
                CheckVersion(config);

                // 2. Prepare target folder
                Directory.CreateDirectory(stagingCodePath);

                // 3. Scan & Generate Change Script
                foreach (var res in config.Resources)
                {
                    string sourcePath = Path.Combine(addonRootPath, res.Path.Replace('/', Path.DirectorySeparatorChar));

                    // For pattern resources, the file name part is a wildcard, so only its
                    // directory is checked for containment. Application-scoped paths are always
                    // checked in full.
                    bool isPattern = res.Scope?.ToLower() != "application" && res.Path.Contains("_");
                    // A path such as "../x.dacpac" resolves outside the extraction root and is
                    // rejected before anything is read from it.
                    if (!IsInsideFolder(addonRootPath, isPattern ? Path.GetDirectoryName(sourcePath) : sourcePath))
                    {
                        throw new LocalizedException("The resource path '{0}' points outside the addon package.", res.Path);
                    }

                    if (res.Scope?.ToLower() == "application")
                    {
                        // An application resource needs a connection key that exists in the
                        // current user's ConnectionStrings. A missing key stops the install before
                        // any script runs.
                        if (Util.IsBlank(res.TargetConnectionString) ||
                            !Ret.ConfToken.UserSecurity.ConnectionStrings.ContainsKey(res.TargetConnectionString))
                        {
                            throw new LocalizedException("This addon requires a tenant/connection called '{0}', but this tenant is not found in your Global.config. Please register the tenant first.", res.TargetConnectionString);
                        }

                        // The script is written into the extraction root and named after the
                        // connection key. For example, a key "crm" gives
                        // "<root>\crm_Additional.sql", which is deleted with the temp folder.
                        string scriptFileName = Path.Combine(addonRootPath, res.TargetConnectionString + "_Additional.sql");

                        // Only compares the dacpac with the live database and writes the resulting
                        // change script. Nothing runs against the database until step 4.
                        ExportSchemaScript(sourcePath, Ret.ConfToken.UserSecurity.ConnectionStrings[res.TargetConnectionString].ConnString, scriptFileName);

                        // Only the first resource for a connection creates its slot and
                        // DataManager; later ones reuse it.
                        if (!deployedDMs.ContainsKey(res.TargetConnectionString))
                        {
                            deployedDMs[res.TargetConnectionString] = new db(res.TargetConnectionString, scriptFileName, 
                                new DataManager(Ret.ConfToken.UserSecurity.ConnectionStrings[res.TargetConnectionString]));
                        }
                    }
                    else
                    {
                        // File resources keep their position relative to the package's Data
                        // folder. For example, "Data/Views/a.html" is staged as "Views\a.html".
                        string configRoot = Path.Combine(addonRootPath, "Data");
                        if (res.Path.Contains("_"))
                        {
                            string folderPath = Path.GetDirectoryName(sourcePath);
                            string filePattern = Path.GetFileName(sourcePath);
                            
                            if (Directory.Exists(folderPath))
                            {
                                foreach (string file in Directory.GetFiles(folderPath, filePattern, SearchOption.AllDirectories))
                                {
                                    MoveToAddonRoot(file, configRoot, stagingCodePath);
                                }
                            }
                        }
                        else
                        {
                            // A single-file resource that is missing from the package is skipped
                            // without error.
                            if (File.Exists(sourcePath))
                            {
                                MoveToAddonRoot(sourcePath, configRoot, stagingCodePath);
                            }
                        }
                    }
                }

                // 4. Execute SQL
                foreach (var db in deployedDMs.Values)
                {
                    // In transaction
                    if (!db.dm().InTrans)
                        db.dm().BeginTrans();
                    // Each connection's script runs inside a transaction that stays open through
                    // the code swap. A failed file copy can therefore still undo the schema
                    // changes.
                    ExecuteSqlScript(db.addonName(), db.dm());
                }

                // 5. Deploy code (Move code from temp to Obrivia folder)
                string backupCodePath = appAddonsPath + "_BACKUP";
                // Same backup-and-restore swap as in uninstall, with one more restore step in case
                // the staged copy fails after the old folder was deleted.
                try
                {
                    if (Directory.Exists(backupCodePath))
                        Directory.Delete(backupCodePath, true);

                    if (Directory.Exists(appAddonsPath))
                        CopyDirectory(new DirectoryInfo(appAddonsPath), new DirectoryInfo(backupCodePath));

                    try
                    {
                        if (Directory.Exists(appAddonsPath))
                            Directory.Delete(appAddonsPath, true);
                    }
                    catch
                    {
                        if (Directory.Exists(backupCodePath))
                            CopyDirectory(new DirectoryInfo(backupCodePath), new DirectoryInfo(appAddonsPath));
                        throw;
                    }

                    try
                    {
                        // Copies the staged files into the emptied target, which holds only this
                        // version's files afterwards.
                        CopyDirectory(new DirectoryInfo(stagingCodePath), new DirectoryInfo(appAddonsPath));
                    }
                    catch
                    {
                        // A partly copied folder is removed before the backup is copied back, so
                        // old and new files are not mixed.
                        if (Directory.Exists(appAddonsPath))
                            Directory.Delete(appAddonsPath, true);
                        if (Directory.Exists(backupCodePath))
                            CopyDirectory(new DirectoryInfo(backupCodePath), new DirectoryInfo(appAddonsPath));
                        throw;
                    }
                }
                catch (Exception ex)
                {
                    throw new LocalizedException(ex, "Cannot update code files (files might be locked).", LocalizedException.SeverityTypes.Error);
                } finally
                {
                    if (Directory.Exists(backupCodePath)) Directory.Delete(backupCodePath, true);
                }

                // 6. Commit transaction
                foreach (var dm in deployedDMs.Values)
                {
                    // Commits run after the new code is in place. Nothing below can undo the
                    // schema changes from here on.
                    if (dm.dm() != null && dm.dm().InTrans)
                        dm.dm().CommitTrans();
                }

                // 7. DB Logging
                LogInstall(addonName, addonVersion);

                // Post processes run after the commit, so their failure does not roll anything
                // back. The first failing process logs executed=true and success=false, then
                // returns true without running the rest or writing the final success row.
                if (!Util.IsBlank(config.PostProcess))
                {
                    foreach (var process in config.PostProcess.OrderBy(p => p.Order))
                    {
                        // Run post process
                        ProcessManager pmn = new ProcessManager(process.ProcessName, Ret.ConfToken);
                        var Data = new System.Collections.Generic.List<KeyValuePairs>();

                        if (!Util.IsBlank(process.Params) && process.Params.Count > 0)
                        {
                            // The loop runs over the parameters the process declares, not over the
                            // manifest keys. Manifest keys the process does not know are never
                            // passed on.
                            foreach (var p in pmn.Config.Params)
                            {
                                if (process.Params.TryGetValue(p.Key, out var v))
                                {
                                    object parsed = null;
                                    // DataType is matched in any letter case. Unknown types fall
                                    // back to the value's string form, as "string" does.
                                    string targetType = p.Value.DataType.ToLower();

                                    switch (targetType)
                                    {
                                        case "string":
                                            parsed = v?.ToString();
                                            break;
                                        case "double":
                                            if (decimal.TryParse(v?.ToString(), out decimal dVal)) parsed = dVal;
                                            break;
                                        case "int":
                                            if (int.TryParse(v?.ToString(), out int iVal)) parsed = iVal;
                                            break;
                                        case "bool":
                                            if (bool.TryParse(v?.ToString(), out bool bVal)) parsed = bVal;
                                            break;
                                        case "datetime":
                                            if (DateTime.TryParse(v?.ToString(), out DateTime dtVal)) parsed = dtVal;
                                            break;
                                        default:
                                            parsed = v?.ToString();
                                            break;
                                    }

                                    // Values that fail to parse are left out, not passed as null.
                                    // For example, an "int" parameter given "abc" is omitted.
                                    if (parsed != null)
                                    {
                                        Data.Add(new KeyValuePairs(p.Key, parsed));
                                    }
                                }
                            }
                        }

                        KeyValuePairs[] d = Data.ToArray();
                        ProcessManager.ProcessHelper go = pmn.run(null, ref d, true);

                        if (!go.Success)
                        {
                            LogInstall(addonName, addonVersion, true, false, configContent, go.LastException.ToString());

                            return true;
                        }
                    } 
                }

                // The final row records that the post-process stage ran and succeeded, with the
                // manifest text.
                LogInstall(addonName, addonVersion, true, true, configContent);

                return true;
            }
            catch (Exception ex)
            {
                // Rollback transaction (only for db tasks)
                foreach (var dm in deployedDMs.Values)
                {
                    // Only transactions still open are rolled back. After step 6 they are all
                    // committed, so a failure during logging leaves the schema in place.
                    if (dm.dm() != null && dm.dm().InTrans)
                        dm.dm().RollbackTrans();
                }

                throw ex;
            } finally
            {
                // The staging folder is removed on both success and failure.
                if (Directory.Exists(stagingCodePath)) Directory.Delete(stagingCodePath, true);

                foreach (var db in deployedDMs.Values)
                    db.dm()?.Close();
            }
        }

        /// <summary>
        /// Checks the running Obrivia version, and then the product version, against the optional
        /// bounds in the manifest. Both bounds are inclusive. Because System.Version ranks missing
        /// components lower, a minimum of "2.1" accepts 2.1.3, while a maximum of "3.0" rejects
        /// 3.0.0 since 3.0.0 &gt; 3.0. Throws a plain Exception carrying a translated message;
        /// otherwise returns true.
        /// </summary>
        private static bool CheckVersion(AddonConfig config)
        {
            try
            {
                // Both current versions come from the ICurrent service registered in the
                // application's service provider.
                ICurrent cc = (ICurrent)OBRIVIA.ServiceProvider.Provider.GetService(typeof(ICurrent));
                var currentVersion = new Version(cc.getCurrentObriviaVersion());
                var requiredMin = Util.IsBlank(config.ObriviaVersionMin) ? null : new Version(config.ObriviaVersionMin);
                var requiredMax = Util.IsBlank(config.ObriviaVersionMax) ? null : new Version(config.ObriviaVersionMax);

                if ((!Util.IsBlank(requiredMin) && currentVersion < requiredMin) || (!Util.IsBlank(requiredMax) && currentVersion > requiredMax))
                {
                    Translator tset = new Translator();
                    System.String m = string.Format(tset.Translate("This addon cannot be installed: The current version of {0} ({1}) falls outside the supported range.", eTranslation_Areas.Messages), "Obrivia", currentVersion);
                    m += string.Format("Required {0} Range: {1}.x", tset.Translate("Obrivia Version", eTranslation_Areas.SysTran), currentVersion);
                    if (requiredMin != null) m += string.Format(" to {0}.{1}", tset.Translate("Min", eTranslation_Areas.SysTran), requiredMin);
                    if (requiredMax != null) m += string.Format(" to {0}.{1}", tset.Translate("Max", eTranslation_Areas.SysTran), requiredMax);
                    m += ".";
                    throw new Exception(m);
                }

                // The product check runs only after the Obrivia range has passed.
                var currentProduct = new Version(cc.getCurrentProductVersion());
                var requiredMinProduct = Util.IsBlank(config.ProductVersionMin) ? null : new Version(config.ProductVersionMin);
                var requiredMaxProduct = Util.IsBlank(config.ProductVersionMax) ? null : new Version(config.ProductVersionMax);

                if ((!Util.IsBlank(requiredMinProduct) && currentProduct < requiredMinProduct) || (!Util.IsBlank(requiredMaxProduct) && currentProduct > requiredMaxProduct))
                {
                    Translator tset = new Translator();
                    System.String m = string.Format(tset.Translate("This addon cannot be installed: The current version of {0} ({1}) falls outside the supported range.", eTranslation_Areas.Messages), cc.LGetCurrentProduct(), currentProduct);
                    m += string.Format("Required {0} Range: {1}.x", tset.Translate("Product Version", eTranslation_Areas.SysTran), currentProduct);
                    if (requiredMinProduct != null) m += string.Format(" to {0}.{1}", tset.Translate("Min", eTranslation_Areas.SysTran), requiredMinProduct);
                    if (requiredMaxProduct != null) m += string.Format(" to {0}.{1}", tset.Translate("Max", eTranslation_Areas.SysTran), requiredMaxProduct);
                    m += ".";
                    throw new Exception(m);
                }

                return true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        #endregion

        #region DB Handler
        /// <summary>
        /// Uses DacFx to produce a script that brings the target database's schema in line with the
        /// dacpac, then writes it to outputSqlPath without running it. The connection string is
        /// parsed by SqlConnectionStringBuilder, so it must use SQL Server syntax, and its Initial
        /// Catalog names the database that is compared.
        /// </summary>
        private static bool ExportSchemaScript(string dacpacPath, string connectionString, string outputSqlPath)
        {
            try
            {
                DacPackage package = DacPackage.Load(dacpacPath);
                DacServices svc = new DacServices(connectionString);

                // Parse connection string to pass just the initial catalog to the target connection property
                var builder = new System.Data.SqlClient.SqlConnectionStringBuilder(connectionString);

                // CreateNewDatabase=false means the target database must already exist.
                // GenerateSmartDefaults lets DacFx supply defaults when a non-null column is added
                // to a table that has rows. CommentOutSetVarDeclarations comments out the :setvar
                // lines, so the script can run outside SQLCMD mode.
                DacDeployOptions options = new DacDeployOptions
                {
                    // Target must exist, only update the schema
                    CreateNewDatabase = false,
                    GenerateSmartDefaults = true,
                    IncludeCompositeObjects = false,
                    CommentOutSetVarDeclarations = true
                };

                string deploymentScript = svc.GenerateDeployScript(package, builder.InitialCatalog, options);

                File.WriteAllText(outputSqlPath, deploymentScript);

                return true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Runs a generated script batch by batch on a DataManager whose transaction the caller has
        /// already opened. The database must report compatibility level 130 or higher first.
        /// Batches that contain "if not exists" or "begin" anywhere, or that start with SET or USE,
        /// are not sent. For example, "SET ANSI_NULLS ON" is skipped and "CREATE TABLE ..." runs.
        /// </summary>
        private static bool ExecuteSqlScript(string sqlScriptPath, DataManager dm)
        {
            try
            {
                // compatibility_level is read for the database the connection is currently using.
                // The error message gives 130 as the SQL Server 2016 level.
                if (Convert.ToInt32(dm.GetValue("SELECT compatibility_level FROM sys.databases WHERE name = DB_NAME()")) < 130)
                    throw new LocalizedException("To create this addon's database table and procedure, its database (currently {0}) must be at least database engine 2016 (130).", dm.ConnectString);

                string sqlText = File.ReadAllText(sqlScriptPath);

                // Split by GO using the advanced string parser to avoid splitting inside comments or strings
                var batches = SplitSqlBatches(sqlText);
                foreach (var batch in batches)
                {
                    if (!Util.IsBlank(batch) 
                        && !batch.ToLower().Contains("if not exists")
                        && !batch.ToLower().Contains("begin")
                        && !batch.ToLower().TrimStart().StartsWith("set ")
                        && !batch.ToLower().TrimStart().StartsWith("use ")
                        )
                    {
                        dm.ExecuteSql(batch);
                        // The first failing batch stops the loop. The caller then rolls back the
                        // open transaction, which also undoes the earlier batches.
                        if (!Util.IsBlank(dm.LastException))
                            throw dm.LastException;
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        #endregion

        #region Database Logs - AI
        /// <summary>
        /// Reads the dont_modify flag of the vEntity row with this name from the "obrivia"
        /// connection. A null result converts to false. Each of these log helpers opens its own
        /// connection and closes it in finally.
        /// </summary>
        private static bool IsDontModifyAddon(string addonName)
        {
            var dm = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings["obrivia"]);
            try
            {
                // Define Select SQL
                string sql = "select dont_modify from vEntity where name = @name";
                List<DbParameter> pars = new List<DbParameter>()
                    { dm._connector.GetDbParameter("@name", System.Data.DbType.String, 256) };
                pars[0].Value = addonName;

                var result = dm.GetValue(sql, pars);

                return Convert.ToBoolean(result);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                dm?.Close();
            }
        }

        /// <summary>
        /// Counts successful Addon_Log rows for the name. Convert.ToBoolean turns any non-zero
        /// count into true.
        /// </summary>
        private static bool IsInstalled(string addonName)
        {
            var dm = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings["obrivia"]);
            try
            {
                // Define Select SQL
                string sql = "select count(*) from Addon_Log where name = @name and success = 1";
                List<DbParameter> pars = new List<DbParameter>()
                    { dm._connector.GetDbParameter("@name", System.Data.DbType.String, 256) };
                pars[0].Value = addonName;

                var result = dm.GetValue(sql, pars);

                return Convert.ToBoolean(result);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                dm?.Close();
            }
        }

        /// <summary>
        /// Reads the version logged by a successful resource install (is_non_res = 0). If there is
        /// none, this is a first install and it passes. Otherwise the new version must be strictly
        /// higher: with 1.2.0 installed, 1.2.0 is rejected and 1.3.0 is accepted. Both strings go
        /// through System.Version, so a prerelease suffix makes the constructor throw.
        /// </summary>
        private static bool CheckAddonUpgradeVer(string addonName, string newVersion)
        {
            var dm = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings["obrivia"]);
            try
            {
                // Define Select SQL
                string sql = "select var_version from Addon_Log where name = @name and success = 1 and is_non_res = 0";
                List<DbParameter> pars = new List<DbParameter>()
                    { dm._connector.GetDbParameter("@name", System.Data.DbType.String, 256) };
                pars[0].Value = addonName;

                string result = dm.GetValue(sql, pars)?.ToString();

                if (Util.IsBlank(result)) // No existing verions, first install
                    return true;

                // Compare version
                Version v1 = new Version(newVersion);
                Version v2 = new Version(result);
                if (v1 <= v2)
                    throw new LocalizedException("Cannot upgrade addon: Current version of addon {0} is installed already and {1} is <= {2}.", addonName, result, newVersion);
                return true;
            }
            catch (Exception ex)
            {
                throw ex;
            } finally
            {
                dm?.Close();
            }
        }

        /// <summary>
        /// Returns the manifest JSON stored with the successful log row that matches both the name
        /// and the version. If no such row exists it throws, so uninstall cannot proceed without
        /// it.
        /// </summary>
        private static string GetCurrentAddonVer(string addonName, string addonVersion)
        {
            var dm = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings["obrivia"]);
            try
            {
                // Define Select SQL
                string sql = "select config from Addon_Log where name = @name and var_version = @version and success = 1";
                List<DbParameter> pars = new List<DbParameter>()
                    { dm._connector.GetDbParameter("@name", System.Data.DbType.String, 256),
                      dm._connector.GetDbParameter("@version", System.Data.DbType.String, 50)
                };
                pars[0].Value = addonName;
                pars[1].Value = addonVersion;

                // Get version
                var result = dm.GetValue(sql, pars);
                if (Util.IsBlank(result))
                    throw new LocalizedException("Failed to upgrade addon: Version {1} is not found for addon {0}. This may be due to failed installation attempt before.", addonName, addonVersion);
                return result.ToString();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                dm?.Close();
            }
        }

        /// <summary>
        /// Records the start of a logged install through the AddonLog stored procedure, passing the
        /// name and version. A failed call rethrows DataManager's LastException.
        /// </summary>
        private static bool LogInstall(string addonName, string addonVersion)
        {
            var dm = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings["obrivia"]);
            try
            {
                // Call Store Addon Logging
                var pars = new BaseCollection();
                pars.Add("Name", addonName);
                pars.Add("_BACKUP", addonVersion);
                if (!dm.ExecuteStored("AddonLog", pars))
                    throw dm.LastException;

                return true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                dm?.Close();
            }

        }

        /// <summary>
        /// Records the outcome through AddonLogFinish with the executed and success flags, the
        /// manifest text and optional error text. Callers use false/false for failures before
        /// deployment, true/false for a failed post process and true/true for full success.
        /// </summary>
        private static bool LogInstall(string addonName, string addonVersion, bool executed, bool success, string configContent, string errorMessage = null)
        {
            var dm = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings["obrivia"]);
            try
            {
                // Call Store Addon Logging
                var pars = new BaseCollection();
                pars.Add("Name", addonName);
                pars.Add("_BACKUP", addonVersion);
                pars.Add("@executed", executed);
                pars.Add("@success", success);
                pars.Add("@config", configContent);
                pars.Add("@error_message", errorMessage);
                if (!dm.ExecuteStored("AddonLogFinish", pars))
                    throw dm.LastException;

                return true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                dm?.Close();
            }
        }
        #endregion

        #region File & Path
        /// <summary>
        /// Copies, without moving, a file into the staging root (the addonName argument) at its
        /// path relative to basePath. For example, basePath ext\Data and file ext\Data\Views\a.html
        /// give staging\Views\a.html. A file outside basePath, such as ext\Config\x.json, yields
        /// ..\Config\x.json, which resolves outside staging and throws.
        /// </summary>
        private static void MoveToAddonRoot(string filePath, string basePath, string addonName)
        {
            string relative = GetRelativePath(basePath, filePath);
            string targetPath = Path.Combine(addonName, relative);

            if (!IsInsideFolder(addonName, targetPath))
                throw new LocalizedException("The resource file '{0}' points outside the addon folder.", filePath);

            // Missing folders are created, and existing files are overwritten, so a later resource
            // replaces an earlier file with the same path.
            Directory.CreateDirectory(Path.GetDirectoryName(targetPath));
            File.Copy(filePath, targetPath, true);
        }

        /// <summary>
        /// Splits a script on GO separators with a character-by-character state machine that tracks
        /// line comments, block comments and quoted strings. GO counts as a separator only outside
        /// those states, when nothing but whitespace precedes it on its line and only spaces follow
        /// before a line break or the end. Batches are trimmed, and empty ones are dropped.
        /// </summary>
        private static IEnumerable<string> SplitSqlBatches(string sql)
        {
            // CRLF before GO is turned into a bare LF, so the line-start check below finds '\n'
            // directly before GO.
            sql = sql.Replace("\r\nGO", "\nGO").Replace("\r\nGO\r\n", "\nGO");

            List<string> batches = new List<string>();
            StringBuilder currentBatch = new StringBuilder();

            bool isInBlockComment = false;
            bool isInLineComment = false;
            bool isInString = false;
            char stringChar = '\0';

            int i = 0;
            while (i < sql.Length)
            {
                char c = sql[i];
                char next = (i < sql.Length - 1) ? sql[i + 1] : '\0';

                // 1. Handle Single-Line Comments (--)
                if (isInLineComment)
                {
                    // The newline that ends the comment is kept in the batch, so the next line
                    // starts on a fresh line.
                    if (c == '\n') isInLineComment = false;
                    currentBatch.Append(c);
                    i++;
                    continue;
                }

                // 2. Handle Multi-Line Comments (/* */)
                if (isInBlockComment)
                {
                    if (c == '*' && next == '/')
                    {
                        isInBlockComment = false;
                        currentBatch.Append(" */");
                        i += 2;
                    }
                    else
                    {
                        currentBatch.Append(c);
                        i++;
                    }
                    continue;
                }

                // 3. Handle Strings (' or ")
                if (isInString)
                {
                    currentBatch.Append(c);
                    // A string ends at the next matching quote. A doubled quote closes the string
                    // and reopens it at once: 'it''s' closes after "it", reopens, then closes
                    // after "s", so escaped quotes still end in the right state.
                    if (c == stringChar)
                    {
                        isInString = false;
                    }
                    i++;
                    continue;
                }

                // 4. Detect start of states
                if (c == '\'' || c == '"')
                {
                    isInString = true;
                    stringChar = c;
                    currentBatch.Append(c);
                    i++;
                    continue;
                }

                // The "--" marker is rewritten as "-- ", and the rest of the line is copied
                // unchanged.
                if (c == '-' && next == '-')
                {
                    isInLineComment = true;
                    currentBatch.Append("-- ");
                    i += 2;
                    continue;
                }

                if (c == '/' && next == '*')
                {
                    isInBlockComment = true;
                    currentBatch.Append("/* ");
                    i += 2;
                    continue;
                }

                // 5. Detect "GO" as a separate statement
                if ((c == 'G' || c == 'g') && (next == 'O' || next == 'o'))
                {
                    // Check if "GO" is on its own line (ignoring whitespace)
                    string lineSoFar = currentBatch.ToString();
                    // Takes the text since the last newline in the current batch. For "SELECT 1\n
                    // " that is two spaces, so GO starts its own line; for "SELECT 1 GO" it is
                    // "SELECT 1 ", so GO stays ordinary text.
                    int lastNewLine = lineSoFar.LastIndexOf('\n') + 1;
                    string currentLineContent = lineSoFar.Substring(lastNewLine, lineSoFar.Length - lastNewLine);

                    // Look ahead to ensure "GO" is followed by a newline or EOF
                    int lookAheadIdx = i + 2;
                    while (lookAheadIdx < sql.Length && sql[lookAheadIdx] == ' ') lookAheadIdx++;

                    // Only spaces are skipped in the lookahead. For example, "GOTO label" sees 'T'
                    // after GO and is not split.
                    bool isGoAtEnd = (lookAheadIdx == sql.Length || sql[lookAheadIdx] == '\n' || sql[lookAheadIdx] == '\r');

                    if (currentLineContent.Trim().Length == 0 && isGoAtEnd)
                    {
                        // The text before the separator becomes a batch, and the scan then skips
                        // to the newline that ends the GO line.
                        string finalBatch = currentBatch.ToString().Trim();
                        if (finalBatch.Length > 0) batches.Add(finalBatch);

                        currentBatch.Clear();

                        // Skip "GO" and the rest of that line
                        while (i < sql.Length && sql[i] != '\n') i++;
                        continue;
                    }
                }

                currentBatch.Append(c);
                i++;
            }

            // Whatever follows the last separator becomes the final batch, so a script with no GO
            // at all yields one batch.
            string lastBatch = currentBatch.ToString().Trim();
            if (lastBatch.Length > 0) batches.Add(lastBatch);

            return batches;
        }

        /// <summary>
        /// Builds a relative path through Uri. The trailing separator makes MakeRelativeUri treat
        /// fromPath as a directory rather than a file. Unescaping restores characters the URI
        /// encoded: C:\t\Data to C:\t\Data\Views\a b.html gives "Views/a%20b.html", then "Views\a
        /// b.html".
        /// </summary>
        private static string GetRelativePath(string fromPath, string toPath)
        {
            Uri fromUri = new Uri(AppendDirectorySeparatorChar(Path.GetFullPath(fromPath)));
            Uri toUri = new Uri(Path.GetFullPath(toPath));
            return Uri.UnescapeDataString(fromUri.MakeRelativeUri(toUri).ToString()).Replace('/', Path.DirectorySeparatorChar);
        }

        /// <summary>
        /// Both paths are resolved with GetFullPath, which removes "..", and both get a trailing
        /// separator so that C:\t\AppX\ does not count as inside C:\t\App\. The comparison ignores
        /// case.
        /// </summary>
        private static bool IsInsideFolder(string basePath, string path)
        {
            string fullBase = AppendDirectorySeparatorChar(Path.GetFullPath(basePath));
            string fullPath = AppendDirectorySeparatorChar(Path.GetFullPath(path));
            return fullPath.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase);
        }

        private static string AppendDirectorySeparatorChar(string path)
        {
            if (!path.EndsWith(Path.DirectorySeparatorChar.ToString()))
                return path + Path.DirectorySeparatorChar;
            return path;
        }

        /// <summary>
        /// Recursive merge copy that overwrites files of the same name but never deletes extra
        /// files in the target. Callers therefore delete the target first when they need an exact
        /// copy.
        /// </summary>
        private static void CopyDirectory(DirectoryInfo source, DirectoryInfo target)
        {
            if (!target.Exists) target.Create();

            foreach (FileInfo fi in source.GetFiles())
                fi.CopyTo(Path.Combine(target.FullName, fi.Name), true);

            foreach (DirectoryInfo diSourceSubDir in source.GetDirectories())
            {
                string destDir = Path.Combine(target.FullName, diSourceSubDir.Name);
                DirectoryInfo nextTargetSubDir = Directory.Exists(destDir)
                    ? new DirectoryInfo(destDir)
                    : target.CreateSubdirectory(diSourceSubDir.Name);

                CopyDirectory(diSourceSubDir, nextTargetSubDir);
            }
        }
        #endregion

        #region Drop Objects
        /// <summary>
        /// Lists tables and all foreign-key pairs, and builds a graph that maps each referenced
        /// table to the listed tables referencing it. The topological order then drops those
        /// referencing tables before the tables they depend on, and entity_log and
        /// entity_log_keyword are moved to the front. Each table is dropped with DROP TABLE IF
        /// EXISTS. Any DataManager error is rethrown.
        /// </summary>
        private static void DropResourcesLegacy(DataManager dm, string appName)
        {
            string sqlTables = "select name from sys.tables where name LIKE '{0}%'";
            DataTable dtTables = dm.DataTable(sqlTables);
            if (!Util.IsBlank(dm.LastException)) throw dm.LastException;

            var currentTableNames = dtTables.AsEnumerable().Select(r => r.Field<string>("@prefix")).ToList();
            if (currentTableNames.Count == 0) return;

            // Drop Constraints
            string fkSql = "SELECT \r\n    pc.name AS child_table_name,\r\n    pr.name AS referenced_table_name\r\nFROM sys.foreign_keys fk\r\nINNER JOIN sys.tables pc ON fk.parent_object_id = pc.object_id\r\nINNER JOIN sys.tables pr ON fk.referenced_object_id = pr.object_id";
            DataTable dtFkTables = dm.DataTable(fkSql);
            if (!Util.IsBlank(dm.LastException)) throw dm.LastException;

            Dictionary<string, List<string>> fkGraph = new Dictionary<string, List<string>>();

            // An edge is kept only when both tables are in the list, and self references are
            // skipped so that no table waits on itself.
            foreach (DataRow row in dtFkTables.Rows) {
                string childTable = row["child_table_name"].ToString();
                string referencedTable = row["referenced_table_name"].ToString();

                // Skip self-referencing foreign keys (e.g., Employee -> Manager in the same table)
                if (childTable == referencedTable) continue;

                // Only track if both tables are in our list of tables to drop
                if (currentTableNames.Contains(childTable) && currentTableNames.Contains(referencedTable)) {
                    // If the child isn't already listed to depend on the referenced table
                    if (!fkGraph.ContainsKey(childTable) || !fkGraph[childTable].Contains(referencedTable)) {

                        // Ensure the referenced table exists as a key in our graph
                        if (!fkGraph.ContainsKey(referencedTable))
                            fkGraph[referencedTable] = new List<string>();

                        // Record the dependency: Drop Child BEFORE Referenced
                        if (!fkGraph[referencedTable].Contains(childTable))
                            fkGraph[referencedTable].Add(childTable);
                    }
                }
            }

            // Drop Objects
            var orderedTableNames = TopologicalSortWithCycles(fkGraph, currentTableNames);
            // In cycles, the sort can emit a table twice. Reverse, Distinct, Reverse keeps each
            // name at its last position, so [A, B, A] becomes [B, A]. The stable OrderBy then
            // moves the two audit tables first and leaves the rest in dependency order.
            var safeDropOrder = orderedTableNames
                                .AsEnumerable()
                                .Reverse()
                                .Distinct()  // remove duplicates
                                .Reverse()
                                .ToList()
                                .OrderBy(t => t == "entity_log" ? 0 : t == "entity_log_keyword" ? 1 : 2) // Move audit tables first
                                .ToList();

            foreach (string tableName in safeDropOrder) {
                // Any ']' in the name is doubled so that the name stays one bracketed identifier;
                // for example "a]b" becomes [a]]b].
                string dropTableSql = "DROP TABLE IF EXISTS [dbo].[" + tableName.Replace("]", "]]") + "]";
                List<DbParameter> pars = new List<DbParameter>()
                    { dm._connector.GetDbParameter("@prefix", System.Data.DbType.String, 256) };
                pars[0].Value = appName;
                dm.ExecuteSql(dropTableSql, pars);
                if (!Util.IsBlank(dm.LastException)) throw dm.LastException;
            }
        }

        /// <summary>
        /// Depth-first post-order over the referenced-to-referencing graph, so every referencing
        /// table is emitted before the table it references. With graph customers:[orders], the
        /// result is [orders, customers]. A table met again while still on the current path is
        /// emitted early to break the cycle.
        /// </summary>
        private static List<string> TopologicalSortWithCycles(Dictionary<string, List<string>> graph, List<string> allTables)
        {
            HashSet<string> visited = new HashSet<string>();
            List<string> result = new List<string>();
            HashSet<string> visiting = new HashSet<string>(); // Tracks the current path to detect loops

            // We use an inner function to handle recursion and cycle detection
            void Visit(string table)
            {
                if (visited.Contains(table)) return;

                if (visiting.Contains(table)) {
                    // Cycle detected: record the table now and stop recursing.
                    // DROP IF EXISTS will handle the actual order.
                    visited.Add(table);
                    // The outer visit of this table still adds it again when it returns, so a
                    // cycle leaves the table in the result twice. DropResourcesLegacy keeps only
                    // the later entry.
                    result.Add(table);
                    return;
                }

                visiting.Add(table);

                if (graph.ContainsKey(table)) {
                    foreach (string dependent in graph[table]) {
                        Visit(dependent);
                    }
                }

                visiting.Remove(table);
                visited.Add(table);
                result.Add(table);
            }

            foreach (string table in allTables) {
                Visit(table);
            }

            return result;
        }

        /// <summary>
        /// The LIKE pattern matches table names that start with the prefix, listing tables with a
        /// primary key first. A '_' or '%' inside the prefix acts as a LIKE wildcard.
        /// </summary>
        private static void DropTablesWithPrefix(DataManager dm, string prefix)
        {
            string sqlDropTables = "SELECT \r\n    s.name AS schema_name, \r\n    t.name AS table_name\r\nFROM sys.tables t\r\nJOIN sys.schemas s ON t.schema_id = s.schema_id\r\nLEFT JOIN sys.indexes i ON t.object_id = i.object_id AND i.is_primary_key = 1\r\nWHERE t.name LIKE @prefix + '%' \r\nORDER BY \r\n    CASE WHEN i.object_id IS NOT NULL THEN 0 ELSE 1 END, -- PKs first\r\n    t.name";
            List<DbParameter> pars = new List<DbParameter>()
                { dm._connector.GetDbParameter("@prefix", System.Data.DbType.String, 128) };
            pars[0].Value = prefix;

            dm.ExecuteSql(sqlDropTables, pars);
            if (!Util.IsBlank(dm.LastException)) throw dm.LastException;
        }
        #endregion

        #region File Lock
        /// <summary>
        /// Opens every file under the folder for read and write with no sharing. An IOException,
        /// typically a sharing violation, counts as locked and stops the scan. Other exceptions,
        /// such as UnauthorizedAccessException on a read-only file, are passed over, and a missing
        /// folder reports false. Opening a file this way does not change its contents.
        /// </summary>
        private static bool IsFolderLocked(string folderPath)
        {
            if (!Directory.Exists(folderPath)) return false;

            // Get all files recursively in the folder
            string[] files = Directory.GetFiles(folderPath, "*.*", System.IO.SearchOption.AllDirectories);

            foreach (var file in files)
            {
                try
                {
                    // Attempt to open the file with FileAccess.ReadWrite and FileShare.None.
                    // If another process has an exclusive lock, this will throw an IOException.
                    using (FileStream fs = File.Open(file, FileMode.Open, FileAccess.ReadWrite, FileShare.None))
                    {
                        // File is free
                    }
                }
                catch (IOException)
                {
                    return true; // File is locked
                }
                catch
                {
                    // Handle other potential exceptions (e.g., UnauthorizedAccess)
                    continue;
                }
            }

            return false; // All files are free
        }
        #endregion

        #region Replace definition
        // To reload the Obrivia domain. Step1: rename web.config, Step2: Call for reload, Step3: Re-rename back to original
        private static void CopyReplaceResourceDefinition(ref ProcessManager.ProcessHelper Ret)
        {
            Translator tset = new Translator();
            try
            {
                System.IO.File.Move(Ret.ConfToken.MapPath("web.config"), Ret.ConfToken.MapPath("web.config.addon"));
                try
                {
                    // A request made while web.config is absent is expected to fail, so its
                    // exception is discarded.
                    System.Net.WebRequest.Create(Ret.ConfToken.ResolveUrlFullPath("Ok.ashx")).GetResponse();
                }
                catch (System.Exception) { }
                System.IO.File.Move(Ret.ConfToken.MapPath("web.config.addon"), Ret.ConfToken.MapPath("web.config"));
                try
                {
                    System.Net.WebRequest.Create(Ret.ConfToken.ResolveUrlFullPath("Ok.ashx")).GetResponse();
                }
                catch (System.Exception) { }
            }
            catch (System.Exception)
            {
                // The install has already committed by this point, so a failed rename only sets a
                // translated warning and does not mark the operation failed.
                Ret.WarningMessage = tset.Translate("Changes done, but code files cannot be updated immediately as it is locked currently. Please re-visit the page in a while.", eTranslation_Areas.SysTran);
            }
        }

        #endregion
    }
}
