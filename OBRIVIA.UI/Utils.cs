/*
 * Resolves a module's configuration into ready SQL and filters, stores uploaded Base64 files under
 * a configured root path, and fills {Name} tokens in text. GetModuleInfo resolves tokens in a
 * fixed order: the user's default variables, then fields of the caller's record, then the given
 * Defaults. ParseTextWithDefaults uses the same first and last steps. Before RoothPath builds any
 * path, it checks the file name and every form value with IsParentSegment, and it uses
 * NumberedName to find a free name. Every method reads the shared GlobalVars.ConfToken.
 */
using System;

using OBRIVIA.Objects;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;
using OBRIVIA.Web;

namespace OBRIVIA.UI
{
    /// <summary>
    /// The class keeps no state of its own; all its helpers are static except the nested XSLHelper.
    /// </summary>
    public class Utils
    {
        /// <summary>
        /// ObjectName and ObjectWhere work both ways. Going in, they fill the #object# and #where#
        /// markers and pick the record used for entity tokens. Coming out, they hold the resolved
        /// object filter and the last where clause applied. Any failure is rethrown as a
        /// LocalizedException tagged GetModuleInfo.
        /// </summary>
        public static OBRIVIA.Environment.ModuleDefinition GetModuleInfo(ref string ObjectName, ref string ObjectWhere, string ModuleName, string PageName, KeyValuePairs[] Defaults = null)
        {
            try
            {
                string _Filter = "";
                string _BasicFilter = "";
                string _PageFilter = "";
                string _SQL = "";

                // Defaults also go to GetModule, and further down they fill tokens in the SQL and
                // the basic filter.
                OBRIVIA.Environment.ModuleDefinition moduleInfo = GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName, Defaults);

                _SQL = moduleInfo.SQLSentence;

                // Null refs become empty strings, so the marker checks and the later Contains
                // calls work on text.
                if (ObjectName == null)
                    ObjectName = "";

                if (ObjectWhere == null)
                    ObjectWhere = "";

                if (!Util.IsBlank(moduleInfo.ObjectName))
                    _Filter = moduleInfo.ObjectName;

                if (!Util.IsBlank(PageName))
                    _PageFilter = moduleInfo.GetPageFilter(PageName);

                if (!Util.IsBlank(moduleInfo.ObjectFilter))
                    _BasicFilter = moduleInfo.ObjectFilter;

                // The value is swapped only when it is exactly the marker, in any case. For
                // example, a module ObjectName of "#Object#" with a caller ObjectName of
                // "Customers" gives _Filter = "Customers".
                if (_Filter.ToLower() == "#object#")
                    _Filter = ObjectName;

                if (_BasicFilter.ToLower() == "#where#")
                    _BasicFilter = ObjectWhere;

                // First pass: each value that holds a brace gets the user's default variables.
                if (!Util.IsBlank(_SQL))
                    if (_SQL.Contains("{"))
                        _SQL = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(_SQL);

                if (!Util.IsBlank(_Filter))
                    if (_Filter.Contains("{"))
                        _Filter = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(_Filter);

                if (!Util.IsBlank(_BasicFilter))
                    if (_BasicFilter.Contains("{"))
                        _BasicFilter = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(_BasicFilter);

                if (!Util.IsBlank(_PageFilter))
                    if (_PageFilter.Contains("{"))
                        _PageFilter = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(_PageFilter);

                // Second pass, for braces still left. It reads values from the caller's record,
                // which needs both ObjectName and ObjectWhere; without them that step is skipped
                // and only Defaults apply.
                if (_Filter.Contains("{") || _BasicFilter.Contains("{") || _PageFilter.Contains("{") || _SQL.Contains("{"))
                {
                    if (!Util.IsBlank(ObjectName) && !Util.IsBlank(ObjectWhere))
                    {
                        // The record is built from the caller's ObjectName and ObjectWhere, not
                        // from the resolved _Filter.
                        EntityObject eo = new EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken);

                        if (_Filter.Contains("{"))
                            _Filter = eo.ParseString(_Filter, false);

                        if (_BasicFilter.Contains("{"))
                            _BasicFilter = eo.ParseString(_BasicFilter, false);

                        if (_PageFilter.Contains("{"))
                            _PageFilter = eo.ParseString(_PageFilter, false);

                        if (_SQL.Contains("{"))
                            _SQL = eo.ParseString(_SQL, false);
                    }

                    // Defaults fill only the SQL and the basic filter; braces still left in
                    // _Filter or _PageFilter stay as they are.
                    if (!Util.IsBlank(Defaults) && _SQL.Contains("{"))
                        _SQL = ParseTextWithDefaults(_SQL, Defaults);

                    if (!Util.IsBlank(Defaults) && _BasicFilter.Contains("{"))
                        _BasicFilter = ParseTextWithDefaults(_BasicFilter, Defaults);
                }

                if (!Util.IsBlank(_SQL) && _SQL.Contains("{"))
                {
                    _SQL = Util.ReplaceStr(_SQL, "#object#", _Filter);
                    _SQL = Util.ReplaceStr(_SQL, "#where#", _BasicFilter);
                }

                // The basic filter is added with AddWhere first, then the page filter. Both need a
                // non-blank SQL, so with no SQL neither is added.
                if (!Util.IsBlank(_SQL) && !Util.IsBlank(_BasicFilter))
                    _SQL = SQLUtilities.AddWhere(_SQL, _BasicFilter, true);

                if (!Util.IsBlank(_SQL) && !Util.IsBlank(_PageFilter))
                {
                    _SQL = SQLUtilities.AddWhere(_SQL, _PageFilter, true);
                    // The page filter becomes the returned ObjectWhere, while the basic filter
                    // remains part of the SQL.
                    _BasicFilter = _PageFilter;
                }

                // The resolved SQL is written back into the module definition that GetModule
                // returned.
                moduleInfo.SQLSentence = _SQL;
                ObjectWhere = _BasicFilter;
                ObjectName = _Filter;
                return moduleInfo;
            }
            catch (Exception exp)
            {
                throw new OBRIVIA.Exceptions.LocalizedException(exp, "GetModuleInfo", OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Writes the Base64 content as a file under RootPath and returns where it went: the
        /// virtual path for FisicalServer and FisicalPublic, the file name alone for
        /// FisicalDatabase, and the full disk path for FisicalDatabaseFullPath. An existing file is
        /// never overwritten; a numbered name is used instead. Any other RootPathType throws
        /// UploadFile_WrongPath.
        /// </summary>
        public static String RoothPath(String RootPath, String RootPathType, String Base64, String Name, OBRIVIA.Utilities.General.KeyValuePairs[] FormValues)
        {
            byte[] file;
            string rtn, NewName;
            int Number = 0;

            // The name must be a single segment with no slash, no backslash and no dot-only parent
            // segment; a null name throws too.
            if (Name == null || Name.IndexOfAny(new[] { '/', '\\' }) >= 0 || IsParentSegment(Name))
                throw new OBRIVIA.Exceptions.LocalizedException("UploadFile_WrongPath", OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Error);
            
            // The added separator follows the path's style: "up\docs" gets a backslash, while
            // "files" gets a forward slash.
            if (!RootPath.EndsWith("/") && !RootPath.EndsWith("\\"))
            {
                if (RootPath.Contains("\\"))
                {
                    RootPath = RootPath + "\\";
                }
                else
                {
                    RootPath = RootPath + "/";
                }
            }

            // Non-database types are virtual paths and get a leading separator, so
            // "files/{Client}/" becomes "/files/{Client}/". Database paths are used directly as
            // disk folders and stay as given.
            if (RootPathType != "FisicalDatabase" && RootPathType != "FisicalDatabaseFullPath")
            {
                if (!RootPath.StartsWith("/") && !RootPath.StartsWith("\\"))
                {
                    if (RootPath.Contains("\\"))
                    {
                        RootPath = "\\" + RootPath;
                    }
                    else
                    {
                        RootPath = "/" + RootPath;
                    }
                }
            }
            
            String RootPath_Calc = RootPath;
            if (FormValues != null)
            {
                // Each form value is checked segment by segment before it replaces its {Key}
                // token. For example, Client = "C7" turns "/files/{Client}/" into "/files/C7/",
                // while a value of "a/../b" throws. Null values are skipped, and their tokens are
                // left for ParseDefaultVars.
                foreach (KeyValuePairs KV in FormValues)
                {
                    if (KV.Value != null)
                    {
                        string value = KV.Value.ToString();
                        foreach (string segment in value.Split('/', '\\'))
                        {
                            if (IsParentSegment(segment))
                                throw new OBRIVIA.Exceptions.LocalizedException("UploadFile_WrongPath", OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Error);
                        }
                        RootPath_Calc = Util.ReplaceStr(RootPath_Calc, "{" + KV.Key + "}", value);
                    }
                }
            }

            // Form values are substituted first, so the user's default variables only fill the
            // tokens still left.
            RootPath = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(RootPath_Calc);
            switch (RootPathType)
            {
                case "FisicalServer":
                    // The folder is created if missing before the Base64 is decoded, so malformed
                    // Base64 throws FormatException with the folder already created.
                    if (!System.IO.Directory.Exists(GlobalVars.ConfToken.MapPath(RootPath)))
                    {
                        System.IO.Directory.CreateDirectory(GlobalVars.ConfToken.MapPath(RootPath));
                    }
                    NewName = Name;
                    // Tries Name, then Name-1, Name-2 and so on until no file with that name
                    // exists.
                    while (System.IO.File.Exists(GlobalVars.ConfToken.MapPath(RootPath + NewName)))
                    {
                        Number++;
                        NewName = NumberedName(Name, Number);
                    }
                    file = Convert.FromBase64String(Base64);
                    System.IO.File.WriteAllBytes(GlobalVars.ConfToken.MapPath(RootPath + NewName), file);
                    rtn = (RootPath + NewName);
                    break;
                case "FisicalPublic":
                    // Follows the same steps as FisicalServer, but maps paths through
                    // MapDocumentPath.
                    if (!System.IO.Directory.Exists(GlobalVars.ConfToken.MapDocumentPath(RootPath)))
                    {
                        System.IO.Directory.CreateDirectory(GlobalVars.ConfToken.MapDocumentPath(RootPath));
                    }
                    NewName = Name;
                    while (System.IO.File.Exists(GlobalVars.ConfToken.MapDocumentPath(RootPath + NewName)))
                    {
                        Number++;
                        NewName = NumberedName(Name, Number);
                    }
                    file = Convert.FromBase64String(Base64);
                    System.IO.File.WriteAllBytes(GlobalVars.ConfToken.MapDocumentPath(RootPath + NewName), file);
                    rtn = (RootPath + NewName);
                    break;
                case "FisicalDatabase":
                case "FisicalDatabaseFullPath":
                    // Database paths are not mapped; ParseDefaultVars runs again on the already
                    // parsed path each time it is used.
                    if (!System.IO.Directory.Exists(GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(RootPath)))
                    {
                        System.IO.Directory.CreateDirectory(GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(RootPath));
                    }
                    NewName = Name;
                    while (System.IO.File.Exists(GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(RootPath) + NewName))
                    {
                        Number++;
                        NewName = NumberedName(Name, Number);
                    }
                    file = Convert.FromBase64String(Base64);
                    System.IO.File.WriteAllBytes(GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(RootPath) + NewName, file);
                    rtn = (RootPathType == "FisicalDatabase" ? NewName : GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(RootPath) + NewName);
                    break;
                default:
                    // Reached after RootPath has been normalised and parsed, but before any folder
                    // or file is touched.
                    throw new OBRIVIA.Exceptions.LocalizedException("UploadFile_WrongPath", OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Error);
            }
            return rtn;
        }

        /// <summary>
        /// Inserts "-Number" before the last dot and lower-cases the extension. For example,
        /// "Report.PDF" with 2 gives "Report-2.pdf", "notes" with 1 gives "notes-1", and ".env"
        /// with 1 gives "-1.env".
        /// </summary>
        private static string NumberedName(string Name, int Number)
        {
            int dot = Name.LastIndexOf(".");
            if (dot < 0)
                dot = Name.Length;
            return Name.Substring(0, dot) + "-" + Number.ToString() + Name.Substring(dot).ToLower();
        }

        /// <summary>
        /// True for a segment made only of dots and spaces that holds at least two adjacent dots,
        /// such as "..", ".. " or "...". False for ".", ". .", "" and "a..b".
        /// </summary>
        internal static bool IsParentSegment(string segment)
        {
            return segment.Contains("..") && segment.TrimEnd(' ', '.').Length == 0;
        }

        /// <summary>
        /// Fills {Key} tokens with the user's default variables first, then fills any tokens still
        /// left from Defaults. For example, "Kind = {Kind}" with Kind = "A" gives "Kind = A" if
        /// ParseDefaultVars leaves {Kind} in place. A token with no matching key stays as it is.
        /// </summary>
        public static string ParseTextWithDefaults(string Text, KeyValuePairs[] Defaults)
        {
            BaseCollection defaultsTokens = new BaseCollection();

            if (Defaults != null)
                foreach(KeyValuePairs kvp in Defaults)
                    defaultsTokens.Add(kvp.Key, kvp.Value);

            // The pattern is non-greedy, so "{a} and {b}" yields two matches rather than one
            // spanning both.
            System.Text.RegularExpressions.Regex regSearch = new System.Text.RegularExpressions.Regex(@"\{(.*?)\}");

            if (Text.Contains("{"))
            {
                Text = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(Text);

                if (Text.Contains("{"))
                {
                    foreach (System.Text.RegularExpressions.Match ma in regSearch.Matches(Text))
                    {
                        // Replace swaps every occurrence of the token. A null default value
                        // removes the token, since string.Replace treats a null replacement as
                        // empty.
                        if (defaultsTokens.ContainsKey(ma.Value.TrimStart('{').TrimEnd('}')))
                            Text = Text.Replace(ma.Value, defaultsTokens[ma.Value.TrimStart('{').TrimEnd('}')]?.ToString());
                    }
                }
            }

            // Runs last, after all substitution, turning each escaped \{ into a plain {.
            return Text.Replace("\\{", "{");
        }

        public class XSLHelper
        {
            /// <summary>
            /// Translates the value's text in the CustomField area; a null argument throws when
            /// ToString is called on it.
            /// </summary>
            public string Translate(object str) => new OBRIVIA.Localization.Translator().Translate(str.ToString(), OBRIVIA.Localization.eTranslation_Areas.CustomField);
        }
    }
}
