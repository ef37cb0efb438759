/*
 * Builds the pages and module sets the UI shows, with the current session's ConfToken as the
 * source of settings, security and object configuration. A page request checks view, insert,
 * update or collection rights and finds the page definition. It then prunes modules in a fixed
 * order: tab membership and per-object module security first, then each module's SQLEnabled query,
 * and then it copies related-object defaults into the remaining modules and hides new-only modules
 * for new or cloned records. Window title and global script are filled last. Apart from pages, a
 * static bag of module viewers is shared by every request, expires after 25 seconds and is rebuilt
 * under a lock, and a push goes out when someone new arrives. Page layouts are saved and
 * external-API settings are read through stored procedures.
 */
using System;
using System.Collections.Generic;
using System.Text;
using OBRIVIA.Environment;
using OBRIVIA.Utilities.General;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Web;
using OBRIVIA.Objects;
using System.Linq;
using System.Collections;
using System.Collections.Concurrent;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text.RegularExpressions;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.Processing;
using OBRIVIA.Utilities.SQL;
using OBRIVIA.Localization;

namespace OBRIVIA.UI
{
    public class Page
    {
        /// <summary>
        /// Process-wide list of who is viewing which module of which record, shared by every
        /// request; GetSetModuleViewers drains it and swaps in a rebuilt bag on each call.
        /// </summary>
        private static ConcurrentBag<moduleObserver> _observersUsers = new ConcurrentBag<moduleObserver>();
        /// <summary>
        /// Serializes the drain-and-rebuild in GetSetModuleViewers so two callers never rebuild the
        /// bag at the same time.
        /// </summary>
        private static readonly object _observersLock = new object();
        /// <summary>
        /// The setter replaces the whole bag; GetSetModuleViewers relies on this to swap in the
        /// rebuilt list.
        /// </summary>
        public static ConcurrentBag<moduleObserver> observersUsers
        {
            get { return _observersUsers; }
            set { _observersUsers = value; }
        }

        /// <summary>
        /// One user's presence on one module of one record; userId, moduleName, objectName and
        /// objectWhere together identify the entry, and lastView decides when it expires.
        /// </summary>
        public class moduleObserver
        {
            private string _userId;
            private string _userName;
            private string _fullName;
            private string _moduleName;
            private string _objectName;
            private string _objectWhere;
            /// <summary>
            /// Time of the user's latest call to GetSetModuleViewers; an entry is kept only while
            /// lastView plus 25 seconds is not earlier than the current call's time.
            /// </summary>
            private DateTime _lastView;

            public string userId
            {
                get { return _userId; }
                set { _userId = value; }
            }
            public string userName
            {
                get { return _userName; }
                set { _userName = value; }
            }
            public string fullName
            {
                get { return _fullName; }
                set { _fullName = value; }
            }
            public string moduleName
            {
                get { return _moduleName; }
                set { _moduleName = value; }
            }
            public string objectName
            {
                get { return _objectName; }
                set { _objectName = value; }
            }
            public string objectWhere
            {
                get { return _objectWhere; }
                set { _objectWhere = value; }
            }
            public DateTime lastView
            {
                get { return _lastView; }
                set { _lastView = value; }
            }
        }

        /// <summary>
        /// Returns the named page after page and object permission checks, module pruning and title
        /// and script setup; ObjectName is optional, and an empty ObjectWhere on a single object is
        /// treated as a new record.
        /// </summary>
        public static OBRIVIA.Environment.Page GetPageByName(String PageName, String ObjectName, String ObjectWhere)
        {
            try
            {
                // Normalized so the later IsBlank checks and the EntityObject constructor see an
                // empty string rather than null.
                if (ObjectWhere == null)
                {
                    ObjectWhere = string.Empty;
                }
                // muestra error si el usuario no cuenta con permisos para ver la vista
                if (!GlobalVars.ConfToken.UserSecurity.CanViewPage(PageName))
                {
                    // Like every exception in this method, this warning is caught below and
                    // rethrown wrapped in a LocalizedException of Error severity.
                    throw new LocalizedException("No tiene permiso para acceder", LocalizedException.SeverityTypes.Warning, null);
                }

                IEntity objItem;
                // obtiene la pagina
                OBRIVIA.Environment.Page objPage = GlobalVars.ConfToken.EnvironmentSettings.GetPage(PageName);
                // Stays null when no object is named; null makes the security pass skip per-object
                // module checks and sends control to the record-less SQLEnabled pass.
                ObjectSettings OBRIVIASettings = null;
                if (!Util.IsBlank(ObjectName))
                {
                    OBRIVIASettings = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName];
                }
                // obtiene los datos del objeto si se solicitaron
                if (!Util.IsBlank(ObjectName))
                {
                    // For a collection, access is judged on the default child's collection-view
                    // right, and no record is loaded.
                    if (OBRIVIASettings.IsCollection)
                    {
                        EntityObject objDefaultChild = new EntityObject(OBRIVIASettings.DefaultChild, GlobalVars.ConfToken);
                        // muestra error si el usuario no cuenta con permisos para ver la vista
                        if (!objDefaultChild.CanViewCollection)
                        {
                            throw new LocalizedException("Usted no tiene privilegios para acceder", LocalizedException.SeverityTypes.Warning, null);
                        }
                        objItem = objDefaultChild;
                    }
                    else
                    {
                        // For a single object, the record is read with ObjectWhere and the user
                        // needs CanView on it.
                        EntityObject objObj = new EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken);
                        // muestra error si el usuario no cuenta con permisos para ver la vista
                        if (!objObj.CanView)
                        {
                            throw new LocalizedException("Usted no tiene privilegios para acceder", LocalizedException.SeverityTypes.Warning, null);
                        }
                        objItem = objObj;
                    }

                    Localization.Translator objTranslator = new Translator();

                    // "[[-Empty-]]" marks a page with no description of its own; it is replaced by
                    // the object's translated description, for example a page for an object
                    // described "Customers" gets that label.
                    if (objPage.Descrip == "[[-Empty-]]")
                    {
                        objPage.Descrip = objTranslator.Translate(objItem.Description.ToString(), Localization.eTranslation_Areas.Labels);
                    }
                }

                // muestra error si el usuario no cuenta con permisos para ver la vista
                if (!GlobalVars.ConfToken.UserSecurity.CanViewPage(PageName))
                {
                    throw new LocalizedException("No tiene permiso para acceder", LocalizedException.SeverityTypes.Warning, null);
                }

                // obtiene los modulos de la vista y los registros configurados para mostrar en la vista
                LoadModules(objPage.Modules, OBRIVIASettings, ObjectWhere, string.Empty);
                // The tab and security pass above used an empty CurrentModule, so modules that sit
                // inside an flx-tab module are removed here and are left for GetPageTabModules.
                // The remaining modules now get their SQLEnabled pass, run with a loaded record
                // only when a single object has a non-blank where.
                if (OBRIVIASettings != null)
                {
                    if (!OBRIVIASettings.IsCollection)
                    {
                        if (!Util.IsBlank(ObjectWhere))
                        {
                            // Existing record: the record is read again and its view logged,
                            // SQLEnabled placeholders are filled from its values, and
                            // related-object defaults are attached.
                            EntityObject objOBRIVIA = new EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken);

                            objOBRIVIA.LogView();
                            LoadModules(objPage.Modules, objOBRIVIA);
                            LoadModuleDefaults(objPage.Modules, objOBRIVIA);
                        }
                        else
                        {
                            // No where means a new record: placeholders in SQLEnabled become
                            // #name#, and modules with ShowWhenNew false start hidden.
                            LoadModules(objPage.Modules, null);
                            // revisa los modulos que solo se muestran cuando el registro es nuevo
                            InitHidden(objPage);
                        }
                    }
                    else
                    {
                        LoadModules(objPage.Modules, null);
                    }
                }
                else
                {
                    LoadModules(objPage.Modules, null);
                }
                // verifica si se configuro un titulo especial en la ventana
                if (Config.AppSettings.Contains("CONFIG_WINDOWTITLE"))
                {
                    string windowTitle = Config.AppSettings["CONFIG_WINDOWTITLE"].Value;

                    if (!Util.IsBlank(windowTitle)) 
                    {
                        KeyValuePairs[] strValues;

                        // Placeholders are substituted only when the title mentions one of the
                        // three keys; Object_Name is empty on this path. For example, "{Page_Name}
                        // - {CONFIG_PROJECTNAME}" with description "Orders" and project "Demo"
                        // gives "Orders - Demo".
                        if (windowTitle.Contains("Object_Name") || windowTitle.Contains("CONFIG_PROJECTNAME") || windowTitle.Contains("Page_Name"))
                        {
                            strValues = new KeyValuePairs[] 
                            {
                                new KeyValuePairs("Object_Name", string.Empty),
                                new KeyValuePairs("Page_Name", objPage.Descrip),
                                new KeyValuePairs("CONFIG_PROJECTNAME", Config.AppSettings["CONFIG_PROJECTNAME"].Value)
                            };

                            objPage.PageWindowDescrip = ParseStringByValues(Config.AppSettings["CONFIG_WINDOWTITLE"].Value, strValues);
                        }
                        else
                        {
                            objPage.PageWindowDescrip = windowTitle;
                        }
                    }
                }

                // si no encontro una descripcion toma el parametro CONFIG_PROJECTNAME
                if (Util.IsBlank(objPage.PageWindowDescrip))
                {
                    // Fallback when no title was configured or the configured one was blank.
                    objPage.PageWindowDescrip = Config.AppSettings["CONFIG_PROJECTNAME"].Value;
                }

                // Each GlobalData value becomes one line, and the block goes before the page's own
                // script with an extra newline between them. For example, values a and b with
                // script s give "a", "b", an empty line, then "s".
                if (GlobalVars.GlobalData.Count > 0)
                {
                    StringBuilder GlobalData = new StringBuilder();

                    foreach(String val in GlobalVars.GlobalData.Values)
                    {
                        GlobalData.AppendLine(val);
                    }

                    if (Util.IsBlank(objPage.Script))
                    {
                        objPage.Script = GlobalData.ToString();
                    }
                    else
                    {
                        objPage.Script = GlobalData.ToString() + System.Environment.NewLine + objPage.Script;
                    }
                }

                return objPage;
            }
            catch (Exception ex)
            {
                // Every failure, permission warnings included, leaves the method as a
                // LocalizedException of Error severity that wraps the original.
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Records or refreshes the caller as a viewer of ModuleName on ObjectName/ObjectWhere and
        /// drops expired entries. It returns userName → fullName for everyone currently on that
        /// same target, and the first time the caller appears it pushes that list to each of them.
        /// </summary>
        public static BaseCollection GetSetModuleViewers(String UserId, String ModuleName, String ObjectName, String ObjectWhere, Boolean removeElement = false)
        {
            // The connection is opened on the main connection id and closed in the finally block
            // on every exit.
            DataManager objDataManager = new DataManager(GlobalVars.MainConnStringId);
            // tiempo en segundos en el que se borran los datos de los espectadores inactivos
            int removeTimer = 25;

            try
            {
                bool isNewUserView = false;
                String userId = UserId;
                String moduleName = ModuleName;
                String objectName = ObjectName;
                String objectWhere = ObjectWhere;
                // One timestamp serves as the new entry's lastView and as the expiry cutoff. For
                // example, an entry last seen at 10:00:00 survives a call made at 10:00:25 but not
                // one at 10:00:26.
                DateTime lastView = DateTime.Now;

                var currentUserName = objDataManager.GetValue("SELECT User_Name FROM _OBRIVIA_SECURITY_USERS WHERE User_Id = @UserId", new List<DbParameter> { new SqlParameter("@UserId", (object)userId ?? DBNull.Value) });
                var currentUserFullname = objDataManager.GetValue("SELECT Full_Name FROM _OBRIVIA_SECURITY_USERS WHERE User_Id = @UserId", new List<DbParameter> { new SqlParameter("@UserId", (object)userId ?? DBNull.Value) });

                Page.moduleObserver newModuleObserver = new OBRIVIA.UI.Page.moduleObserver
                {
                    userId = userId,
                    userName = currentUserName.ToString(),
                    fullName = currentUserFullname.ToString(), 
                    moduleName = moduleName,
                    objectName = objectName,
                    objectWhere = objectWhere,
                    lastView = lastView
                };

                // valida que el usuario no existe en modulos activos para decidir si se notifica la entrada
                if (!observersUsers.Any(Observer => 
                    Observer.userId == userId &&
                    Observer.moduleName == moduleName && 
                    Observer.objectName == objectName && 
                    Observer.objectWhere == objectWhere)) {
                    // Decided before the bag is cleaned, so any entry with the same four keys
                    // counts here, however old it is.
                    isNewUserView = true;
                }

                ConcurrentBag<moduleObserver> newObserverList = new ConcurrentBag<moduleObserver>();
                moduleObserver currentObserver = new OBRIVIA.UI.Page.moduleObserver();
                BaseCollection collectionList = new BaseCollection();
                ArrayList initCheckList = new ArrayList();

                // The bag is emptied with TryTake until Count is zero and only the surviving
                // entries are copied into a fresh bag.
                lock (_observersLock)
                {
                    while (observersUsers.Count > 0)
                    {
                        if (observersUsers.TryTake(out currentObserver))
                        {
                            if (!Util.IsBlank(currentObserver))
                            {
                                // The caller's previous entry for this exact target is never
                                // copied, because a fresh one is added below; other entries are
                                // copied only if they are still within the 25-second window.
                                if (currentObserver.moduleName != moduleName || currentObserver.objectName != objectName || currentObserver.objectWhere != objectWhere || currentObserver.userId != userId)
                                {
                                    if (currentObserver.lastView.AddSeconds(removeTimer) >= lastView)
                                    {
                                        newObserverList.Add(currentObserver);
                                    }
                                }

                                // Live entries on the same target, from any user and including the
                                // caller's previous one, go into the result. The collection and
                                // initCheckList both guard against listing a user name twice.
                                if (currentObserver.moduleName == moduleName && currentObserver.objectName == objectName && currentObserver.objectWhere == objectWhere)
                                {
                                    if (currentObserver.lastView.AddSeconds(removeTimer) >= lastView && !collectionList.ContainsKey(currentObserver.userName) && !initCheckList.Contains(currentObserver.userName))
                                    {
                                        collectionList.Add(currentObserver.userName, currentObserver.fullName);
                                        initCheckList.Add(currentObserver.userName);
                                    }
                                }
                            }
                        }
                    }

                    // The rebuilt bag replaces the old one, and the caller's new entry is added
                    // while the lock is still held.
                    observersUsers = newObserverList;
                    observersUsers.Add(newModuleObserver);
                }

                if (isNewUserView) 
                {
                    // Puts the caller into the viewer list if the earlier pass did not already
                    // include them.
                    if (!collectionList.ContainsKey(currentUserName.ToString()) && !initCheckList.Contains(currentUserName)) 
                    {
                        collectionList.Add(currentUserName.ToString(), currentUserFullname);
                        initCheckList.Add(currentUserName);
                    }

                    // Each listed user name receives one Notify push carrying the same payload:
                    // the full viewer collection and the module, object and where it applies to,
                    // addressed with the user name.
                    foreach (Object user in initCheckList)
                    {
                        Dictionary<string, Object> extraData = new Dictionary<string, object>{ 
                            { "observers", collectionList }, 
                            { "moduleName", moduleName }, 
                            { "objectName", objectName }, 
                            { "objectWhere", objectWhere }
                        };

                        ((OBRIVIA.Interfaces.SignalR.Events.ISignalRProvider)ServiceProvider.Provider.GetService(typeof(OBRIVIA.Interfaces.SignalR.Events.ISignalRProvider))).FireGenericUserEvent(new OBRIVIA.Interfaces.SignalR.Events.EventHelper(OBRIVIA.Interfaces.SignalR.Events.eEventClass.Push, OBRIVIA.Interfaces.SignalR.Events.eEventType.Notify)
                        {
                            sender = extraData,
                            masterIdentity = "OBRIVIA.Page"
                        }, user.ToString());
                    }
                }

                // The current viewer list is returned on every call, whether or not a push was
                // sent.
                return collectionList;
            }
            finally
            {
                if (objDataManager != null)
                {
                    objDataManager.Close();
                }
            }
        }

        /// <summary>
        /// Obtiene la lista de modulos disponibles para un PageName
        /// </summary>
        /// <param name="PageName">PageName del cual mostrar las paginas</param>
        public static OBRIVIA.Environment.Page GetModuleManagerModules(string PageName)
        {
            // Only designers may open the module manager; the page comes back as configured, with
            // no module pruning.
            try
            {
                // verifica que el usuario sea administrador
                if (!GlobalVars.ConfToken.UserSecurity.IsDesigner)
                {
                    throw new LocalizedException("El usuario no cuenta con privilegios para acceder al modulo de Administración de Módulos", LocalizedException.SeverityTypes.Warning, null);
                }

                return GlobalVars.ConfToken.EnvironmentSettings.GetPage(PageName);
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Busca la ayuda para pagina segun el Id de ventana
        /// </summary>
        /// <param name="HelpId">Id de la ventana de ayuda</param>
        /// <param name="UserLang">Lenguaje de la cual 'descargar' la ayuda</param>
        /// <returns>HelpPage</returns>
        public static HelpPage GetHelpById(String HelpId, String UserLang)
        {
            try
            {
                // Help content is looked up by help id and language in the environment settings;
                // errors are rewrapped as Error severity.
                return GlobalVars.ConfToken.EnvironmentSettings.GetHelpPage(HelpId, UserLang);
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Busca la página que mostrar por tipo de pagina, Objeto y Where
        /// </summary>
        /// <param name="StrType">tipo de pagina del que se requiere</param>
        /// <param name="ObjectName">Nombre del objeto que mostrar</param>
        /// <param name="ObjectWhere">Ojeto Where el cual buscar</param>
        /// <param name="IsClone">Indica si se quiere clonar el where o no</param>
        public static OBRIVIA.Environment.Page GetPageByObject(String StrType, String ObjectName, String ObjectWhere, Boolean IsClone)
        {
            // Finds the page of type StrType (view, edit, search, modal_search and so on) for an
            // object. It checks the matching right, prunes and fills modules, and sets the
            // description, icon, object name, title and script.
            try
            {
                IEntity objItem;
                Boolean IsNew = false;
                String OriginalObjectName = ObjectName;
                ObjectSettings OBRIVIASettings = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName];
                // For view or edit, a collection is swapped for its default child so that the page
                // and checks apply to a single record; search types keep the collection.
                if (OBRIVIASettings.IsCollection)
                {
                    if (StrType == "view" || StrType == "edit")
                    {
                        ObjectName = OBRIVIASettings.DefaultChild;
                        OriginalObjectName = ObjectName;
                        OBRIVIASettings = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName];
                    }
                }
                if (ObjectWhere == null)
                {
                    ObjectWhere = string.Empty;
                }
                // obtiene los datos del objeto si se solicitaron
                if (!Util.IsBlank(ObjectName) && GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                {
                    // For a collection, only search and modal_search are checked, against the
                    // child object's collection-view right.
                    EntityCollection objOBRIVIA = new EntityCollection(ObjectName, ObjectWhere, GlobalVars.ConfToken);

                    if ((String.Compare(StrType, "search", true) == 0 || String.Compare(StrType, "modal_search", true) == 0) && !GlobalVars.ConfToken.UserSecurity.CanViewCollection(objOBRIVIA.ChildConfiguration.ObjectName))
                    {
                        throw new LocalizedException("No cuenta con privilegios para acceder a esta colección", LocalizedException.SeverityTypes.Warning, null);
                    }

                    objItem = objOBRIVIA;
                }
                else
                {
                    // For a single object: edit of a new or cloned record needs CanInsert, and
                    // edit of an existing record needs CanUpdate unless the user is an
                    // administrator. View needs CanView, and both search types need
                    // CanViewCollection. All type comparisons ignore case.
                    EntityObject objOBRIVIA = new EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken);

                    IsNew = objOBRIVIA.IsNew;
                    if ((String.Compare(StrType, "edit", true) == 0) && (objOBRIVIA.IsNew || IsClone) && !objOBRIVIA.CanInsert)
                    {
                        throw new LocalizedException("No cuenta con privilegios para insertar en este objeto", LocalizedException.SeverityTypes.Warning, null);
                    }
                    if ((String.Compare(StrType, "edit", true) == 0) && !IsClone && !objOBRIVIA.IsNew && !objOBRIVIA.CanUpdate && !GlobalVars.ConfToken.UserSecurity.IsAdministrator)
                    {
                        throw new LocalizedException("No cuenta con privilegios para editar en este objeto", LocalizedException.SeverityTypes.Warning, null);
                    }
                    if ((String.Compare(StrType, "view", true) == 0) && !objOBRIVIA.CanView)
                    {
                        throw new LocalizedException("Usted no tiene privilegios para acceder", LocalizedException.SeverityTypes.Warning, null);
                    }
                    if ((String.Compare(StrType, "search", true) == 0) && !objOBRIVIA.CanViewCollection)
                    {
                        throw new LocalizedException("No cuenta con privilegios para acceder a esta colección", LocalizedException.SeverityTypes.Warning, null);
                    }
                    if ((String.Compare(StrType, "modal_search", true) == 0) && !objOBRIVIA.CanViewCollection)
                    {
                        throw new LocalizedException("No cuenta con privilegios para acceder a esta colección", LocalizedException.SeverityTypes.Warning, null);
                    }
                    // Views are logged only for existing records, not for new ones.
                    if (!IsNew)
                    {
                        objOBRIVIA.LogView();
                    }
                    objItem = objOBRIVIA;
                }

                // obtiene la pagina
                String TemplateName = string.Empty;

                // A collection's page is looked up under its default child, with the collection's
                // own name as template; a single object uses its ParentName as template.
                if (OBRIVIASettings.IsCollection)
                {
                    TemplateName = OriginalObjectName;
                    OriginalObjectName = OBRIVIASettings.DefaultChild;
                }
                else
                {
                    TemplateName = OBRIVIASettings.ParentName;
                }

                // StrType is parsed into ePageType ignoring case; FindPage also receives the
                // active interface and the user's security, and null means no usable page.
                OBRIVIA.Environment.Page objPage = GlobalVars.ConfToken.EnvironmentSettings.FindPage((ePageType)StringEnum.Parse(typeof(ePageType), StrType, true),
                    OriginalObjectName, TemplateName, GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface().InterfaceName, GlobalVars.ConfToken.UserSecurity);

                // muestra error si el usuario no cuenta con permisos para ver la vista
                if (objPage == null)
                {
                    throw new LocalizedException("No tiene permiso para acceder", LocalizedException.SeverityTypes.Warning, null);
                }

                // obtiene los modulos de la vista y los registros configurados para mostrar en la vista
                LoadModules(objPage.Modules, objItem.Configuration, ObjectWhere, string.Empty);
                // Order matters: tab and security pruning with the configuration has just run,
                // then SQLEnabled pruning with the entity, then defaults, which LoadModuleDefaults
                // skips for collections.
                LoadModules(objPage.Modules, objItem);
                LoadModuleDefaults(objPage.Modules, objItem);

                // A clone starts with the same hidden modules as a new record; the
                // non-short-circuit | gives the same result as || for these two booleans.
                if (IsNew | IsClone)
                {
                    InitHidden(objPage);
                }

                foreach (OBRIVIA.Environment.PageModule OBRIVIAModule in objPage.Modules.Values)
                {
                    // "#name#" as icon name means the module takes the object's icon class and
                    // image.
                    if (OBRIVIAModule.IconName == "#name#")
                    {
                        OBRIVIAModule.IconClass = OBRIVIASettings.IconClass;
                        OBRIVIAModule.IconImage = OBRIVIASettings.ImagePath;
                    }
                }

                Localization.Translator objTranslator = new Translator();

                if (objPage.Descrip == "[[-Empty-]]")
                {
                    objPage.Descrip = objTranslator.Translate(objItem.Description.ToString(), Localization.eTranslation_Areas.Labels);
                }

                if (Util.IsBlank(objPage.IconCssClass))
                {
                    objPage.IconCssClass = OBRIVIASettings.IconClass;
                }

                if (Util.IsBlank(objPage.ObjectName))
                {
                    objPage.ObjectName = OBRIVIASettings.ObjectName;
                }

                // verifica si se configuro un titulo especial en la ventana
                if (Config.AppSettings.Contains("CONFIG_WINDOWTITLE"))
                {
                    string windowTitle = Config.AppSettings["CONFIG_WINDOWTITLE"].Value;

                    if (!Util.IsBlank(windowTitle))
                    {
                        KeyValuePairs[] strValues;

                        if (windowTitle.Contains("Object_Name") || windowTitle.Contains("CONFIG_PROJECTNAME") || windowTitle.Contains("Page_Name"))
                        {
                            // Unlike GetPageByName, Object_Name here is the translated object
                            // description.
                            strValues = new KeyValuePairs[] 
                            {
                                new KeyValuePairs("Object_Name", objTranslator.Translate(objItem.Description.ToString(), Localization.eTranslation_Areas.Labels)),
                                new KeyValuePairs("Page_Name", objPage.Descrip),
                                new KeyValuePairs("CONFIG_PROJECTNAME", Config.AppSettings["CONFIG_PROJECTNAME"].Value)
                            };

                            objPage.PageWindowDescrip = ParseStringByValues(Config.AppSettings["CONFIG_WINDOWTITLE"].Value, strValues);
                        }
                        else
                        {
                            objPage.PageWindowDescrip = windowTitle;
                        }
                    }
                }

                // si no encontro una descripcion toma el parametro CONFIG_PROJECTNAME
                if (Util.IsBlank(objPage.PageWindowDescrip))
                {
                    objPage.PageWindowDescrip = Config.AppSettings["CONFIG_PROJECTNAME"].Value;
                }

                if (GlobalVars.GlobalData.Count > 0)
                {
                    StringBuilder GlobalData = new StringBuilder();

                    foreach (String val in GlobalVars.GlobalData.Values)
                    {
                        GlobalData.AppendLine(val);
                    }

                    if (Util.IsBlank(objPage.Script))
                    {
                        objPage.Script = GlobalData.ToString();
                    }
                    else
                    {
                        objPage.Script = GlobalData.ToString() + System.Environment.NewLine + objPage.Script;
                    }
                }

                return objPage;
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Obtiene la pagina con los defaults de los modulos del objeto
        /// </summary>
        /// <param name="StrType">tipo de pagina del que se requiere</param>
        /// <param name="ObjectName">Nombre del objeto que mostrar</param>
        /// <param name="ObjectWhere">Ojeto Where el cual buscar</param>
        public static OBRIVIA.Environment.Page GetPageObjectDefaults(string StrType, string ObjectName, string ObjectWhere)
        {
            // Loads the record and finds its page only so the modules can carry their
            // related-object defaults. No permission checks beyond FindPage and no pruning take
            // place.
            try
            {
                EntityObject objOBRIVIA = new EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken);

                /* obtiene la pagina */
                OBRIVIA.Environment.Page objPage = GlobalVars.ConfToken.EnvironmentSettings.FindPage((ePageType)StringEnum.Parse(typeof(ePageType), StrType, true),
                    ObjectName, objOBRIVIA.ParentName, GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface().InterfaceName, GlobalVars.ConfToken.UserSecurity);

                // muestra error si el usuario no cuenta con permisos para ver la vista
                if (objPage == null)
                {
                    // A null page from FindPage is reported as missing permission.
                    throw new LocalizedException("No tiene permiso para acceder", LocalizedException.SeverityTypes.Warning, null);
                }

                LoadModuleDefaults(objPage.Modules, objOBRIVIA);

                return objPage;
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Remueve los modulos que no se debieron cargar o se mostraran en la página
        /// </summary>
        /// <param name="Modules">Colleccion de modulos que se deben mostrar</param>
        /// <param name="objOBRIVIA">Objeto del que se muestran los modulos</param>
        private static void LoadModules(PageModules Modules, IEntity objOBRIVIA)
        {
            // Removes each module whose SQLEnabled query returns "0"; modules with a blank
            // SQLEnabled stay untouched.
            if (Modules != null)
            {
                int x = 0;

                // x advances only when a module stays: after a removal the next module takes
                // position x, so x is not increased.
                while (x < Modules.Count)
                {
                    PageModule objModule = Modules.Values.ElementAt(x);

                    if (!Util.IsBlank(objModule.SQLEnabled))
                    {
                        DataManager objConnection;

                        // Connection choice: the module's own ConnStringID first, then the
                        // record's DataManager, and with neither an error is thrown.
                        if (!Util.IsBlank(objModule.ConnStringID))
                        {
                            objConnection = new DataManager(objModule.ConnStringID);
                        }
                        else if (objOBRIVIA != null)
                        {
                            objConnection = objOBRIVIA.DataManager;
                        }
                        else
                        {
                            throw new LocalizedException("No se ha especificado ninguna conexión de datos", LocalizedException.SeverityTypes.Error);
                        }

                        // Without a record, {…} tokens are first filled from the user's default
                        // variables. Any tokens still left are then passed to Util.FormatedReplace
                        // with #name#, so for example "WHERE Id = {Id}" is sent as "WHERE Id =
                        // #name#". The rewritten text is stored back on the module.
                        if (objOBRIVIA == null)
                        {
                            if (objModule.SQLEnabled.Contains("{"))
                            {
                                objModule.SQLEnabled = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(objModule.SQLEnabled);
                            }

                            // The lazy pattern matches each brace pair on its own, so "{A} and
                            // {B}" yields two matches.
                            Regex regex = new Regex("\\{.*?}");
                            MatchCollection matches = regex.Matches(objModule.SQLEnabled);

                            foreach (Match match in matches)
                            {
                                objModule.SQLEnabled = Util.FormatedReplace(objModule.SQLEnabled, match.Value, "#name#");
                            }
                        }
                        else if (objModule.SQLEnabled.Contains("{"))
                        {
                            // With a record, tokens are filled by the record's ParseString; the
                            // rewritten query is kept on the module.
                            objModule.SQLEnabled = objOBRIVIA.ParseString(objModule.SQLEnabled);
                        }

                        object objValue = objConnection.GetValue(objModule.SQLEnabled);

                        // Only a non-blank result whose text is "0" removes the module; "1", any
                        // other value or a blank result keeps it.
                        if (!Util.IsBlank(objValue) && objValue.ToString() == "0")
                        {
                            Modules.Remove(objModule.ModuleName);
                        }
                        else
                        {
                            x++;
                        }
                    }
                    else
                    {
                        x++;
                    }
                }
            }
        }

        /// <summary>
        /// Obtiene las colecciones de tab de la pagina
        /// </summary>
        /// <param name="ObjectName">Nombre del objeto que mostrar</param>
        /// <param name="ObjectWhere">Ojeto Where el cual buscar</param>
        /// <param name="ModuleName">Nombre del tab que mostrar</param>
        public static PageModules GetPageTabModules(String ObjectName, String ObjectWhere, String ModuleName)
        {
            // Loads the modules of one tab (ModuleName) for lazy display. Passing ModuleName as
            // CurrentModule keeps that tab's own children while modules of other tabs are removed.
            // It then applies the same SQLEnabled, defaults and new-record rules as a full page.
            try
            {
                PageModules objModules = Pages.LoadPageTabModules(GlobalVars.ConfToken.ConfConnString, GlobalVars.ConfToken.ConfDBType, ModuleName, GlobalVars.ConfToken.UserSecurity);
                bool IsNew = false;
                // Both an object and a where are needed to load a record; only then are per-object
                // module security and record values applied.
                if (!Util.IsBlank(ObjectName) && !Util.IsBlank(ObjectWhere))
                {
                    LoadModules(objModules, GlobalVars.ConfToken.ObjectsConfiguration[ObjectName], ObjectWhere, ModuleName);

                    IEntity objOBRIVIA = null;
                    if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                    {
                        objOBRIVIA = new EntityCollection(ObjectName, ObjectWhere, GlobalVars.ConfToken);
                    }
                    else
                    {
                        objOBRIVIA = new EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken);
                        // IsNew comes from the record lookup; only single objects can be new.
                        IsNew = ((EntityObject)objOBRIVIA).IsNew;
                    }
                    LoadModules(objModules, objOBRIVIA);
                    LoadModuleDefaults(objModules, objOBRIVIA);
                    if (IsNew)
                    {
                        // New record: modules not shown when new start hidden.
                        InitHidden(objModules);
                    }
                    else
                    {
                        LoadModuleDefaults(objModules, objOBRIVIA);
                    }
                }
                else 
                {
                    if (!Util.IsBlank(ObjectName)) 
                    {
                        // An object without a where is treated as new unless it is a collection,
                        // so its new-only modules are hidden.
                        if (!GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection) 
                        {
                            InitHidden(objModules);
                        }

                        LoadModules(objModules, null);
                    }
                    else
                    {
                        LoadModules(objModules, null);
                    }
                }

                return objModules;
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Remueve los modulos que no se debieron cargar o se mostraran en la página
        /// </summary>
        /// <param name="Modules">Colleccion de modulos que se deben mostrar</param>
        /// <param name="objSettings">Configuración del objeto que se esta analizando</param>
        /// <param name="ObjectWhere">Objeto Where el cual buscar</param>
        /// <param name="CurrentModule">Nombre del modulo que se acaba de cargar por ajax</param>
        private static void LoadModules(PageModules Modules, IObjectSettings objSettings, String ObjectWhere, String CurrentModule)
        {
            // Two passes. The first collects the names of modules whose WebComponent starts with
            // "flx-tab", ignoring case. The second removes modules that belong to another tab and
            // modules the user may not see for this object and where.
            if (Modules != null)
            {
                int x = 0;

                ArrayList TabNames = new ArrayList();

                foreach (PageModule objModule in Modules.Values)
                {
                    if (objModule.WebComponent.ToLower().StartsWith("flx-tab") == true)
                    {
                        TabNames.Add(objModule.ModuleName);
                    }
                }

                while (x < Modules.Count)
                {
                    PageModule objModule = Modules.Values.ElementAt(x);

                    // Example: with a tab module "T1" and a child whose TabName is "T1", the child
                    // is removed when CurrentModule is empty and kept when CurrentModule is "T1".
                    // A child whose TabName is not the name of any tab module in this set always
                    // stays.
                    if(CurrentModule != objModule.TabName && TabNames.Contains(objModule.TabName))
                    {
                        Modules.Remove(objModule.ModuleName);
                    }
                    else if (objSettings != null && !GlobalVars.ConfToken.UserSecurity.CanViewObjectModule(objSettings, ObjectWhere, objModule.ModuleName))
                    {
                        Modules.Remove(objModule.ModuleName);
                    }
                    else
                    {
                        // As in the other overload, x moves on only when nothing was removed.
                        x++;
                    }
                }
            }
        }

        /// <summary>
        /// Carga los datos extra que necesita cada modulo, por ejemplo los ID's de los registros con los que se relaciona el modulo
        /// </summary>
        /// <param name="Modules">Colleccion de modulos que se deben mostrar</param>
        /// <param name="objOBRIVIA">Objeto que tiene los datos relacionados</param>
        private static void LoadModuleDefaults(PageModules Modules, IEntity objOBRIVIA)
        {
            // IsCollection is read before the null check on Modules, so objOBRIVIA must not be
            // null here.
            try
            {
                if (objOBRIVIA.IsCollection)
                {
                   return; // no hay defaults para collections
                }

                if (Modules == null)
                {
                   return; // no hay modulos
                }

                foreach (PageModule objModule in Modules.Values)
                {
                    // Modules without an object, or whose object is not in the configuration, get
                    // no defaults.
                    if (!Util.IsBlank(objModule.ModuleObjectName) && GlobalVars.ConfToken.ObjectsConfiguration.AllObjects().ContainsKey(objModule.ModuleObjectName))
                    {
                        String WhereObjectName = objModule.ModuleObjectName;
                        // Related objects are keyed by collection name, so a single-object module
                        // is looked up through its ParentName.
                        if(!GlobalVars.ConfToken.ObjectsConfiguration[objModule.ModuleObjectName].IsCollection)
                        {
                            WhereObjectName = GlobalVars.ConfToken.ObjectsConfiguration[objModule.ModuleObjectName].ParentName;
                        }

                        // The cast holds because collections already returned above; when the
                        // related object is found, its ParentDefaults become the module's
                        // defaults.
                        if (((EntityObject)objOBRIVIA).RelatedObjects().ContainsKey(WhereObjectName))
                        {
                            objModule.ObjectDefaults = ((EntityObject)objOBRIVIA).RelatedObjects(WhereObjectName).ParentDefaults;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures are rethrown through ThrowLocalizedException as Error severity.
                LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Oculta inicialmente los modulos que no se muestran cuando el registro es nuevo
        /// </summary>
        /// <param name="objOBRIVIAPage">La página que tiene los modulos</param>
        private static void InitHidden(OBRIVIA.Environment.Page objOBRIVIAPage)
        {
            // Only sets InitHidden to true and never clears it; modules with ShowWhenNew stay as
            // they were.
            for (int x = 0; x < objOBRIVIAPage.Modules.Count; x++)
            {
                if (!objOBRIVIAPage.Modules.Values.ElementAt(x).ShowWhenNew)
                {
                    objOBRIVIAPage.Modules.Values.ElementAt(x).InitHidden = true;
                }
            }
        }

        /// <summary>
        /// Oculta inicialmente los modulos que no se muestran cuando el registro es nuevo
        /// </summary>
        /// <param name="Modules">Colleccion de modulos que se van a revisar</param>
        private static void InitHidden(PageModules Modules)
        {
            // Same rule as the page overload, applied to a bare module collection from
            // GetPageTabModules.
            for (int x = 0; x < Modules.Count; x++)
            {
                if (!Modules.Values.ElementAt(x).ShowWhenNew)
                {
                    Modules.Values.ElementAt(x).InitHidden = true;
                }
            }
        }

        /// <summary>
        /// Datos de configuración de un modulo en la pagina
        /// </summary>
        [Serializable]
        public class ConfigModuleHelper
        {
            /// <summary>
            /// One module's placement, as sent from the designer. SavePageConfig turns an array of
            /// these into a DataTable with SQLUtilities.ArrayToDatatable for the _Modules
            /// parameter. TabOrder is typed object, so it can also hold null.
            /// </summary>
            private String _ModuleName;
            private String _LayoutPositionId;
            private String _RelationWhere;
            private Int32 _Order;
            private String _TabName;
            private Object _TabOrder;

            public String ModuleName
            {
                get { return _ModuleName; }
                set { _ModuleName = value; }
            }
            public String LayoutPositionId
            {
                get { return _LayoutPositionId; }
                set { _LayoutPositionId = value; }
            }
            public String RelationWhere
            {
                get { return _RelationWhere; }
                set { _RelationWhere = value; }
            }
            public Int32 Order
            {
                get { return _Order; }
                set { _Order = value; }
            }
            public String TabName
            {
                get { return _TabName; }
                set { _TabName = value; }
            }
            public object TabOrder
            {
                get { return _TabOrder; }
                set { _TabOrder = value; }
            }
        }

        /// <summary>
        /// Guarda la configuración de una pagina
        /// </summary>
        /// <param name="PageName">Nombre de la página que se modificara</param>
        /// <param name="LayoutName">Nombre del layout que se aplicara</param>
        /// <param name="Modules">Modulos que se configuraran</param>
        /// <param name="ObjectName">Objeto del que se configuraran los defaults de la configuración</param>
        public static string SavePageConfig(String PageName, String LayoutName, String ObjectName, ConfigModuleHelper[] Modules)
        {
            // Designer-only save of a page's layout and module placement through
            // P_OBRIVIA_SAVEPAGECONFIG; on success it logs the action and returns the page name.
            try
            {
                // verifica que el usuario sea administrador
                if (!GlobalVars.ConfToken.UserSecurity.IsDesigner)
                {
                    throw new LocalizedException("No cuenta con privilegios para modificar esta página", LocalizedException.SeverityTypes.Warning, null);
                }
                // Start time for the action log written after a successful save.
                DateTime localStart = DateTime.Now;
                // The connection string is resolved from the user's security connection list by
                // the main connection id.
                DataManager objDataManager = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings[GlobalVars.MainConnStringId]);

                // "#name#" here means no object, the same as an empty name.
                if (ObjectName == "#name#")
                {
                    ObjectName = string.Empty;
                }
                // A collection is saved under its default child, matching how GetPageByObject
                // looks pages up.
                if (!Util.IsBlank(ObjectName) && GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                {
                    ObjectName = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].DefaultChild;
                }
                object _PCObject_Id;

                _PCObject_Id = ObjectName;
                // A blank object name is sent as DBNull so the procedure receives SQL NULL.
                _PCObject_Id = Util.IsBlank(_PCObject_Id) ? DBNull.Value : _PCObject_Id;

                BaseCollection Parameters = new BaseCollection
                {
                    { "_PageName", PageName },
                    { "objectName", _PCObject_Id },
                    { "_LayoutName", LayoutName }
                };

                // _Modules is sent only when an array was given; with null, only page, object and
                // layout go to the procedure.
                if (Modules != null)
                {
                    Parameters.Add("_Modules", SQLUtilities.ArrayToDatatable(Modules));
                }

                if (objDataManager.ExecuteStored("P_OBRIVIA_SAVEPAGECONFIG", Parameters))
                {
                    DateTime localEnd = DateTime.Now;
                    ProcessManager.LogExternalAction(GlobalVars.ConfToken, localStart, localEnd, "Edit", "Designer(Layout)", "P_OBRIVIA_SAVEPAGECONFIG", "El usuario ha guardado la configuración: " + Parameters["_PageName"].ToString() + ", de la pantalla");
                    return Parameters["_PageName"].ToString();
                }
                else
                {
                    // A failed procedure surfaces the data manager's last exception, and the catch
                    // below wraps it as Error severity.
                    throw objDataManager.LastException;
                }

            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Connection details returned to the client for one external API.
        /// </summary>
        public class ExternalAuth
        {
            public String AccessToken;
            public String ProjectName;
            public String Url;
        }

        /// <summary>
        /// Reads an external API's URL and access token for AppName through
        /// P_OBRIVIA_GET_EXTERNALAUTH, with _Type "EXTAPI".
        /// </summary>
        public static ExternalAuth GetExternalAuth(String AppName)
        {
            try
            {
                ExternalAuth objResult = new ExternalAuth();

                objResult.ProjectName = Config.AppSettings["CONFIG_PROJECTNAME"].Value;

                DataManager objDataManager = new DataManager(GlobalVars.MainConnStringId);
                DataSet result = new DataSet();

                String StoredName = "P_OBRIVIA_GET_EXTERNALAUTH";
                BaseCollection dictionary = new BaseCollection
                {
                    {"_Type", "EXTAPI"},
                    {"_App_Name", AppName}
                };

                // Expects at least two result tables. If fewer come back, the table indexer throws
                // and the catch below wraps the error.
                objDataManager.ExecuteStoredResult(StoredName, dictionary, ref result, "_RetVal");

                // Url comes from Conf_Value in the first row of the first table and stays null
                // when that table is empty.
                if (result.Tables[0].Rows.Count > 0){
                    objResult.Url = result.Tables[0].Rows[0]["Conf_Value"].ToString();
                }

                // AccessToken comes from Token in the first row of the second table and stays null
                // when that table is empty.
                if (result.Tables[1].Rows.Count > 0)
                {
                    objResult.AccessToken = result.Tables[1].Rows[0]["Token"].ToString();
                }

                return objResult;
            }
            catch (Exception e)
            {
                // Unlike the other methods, this one rethrows a plain Exception whose message
                // names AppName and keeps the original as inner exception.
                throw new Exception("No se pudo conectar con el API: " + AppName + " - " + e.Message, e);
            }
        }

        /// <summary>
        /// Valida si el string tiene palabras para reemplazar
        /// </summary>
        /// <param name="str">String a evaluar</param>
        /// <param name="values">Lista de valores: palabras for reemplazar y valor</param>
        public static String ParseStringByValues(string str, KeyValuePairs[] values)
        {
            // A null values array simply means no substitutions.
            BaseCollection valueList = new BaseCollection();
            if (values != null)
            {
                foreach (KeyValuePairs keyValue in values)
                {
                    valueList.Add(keyValue.Key, keyValue.Value);
                }
            }

            Regex regex = new Regex("\\{.*?}");
            // Each {key} whose key is in the list is replaced by its value everywhere it appears,
            // and unknown keys stay as written. For example, "{Page_Name} | {CONFIG_PROJECTNAME}
            // {X}" with "Orders" and "Demo" becomes "Orders | Demo {X}".
            if (str.Contains("{"))
            {
                MatchCollection matches = regex.Matches(str);

                foreach (Match match in matches)
                {
                    if (valueList.ContainsKey(match.Value.TrimStart('{').TrimEnd('}'))) {
                        str = str.Replace(match.Value, valueList[match.Value.TrimStart('{').TrimEnd('}')].ToString());
                    }
                }
            }

            // After substitution, every "[[NA]]" becomes "#name#".
            return str.Replace("[[NA]]", "#name#");
        }
    }
}
