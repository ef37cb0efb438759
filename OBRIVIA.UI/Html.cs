#region Using directives
using System;
using System.Text.RegularExpressions;

using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.Objects;
using OBRIVIA.Localization;
using OBRIVIA.Utilities;
using OBRIVIA.Utilities.General;
using OBRIVIA.Environment;
using static OBRIVIA.Web.GlobalVars;
#endregion

namespace OBRIVIA.UI
{
    /// <summary>
    /// Class to render html based on entity and module definitions.
    /// </summary>
    public class Html
    {
        #region Public Methods

        /// <summary>
        /// Method used to obtain the html renderer object.
        /// </summary>
        /// <param name="ObjectName">Name of the main object that contains the html definition as SQL Statement.</param>
        /// <param name="ObjectWhere">Where clause used to obtain the desired html from the SQL statement.</param>
        /// <param name="ModuleName">Name of the module that has the SQL statement defined to obtain the html data.</param>
        /// <param name="PageName">Page name if it's called from a page request.</param>
        /// <param name="Defaults">Default values that can contains default, custom & special variables.</param>
        /// <returns>OBRIVIA.UI.HtmlHelper object that contains the definitions of the HTML object to render.</returns>
        public static HtmlHelper GetHTML(string ObjectName, string ObjectWhere, string ModuleName, string PageName, KeyValuePairs[] Defaults = null)
        {
            // * Initiate Variables *
            EntityObject vEntityObject;
            ModuleDefinition vModuleConfig;
            HtmlHelper outHTMLHelper = new HtmlHelper();

            try
            {
                // * Validation of collections *
                string vObjectName = ObjectName;
                if (!Util.IsBlank(ObjectName) && ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                {
                    vObjectName = ConfToken.ObjectsConfiguration[ObjectName].DefaultChild;
                }

                // * Get Config in Module *
                vModuleConfig = Utils.GetModuleInfo(ref vObjectName, ref ObjectWhere, ModuleName, PageName, null);

                string vModuleObj = vObjectName;
                string vModuleWhere = ObjectWhere;
                if (!Util.IsBlank(vModuleObj) && !Util.IsBlank(vModuleWhere))
                {
                    // * Instance and Parse Object*
                    vEntityObject = new EntityObject(vModuleObj, vModuleWhere, ConfToken);

                    outHTMLHelper.HtmlText = vEntityObject.ParseString(vModuleConfig.HTMLText, false);
                    outHTMLHelper.HtmlHeader = vEntityObject.ParseString(vModuleConfig.Header, false);
                    outHTMLHelper.HtmlFooter = vEntityObject.ParseString(vModuleConfig.Footer, false);
                    outHTMLHelper.CssText = vEntityObject.ParseString(vModuleConfig.CssText, false);
                    outHTMLHelper.ScriptText = vEntityObject.ParseString(vModuleConfig.ScriptText, false);
                    if (!Util.IsBlank(vModuleConfig.Toolbar))
                    {
                        outHTMLHelper.Buttons = vEntityObject.GetToolBar(vModuleConfig.Toolbar);
                    }
                }
                else
                {
                    outHTMLHelper.HtmlText = vModuleConfig.HTMLText;
                    if (outHTMLHelper.HtmlText.Contains(Resources.Queries.Generic_DataBase_SearchVariables))
                    {
                        outHTMLHelper.HtmlText = ConfToken.UserSecurity.ParseDefaultVars(outHTMLHelper.HtmlText);
                    }
                    outHTMLHelper.HtmlHeader = vModuleConfig.Header;
                    if (outHTMLHelper.HtmlHeader.Contains(Resources.Queries.Generic_DataBase_SearchVariables))
                    {
                        outHTMLHelper.HtmlHeader = ConfToken.UserSecurity.ParseDefaultVars(outHTMLHelper.HtmlHeader);
                    }
                    outHTMLHelper.HtmlFooter = vModuleConfig.Footer;
                    if (outHTMLHelper.HtmlFooter.Contains(Resources.Queries.Generic_DataBase_SearchVariables))
                    {
                        outHTMLHelper.HtmlFooter = ConfToken.UserSecurity.ParseDefaultVars(outHTMLHelper.HtmlFooter);
                    }
                    outHTMLHelper.CssText = vModuleConfig.CssText;
                    if (outHTMLHelper.CssText.Contains(Resources.Queries.Generic_DataBase_SearchVariables))
                    {
                        outHTMLHelper.CssText = ConfToken.UserSecurity.ParseDefaultVars(outHTMLHelper.CssText);
                    }
                    outHTMLHelper.ScriptText = vModuleConfig.ScriptText;
                    if (outHTMLHelper.ScriptText.Contains(Resources.Queries.Generic_DataBase_SearchVariables))
                    {
                        outHTMLHelper.ScriptText = ConfToken.UserSecurity.ParseDefaultVars(outHTMLHelper.ScriptText);
                    }
                    if (!Util.IsBlank(vModuleConfig.Toolbar))
                    {
                        outHTMLHelper.Buttons = vModuleConfig.Toolbar;
                    }
                }

                // * Parse Defaults *
                if (!Util.IsBlank(Defaults))
                {
                    if (outHTMLHelper.HtmlText.Contains(Resources.Queries.Generic_DataBase_SearchVariables))
                    {
                        outHTMLHelper.HtmlText = Utils.ParseTextWithDefaults(outHTMLHelper.HtmlText, Defaults);
                    }
                    if (outHTMLHelper.HtmlHeader.Contains(Resources.Queries.Generic_DataBase_SearchVariables))
                    {
                        outHTMLHelper.HtmlHeader = Utils.ParseTextWithDefaults(outHTMLHelper.HtmlHeader, Defaults);
                    }
                    if (outHTMLHelper.HtmlFooter.Contains(Resources.Queries.Generic_DataBase_SearchVariables))
                    {
                        outHTMLHelper.HtmlFooter = Utils.ParseTextWithDefaults(outHTMLHelper.HtmlFooter, Defaults);
                    }
                    if (outHTMLHelper.CssText.Contains(Resources.Queries.Generic_DataBase_SearchVariables))
                    {
                        outHTMLHelper.CssText = Utils.ParseTextWithDefaults(outHTMLHelper.CssText, Defaults);
                    }
                    if (outHTMLHelper.ScriptText.Contains(Resources.Queries.Generic_DataBase_SearchVariables))
                    {
                        outHTMLHelper.ScriptText = Utils.ParseTextWithDefaults(outHTMLHelper.ScriptText, Defaults);
                    }
                }

                // * Replace Blazor Tags *
                outHTMLHelper.HtmlText = Regex.Replace(outHTMLHelper.HtmlText, Resources.UI_Literals.Blazor, Resources.UI_Literals.BlazorReplace);
                outHTMLHelper.HtmlHeader = Regex.Replace(outHTMLHelper.HtmlHeader, Resources.UI_Literals.Blazor, Resources.UI_Literals.BlazorReplace);
                outHTMLHelper.HtmlFooter = Regex.Replace(outHTMLHelper.HtmlFooter, Resources.UI_Literals.Blazor, Resources.UI_Literals.BlazorReplace);

                return outHTMLHelper;
            }
            catch (Exception vErr)
            {
                throw new LocalizedException(vErr, LocalizedException.SeverityTypes.Error);
            }
        }
        #endregion

        #region Public Classes

        /// <summary>
        /// Object used to hold all the html data to render in a module that requires HTML Control Type.
        /// </summary>
        [Serializable]
        public class HtmlHelper
        {
            /// <summary>
            /// Field used to store the HTML Text to render.
            /// </summary>
            public string _HtmlText;

            /// <summary>
            /// Field used to store the HTML Header to render.
            /// </summary>
            public string _HtmlHeader;

            /// <summary>
            /// Field used to store the HTML Footer to render.
            /// </summary>
            public string _HtmlFooter;

            /// <summary>
            /// Property used to store the CSS Text to render within the HTML Module.
            /// </summary>
            public string CssText;

            /// <summary>
            /// Property used to store the Script Text to be interpretated within the HTML Module.
            /// </summary>
            public string ScriptText;

            /// <summary>
            /// Property used to store the HTML Buttons associated to the object & module within the HTML Module.
            /// </summary>
            public ModuleToolbar Buttons;

            /// <summary>
            /// Property's GET/SET used to obtain the current value of the HtmlText property and replace any [MultiLanguageMarker]
            /// within the text itself to be changed for the requested language.
            /// </summary>
            public string HtmlText
            {
                get
                {
                    return _HtmlText;
                }
                set
                {
                    Translator vTranslator = new Translator();
                    _HtmlText = vTranslator.TranslateMarker(value);
                }
            }
            public string HtmlHeader
            {
                get
                {
                    return _HtmlHeader;
                }
                set
                {
                    Translator vTranslator = new Translator();
                    _HtmlHeader = vTranslator.TranslateMarker(value);
                }
            }
            public string HtmlFooter
            {
                get
                {
                    return _HtmlFooter;
                }
                set
                {
                    Translator vTranslator = new Translator();
                    _HtmlFooter = vTranslator.TranslateMarker(value);
                }
            }
        }
        #endregion
    }
}
