/*
 * Prepares an org chart. It resolves the object name and module settings, checks that a SQL
 * statement and a connection id are configured, and builds a Template from the settings' HTML
 * pieces with defaults substituted. The template's TableData is filled by running that SQL on the
 * module's connection. The returned helper carries the JSON options and toolbar alongside the
 * template. getData creates and closes its own DataManager.
 */
using System;
using System.Data;
using System.Web;
using OBRIVIA.Environment;
using OBRIVIA.Utilities.SQL;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Exceptions;
using OBRIVIA.Data;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.UI
{
    public class OrgChart
    {
        /// <summary>
        /// Serializable result. Options holds the settings' JSON text as a string, not parsed here.
        /// </summary>
        [Serializable]
        public class OrgChartHelper
        {
            public string Options;
            public ModuleToolbar Buttons;
            public Template Template;
        }

        /// <summary>
        /// Gets the nodes.
        /// </summary>
        /// <param name="ObjectName">Name of the object.</param>
        /// <param name="ObjectWhere">The object where.</param>
        /// <param name="ModuleName">Name of the module.</param>
        /// <param name="PageName">Name of the page.</param>
        /// <param name="Defaults">The defaults.</param>
        /// <param name="AdditionalWhere">The additional where.</param>
        /// <returns></returns>
        public static OrgChartHelper GetNodes(string ObjectName, string ObjectWhere, string ModuleName, string PageName, KeyValuePairs[] Defaults = null, string AdditionalWhere = null)
        {
            try
            {
                #region Obtiene configuración del módulo.
                string ObjName = ObjectName;

                //Verifica si el objeto es una colección
                if (!Util.IsBlank(ObjectName))
                {
                    if (Web.GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                    {
                        ObjName = Web.GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].DefaultChild;
                    }
                }

                ModuleDefinition Settings = Utils.GetModuleInfo(ref ObjName, ref ObjectWhere, ModuleName, PageName, Defaults);
                #endregion

                OrgChartHelper Obj = new OrgChartHelper();

                Obj.Options = Settings.JsonOptions;
                Obj.Buttons = Settings.Toolbar;

                #region Manejo del Template

                // Both configuration checks run before any template or query work, so missing
                // settings raise a Warning-severity exception with null passed as its argument.
                if (Util.IsBlank(Settings.SQLSentence))
                {
                    throw new LocalizedException("No se encontró la sentencia SQL de la pestaña: ___1", LocalizedException.SeverityTypes.Warning, null);
                }

                if (Util.IsBlank(Settings.ConnStringID))
                {
                    throw new LocalizedException("No se encontró la conexión para consultar el contenido a presentar de la pestaña ___1", LocalizedException.SeverityTypes.Warning, null);
                }

                // When Defaults is not blank, the body, header, footer and empty text each go
                // through ParseTextWithDefaults; script and CSS are always copied unchanged.
                Template Template = new Template
                {
                    Body = (!Util.IsBlank(Defaults)) ? Utils.ParseTextWithDefaults(Settings.HTMLText, Defaults) : Settings.HTMLText,

                    TemplateType = "ORGCHART",

                    Header = (!Util.IsBlank(Defaults)) ? Utils.ParseTextWithDefaults(Settings.Header, Defaults) : Settings.Header,
                    Footer = (!Util.IsBlank(Defaults)) ? Utils.ParseTextWithDefaults(Settings.Footer, Defaults) : Settings.Footer,
                    Empty = (!Util.IsBlank(Defaults)) ? Utils.ParseTextWithDefaults(Settings.Empty, Defaults) : Settings.Empty,

                    ScriptText = Settings.ScriptText,
                    CSSText = Settings.CssText
                };

                // getData's rows become one BaseCollection each, converted with the current
                // configuration token.
                Template.TableData = SQLUtilities.DataTableToList(getData(Settings, AdditionalWhere), Web.GlobalVars.ConfToken);
                Obj.Template = Template;

                #endregion

                return Obj;
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex);
            }
        }

        /// <summary>
        /// Runs the module's SQL, optionally narrowed by AdditionalWhere, on the connection named
        /// by ConnStringID and returns the whole result as a DataTable. It repeats GetNodes'
        /// blank-SQL check, so a direct call with blank SQL fails the same way.
        /// </summary>
        private static DataTable getData(ModuleDefinition ModuleInfo, string AdditionalWhere)
        {
            if (Util.IsBlank(ModuleInfo.SQLSentence))
            {
                throw new LocalizedException("No se encontró la sentencia SQL de la pestaña: ___1", LocalizedException.SeverityTypes.Warning, null);
            }

            string SQL = ModuleInfo.SQLSentence;
            // DM starts as null so the finally block can tell whether the manager was created; if
            // the constructor throws, there is nothing to close.
            DataManager DM = null;
            try
            {
                if (!Util.IsBlank(AdditionalWhere))
                {
                    // AdditionalWhere is merged into the statement by AddWhere with its third
                    // argument set to true; a blank value leaves the SQL untouched.
                    SQL = SQLUtilities.AddWhere(SQL, AdditionalWhere, true);
                }

                DM = new DataManager(ModuleInfo.ConnStringID, false, null, null, null);
                return DM.DataTable(SQL);
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex);
            }
            finally
            {
                if (DM != null)
                {
                    DM.Close();
                }
            }
        }
    }
}
