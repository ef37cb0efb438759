/*
 * Builds data for a module's RSS-style panel and its product version list. GetHTML and
 * GetVersionInfo both resolve a module definition from the object name, where clause, module and
 * page through Utils.GetModuleInfo. GetHTML then passes it to GetRss, which fetches XML from the
 * module's Path and optionally runs an XSLT transform. GetVersionInfo calls GetProductVersionInfo
 * once per product to read a versions.json file over HTTP. The public methods rethrow any failure
 * as a LocalizedException.
 */
using System;
using System.Collections.Generic;
using OBRIVIA.Exceptions;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;
using System.Xml.Xsl;
using OBRIVIA.Web;
using Util = OBRIVIA.Utilities.General.Util;
using System.Linq;

namespace OBRIVIA.UI
{
    public class Rss
    {
        /// <summary>
        /// Result of GetHTML: the rendered markup plus the toolbar to show with it.
        /// </summary>
        [Serializable()]
        public class RssHelper
        {
            public String Html;
            public OBRIVIA.Environment.ModuleToolbar Buttons;
        }

        /// <summary>
        /// Returns the module's feed markup and toolbar. When both a resolved object name and a
        /// where clause exist, an entity is loaded so its values can fill the transform parameters
        /// and shape the toolbar.
        /// </summary>
        public static RssHelper GetHTML(string ObjectName, string? ObjectWhere, string? ModuleName, string? PageName)
        {
            try
            {
                string ObjN = ObjectName;
                // A collection object is swapped for its DefaultChild before module lookup, so the
                // entity is always built from a single-record object.
                if (!Util.IsBlank(ObjectName))
                    if ((bool)GlobalVars.ConfToken.ObjectsConfiguration[(string)ObjectName].IsCollection)
                        ObjN = (string)GlobalVars.ConfToken.ObjectsConfiguration[(string)ObjectName].DefaultChild;
                // ObjN and ObjectWhere are passed by ref, so GetModuleInfo may replace them; the
                // values read afterwards are the resolved ones.
                OBRIVIA.Environment.ModuleDefinition ModDef = Utils.GetModuleInfo(ref ObjN, ref ObjectWhere, ModuleName, PageName);
                string OName = ObjN;
                string OWhere = ObjectWhere;
                OBRIVIA.Objects.EntityObject ObjectPage;
                RssHelper Config = new RssHelper();
                if (!Util.IsBlank(OName) && !Util.IsBlank(OWhere))
                {
                    ObjectPage = new OBRIVIA.Objects.EntityObject(OName, OWhere, GlobalVars.ConfToken);
                    Config.Html = GetRss(ObjectPage, ModDef);
                    Config.Buttons = (OBRIVIA.Environment.ModuleToolbar)ObjectPage.GetToolBar(ModDef.Toolbar);
                }
                else
                {
                    // Without an entity, parameters are passed unparsed and the module's toolbar
                    // is returned unchanged.
                    Config.Html = GetRss(null, ModDef);
                    Config.Buttons = ModDef.Toolbar;
                }
                return Config;
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex);

            }
        }


        [Serializable()]
        public class RssVersionInfoHelper
        {
            public List<ProductVersionInfo> Products;
        }

        public class ProductVersionInfo
        {
            public string Id;
            public string IconUrl;
            public object Versions;

        }

        /// <summary>
        /// Returns version data for the configured product and for "obrivia.ms-pro", with the
        /// latter listed first. ModDef is only used for its Path, the base URL of the versions
        /// files.
        /// </summary>
        public static RssVersionInfoHelper GetVersionInfo(string ObjectName, string? ObjectWhere, string? ModuleName, string? PageName)
        {
            try
            {
                string ObjN = ObjectName;
                if (!Util.IsBlank(ObjectName))
                    if ((bool)GlobalVars.ConfToken.ObjectsConfiguration[(string)ObjectName].IsCollection)
                        ObjN = (string)GlobalVars.ConfToken.ObjectsConfiguration[(string)ObjectName].DefaultChild;
                OBRIVIA.Environment.ModuleDefinition ModDef = Utils.GetModuleInfo(ref ObjN, ref ObjectWhere, ModuleName, PageName);
                RssVersionInfoHelper VersionInfo = new RssVersionInfoHelper();
                string ProductName = ((IDictionary<string, ISetting>)Config.AppSettings)["ProductName"].Value;
                List<ProductVersionInfo> lst = new List<ProductVersionInfo>();
                lst.Add(GetProductVersionInfo(ModDef, ProductName));
                // The comparison ignores case, so a configured name of "OBRIVIA.MS-PRO" does not
                // add a second entry.
                if (ProductName.ToLower() != "obrivia.ms-pro")
                    lst.Add(GetProductVersionInfo(ModDef, "obrivia.ms-pro"));
                // OrderBy is stable, so only the entry whose Id is exactly "obrivia.ms-pro" moves
                // to the front and the rest keep their order.
                lst = lst.OrderBy(c => c.Id == "obrivia.ms-pro" ? 0 : 1).ToList();
                VersionInfo.Products = lst;
                return VersionInfo;
            }
            catch (Exception ex)
            {
                throw new Exceptions.LocalizedException(ex);

            }
        }

        /// <summary>
        /// Loads the XML at ModDef.Path and, if a transform file is set, renders it through that
        /// XSLT with parameters Path, ModuleName and any pairs from ModDef.Params. Without a
        /// transform the raw XML is returned.
        /// </summary>
        private static string GetRss(OBRIVIA.Objects.EntityObject? ObjectPage, OBRIVIA.Environment.ModuleDefinition ModDef)
        {
            // This check sits outside the try, so it reaches the caller as a Severe
            // "Message_NotPath" exception rather than a wrapped one.
            if (Util.IsBlank(ModDef.Path))
                throw new LocalizedException("Message_NotPath", LocalizedException.SeverityTypes.Severe);
            string SourceFile = ModDef.Path;
            try
            {
                string TransFile = "";

                if (!Util.IsBlank(ModDef.TransformFilePath))
                    TransFile = ModDef.TransformFilePath;

                Utils.XSLHelper Helper = new Utils.XSLHelper();
                string? SourceReal = GlobalVars.ConfToken.AppFullPath;
                XsltArgumentList XLST_Arg = new XsltArgumentList();
                // Parameters are added with an empty namespace, so the stylesheet reads them as
                // plain xsl:param names.
                XLST_Arg.AddParam("Path", "", SourceReal);
                XLST_Arg.AddExtensionObject("urn:HelperExtension", Helper);


                XLST_Arg.AddParam("ModuleName", "", ModDef.ModuleName);

                // Params is a space-separated list of name=value pairs; with an entity,
                // ParseString runs first so its values can be substituted.
                if (!Util.IsBlank(ModDef.Params))
                {
                    string ParamsSt = ModDef.Params;
                    if (!Util.IsNull(ObjectPage))
                        ParamsSt = ObjectPage.ParseString(ParamsSt);
                    // For example "A=@x B=2" yields A="x" and B="2". Each token must contain '=':
                    // an extra space or a bare name leaves Param[1] out of range and the call
                    // fails as a LocalizedException.
                    string[] Params = ParamsSt.Split(' ');
                    for (int i = 0; i <= Params.Count() - 1; i++)
                    {
                        string[] Param = Params[i].Split('=');
                        XLST_Arg.AddParam(Param[0].Trim(), "", Param[1].Replace("@", "").Trim());
                    }
                }

                // Path is read as a URL, not a mapped file path, while the transform file goes
                // through MapPath.
                string SourceXML = Util.GetXMLFromUrl(SourceFile).OuterXml;

                string Html;

                if (Util.IsBlank(TransFile))
                {
                    Html = SourceXML;
                }
                else
                {
                    Html = Util.GetHtmlFromXML(GlobalVars.ConfToken.MapPath(TransFile), XLST_Arg, SourceXML);
                }

                return Html;
            }
            catch (Exception ex)
            {
                throw new Exceptions.LocalizedException(ex);
            }
        }

        /// <summary>
        /// Downloads "&lt;Path&gt;/&lt;productName&gt;/versions.json" and returns the product id,
        /// its icon URL and up to five newest versions as a JSON string. A non-success HTTP status
        /// gives a placeholder with the requested name and null Versions.
        /// </summary>
        public static ProductVersionInfo GetProductVersionInfo(OBRIVIA.Environment.ModuleDefinition ModDef, string productName)
        {
            if (Util.IsBlank(ModDef.Path))
                throw new LocalizedException("Message_NotPath", LocalizedException.SeverityTypes.Severe);
            string Url = ModDef.Path;
            try
            {

                // Path.Combine uses the platform's directory separator when Path doesn't already
                // end with one.
                Url = System.IO.Path.Combine(Url, productName, "versions.json");

                using (var client = new System.Net.Http.HttpClient())
                {
                    // .Result blocks until the response arrives; HTTP errors come back as a
                    // status, while network failures throw and are wrapped below.
                    var response = client.GetAsync(Url).Result;

                    if (response.IsSuccessStatusCode)
                    {
                        // The root "Current" array holds groups whose own "Current" arrays hold
                        // entries with a "Version" object. These are flattened and ordered by
                        // System.Version parsed from StringValue, so "10.2" sorts above "9.15".
                        // Each StringValue must parse as a Version, or the call throws.
                        var versions = Newtonsoft.Json.Linq.JObject.Parse(response.Content.ReadAsStringAsync().Result)["Current"]
                            .SelectMany(c => c["Current"]).Select(x => x["Version"]).OrderByDescending(x => new Version(x["StringValue"].ToString())).Take(5);
                        // Id and IconUrl come from the highest version. The query is lazy and runs
                        // again for each First call and for serialization. An empty list makes
                        // First throw, which is wrapped as a LocalizedException.
                        return new ProductVersionInfo() { Id = versions.First()["Product"].ToString(), IconUrl = versions.First()["IconUrl"].ToString(), Versions = Newtonsoft.Json.JsonConvert.SerializeObject(versions) };
                    }
                    else
                    {
                        return new ProductVersionInfo() { Id = productName, IconUrl = "", Versions = null };
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exceptions.LocalizedException(ex);
            }
        }
    }
}
