/*
 * Renders a menu of items related to one entity as HTML. A collection object name is first swapped
 * for its default child. Module settings then supply either a custom template or one of the
 * built-in ones, chosen by Mode. For each related item (sub-objects for "sent", processes for
 * "received", reports for "emitted") the body template is copied with its placeholder tokens
 * replaced. The copies are joined between the header and footer into an HtmlHelper along with CSS,
 * toolbar and script. Without both an object name and a where clause, no entity is loaded and
 * HtmlText holds only two line breaks.
 */
using System;
using System.Text;
using System.Linq;
using System.Web;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Objects;
using OBRIVIA.Web;
using OBRIVIA.Environment;
using OBRIVIA.Localization;
using OBRIVIA.Exceptions;

namespace OBRIVIA.UI
{
    public class ObjectsRelations
    {
        /// <summary>
        /// Gets the HTML.
        /// </summary>
        /// <param name="ObjectName">Name of the object.</param>
        /// <param name="ObjectWhere">The object where.</param>
        /// <param name="ModuleName">Name of the module.</param>
        /// <param name="PageName">Name of the page.</param>
        /// <param name="Mode">The mode.</param>
        /// <returns></returns>
        public static Html.HtmlHelper GetHTML(string ObjectName, string ObjectWhere,
            string ModuleName, string PageName, string Mode)
        {
            try
            {
                string ObjName = ObjectName;
                Translator Lenguaje = new Translator();

                //Verifica si el objeto es una colección
                if (!Util.IsBlank(ObjectName))
                {
                    // A collection name is replaced by its DefaultChild, so both the module lookup
                    // and the entity below use the child object.
                    if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                    {
                        ObjName = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].DefaultChild;
                    }
                }

                #region Obtiene configuración del módulo necesario para construir la pestaña
                // GetModuleInfo takes ObjName and ObjectWhere by reference, so the name and where
                // clause used from here on are the values it leaves, which may differ from the
                // arguments.
                ModuleDefinition Settings = Utils.GetModuleInfo(ref ObjName, ref ObjectWhere, ModuleName, PageName, null);
                #endregion

                string ObjName2 = ObjName;
                string ObjWhere = ObjectWhere;
                EntityObject Objeto;
                string newHeader = "";
                StringBuilder MenuItems = new StringBuilder();
                string footer = "";
                string newbody = "";
                string css = "";
                // The interpolated template fixes the module's icon and translated title once for
                // every item. The doubled braces emit a literal ${onclick} placeholder.
                string itemTemplate = $@"
                                 <li >
                                     <a href='#' onclick=""${{onclick}}"">
                                         <i class='fa {Settings.IconClass} mr-3'></i>{Lenguaje.Translate(Settings.Title.ToString(), eTranslation_Areas.Shortcut)}
                                     </a>
                                 </li>";
                // The @$OBJECTTABLEID@$ tokens in these templates are not replaced anywhere in
                // this method.
                string empytyMessage = @"<div class='alert alert-info mx-auto mt-2 alert-dismissable' role='alert' id='_emptyMessage-@$OBJECTTABLEID@$'>
                                             <button aria-label='Close' class='close' data-dismiss='alert' type='button'><span aria-hidden='true'>×</span></button>
                                             No se encontraron elementos.
                                         </div>";
                // The $header$ and $footer$ tokens of this template are left as written here.
                string defaultBody = @"<$header$ objectsrelations nodata='false' id='_HTMLTemplate-@$OBJECTTABLEID@$'>
                                         $list$
                                       </$footer$>";
                string emittedBody = @"<ul class='nav nav-pills nav-justified navbar-nav' id='_navbar-@$OBJECTTABLEID@$'>";
                string footerTemplate = "</ul>";

                Html.HtmlHelper _objHtmlHelper = new Html.HtmlHelper();

                if (!Util.IsBlank(ObjName2) && !Util.IsBlank(ObjWhere))
                {
                    Objeto = new EntityObject(ObjName2, ObjWhere, GlobalVars.ConfToken);
                    // Without custom HTML, Mode picks the per-item body: "received" uses
                    // defaultBody, "emitted" uses the list opener, and any other value, including
                    // "sent", uses the empty-message box. The header becomes the single-item
                    // template and the footer closes the list.
                    if (Util.IsBlank(Settings.HTMLText))
                    {
                        if (Mode.ToLower() == "received")
                        {
                            newbody = defaultBody;
                        }
                        else if (Mode.ToLower() == "emitted")
                        {
                            newbody = emittedBody;
                        }
                        else
                        {
                            newbody = empytyMessage;
                        }

                        newHeader = itemTemplate;
                        footer = footerTemplate;
                    }
                    else
                    {
                        newbody = Settings.HTMLText;
                        // The custom header and footer are parsed against the entity, while the
                        // custom body stays raw and only gets the per-item token replacements
                        // below.
                        newHeader = Objeto.ParseString(Settings.Header, false);
                        footer = Objeto.ParseString(Settings.Footer, false);
                    }
                    css = Objeto.ParseString(Settings.CssText, false);


                    // The lower-cased Mode is compared, so "RECEIVED" matches too. A Mode outside
                    // the three cases adds no items, leaving only the header and footer.
                    string moduleType = Mode.ToLower();

                    switch (moduleType)
                    {
                        case "sent":
                            // Each menu-visible related collection adds one copy of the body
                            // carrying its translated description, its name (into both @OBJSCNAME@
                            // and 20NAMESC), its icon, its AND-joined where clause and its parent
                            // defaults as JSON.
                            foreach (EntityCollection item in Objeto.RelatedMenuVisibleObjects().Values)
                            {
                                MenuItems.Append(newbody.Replace("$OBJTITLE", Lenguaje.Translate(item.Description, eTranslation_Areas.Config))
                                    .Replace("@OBJSCNAME@", item.Name)
                                    .Replace("*ICONCLASS*", item.Configuration.IconClass)
                                    .Replace("20NAMESC", item.Name)
                                    .Replace("_A_DATA_WHERE_", item.GetWhere(eWhereType.Type_AND).Replace("+9inWCC", "+0"))
                                    .Replace("_A_DATA_DEFAULTS_", item.ParentDefaults.ToJson().Replace("$%&/()", "+0")));
                            }
                            break;
                        case "received":
                            // Each process adds one copy. @OBJSCNAME@ and the where clause come
                            // from the current entity, and _PARENT_OB_ID_ comes from the process's
                            // TargetId.
                            foreach (ObjectProcess item in Objeto.ProcessCollection(null).Values)
                            {
                                MenuItems.Append(newbody.Replace("$OBJTITLE", item.MenuText)
                                    .Replace("@OBJPRCNAME@", item.ProcessName)
                                    .Replace("*ICONCLASS*", item.IconClass)
                                    .Replace("@OBJSCNAME@", ObjName2)
                                    .Replace("_A_DATA_WHERE_", ObjWhere.Replace("___MENU_OBJECT_NAME__", "___MENU_OBJECT_NAME__").Replace("+9inWCC", "+0"))
                                    .Replace("_PARENT_OB_ID_", item.TargetId)
                                    .Replace("_A_DATA_DEFAULTS_", item.Defaults.Replace("+9inWCC", "+0")));
                            }
                            break;
                        case "emitted":
                            // Each report adds one copy with its translated description and its
                            // ParamsTargetId; no defaults token is replaced for reports.
                            foreach (ObjectReport item in Objeto.Reports(null).Values)
                            {
                                MenuItems.Append(newbody.Replace("$OBJTITLE", Lenguaje.Translate(item.ReportDescrip, eTranslation_Areas.Reports))
                                    .Replace("@REPORTNAME@", item.ReportName)
                                    .Replace("*ICONCLASS*", item.IconClass)
                                    .Replace("@OBJSCNAME@", ObjName2)
                                    .Replace("_A_DATA_WHERE_", ObjWhere.Replace("___MENU_OBJECT_NAME__", "___MENU_OBJECT_NAME__").Replace("+9inWCC", "+0"))
                                    .Replace("_PARENT_OB_ID_", item.ParamsTargetId));
                            }
                            break;
                    }

                    // The toolbar is built only when the settings name one; the script text is
                    // copied unchanged either way.
                    if (!Util.IsBlank(Settings.Toolbar))
                    {
                        _objHtmlHelper.Buttons = Objeto.GetToolBar(Settings.Toolbar, null);
                    }
                    _objHtmlHelper.ScriptText = Settings.ScriptText;
                }

                #region Unifica todo el código en una pieza para renderizar.
                // Items are appended without separators, so two items give the header, a newline,
                // item1item2, a newline, then the footer.
                _objHtmlHelper.HtmlText = newHeader + System.Environment.NewLine + MenuItems.ToString() + System.Environment.NewLine + footer;
                _objHtmlHelper.CssText = css;
                #endregion

                return _objHtmlHelper;
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex);
            }
        }
    }
}
