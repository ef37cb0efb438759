using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using OBRIVIA.Data;
using OBRIVIA.Environment;
using OBRIVIA.Exceptions;
using OBRIVIA.Localization;
using OBRIVIA.Objects;
using OBRIVIA.Objects.Security;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Processing;
using OBRIVIA.Utilities.Cryptography;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;
using OBRIVIA.Web;
using Newtonsoft.Json;
using static OBRIVIA.Processing.ProcessManager;

namespace OBRIVIA.UI
{
    /// <summary>
    /// Helper class for edit forms
    /// </summary>
    public class Edit
    {
        /// <summary>
        /// Gets the template for edit an object properties form
        /// </summary>
        /// <param name="ObjectName">Name of the object</param>
        /// <param name="ObjectWhere">Conditions to filter the object data when loading</param>
        /// <param name="ModuleName">Name of the module asociated</param>
        /// <param name="Defaults">Default values for a new object</param>
        /// <param name="TemplateId">Id of the template, to use this object in specific way</param>
        /// <param name="Clone">Determines if the template will be used to clone an existent object</param>
        /// <returns>Helper with all data of the template</returns>
        public static EditHelper GetEditTemplate(string ObjectName, string ObjectWhere, string ModuleName, KeyValuePairs[] Defaults, string TemplateId, bool Clone)
        {
            // The whole build runs inside this try, so any failure, from a missing module to a
            // failing load process, reaches the catch below, is logged with the module and
            // template id, and leaves as a LocalizedException. The steps are: resolve the object
            // and filter, load the entity, seed defaults, pick the template, handle cloning and
            // the toolbar, run the load process, load combo lists, then read viewers.
            try
            {
                // _ObjectName and _ObjectWhere hold the object and filter that are finally loaded;
                // they equal the arguments when there is no module and come from the module's
                // configuration when one is named.
                string _ObjectName = string.Empty;
                string _ObjectWhere = string.Empty;

                // Stays null when no module name is given; the clone toolbar, the normal toolbar
                // and the viewers step below all test it before reading module settings.
                ModuleDefinition _Module = null;

                //Get the module config and take de module name from there
                if (Util.IsBlank(ModuleName))
                {
                    // Without a module the caller's object name is used as given, and a blank or
                    // null ObjectWhere leaves the filter as the empty string set above.
                    _ObjectName = ObjectName;

                    if (!Util.IsBlank(ObjectWhere))
                        _ObjectWhere = ObjectWhere;
                }
                else
                {
                    // The module is resolved through the environment settings, with the caller's
                    // defaults passed along; its ObjectName, ObjectFilter, Toolbar and
                    // ModuleViewers settings drive the rest of the method.
                    _Module = GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName, Defaults);

                    // auxObjectName is the caller's object as a single entity: for a collection it
                    // becomes the collection's DefaultChild, so "@ref" and placeholder parsing
                    // work on an editable record rather than a list. A blank ObjectName skips the
                    // lookup.
                    string auxObjectName = ObjectName;

                    if(!Util.IsBlank(ObjectName))
                        if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                            auxObjectName = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].DefaultChild;

                    // Normalizing the caller's filter here means the "@ref" substitution below can
                    // never copy a null into _ObjectWhere.
                    if (ObjectWhere == null)
                        ObjectWhere = string.Empty;

                    // With a module, the module's own object name and filter replace the
                    // arguments; the caller's values only come back through "@ref" or through
                    // placeholders.
                    _ObjectName = _Module.ObjectName;
                    _ObjectWhere = _Module.ObjectFilter;

                    // A module that names no object has nothing to edit, so this is raised as a
                    // configuration check error instead of failing later on an empty entity name.
                    if (Util.IsBlank(_ObjectName))
                        throw new LocalizedException(Resources.Checking_config_Msg, LocalizedException.SeverityTypes.Error);

                    // The module filter may be unset; making it an empty string keeps the ToLower
                    // and Contains calls below from failing on null.
                    if (_ObjectWhere == null)
                        _ObjectWhere = string.Empty;

                    // "@ref" in any letter case tells the module to edit whatever the caller
                    // passed. Example: module ObjectName "@REF" with ObjectName "Orders" gives
                    // "Orders", or Orders' DefaultChild when Orders is a collection.
                    if (_ObjectName.ToLower() == "@ref")
                        _ObjectName = auxObjectName;

                    // A module filter of "@ref" takes the caller's filter unchanged, so the module
                    // opens exactly the record the caller pointed at.
                    if (_ObjectWhere.ToLower() == "@ref")
                        _ObjectWhere = ObjectWhere;

                    // Braces mark placeholders in the module's object name or filter. They are
                    // filled from the record the caller came from, so a module can derive its
                    // object or its filter from fields of that record.
                    if (_ObjectName.Contains("{") || _ObjectWhere.Contains("{"))
                    {
                        // This helper entity is built from the caller's object and filter, not the
                        // module's, because it is the record the placeholders are read from.
                        EntityObject Ent = new EntityObject(auxObjectName, ObjectWhere, GlobalVars.ConfToken);

                        if (_ObjectName.Contains("{"))
                            _ObjectName = Ent.ParseString(_ObjectName);

                        if (_ObjectWhere.Contains("{"))
                            _ObjectWhere = Ent.ParseString(_ObjectWhere);
                    }
                }

                // The entity being edited. Its IsNew flag decides below whether the caller's
                // defaults are written, so defaults go only into a record that is new.
                EntityObject _Entity = new EntityObject(_ObjectName, _ObjectWhere, GlobalVars.ConfToken);

                // Defaults are written to the entity before the template is built from it. Keys
                // that are not properties of the entity are ignored, and a null default is stored
                // as DBNull.Value rather than null.
                if (!Util.IsBlank(Defaults) && _Entity.IsNew)
                {
                    foreach (KeyValuePairs Prop in Defaults)
                    {
                        if (_Entity.Properties().Contains(Prop.Key))
                            if (Prop.Value == null)
                                _Entity[Prop.Key] = DBNull.Value;
                            else
                                _Entity[Prop.Key] = Prop.Value;
                    }
                }

                // The helper returned to the form; it is filled step by step below, and its
                // Properties are changed in place by the load-process actions.
                EditHelper retTemplate = new EditHelper();                

                // The selectable templates start from the entity's basic list for "eo" mode; the
                // localized default entry is appended after it under the key "ed".
                retTemplate.TemplateList = _Entity.GetBasicTemplateList("eo");                

                retTemplate.TemplateList.Add("ed", Resources.Interface_Templates_default);

                // Template choice: a blank TemplateId lets the entity pick a template type using
                // the defaults, "ed" in any letter case asks for the default "eo" template, and
                // any other id is loaded by name together with the defaults.
                if (Util.IsBlank(TemplateId))
                    retTemplate.Template = _Entity.GetTemplateType("eo", Defaults);
                else
                {
                    if (TemplateId.ToLower() == "ed")
                        retTemplate.Template = _Entity.GetDefaultTemplate("eo");
                    else
                        retTemplate.Template = _Entity.GetTemplate(TemplateId, Defaults);
                }

                // Defaults are written a second time into Template.Data, which holds the values
                // the form shows. A non-null default also sets Text to DBNull so no display text
                // from the template stays paired with the new value; a null default changes only
                // Value.
                if (!Util.IsBlank(Defaults) && _Entity.IsNew)
                {
                    foreach (KeyValuePairs Prop in Defaults)
                    {
                        if (retTemplate.Template.Data.ContainsKey(Prop.Key))
                        {
                            if (Prop.Value == null)
                                retTemplate.Template.Data[Prop.Key].Value = DBNull.Value;
                            else
                            {
                                retTemplate.Template.Data[Prop.Key].Value = Prop.Value;
                                retTemplate.Template.Data[Prop.Key].Text = DBNull.Value;
                            }
                        }
                    }
                }

                // Properties is the entity's property configuration; the load-process actions
                // below change its CssClass, IsRequired, Locked, Hide, SQL and list items in
                // place.
                retTemplate.Properties = _Entity.Properties();
                retTemplate.ObjectName = _ObjectName;
                retTemplate.ObjectWhere = _ObjectWhere;
                // The form title is the entity's Description, whatever template was chosen.
                retTemplate.Title = _Entity.Description;

                // Cloning turns the loaded record into a new one: the filter is cleared, key
                // fields are reset to their configured defaults or to null with their text
                // cleared, and "Id" is cleared as well.
                if (Clone)
                {
                    // An empty ObjectWhere in the helper means the returned form is no longer
                    // bound to the record it was copied from.
                    retTemplate.ObjectWhere = string.Empty;

                    foreach (var key in _Entity.KeyCollection)
                    {
                        if (retTemplate.Template.Data.ContainsKey(key.Key))
                        {
                            // props is read inside the loop; only the key's DefaultValue is used
                            // from it.
                            var props = _Entity.Properties();

                            // A key with a configured default gets it resolved in two stages: the
                            // entity's ParseDefaultValues first, then the user's ParseDefaultVars
                            // over its string form, so both record fields and user variables can
                            // appear in a key default.
                            if (!Util.IsBlank(props[key.Key].DefaultValue))
                            {
                                retTemplate.Template.Data[key.Key].Value = _Entity.ParseDefaultValues(props[key.Key].DefaultValue);
                                retTemplate.Template.Data[key.Key].Value = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(retTemplate.Template.Data[key.Key].Value.ToString());
                            }
                            else
                            {
                                // A key without a default is emptied, leaving its value to be
                                // supplied when the clone is saved.
                                retTemplate.Template.Data[key.Key].Value = null;
                            }

                            // Text is cleared in both branches so the clone shows no display text
                            // taken from the original key.
                            retTemplate.Template.Data[key.Key].Text = null;
                        }
                    }
                    
                    // "Id" is cleared here even when it is not part of KeyCollection, so the
                    // clone's form data does not start with the source record's Id.
                    if (retTemplate.Template.Data.Keys.Contains("Id"))
                    {
                        retTemplate.Template.Data["Id"].Value = null;
                        retTemplate.Template.Data["Id"].Text = null;
                    }
                    
                    // For a clone the toolbar is computed on a fresh entity with no filter, so its
                    // buttons reflect a new object rather than the loaded record.
                    if (_Module != null)
                    {
                        EntityObject _XEntity = new EntityObject(_Entity.Name, _Entity.ConfToken);

                        retTemplate.Buttons = _XEntity.GetToolBar(_Module.Toolbar);
                    }
                }
                else
                {
                    // Without cloning the toolbar comes from the loaded entity; without a module
                    // Buttons stays unset.
                    if (_Module != null)
                        retTemplate.Buttons = _Entity.GetToolBar(_Module.Toolbar);
                }

                // actions stays null when the object has no load process; the list-loading loop
                // after this block treats null as "no action changed any SQL".
                List<FormAction> actions = null;

                //Check Load Process in ObjectConfig
                if (!Util.IsBlank(GlobalVars.ConfToken.ObjectsConfiguration[retTemplate.ObjectName].LoadProcessName))
                {

                    // vals collects the template's current field values by name; this is what the
                    // load process sees as the values of the form.
                    BaseCollection vals = new BaseCollection();

                    foreach (BasicProperty field in retTemplate.Template.Data.Values)
                    {
                        vals.Add(field.Name, field.Value);
                    }

                    // A clone sends a fresh, unfiltered entity so the load process does not react
                    // to the record that was copied.
                    EntityObject ent = _Entity;

                    if (Clone)
                        ent = new EntityObject(_Entity.Name, _Entity.ConfToken);

                    // The load process runs through the internal ProcessDependencies, which
                    // returns one FormAction per property to adjust. Each action's change flags
                    // decide which of its new values are applied below.
                    actions = Edit.ProcessDependencies(GlobalVars.ConfToken.ObjectsConfiguration[retTemplate.ObjectName].LoadProcessName, new FormSender()
                    {
                        Entity = ent,
                        FormValues = vals,
                        Defaults = Defaults
                    });

                    // Actions with a blank PropertyName are skipped. The flags are applied
                    // independently, so one action can change value, class, required, enabled,
                    // visibility, SQL and custom property together.
                    foreach (FormAction action in actions)
                    {
                        if (!Util.IsBlank(action.PropertyName))
                        {
                            // A value change goes into Template.Data, the displayed values, while
                            // every other change goes into Properties, the configuration the form
                            // renders with.
                            if (action.changeValue)
                                retTemplate.Template.Data[action.PropertyName].Value = action.newValue;

                            if (action.changeClass)
                                retTemplate.Properties[action.PropertyName].CssClass = action.newClass;

                            if (action.changeRequired)
                                retTemplate.Properties[action.PropertyName].IsRequired = action.newRequired;

                            // Enabled and visible are stored inverted: newEnabled false gives
                            // Locked true, and newVisibility false gives Hide true.
                            if (action.changeEnabled)
                                retTemplate.Properties[action.PropertyName].Locked = !action.newEnabled;

                            if (action.changeVisibility)
                                retTemplate.Properties[action.PropertyName].Hide = !action.newVisibility;

                            // A SQL change stores the new sentence and loads its list right away
                            // when it is non-blank; the action's newSqlItems are assigned
                            // afterwards, so they are the last value written to DropDownValues.
                            if (action.changeSQL)
                            {
                                retTemplate.Properties[action.PropertyName].SQLSentence = action.newSQL;

                                if (!Util.IsBlank(action.newSQL))
                                    retTemplate.Properties[action.PropertyName].LoadListvalues(GlobalVars.ConfToken);

                                retTemplate.Properties[action.PropertyName].DropDownValues = action.newSqlItems;
                            }

                            // A custom property change merges the action's ObjectProperty settings
                            // into the configured property and replaces its list items with the
                            // ones the action carries.
                            if (action.changeCustomProperty)
                            {
                                retTemplate.Properties[action.PropertyName].SetNewvalues(action.newCustomProperty);
                                retTemplate.Properties[action.PropertyName].DropDownValues = action.newSqlItems;
                            }
                        }
                    }
                }

                // Lists load for each property unless the first action naming it set changeSQL
                // with a blank newSQL. Trace: no actions, no action for the property, or an action
                // without changeSQL all load; changeSQL with "select ..." loads again; changeSQL
                // with "" keeps the items the action supplied.
                foreach (ObjectProperty Prop in retTemplate.Properties.Values)
                {
                    if (actions == null || actions.Find(x => x.PropertyName == Prop.Name) == null || !actions.Find(x => x.PropertyName == Prop.Name).changeSQL || !Util.IsBlank(actions.Find(delegate (FormAction action) { return action.PropertyName == Prop.Name; }).newSQL))
                        Prop.LoadListvalues(GlobalVars.ConfToken);
                }

                // Viewers functionality
                if (!Util.IsBlank(_Module))
                    if (_Module.ModuleViewers)
                    {
                        // Viewers are read or registered for the current user id with the caller's
                        // original ModuleName, ObjectName and ObjectWhere, not with the resolved
                        // module object and filter.
                        BaseCollection currentViewers = Page.GetSetModuleViewers(GlobalVars.ConfToken.UserSecurity.UserId, ModuleName, ObjectName, ObjectWhere, false);
                        retTemplate.CurrentViewers = new BaseCollection();

                        retTemplate.CurrentViewers = currentViewers;
                    }

                return retTemplate;
            }
            catch (Exception ex)
            {
                // The log entry carries the object and filter as given by the caller, plus
                // "ModuleName, TemplateId" as extra context.
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, Resources.Function_GetEditTemplate_Msg, ObjectName, ObjectWhere,
                    Resources.ADM_Application_Msg, Resources.Function_GetEditTemplate_Msg,
                    GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId,
                    string.Format("{0}, {1}", ModuleName, TemplateId));
                // The original exception is kept inside the LocalizedException thrown to the
                // caller.
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Runs a configured load or on-change process for a form and returns the FormAction list
        /// it yields. Code processes are static methods found by reflection; stored processes
        /// receive the form values as XML and return one row per action. Callers are the three
        /// template builders and the public ProcessDependencies overload.
        /// </summary>
        internal static List<FormAction> ProcessDependencies(string ProcessName, FormSender Sender)
        {
            // Used only to translate newLabel values read from a stored procedure result.
            Translator Tra = new Translator();

            // retHelper is handed to a code process together with the sender; the called method
            // reports failure through its Success and LastException instead of throwing.
            ProcessHelper retHelper = new ProcessHelper();
            retHelper.ConfToken = GlobalVars.ConfToken;

            // ProcessName is the load or on-change process to run; Sender.ProcessName is the
            // form's own process and is used only to find that form's parameter configuration.
            ProcessManager Manag = new ProcessManager(ProcessName, GlobalVars.ConfToken);

            // Params is the configuration of the form that triggered the call, taken from the
            // first non-blank of Sender.ProcessName, Sender.ReportName and Sender.ObjectName, then
            // from Sender.Entity. It is read only to copy CascadeDependencies onto stored
            // procedure results.
            ObjectPropertyCollection Params = null;

            if (!Util.IsBlank(Sender.ProcessName))
            {
                try
                {
                    // Loading the form's process configuration can fail; the error is rethrown as
                    // a localized process-parameters error.
                    ProcessConfig _Pconfig = new ProcessConfig(Sender.ProcessName);
                    Params = _Pconfig.Params;
                }
                catch (Exception ex)
                {
                    throw new LocalizedException(ex, Resources.Function_GetProcessParamsTemplate_Msg, new string[1] { ProcessName });
                }
            }
            else if (!Util.IsBlank(Sender.ReportName))
            {
                try
                {
                    // Same pattern for a report form: a failing ReportSettings load becomes a
                    // localized report-parameters error naming the report.
                    ReportSettings _Pconfig = new ReportSettings(Sender.ReportName);
                    Params = _Pconfig.Params;
                }
                catch (Exception ex)
                {
                    throw new LocalizedException(ex, Resources.Function_GetReportParamsTemplate_Msg, new string[1] { Sender.ReportName });
                }
            }
            else if (!Util.IsBlank(Sender.ObjectName))
            {
                Params = GlobalVars.ConfToken.ObjectsConfiguration[Sender.ObjectName].Properties;
            }
            else if (Sender.Entity != null)
            {
                Params = GlobalVars.ConfToken.ObjectsConfiguration[Sender.Entity.Name].Properties;
            }

            // A code process is a static method in an assembly: File names the assembly, ClassName
            // the type and MethodName the method to invoke.
            if (Manag.Config.TypeId == eProcessType.Code)
            {
                // The configured file is turned into a server path through ConfToken.MapPath
                // before use.
                string file = GlobalVars.ConfToken.MapPath(Manag.Config.File);

                // ".dll" is appended when the configured name lacks it, except for "no-file".
                // Example: File "Rules/Orders" becomes the mapped path plus ".dll".
                if (!Manag.Config.File.EndsWith(".dll") && Manag.Config.File.ToLower() != "no-file")
                {
                    file = file + ".dll";
                }

                System.Reflection.Assembly MyAssembly;

                // For "no-file" the mapped value goes to Assembly.Load, which takes it as an
                // assembly name; any other file is loaded from its path with Assembly.LoadFrom.
                if (Manag.Config.File.ToLower() == "no-file")
                    MyAssembly = System.Reflection.Assembly.Load(file);
                else
                    MyAssembly = System.Reflection.Assembly.LoadFrom(file);

                // GetType needs the namespace-qualified class name; a null result is reported as a
                // localized error naming the class.
                Type t = MyAssembly.GetType(Manag.Config.ClassName);
                if (t == null)
                {
                    throw new LocalizedException(Resources.Class_not_found_in_DLL_Msg, new string[1] { Manag.Config.ClassName });
                }

                // GetMethod finds a public method by name; if the name is overloaded it throws
                // AmbiguousMatchException, which propagates to the caller.
                System.Reflection.MethodInfo methodInfo = t.GetMethod(Manag.Config.MethodName);
                if (methodInfo == null)
                {
                    throw new LocalizedException(Resources.Method_not_found_in_CLass_Msg, new string[1] { Manag.Config.MethodName });
                }

                // Invoking with a null target requires a static method taking (FormSender,
                // ProcessHelper); its return value must be a List<FormAction>, or the cast fails.
                List<FormAction> retVal = (List<FormAction>)methodInfo.Invoke(null, new object[2] { Sender, retHelper });

                // The method reports failure by leaving retHelper.Success false. The error raised
                // is the inner exception's message when there is one, then the stored exception
                // itself, then a generic "process did not execute" message; the returned list is
                // not used in that case.
                if (!retHelper.Success)
                {
                    if (retHelper.LastException != null && retHelper.LastException.InnerException != null)
                        throw new LocalizedException(retHelper.LastException.InnerException.Message, LocalizedException.SeverityTypes.Error);
                    else if (retHelper.LastException != null)
                        throw retHelper.LastException;
                    else
                        throw new LocalizedException(Resources.Process_did_not_executed_Msg, LocalizedException.SeverityTypes.Error);
                }

                return retVal;
            }
            else if (Manag.Config.TypeId == eProcessType.Stored)
            {
                // The objName sent to the stored procedure comes from the entity when the sender
                // has one, otherwise from Sender.ObjectName.
                string ObjectName;

                if (Sender.Entity != null)
                {
                    ObjectName = Sender.Entity.Name;
                }
                else
                {
                    ObjectName = Sender.ObjectName;
                }

                // The form values are serialized as XML: a root "xml" element with an objName
                // attribute and one "property" element per value. Example: FormValues {Status: 2}
                // for Orders writes <xml objName="Orders"><property name="Status" value="2"
                // /></xml>.
                StringBuilder sb = new StringBuilder();
                System.Xml.XmlWriter xr = System.Xml.XmlWriter.Create(sb);

                xr.WriteStartElement("xml");
                xr.WriteAttributeString("objName", ObjectName);

                foreach (KeyValuePair<string, object> KeyVal in Sender.FormValues)
                {
                    xr.WriteStartElement("property");
                    xr.WriteAttributeString("name", KeyVal.Key);
                    // Convert.ToString turns null and DBNull.Value into an empty string, so
                    // missing values arrive at the procedure as value="".
                    xr.WriteAttributeString("value", Convert.ToString(KeyVal.Value));
                    xr.WriteEndElement();
                }
                xr.WriteEndElement();
                // The writer has to be flushed and closed before sb.ToString() is read below,
                // otherwise buffered output would be missing from the XML sent.
                xr.Flush();
                xr.Close();

                // The process configuration is loaded again here for its connection string id and
                // stored procedure name.
                ProcessConfig Pconfig = new ProcessConfig(ProcessName);

                DataManager Dman = new DataManager(Pconfig.ConnStringId, false);

                DataSet retVSet = new DataSet();

                var storedName = Pconfig.StoredName;

                BaseCollection BA = new BaseCollection();

                // The procedure receives two parameters: the form XML and the user's context
                // variables, also as XML.
                BA.Add(FieldNames.Xml, sb.ToString());
                BA.Add(FieldNames.ContextVars, GlobalVars.ConfToken.UserSecurity.ContextVarsToXML());

                // On success the first result table is turned into actions, one per row; a false
                // result raises the generic not-executed error.
                if (Dman.ExecuteStoredResult(storedName, BA, ref retVSet, FieldNames.RetVal))
                {
                    List<BaseCollection> dataFrom = SQLUtilities.DataTableToList(retVSet.Tables[0]);

                    // A new list is built on each call, so callers may change the returned actions
                    // freely.
                    List<FormAction> retVal = new List<FormAction>();

                    // Each column is optional; a missing column leaves the matching FormAction
                    // member at its default. Example: a row with only PropertyName, changeValue
                    // and newValue changes just that property's value.
                    foreach(BaseCollection item in dataFrom)
                    {
                        FormAction action = new FormAction();

                        if (item.ContainsKey("PropertyName"))
                            action.PropertyName = item["PropertyName"].ToString();

                        // Flag columns go through Convert.ToBoolean, so they must hold a bit, a
                        // boolean or a value Convert can turn into one.
                        if (item.ContainsKey("changeSQL"))
                            action.changeSQL = Convert.ToBoolean(item["changeSQL"]);

                        if (item.ContainsKey("newSQL"))
                            action.newSQL = item["newSQL"].ToString();

                        if (item.ContainsKey("changeValue"))
                            action.changeValue = Convert.ToBoolean(item["changeValue"]);

                        // newValue keeps the database value and its type, unlike the text columns,
                        // which are converted with ToString.
                        if (item.ContainsKey("newValue"))
                            action.newValue = item["newValue"];

                        if (item.ContainsKey("changeEnabled"))
                            action.changeEnabled = Convert.ToBoolean(item["changeEnabled"]);

                        if (item.ContainsKey("newEnabled"))
                            action.newEnabled = Convert.ToBoolean(item["newEnabled"]);

                        if (item.ContainsKey("changeVisibility"))
                            action.changeVisibility = Convert.ToBoolean(item["changeVisibility"]);

                        if (item.ContainsKey("newVisibility"))
                            action.newVisibility = Convert.ToBoolean(item["newVisibility"]);

                        if (item.ContainsKey("changeClass"))
                            action.changeClass = Convert.ToBoolean(item["changeClass"]);

                        if (item.ContainsKey("newClass"))
                            action.newClass = item["newClass"].ToString();

                        if (item.ContainsKey("changeRequired"))
                            action.changeRequired = Convert.ToBoolean(item["changeRequired"]);

                        if (item.ContainsKey("newRequired"))
                            action.newRequired = Convert.ToBoolean(item["newRequired"]);

                        // Labels are translated here, before they reach the form.
                        if (item.ContainsKey("newLabel"))
                            action.newLabel = Tra.Translate(item["newLabel"].ToString());

                        if (item.ContainsKey("changeCustomProperty"))
                            action.changeCustomProperty = Convert.ToBoolean(item["changeCustomProperty"]);

                        // The column holds the serialized form of a property, which the
                        // ObjectProperty string constructor turns into settings that SetNewvalues
                        // can merge.
                        if (item.ContainsKey("newCustomProperty"))
                            action.newCustomProperty = new Objects.Settings.ObjectProperty(item["newCustomProperty"].ToString());

                        if (item.ContainsKey("JSCode"))
                            action.JSCode = item["JSCode"].ToString();

                        // Here the cascade variable is set
                        if (Params != null && Params.ContainsKey(action.PropertyName))
                        {
                            // CascadeDependencies is copied from the triggering form's
                            // configuration of the same property; without Params or a matching
                            // name it keeps its default.
                            action.cascadeDependencies = Params[action.PropertyName].CascadeDependencies;
                        }

                        // newSqlItems is a JSON array of objects with "Key" and "Value"; each
                        // becomes a one-entry BaseCollection mapping the Key text to the Value
                        // text. Example: [{"Key":"1","Value":"Open"}] gives one item {"1":
                        // "Open"}. An object lacking either name makes the dictionary indexer
                        // throw.
                        if (item.ContainsKey("newSqlItems"))
                        {
                            List<Dictionary<string, string>> newitems = JsonConvert.DeserializeObject<List<Dictionary<string, string>>>(item["newSqlItems"].ToString());
                            List<BaseCollection> newSQlItems = new List<BaseCollection>();

                            foreach (var idem in newitems)
                            {
                                BaseCollection nitem = new BaseCollection();

                                nitem.Add(idem["Key"], idem["Value"]);

                                newSQlItems.Add(nitem);
                            }

                            action.newSqlItems = newSQlItems;
                        }

                        retVal.Add(action);
                    }

                    return retVal;
                }
                else
                {
                    // ExecuteStoredResult returned false, so no actions are produced and the
                    // generic not-executed error is raised.
                    throw new LocalizedException(Resources.Process_did_not_executed_Msg, LocalizedException.SeverityTypes.Error);
                }
            }
            else
            {
                // Only Code and Stored process types can produce form actions; any other
                // configured type is refused.
                throw new LocalizedException(Resources.Process_type_not_supported_Msg, LocalizedException.SeverityTypes.Error);
            }
        }
        
        /// <summary>
        /// Gets the template for run the report configuration form
        /// </summary>
        /// <param name="ObjectName">Name of the object</param>
        /// <param name="ObjectWhere">Conditions to filter the object data when loading</param>
        /// <param name="ModuleName">Name of the module asociated</param>
        /// <param name="ReportName">Name of the report to run</param>
        /// <param name="Defaults">Default values for the parameters</param>
        /// <returns>Helper with all data of the report form</returns>
        public static ReportParamsHelper GetReportParamsTemplate(string ObjectName, string ObjectWhere, string ModuleName, string ReportName, KeyValuePairs[] Defaults)
        {
            // At most one of these is set: Entity for a single-record object, Collection for a
            // collection object. Both stay null without an ObjectName, and the form is then built
            // without record data.
            EntityObject Entity = null;
            EntityCollection Collection = null;

            Translator Tra = new Translator();

            try
            {
                // A report name is required; the error is raised inside the try so it is logged
                // like any other failure.
                if (Util.IsBlank(ReportName))
                    throw new LocalizedException(Resources.You_must_specify_a_report_name_Msg, LocalizedException.SeverityTypes.Error);

                ReportSettings _Rconfig;
                try
                {
                    // A failing ReportSettings load is rewrapped so the message names the report.
                    _Rconfig = new ReportSettings(ReportName);
                }
                catch (Exception ex)
                {
                    throw new LocalizedException(ex, Resources.Function_GetReportParamsTemplate_Msg, new string[1] { ReportName });
                }

                // The module is looked up even when no object is passed; its Toolbar feeds Buttons
                // below, so ModuleName has to resolve to a module.
                ModuleDefinition _Module = GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName, null);

                if (!Util.IsBlank(ObjectName))
                {
                    string _ObjectName = ObjectName;

                    if (ObjectWhere == null)
                        ObjectWhere = string.Empty;

                    string _ObjectWhere = _Module.ObjectFilter;
                    string _ModuleObject = _Module.ObjectName;

                    // Report forms require the module to define both an object and a filter once
                    // an object is passed; either one blank raises the configuration check error.
                    if (Util.IsBlank(_ModuleObject) || Util.IsBlank(_ObjectWhere))
                        throw new LocalizedException(Resources.Checking_config_Msg, LocalizedException.SeverityTypes.Error);

                    if (_ModuleObject.ToLower() == "@ref")
                        _ModuleObject = _ObjectName;

                    if (_ObjectWhere.ToLower() == "@ref")
                        _ObjectWhere = ObjectWhere;

                    if (_ModuleObject.Contains("{") || _ObjectWhere.Contains("{"))
                    {
                        if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                        {
                            if (_ModuleObject.Contains("{"))
                                _ModuleObject = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(_ModuleObject);
                        }
                        else
                        {
                            EntityObject Ent = new EntityObject(_ObjectName, ObjectWhere, GlobalVars.ConfToken);

                            if (_ModuleObject.Contains("{"))
                                _ModuleObject = Ent.ParseString(_ModuleObject);
                        }
                    }

                    // The record or list is loaded from the caller's ObjectName and ObjectWhere;
                    // collections get an EntityCollection so the load process can see the list.
                    if (!GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                    {
                        Entity = new EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken);
                    }
                    else
                    {
                        Collection = new EntityCollection(ObjectName, ObjectWhere, GlobalVars.ConfToken);
                    }
                }

                // Properties come from the report's parameter configuration with defaults resolved
                // against the entity and the caller's defaults; Buttons are the entity's toolbar
                // when there is an entity, otherwise the module toolbar as configured. The title
                // is translated in the Reports area.
                ReportParamsHelper retTemplate = new ReportParamsHelper
                {
                    ReportName = ReportName,
                    Template = GetBasicTemplate(Entity),
                    Properties = ReportParamsDefaults(_Rconfig.Params, Entity, Defaults),
                    ObjectName = ObjectName,
                    ObjectWhere = ObjectWhere,
                    Buttons = (!Util.IsBlank(Entity)) ? Entity.GetToolBar(_Module.Toolbar) : _Module.Toolbar,
                    Title = Tra.Translate(_Rconfig.ReportDescrip, eTranslation_Areas.Reports)
                };

                // actions stays null when the report has no load process, which the list-loading
                // loop below reads as "load every list".
                List<FormAction> actions = null;

                //Check Load Process in ObjectConfig
                if (!Util.IsBlank(_Rconfig.LoadProcessName))
                {

                    // The report form's current values are the parameters' resolved default
                    // values, keyed by parameter name.
                    BaseCollection vals = new BaseCollection();

                    foreach (Objects.Settings.ObjectReportsParam field in retTemplate.Properties.Values)
                    {
                        vals.Add(field.Name, field.DefaultValue);
                    }

                    // ReportName and ObjectName are passed so the internal ProcessDependencies
                    // reads this report's parameters for CascadeDependencies; Collection lets the
                    // process see a list when the object is a collection.
                    actions = Edit.ProcessDependencies(_Rconfig.LoadProcessName, new FormSender()
                    {
                        Entity = Entity,
                        Collection = Collection,
                        Defaults = Defaults,
                        FormValues = vals,
                        ReportName = _Rconfig.ReportName,
                        ObjectName = ObjectName,
                    });

                    foreach (FormAction action in actions)
                    {
                        // Unlike the edit form, actions naming something that is not a report
                        // parameter are skipped instead of being indexed.
                        if (!Util.IsBlank(action.PropertyName) && retTemplate.Properties.Contains(action.PropertyName))
                        {
                            // A report parameter holds its value in DefaultValue as text, so a new
                            // value is stored through ToString.
                            if (action.changeValue)
                                retTemplate.Properties[action.PropertyName].DefaultValue = action.newValue.ToString();

                            if (action.changeClass)
                                retTemplate.Properties[action.PropertyName].CssClass = action.newClass;

                            if (action.changeRequired)
                                retTemplate.Properties[action.PropertyName].IsRequired = action.newRequired;

                            // Same inversion as the edit form: newEnabled false sets Locked true,
                            // newVisibility false sets Hide true.
                            if (action.changeEnabled)
                                retTemplate.Properties[action.PropertyName].Locked = !action.newEnabled;

                            if (action.changeVisibility)
                                retTemplate.Properties[action.PropertyName].Hide = !action.newVisibility;

                            // A SQL change stores the sentence, loads it when it is non-blank,
                            // then sets DropDownValues to the action's items.
                            if (action.changeSQL)
                            {
                                retTemplate.Properties[action.PropertyName].SQLSentence = action.newSQL;

                                if (!Util.IsBlank(action.newSQL))
                                    retTemplate.Properties[action.PropertyName].LoadListvalues(GlobalVars.ConfToken);

                                retTemplate.Properties[action.PropertyName].DropDownValues = action.newSqlItems;
                            }

                            // A custom property change merges the action's settings into the
                            // parameter and takes the action's list items.
                            if (action.changeCustomProperty)
                            {
                                retTemplate.Properties[action.PropertyName].SetNewvalues(action.newCustomProperty);
                                retTemplate.Properties[action.PropertyName].DropDownValues = action.newSqlItems;
                            }
                        }
                    }
                }

                // Same rule as the edit form: each parameter's list loads unless the first action
                // naming it changed its SQL to blank.
                foreach (Objects.Settings.ObjectProperty Prop in retTemplate.Properties.Values)
                {
                    if (actions == null || actions.Find(x => x.PropertyName == Prop.Name) == null || !actions.Find(x => x.PropertyName == Prop.Name).changeSQL || !Util.IsBlank(actions.Find(delegate (FormAction action) { return action.PropertyName == Prop.Name; }).newSQL))
                        Prop.LoadListvalues(GlobalVars.ConfToken);
                }

                return retTemplate;
            }
            catch (Exception ex)
            {
                // The log records this as a report parameters call with "ModuleName, ReportName"
                // as extra context.
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, Resources.Function_GetEditTemplate_Msg, ObjectName, ObjectWhere,
                    Resources.ADM_Application_Msg, Resources.Function_GetReportParamsTemplate_Msg,
                    GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId,
                    string.Format("{0}, {1}", ModuleName, ReportName));
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Gets the body and footer and header default templates configured for the system
        /// </summary>
        /// <returns>Template with header, body and footer</returns>
        private static Objects.Settings.Template GetBasicTemplate(EntityObject Entity)
        {
            // Holds the entity name for the template and for the error message; it stays empty
            // when no entity is given.
            string _ObjectName = string.Empty;

            try
            {
                if (!Util.IsBlank(Entity))
                    _ObjectName = Entity.Name;

                // The "blank" default template of the environment supplies header, body, footer,
                // type and description; a missing entry fails and is rewrapped below.
                DefaultTemplate template = GlobalVars.ConfToken.EnvironmentSettings.DefaultTemplates["blank"];

                // A new Template with the fixed id "blank" is built from those settings on each
                // call.
                Objects.Settings.Template retTemplate = new Objects.Settings.Template()
                {
                    Id = "blank",
                    ObjectName = _ObjectName,
                    TemplateType = template.TemplateType,
                    Body = template.Body,
                    Footer = template.Footer,
                    Header = template.Header,
                    Description = template.Description
                };

                // Data is filled from the entity's basic properties only when there is an entity;
                // process and report forms without one get no record data.
                if (!Util.IsBlank(Entity))
                    retTemplate.Data = Entity.BasicProperties(string.Empty, false);
                
                return (retTemplate);
            }
            catch (Exception ex)
            {
                // Failures are rethrown with the object name, which is empty when no entity was
                // passed.
                throw new LocalizedException(ex, Resources.Function_GetBasicTemplate_Msg, new string[1] { _ObjectName });
            }
        }

        /// <summary>
        /// Gets the template for run the process configuration form
        /// </summary>
        /// <param name="ObjectName">Name of the object</param>
        /// <param name="ObjectWhere">Conditions to filter the object data when loading</param>
        /// <param name="ModuleName">Name of the module asociated</param>
        /// <param name="ProcessName">Name of the process to run</param>
        /// <param name="Defaults">Default values for the parameters</param>
        /// <returns>Helper with all data of the process form</returns>
        public static ProcessParamsHelper GetProcessParamsTemplate(string ObjectName, string ObjectWhere, string ModuleName, string ProcessName, KeyValuePairs[] Defaults)
        {
            // Same roles as in GetReportParamsTemplate: one of Entity or Collection is set when an
            // object is passed, both stay null otherwise.
            EntityObject Entity = null;
            EntityCollection Collection = null;

            Translator Tra = new Translator();

            try
            {
                // A process name is required; the error is raised inside the try so it is logged.
                if (Util.IsBlank(ProcessName))
                    throw new LocalizedException(Resources.You_must_specify_a_Process_Msg, LocalizedException.SeverityTypes.Error);

                ProcessConfig _Pconfig;
                try
                {
                    // A failing ProcessConfig load is rewrapped so the message names the process.
                    _Pconfig = new ProcessConfig(ProcessName);
                }
                catch (Exception ex)
                {
                    throw new LocalizedException(ex, Resources.Function_GetProcessParamsTemplate_Msg, new string[1] { ProcessName });
                }

                // The module toolbar feeds Buttons below, so ModuleName has to resolve to a module
                // even when no object is passed.
                ModuleDefinition _Module = GlobalVars.ConfToken.EnvironmentSettings.GetModule(ModuleName, null);

                if (!Util.IsBlank(ObjectName))
                {
                    string _ObjectName = ObjectName;

                    if (ObjectWhere == null)
                        ObjectWhere = string.Empty;

                    string _ObjectWhere = _Module.ObjectFilter;
                    string _ModuleObject = _Module.ObjectName;

                    // When an object is passed, the module must define both an object and a
                    // filter, or the configuration check error is raised.
                    if (Util.IsBlank(_ModuleObject) || Util.IsBlank(_ObjectWhere))
                        throw new LocalizedException(Resources.Checking_config_Msg, LocalizedException.SeverityTypes.Error);

                    if (_ModuleObject.ToLower() == "@ref")
                        _ModuleObject = _ObjectName;

                    if (_ObjectWhere.ToLower() == "@ref")
                        _ObjectWhere = ObjectWhere;

                    if (_ModuleObject.Contains("{") || _ObjectWhere.Contains("{"))
                    {
                        if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                        {
                            if (_ModuleObject.Contains("{"))
                                _ModuleObject = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(_ModuleObject);
                        }
                        else
                        {
                            EntityObject Ent = new EntityObject(_ObjectName, ObjectWhere, GlobalVars.ConfToken);

                            if (_ModuleObject.Contains("{"))
                                _ModuleObject = Ent.ParseString(_ModuleObject);
                        }
                    }

                    // Single-record objects load an entity, collections an EntityCollection, both
                    // from the caller's name and filter.
                    if (!GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                    {
                        Entity = new EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken);
                    }
                    else
                    {
                        Collection = new EntityCollection(ObjectName, ObjectWhere, GlobalVars.ConfToken);
                    }
                }

                // Besides the fields shared with report forms, the run button text is translated
                // in the Reports area, and the button icon and parameter script are copied from
                // the process configuration as they are.
                ProcessParamsHelper retTemplate = new ProcessParamsHelper
                {
                    ProcessName = ProcessName,
                    RunButtonText = Tra.Translate(_Pconfig.RunButtonText, eTranslation_Areas.Reports),
                    RunButtonIconName = _Pconfig.RunButtonIconName,
                    Template = GetBasicTemplate(Entity),
                    Properties = GetProcessParams(_Pconfig.Params, Entity, Defaults),
                    ObjectName = ObjectName,
                    ObjectWhere = ObjectWhere,
                    Buttons = (!Util.IsBlank(Entity)) ? Entity.GetToolBar(_Module.Toolbar) : _Module.Toolbar,
                    Title = Tra.Translate(_Pconfig.ProcessDescrip, eTranslation_Areas.Reports),
                    JSforParams = _Pconfig.JSforParams
                };

                // actions stays null without a load process, so every parameter list is loaded
                // below.
                List<FormAction> actions = null;

                //Check Load Process in ObjectConfig
                if (!Util.IsBlank(_Pconfig.LoadProcessName))
                {

                    BaseCollection vals = new BaseCollection();

                    // The current values handed to the load process are the parameters' resolved
                    // defaults.
                    foreach (Objects.Settings.ProcessParam field in retTemplate.Properties.Values)
                    {
                        vals.Add(field.Name, field.DefaultValue);
                    }

                    // ProcessName is passed so the internal ProcessDependencies reads this
                    // process's parameters for CascadeDependencies.
                    actions = Edit.ProcessDependencies(_Pconfig.LoadProcessName, new FormSender()
                    { 
                        Entity = Entity,
                        Collection = Collection,
                        Defaults = Defaults,
                        FormValues = vals,
                        ProcessName = _Pconfig.ProcessName,
                        ObjectName = ObjectName,
                    });

                    foreach (FormAction action in actions)
                    {
                        // Actions naming parameters the process does not have are ignored.
                        if (!Util.IsBlank(action.PropertyName) && retTemplate.Properties.Contains(action.PropertyName))
                        {
                            // Values are stored as text in DefaultValue, the field process
                            // parameters carry their value in.
                            if (action.changeValue)
                                retTemplate.Properties[action.PropertyName].DefaultValue = action.newValue.ToString();

                            if (action.changeClass)
                                retTemplate.Properties[action.PropertyName].CssClass = action.newClass;

                            if (action.changeRequired)
                                retTemplate.Properties[action.PropertyName].IsRequired = action.newRequired;

                            if (action.changeEnabled)
                                retTemplate.Properties[action.PropertyName].Locked = !action.newEnabled;

                            if (action.changeVisibility)
                                retTemplate.Properties[action.PropertyName].Hide = !action.newVisibility;

                            // SQL changes follow the same order as the other forms: sentence,
                            // immediate load when non-blank, then the action's items.
                            if (action.changeSQL)
                            {
                                retTemplate.Properties[action.PropertyName].SQLSentence = action.newSQL;

                                if (!Util.IsBlank(action.newSQL))
                                    retTemplate.Properties[action.PropertyName].LoadListvalues(GlobalVars.ConfToken);

                                retTemplate.Properties[action.PropertyName].DropDownValues = action.newSqlItems;
                            }

                            if (action.changeCustomProperty)
                            {
                                retTemplate.Properties[action.PropertyName].SetNewvalues(action.newCustomProperty);
                                retTemplate.Properties[action.PropertyName].DropDownValues = action.newSqlItems;
                            }
                        }
                    }
                }

                // Lists load unless the first action for the parameter set a blank SQL.
                foreach (Objects.Settings.ObjectProperty Prop in retTemplate.Properties.Values)
                {
                    if (actions == null || actions.Find(x => x.PropertyName == Prop.Name) == null || !actions.Find(x => x.PropertyName == Prop.Name).changeSQL || !Util.IsBlank(actions.Find(delegate (FormAction action) { return action.PropertyName == Prop.Name; }).newSQL))
                        Prop.LoadListvalues(GlobalVars.ConfToken);
                }

                return retTemplate;
            }
            catch (Exception ex)
            {
                // The log entry carries "ModuleName, ProcessName" as extra context.
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, Resources.Function_GetEditTemplate_Msg, ObjectName, ObjectWhere,
                    Resources.ADM_Application_Msg, Resources.Function_GetProcessParamsTemplate_Msg,
                    GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId,
                    string.Format("{0}, {1}", ModuleName, ProcessName));
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }
        
        /// <summary>
        /// Change any default value contained in the report properties configuration
        /// </summary>
        /// <param name="Params">Collection of properties</param>
        /// <param name="Entity">Current object</param>
        /// <param name="Defaults">Default values</param>
        /// <returns>Collection of properties with parsed default values</returns>
        public static ObjectReportsParamCollection ReportParamsDefaults(ObjectReportsParamCollection Params, EntityObject Entity, KeyValuePairs[] Defaults)
        {
            // The report collection is handled as its base ObjectPropertyCollection; the private
            // overload returns the same instance it receives, which is why the cast back succeeds.
            return (ObjectReportsParamCollection)ReportParamsDefaults((ObjectPropertyCollection)Params, Entity, Defaults);
        }

        /// <summary>
        /// Change any default value contained in the process properties configuration
        /// </summary>
        /// <param name="Params">Collection of properties</param>
        /// <param name="Entity">Current object</param>
        /// <param name="Defaults">Default values</param>
        /// <returns>Collection of properties with parsed default values</returns>
        private static ProcessParamCollection GetProcessParams(ProcessParamCollection Params, EntityObject Entity, KeyValuePairs[] Defaults)
        {
            // Same cast round trip for process parameters, through the same private overload.
            return (ProcessParamCollection)ReportParamsDefaults((ObjectPropertyCollection)Params, Entity, Defaults);
        }

        /// <summary>
        /// Change any default value contained in the properties configuration
        /// </summary>
        /// <param name="Params">Collection of properties</param>
        /// <param name="Entity">Current object</param>
        /// <param name="Defaults">Default values</param>
        /// <returns>Collection of properties with parsed default values</returns>
        private static ObjectPropertyCollection ReportParamsDefaults(ObjectPropertyCollection Params, EntityObject Entity, KeyValuePairs[] Defaults)
        {
            // tmpFields holds the caller's defaults by key, for filling {Key} placeholders that
            // the entity or user variables cannot fill.
            BaseCollection tmpFields = new BaseCollection();
            Translator Tra = new Translator();

            // A null Defaults leaves tmpFields empty, so placeholders are then filled only from
            // the entity or user variables.
            if (Defaults != null)
                foreach (KeyValuePairs item in Defaults)
                    tmpFields.Add(item.Key, item.Value);

            // The settings of the passed properties are changed in place; the collection returned
            // is the one received.
            foreach (Objects.Settings.ObjectProperty Prop in Params.Values)
            {
                // Only non-blank defaults are rewritten: brace placeholders, "@today" in any
                // letter case (the current local date as yyyy-MM-dd), and translation markers.
                if (!Util.IsBlank(Prop.DefaultValue))
                {
                    // Defaults with braces are placeholders. With an entity: when entity parsing
                    // leaves the text blank or still braced, the caller's defaults are applied
                    // first and the entity parses the result; otherwise the entity's Parsevalue is
                    // used. Example: "{CustomerId}" unknown to the entity takes CustomerId from
                    // Defaults.
                    if (Prop.DefaultValue.Contains("{"))
                    {
                        if (Entity != null)
                        {
                            if (Util.IsBlank(Entity.ParseString(Prop.DefaultValue)) || Entity.ParseString(Prop.DefaultValue).Contains("{"))
                                Prop.DefaultValue = Entity.ParseString(Util.ParseString(Prop.DefaultValue, tmpFields));
                            else
                                Prop.DefaultValue = Entity.Parsevalue(Prop.DefaultValue);
                        }
                        else
                        {
                            // Without an entity, user default variables are replaced first and the
                            // caller's defaults fill what remains.
                            Prop.DefaultValue = Util.ParseString(GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(Prop.DefaultValue), tmpFields);
                        }
                    }
                    else if (Prop.DefaultValue.ToLower() == "@today")
                        Prop.DefaultValue = DateTime.Now.ToString("yyyy-MM-dd");

                    // Translation markers are handled after placeholder replacement, so a marker
                    // produced by a replaced value is translated too.
                    if (Prop.DefaultValue.Contains("?!"))
                        Prop.DefaultValue = Tra.TranslateMarker(Prop.DefaultValue);
                }

                //Check combo security objects
                if (!Util.IsBlank(Prop.ObjNameLink) && GlobalVars.ConfToken.UserSecurity.ObjectSecurity.Contains(Prop.ObjNameLink))
                {
                    // For a combo linked to another object, the user's object security decides
                    // whether the linked object can be viewed and edited from the combo; without a
                    // security entry the flags keep their configured values.
                    UserObjectSecurity vsc = GlobalVars.ConfToken.UserSecurity.ObjectSecurity[Prop.ObjNameLink];
                    Prop.CanView_ComboObject = vsc._Visible;
                    Prop.CanEdit_ComboObject = vsc._CanUpdate;
                }

                // The right to create linked objects from the combo follows the user's insert
                // permission on AllowNewObject, when the user has an entry for it.
                if (!Util.IsBlank(Prop.AllowNewObject) && GlobalVars.ConfToken.UserSecurity.ObjectSecurity.Contains(Prop.AllowNewObject))
                {
                    UserObjectSecurity vsc = GlobalVars.ConfToken.UserSecurity.ObjectSecurity[Prop.AllowNewObject];
                    Prop.CanInsert_ComboObject = vsc._CanInsert;
                }

                // For ComboAllowSave_Object a missing security entry means insert is allowed
                // (true); an existing entry passes its _CanInsert through.
                if (!Util.IsBlank(Prop.ComboAllowSave_Object))
                {
                    if (!GlobalVars.ConfToken.UserSecurity.ObjectSecurity.Contains(Prop.ComboAllowSave_Object))
                        Prop.ComboAllowSave_CanInsert = true;
                    else
                        Prop.ComboAllowSave_CanInsert = GlobalVars.ConfToken.UserSecurity.ObjectSecurity[Prop.ComboAllowSave_Object]._CanInsert;
                }

                // For list controls with a SecurityObject, the visible-records filter of that
                // object (its DefaultChild for a collection) is appended to the list SQL. Clearing
                // _SQLEditSentence matters because CheckProperty prefers a non-blank edit sentence
                // over _SQlSentence, which would bypass the filter just added.
                if (Prop.ControlType == "autocomplete" || Prop.ControlType == "dropdown" || Prop.ControlType == "modal")
                {
                    if (!Util.IsBlank(Prop.SecurityObject))
                    {
                        string securityObj = Prop.SecurityObject;

                        if (GlobalVars.ConfToken.ObjectsConfiguration.Objects(securityObj).IsCollection)
                            securityObj = GlobalVars.ConfToken.ObjectsConfiguration.Objects(securityObj).DefaultChild;

                        if (!Util.IsBlank(Prop._SQlSentence))
                            Prop._SQlSentence = SQLUtilities.AddWhere(Prop._SQlSentence, GlobalVars.ConfToken.UserSecurity.GetCollectionVisibleFilter(securityObj));

                        Prop._SQLEditSentence = string.Empty;
                    }
                }
            }

            return Params;
        }

        /// <summary>
        /// Gets one property configuration
        /// </summary>
        /// <param name="Mode">Could be edit, processparams or reportparams [eo, ppc or rpc]</param>
        /// <param name="Name">Name of the object, process or report</param>
        /// <param name="PropertyName">Property name</param>
        /// <returns>Configuration of the property</returns>
        public static Objects.Settings.ObjectProperty GetPropConfig(string Mode, string Name, string PropertyName)
        {
            // A null Name is rejected with the mode prefixed to the message; a blank but non-null
            // name goes on to the lookups.
            if (Name == null)
                throw new LocalizedException(Mode + Resources.objProc_needed_Msg, LocalizedException.SeverityTypes.Error);

            ObjectPropertyCollection Collection;

            // Mode is compared lowercased: "ppc" reads process parameters, "rpc" report
            // parameters, and any other value, "eo" included, treats Name as an object in
            // ObjectsConfiguration.
            switch (Mode.ToLower())
            {
                case "ppc":
                    try
                    {
                        // Process and report configurations are loaded fresh on each call; load
                        // errors are rewrapped to name the process or report.
                        ProcessConfig _Pconfig = new ProcessConfig(Name);
                        Collection = _Pconfig.Params;
                    }
                    catch (Exception ex)
                    {
                        throw new LocalizedException(ex, Resources.Function_GetProcessParamsTemplate_Msg, new string[1] { Name });
                    }
                    break;
                case "rpc":
                    try
                    {
                        ReportSettings _Rconfig = new ReportSettings(Name);
                        Collection = _Rconfig.Params;
                    }
                    catch (Exception ex)
                    {
                        throw new LocalizedException(ex, Resources.Function_GetReportParamsTemplate_Msg, new string[1] { Name });
                    }
                    break;
                default:
                    Collection = GlobalVars.ConfToken.ObjectsConfiguration[Name].Properties;
                    break;
            }

            // The property is looked up by name in the chosen collection.
            return Collection[PropertyName];
        }

        /// <summary>
        /// Gets one property configuration, applying the custom property set by its dependencies
        /// </summary>
        /// <param name="Mode">Could be edit, processparams or reportparams [eo, ppc or rpc]</param>
        /// <param name="Name">Name of the object, process or report</param>
        /// <param name="PropertyName">Property name</param>
        /// <param name="FormValues">Current values of the form</param>
        /// <returns>Configuration of the property</returns>
        public static Objects.Settings.ObjectProperty GetPropConfig(string Mode, string Name, string PropertyName, KeyValuePairs[] FormValues)
        {
            // The configured property is read first; it is both the fallback result and the base
            // the custom settings are merged into.
            Objects.Settings.ObjectProperty propertyDefault = GetPropConfig(Mode, Name, PropertyName);

            // Dependency overrides apply only to edit mode; process and report properties are
            // returned as configured.
            if (Mode.ToLower() != "eo")
            {
                return propertyDefault;
            }

            // Every property of the object is scanned for dependencies that target PropertyName;
            // the first one that produces custom settings ends the search.
            ObjectPropertyCollection Collection = GlobalVars.ConfToken.ObjectsConfiguration[Name].Properties;
            BaseCollection formValuesCollection = Util.KeyValuePairsToCollection(FormValues);

            foreach (Objects.Settings.ObjectProperty prop in Collection.Values)
            {
                foreach (Objects.Settings.ObjectDependantProperty dependency in prop.DependingProperties)
                {
                    if (dependency.DependantPropertyName != PropertyName)
                    {
                        continue;
                    }

                    // Only dependencies that define a custom property matter here: either a SQL
                    // sentence returning one, or a list of trigger values together with a custom
                    // property name.
                    if (!Util.IsBlank(dependency.SQLCustomProperty) || (!Util.IsBlank(dependency.PropertyValue) && !Util.IsBlank(dependency.CusPropName)))
                    {
                        string compiledQueryConnString = dependency.ConnStringId;

                        // The connection id may itself contain placeholders, filled from the form
                        // values.
                        if (compiledQueryConnString.Contains("{"))
                            compiledQueryConnString = DependencieParser(compiledQueryConnString, formValuesCollection, null);

                        if (!Util.IsBlank(dependency.SQLCustomProperty))
                        {
                            // The sentence runs on the user's connection for that id; a null or
                            // empty result moves on to the next dependency instead of returning.
                            DataManager Dman = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings[compiledQueryConnString]);
                            string compiledQuery = DependencieParser(dependency.SQLCustomProperty, formValuesCollection, null);
                            string customProperty = Dman.GetValue(compiledQuery)?.ToString();

                            if (string.IsNullOrEmpty(customProperty))
                            {
                                continue;
                            }

                            Objects.Settings.ObjectProperty Property = new Objects.Settings.ObjectProperty();

                            // The result is a new ObjectProperty: a copy of the configured
                            // property merged with the custom settings.
                            Property.CloneFrom(propertyDefault);
                            Property.MergeValues(propertyDefault, new Objects.Settings.ObjectProperty(customProperty));

                            return Property;
                        }
                        else if (!Util.IsBlank(dependency.PropertyValue) && !Util.IsBlank(dependency.CusPropName))
                        {
                            // The trigger is the dependency's own PropertyName; its form value is
                            // compared with each '|'-separated entry, ignoring case. Example:
                            // PropertyValue "A|b" matches a form value "B".
                            string propName = dependency.PropertyName;

                            if (formValuesCollection.ContainsKey(propName))
                            {
                                // A null form value compares as the empty string, so it matches an
                                // empty entry such as the one in "A||B".
                                string value = formValuesCollection[propName]?.ToString() ?? string.Empty;

                                foreach (string propValue in dependency.PropertyValue.Split('|'))
                                {
                                    if (propValue.ToLower() == value.ToLower())
                                    {
                                        Objects.Settings.ObjectProperty Property = new Objects.Settings.ObjectProperty();

                                        Property.CloneFrom(propertyDefault);
                                        Property.MergeValues(propertyDefault, new Objects.Settings.ObjectProperty(dependency.CusPropName));

                                        return Property;
                                    }
                                }
                            }
                        }
                    }
                }
            }

            // No dependency produced custom settings, so the configured property is returned
            // unchanged.
            return propertyDefault;
        }

        /// <summary>
        /// Gets the values of a combo
        /// </summary>
        /// <param name="Mode">Could be edit, processparams or reportparams [eo, ppc or rpc]</param>
        /// <param name="ObjectName">Name of the object or process or report</param>
        /// <param name="PropertyName">Name of the property</param>
        /// <param name="CryptedSql">SQL sentence crypted</param>
        /// <param name="CryptedFilter">Filter crypted</param>
        /// <param name="Value">Value of filter</param>
        /// <param name="Page">Actual page</param>
        /// <param name="AdditionalWhere">Additional filter for query, encrypted as the server hands it out (a plain one is not applied)</param>
        /// <returns>List of results</returns>
        public static List<BaseCollection> GetComboData(string Mode, string ObjectName, string PropertyName, string CryptedSql, string CryptedFilter, string Value, int Page, string AdditionalWhere)
        {
            // Declared outside the try so the finally block can close the connection and the catch
            // can log the SQL reached so far.
            DataManager Dman = null;
            string SQLSentence = string.Empty;
            string Filter = string.Empty;
            
            try
            {
                // The property's configuration supplies only the connection and the row count; the
                // SQL sentence and the filter arrive from the client in encrypted form.
                Objects.Settings.ObjectProperty prop_config = Edit.GetPropConfig(Mode, ObjectName, PropertyName);

                // The connection is looked up among the current user's connection strings by the
                // property's id.
                UserConnection conn_config = GlobalVars.ConfToken.UserSecurity.ConnectionStrings[prop_config.ConnStringId];

                Encryption Enc = new Encryption();

                // Page size starts as the interface's DefaultDropDownRows and is replaced by the
                // property's DropDownRows below.
                int defaultRows = GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface().DefaultDropDownRows;

                List<DbParameter> Parameters = new List<DbParameter>();

                // This part gets possible number of rows, configured per each property
                if (!Util.IsBlank(prop_config.DropDownRows))
                {
                    // Only a per-property value above 1 overrides the default. Example:
                    // DropDownRows 0 or 1 keeps the interface value; 25 gives 25 rows per page.
                    if (prop_config.DropDownRows > 1)
                    {
                        defaultRows = prop_config.DropDownRows;
                    }
                }

                Dman = new DataManager(conn_config);

                // The decrypted sentence has user default variables replaced before any filter is
                // added.
                SQLSentence = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(Enc.DeCrypt(CryptedSql));

                // The search filter is applied only when a search value is given; otherwise the
                // list is read unfiltered.
                if (!Util.IsBlank(Value))
                {
                    Filter = Enc.DeCrypt(CryptedFilter);

                    // "@keyword" is replaced by the search text itself with single quotes doubled.
                    // Example: O'Neil becomes O''Neil inside the filter.
                    if (Filter.ToLower().Contains("@keyword"))
                        Filter = Util.ReplaceStr(Filter, "@keyword", Value.Replace("'", "''"));

                    // The provider's parameter prefix is part of the names recognized below.
                    // Example: with "@" the filter may use @filter, @startfilter, @endfilter and
                    // @equal.
                    string prefix = Dman.ParameterNamePrefix;

                    SQLSentence = SQLUtilities.AddWhere(SQLSentence, Filter);

                    // Each recognized name gets its own parameter with wildcards added: filter as
                    // %v%, startfilter as v%, endfilter as %v and equal as v, sized to the
                    // resulting length. Example: Value "abc" gives @filter "%abc%" with size 5.
                    if (Filter.ToLower().Contains(prefix + "filter"))
                    {
                        DbParameter Param = Dman._connector.GetDbParameter(prefix + "filter", DbType.String, Value.Length + 2);
                        Param.Value = "%" + Value + "%";
                        Parameters.Add(Param);
                    }

                    if (Filter.ToLower().Contains(prefix + "startfilter"))
                    {
                        DbParameter Param = Dman._connector.GetDbParameter(prefix + "startfilter", DbType.String, Value.Length + 1);
                        Param.Value = Value + "%";
                        Parameters.Add(Param);
                    }

                    if (Filter.ToLower().Contains(prefix + "endfilter"))
                    {
                        DbParameter Param = Dman._connector.GetDbParameter(prefix + "endfilter", DbType.String, Value.Length + 1);
                        Param.Value = "%" + Value;
                        Parameters.Add(Param);
                    }

                    if (Filter.ToLower().Contains(prefix + "equal"))
                    {
                        DbParameter Param = Dman._connector.GetDbParameter(prefix + "equal", DbType.String, Value.Length);
                        Param.Value = Value;
                        Parameters.Add(Param);
                    }
                }

                // The additional filter is appended only when IsEncrypted accepts it; plain text
                // is ignored. It is passed to AddWhere exactly as received.
                if (!Util.IsBlank(AdditionalWhere) && Enc.IsEncrypted(AdditionalWhere))
                {
                    SQLSentence = SQLUtilities.AddWhere(SQLSentence, AdditionalWhere);
                }

                // The requested page is read with the collected parameters and converted to a list
                // of name/value collections.
                return SQLUtilities.DataTableToList(Dman.DataTable(SQLSentence, Page, defaultRows, Parameters), GlobalVars.ConfToken);
            }
            catch (Exception ex)
            {
                // The log records the property name and the SQL sentence reached before the
                // failure.
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, Resources.Function_GetEditTemplate_Msg, ObjectName, string.Empty,
                    string.Empty, Resources.Function_GetComboData_Msg,
                    GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId,
                    "Property: " + PropertyName + System.Environment.NewLine + SQLSentence);
                throw new LocalizedException(ex, string.Format(Resources.Cannot_get_values_for_combos_Msg, ObjectName, PropertyName), LocalizedException.SeverityTypes.Error);
            }
            finally
            {
                // The connection is closed on success and on failure alike.
                if (Dman != null)
                    Dman.Close();
            }
        }

        /// <summary>
        /// Gets the row of a combo for a value
        /// </summary>
        /// <param name="Mode">Could be edit, processparams or reportparams [eo, ppc or rpc]</param>
        /// <param name="ObjectName">Name of the object or process or report</param>
        /// <param name="PropertyName">Name of the property</param>
        /// <param name="CryptedSql">SQL sentence crypted</param>
        /// <param name="CryptedFilter">Filter crypted</param>
        /// <param name="Value">Value of filter</param>
        /// <param name="Page">Actual page</param>
        /// <param name="AdditionalWhere">Additional filter for query, encrypted as the server hands it out (a plain one is not applied)</param>
        /// <param name="SQLValueField">Value field used when the property has none configured</param>
        /// <returns>Result with value field and display field</returns>
        public static object GetComboText(string Mode, string ObjectName, string PropertyName, string CryptedSql, string CryptedFilter, string Value, int Page, string AdditionalWhere, string SQLValueField)
        {
            // Kept outside the try so the log in the catch can name the connection id.
            string ConnString = string.Empty;
            DataManager Dman = null;
            string SQLSentence = string.Empty;
            
            try
            {
                // Row count and connection come from the property configuration, as in
                // GetComboData.
                Objects.Settings.ObjectProperty prop_config = Edit.GetPropConfig(Mode, ObjectName, PropertyName);

                UserConnection conn_config = GlobalVars.ConfToken.UserSecurity.ConnectionStrings[prop_config.ConnStringId];

                Encryption Enc = new Encryption();

                int defaultRows = GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface().DefaultDropDownRows;

                List<DbParameter> Parameters = new List<DbParameter>();

                // This part gets possible number of rows, configured per each property
                if (!Util.IsBlank(prop_config.DropDownRows))
                {
                    // Same page-size rule as GetComboData: a per-property DropDownRows above 1
                    // overrides the interface default.
                    if (prop_config.DropDownRows > 1)
                    {
                        defaultRows = prop_config.DropDownRows;
                    }
                }

                Dman = new DataManager(conn_config);

                // Recorded for the log once the property configuration has been read.
                ConnString = prop_config.ConnStringId;

                // A blank value has no row to show, so DBNull is returned without querying the
                // database.
                if (!Util.IsBlank(Value))
                {
                    SQLSentence = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(Enc.DeCrypt(CryptedSql));

                    // The configured SQLValueField wins; the caller's field is used only when none
                    // is configured, and it must pass CheckFieldName. Example: "[dbo].[Code]"
                    // passes, "Code; x" throws, is logged and rethrown.
                    string valueField = prop_config.SQLValueField;
                    if (Util.IsBlank(prop_config.SQLValueField))
                        valueField = CheckFieldName(SQLValueField);

                    string prefix = Dman.ParameterNamePrefix;

                    string param_name = prefix + "value";
                    // The value travels as a parameter, not as text in the SQL. Example: field Id
                    // with prefix "@" gives the filter "Id = @value".
                    string filter = string.Format("{0} = {1}", valueField, param_name);

                    DbParameter Param = Dman._connector.GetDbParameter(param_name, DbType.String, Value.Length);
                    Param.Value = Value;
                    Parameters.Add(Param);

                    SQLSentence = SQLUtilities.AddWhere(SQLSentence, filter);

                    // Same rule as GetComboData: only an additional filter that IsEncrypted
                    // accepts is appended.
                    if (!Util.IsBlank(AdditionalWhere) && Enc.IsEncrypted(AdditionalWhere))
                    {
                        SQLSentence = SQLUtilities.AddWhere(SQLSentence, AdditionalWhere);
                    }

                    DataTable res = Dman.DataTable(SQLSentence, Page, defaultRows, Parameters);

                    // Matching rows come back as a list; no match gives DBNull.
                    if (res != null && res.Rows.Count > 0)
                    {
                        return SQLUtilities.DataTableToList(res, GlobalVars.ConfToken);
                    }
                    return DBNull.Value;
                }
                else
                {
                    return DBNull.Value;
                }
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, Resources.Function_GetEditTemplate_Msg, ObjectName, string.Empty,
                    ConnString, Resources.Function_GetComboText_Msg,
                    GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId,
                    "Property: " + PropertyName + System.Environment.NewLine + SQLSentence);
                throw new LocalizedException(ex, Resources.Cannot_get_valueData_combo_Msg, new string[2] { ObjectName, PropertyName });
            }
            finally
            {
                if (Dman != null)
                    Dman.Close();
            }
        }

        /// <summary>
        /// Gets the data of combo from a view
        /// </summary>
        /// <param name="ObjectName">Object name</param>
        /// <param name="ViewName">View name</param>
        /// <param name="ValueField">Value field of the view</param>
        /// <param name="Value">Value to get</param>
        /// <returns>Rows found or DBNull</returns>
        public static object GetComboTextByView(string ObjectName, string ViewName, string ValueField, string Value)
        {
            DataManager Dman = null;

            try
            {
                // The entity is created without a filter; it only supplies the view.
                EntityObject entity = new EntityObject(ObjectName, GlobalVars.ConfToken);

                // The equality clause is built as text with quotes doubled, after the field name
                // passes CheckFieldName. Example: ValueField "Code", Value "O'K" gives Code =
                // 'O''K'; a null Value gives Code = ''.
                string _AddWhere = CheckFieldName(ValueField) + " = '" + (Value ?? string.Empty).Replace("'", "''") + "'";

                // Page 0 is requested with a page size of 5000.
                DataTable Res = entity.GetDataView(ViewName, 0, 5000, _AddWhere, string.Empty, string.Empty);

                if (Res != null && Res.Rows.Count > 0)
                {
                    return SQLUtilities.DataTableToList(Res, GlobalVars.ConfToken);
                }

                // No rows gives DBNull, the same empty result GetComboText returns.
                return DBNull.Value;
            }
            catch (Exception ex)
            {
                // Failures are wrapped without being logged here.
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
            finally
            {
                if (Dman != null)
                    Dman.Close();
            }
        }

        /// <summary>
        /// Gets the data of combo from a view
        /// </summary>
        /// <param name="ObjectName">Object name</param>
        /// <param name="ViewName">View name</param>
        /// <param name="DisplayField">View Displayfield</param>
        /// <param name="Value">Value to get</param>
        /// <param name="Page">The pagination number</param>
        /// <param name="PageSize">The pagination size</param>
        /// <param name="AdditionalWhere">Additional filter for query</param>
        /// <param name="SQLFilter">Filter applied with the value</param>
        /// <param name="CnnString">Connection string used to read the view</param>
        /// <param name="HasSecurityObject">Reads the view through the parent collection</param>
        /// <returns>List of results</returns>
        public static List<BaseCollection> GetComboDataView(string ObjectName, string ViewName, string DisplayField, string Value, int Page, string PageSize, string AdditionalWhere, string SQLFilter, string CnnString, bool HasSecurityObject = false)
        {
            // Kept outside the try for the finally block and for the log entry.
            DataManager Dman = null;
            string ConnString = string.Empty;
            string _AddWhere = string.Empty;

            try
            {
                // PageSize arrives as text; when blank it is taken from the interface default. It
                // is later converted with Convert.ToInt32, so a non-numeric size fails and is
                // logged.
                if (Util.IsBlank(PageSize))
                {
                    PageSize = GlobalVars.ConfToken.UserSecurity.Profile.ActiveInterface().DefaultDropDownRows.ToString();
                }

                EntityObject entity = new EntityObject(ObjectName, GlobalVars.ConfToken);

                // The object's connection id is used both to open the connection that supplies the
                // prefix and in the log.
                ConnString = entity.Configuration.ConnStringId;

                // With a configured SQLFilter the value is placed into that filter; a blank value
                // then adds no filter at all.
                if (!Util.IsBlank(SQLFilter))
                {
                    if (!Util.IsBlank(Value))
                    {
                        // The connection is opened here to learn the provider's parameter prefix;
                        // no command is run on it in this method.
                        Dman = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings[ConnString]);

                        string filterValue = SQLFilter;
                        // The keyword is used as literal SQL text, so single quotes are doubled
                        // once here and reused by every replacement below.
                        string keyword = Value.Replace("'", "''");

                        if (filterValue.Contains("@keyword"))
                            filterValue = Util.ReplaceStr(filterValue, "@keyword", keyword);

                        string prefix = Dman.ParameterNamePrefix;

                        // filterLower is taken once, before any replacement, so each check below
                        // looks at the original filter text.
                        string filterLower = filterValue.ToLower();

                        // The parameter-style names are replaced with literal text rather than
                        // parameters. A name already inside quotes gets only the wildcards; an
                        // unquoted name gets quotes too. Example: prefix "@", Value "ab": "Name
                        // like '@filter'" and "Name like @filter" both become "Name like '%ab%'".
                        if (filterLower.Contains(prefix + "filter"))
                        {
                            if (filterLower.Contains("'" + prefix + "filter'"))
                            {
                                filterValue = Util.ReplaceStr(filterValue, prefix + "filter", "%" + keyword + "%");
                            }
                            else
                            {
                                filterValue = Util.ReplaceStr(filterValue, prefix + "filter", "'%" + keyword + "%'");
                            }
                        }
                        // startfilter puts the wildcard after the keyword: "Code like
                        // @startfilter" with "ab" becomes "Code like 'ab%'".
                        if (filterLower.Contains(prefix + "startfilter"))
                        {
                            if (filterLower.Contains("'" + prefix + "startfilter'"))
                            {
                                filterValue = Util.ReplaceStr(filterValue, prefix + "startfilter", keyword + "%");
                            }
                            else
                            {
                                filterValue = Util.ReplaceStr(filterValue, prefix + "startfilter", "'" + keyword + "%'");
                            }
                        }
                        // endfilter puts the wildcard before the keyword: "@endfilter" with "ab"
                        // becomes '%ab'.
                        if (filterLower.Contains(prefix + "endfilter"))
                        {
                            if (filterLower.Contains("'" + prefix + "endfilter'"))
                            {
                                filterValue = Util.ReplaceStr(filterValue, prefix + "endfilter", "%" + keyword);
                            }
                            else
                            {
                                filterValue = Util.ReplaceStr(filterValue, prefix + "endfilter", "'%" + keyword + "'");
                            }
                        }
                        // equal inserts the keyword without wildcards, quoted when the filter has
                        // no quotes around it.
                        if (filterLower.Contains(prefix + "equal"))
                        {
                            if (filterLower.Contains("'" + prefix + "equal'"))
                            {
                                filterValue = Util.ReplaceStr(filterValue, prefix + "equal", keyword);
                            }
                            else
                            {
                                filterValue = Util.ReplaceStr(filterValue, prefix + "equal", "'" + keyword + "'");
                            }
                        }

                        // The finished filter becomes the view's additional condition through
                        // AddWhere, starting from an empty string.
                        _AddWhere = SQLUtilities.AddWhere(_AddWhere, filterValue);
                    }
                }
                else if (!Util.IsBlank(Value) && !Util.IsBlank(DisplayField))
                {
                    // Without a SQLFilter, a display field and value give a starts-with match.
                    // Example: DisplayField "Name", Value "Jo" gives stringvalue('Name') like
                    // 'Jo%'.
                    _AddWhere = "stringvalue('" + DisplayField.Replace("'", "''") + "') like " + "'" + Value.Replace("'", "''") + "%'";
                }

                // The caller's additional filter is joined to the view filter with "^" before and
                // "=" after it; alone it is prefixed with "Id=". Example: filter F and
                // AdditionalWhere "7" give "F^7="; no filter gives "Id=7=".
                if (!Util.IsBlank(AdditionalWhere))
                {
                    if (!Util.IsBlank(_AddWhere))
                    {
                        _AddWhere = _AddWhere + "^" + AdditionalWhere + "=";
                    }
                    else
                    {
                        _AddWhere = "Id=" + AdditionalWhere + "=";
                    }
                }

                // Without a security object the view is read through the entity with CnnString and
                // the search value; with one it is read through an EntityCollection of the
                // entity's ParentName, without CnnString.
                if (!HasSecurityObject)
                {
                    return SQLUtilities.DataTableToList(entity.GetDataView(ViewName, Page, Convert.ToInt32(PageSize), _AddWhere, string.Empty, CnnString, Value), GlobalVars.ConfToken);
                }

                return SQLUtilities.DataTableToList(new EntityCollection(entity.ParentName, GlobalVars.ConfToken).GetDataView(ViewName, Page, Convert.ToInt32(PageSize), _AddWhere, string.Empty, Value), GlobalVars.ConfToken);
            }
            catch (Exception ex)
            {
                // The log records the view and the filter built so far.
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, Resources.Function_GetEditTemplate_Msg, ObjectName, string.Empty,
                    ConnString, Resources.Function_GetComboDataView_Msg,
                    GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId,
                    string.Format("View: {0}, Filter: {1}", ViewName, _AddWhere));
                throw new LocalizedException(ex, Resources.Cannot_get_data_from_combo_view_Msg, new string[2] { ObjectName, ViewName });
            }
            finally
            {
                // The prefix connection, when one was opened, is closed in both outcomes.
                if (Dman != null)
                    Dman.Close();
            }
        }
        
        /// <summary>
        /// Saves the position and size of the properties in a form
        /// </summary>
        /// <param name="Mode">Could be edit, processparams or reportparams [eo, ppc or rpc]</param>
        /// <param name="Properties">New positions and sizes of the properties</param>
        /// <returns>True when saved</returns>
        public static bool ResizeProperties(string Mode, PropertyResize[] Properties)
        {
            try
            {
                // Only designers may change layout; other users get a Message-severity
                // LocalizedException, which the catch below logs and rewraps.
                if (GlobalVars.ConfToken.UserSecurity.IsDesigner)
                {
                    DateTime StartTime = DateTime.Now;

                    // Layout is stored in the common configuration database, not in the object's
                    // own database.
                    DataManager DMan = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings[GlobalVars.CommonConfigDatabaseId]);

                    BaseCollection BA = new BaseCollection();
                    // The whole array goes to the procedure as a single table parameter.
                    BA.Add(FieldNames.Properties, SQLUtilities.ArrayToDatatable(Properties));

                    // The first element's Name serves as the object, process or report name for
                    // the reload and the log; an empty array fails here and is logged.
                    string propName = Properties[0].Name;
                    string sp = string.Empty;

                    // Mode is matched exactly, without lowercasing: "ppc" and "rpc" pick the
                    // process and report procedures, any other value the object procedure.
                    switch (Mode)
                    {
                        case "ppc":
                            sp = StoredProcedures.Sp_adm_Process_SetParamsDesign;
                            break;
                        case "rpc":
                            sp = StoredProcedures.Sp_adm_Report_SetParamsDesign;
                            break;
                        default:
                            sp = StoredProcedures.Sp_adm_SetPropertiesDesign;
                            break;
                    }

                    // ExecuteStored reports failure through its return value and LastException,
                    // which is rethrown.
                    if (DMan.ExecuteStored(sp, BA))
                    {
                        DateTime EndTime = DateTime.Now;

                        switch (Mode)
                        {
                            case "ppc":
                                ProcessManager.LogExternalAction(GlobalVars.ConfToken, StartTime, EndTime, "UI", "ResizeProperties", "DetailedInfo", string.Format("Property {0} size of Parameters for Process has been saved", propName));
                                break;
                            case "rpc":
                                ProcessManager.LogExternalAction(GlobalVars.ConfToken, StartTime, EndTime, "UI", "ResizeProperties", "DetailedInfo", string.Format("Property {0} size of Parameters for Report has been saved", propName));
                                break;
                            default:
                                // Only object layouts are reloaded into the configuration cache,
                                // so the next form built for that object uses the new sizes;
                                // process and report changes are only logged.
                                GlobalVars.ConfToken.ObjectsConfiguration.Reload(propName, ObjectSettings.eReloadType.Properties);
                                ProcessManager.LogExternalAction(GlobalVars.ConfToken, StartTime, EndTime, "UI", "ResizeProperties", "Normal", string.Format("Property {0} size has been saved", propName));
                                break;
                        }

                        return true;
                    }
                    else
                    {
                        throw DMan.LastException;
                    }
                }
                else
                {
                    throw new LocalizedException(Resources.Function_ResizeProperty_Msg, LocalizedException.SeverityTypes.Message, Resources.ADM_DesignerMode_Msg);
                }
            }
            catch (Exception ex)
            {
                // Layout failures are logged with Critical severity and the mode as context.
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Critical, Resources.Function_GetEditTemplate_Msg, string.Empty, string.Empty,
                    Resources.ADM_Application_Msg, Resources.Function_ResizeProperty_Msg,
                    GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId,
                    Mode);
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Adds a separator to add space between the previous and next property in the form
        /// </summary>
        /// <param name="Mode">Could be edit, processparams or reportparams [eo, ppc or rpc]</param>
        /// <param name="Name">Name of the object, process or report</param>
        /// <param name="PropertyName">Property name</param>
        /// <param name="Above">Wherever the separator should be added before or after the property</param>
        /// <returns>True when inserted</returns>
        public static bool InsertSeparator(string Mode, string Name, string PropertyName, int Above)
        {
            // BA collects the procedure parameters; which name field it holds depends on the mode.
            BaseCollection BA = new BaseCollection();
            DataManager Dman = null;

            try
            {
                // Only designers may insert separators; other users get a Message-severity error,
                // logged and rewrapped below.
                if (GlobalVars.ConfToken.UserSecurity.IsDesigner)
                {

                    Dman = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings[GlobalVars.CommonConfigDatabaseId]);

                    // Mode is matched exactly: "ppc" and "rpc" insert into process or report
                    // parameters, any other value into an object's properties. Above is passed
                    // through as given to place the separator before or after PropertyName.
                    switch (Mode)
                    {
                        case "ppc":
                            BA.Add(FieldNames.ProcessName, Name);
                            BA.Add(FieldNames.PropertyName, PropertyName);
                            BA.Add(FieldNames.Above, Above);

                            if (Dman.ExecuteStored(StoredProcedures.Sp_InsertSeparator_Process, BA))
                            {
                                return true;
                            }
                            else
                            {
                                throw Dman.LastException;
                            }
                        case "rpc":
                            BA.Add(FieldNames.ReportName, Name);
                            BA.Add(FieldNames.PropertyName, PropertyName);
                            BA.Add(FieldNames.Above, Above);

                            if (Dman.ExecuteStored(StoredProcedures.Sp_InsertSeparator_Report, BA))
                            {
                                return true;
                            }
                            else
                            {
                                throw Dman.LastException;
                            }
                        default:
                            BA.Add(FieldNames.ObjectName, Name);
                            BA.Add(FieldNames.PropertyName, PropertyName);
                            BA.Add(FieldNames.Above, Above);

                            if (Dman.ExecuteStored(StoredProcedures.Sp_adm_InsertSeparator, BA))
                            {
                                // For objects the property configuration is reloaded so forms show
                                // the separator at once.
                                GlobalVars.ConfToken.ObjectsConfiguration.Reload(Name, ObjectSettings.eReloadType.Properties);
                                return true;
                            }
                            else
                            {
                                throw Dman.LastException;
                            }
                    }
                }
                else
                {
                    throw new LocalizedException(Resources.Function_AddPlaceholder_Msg, LocalizedException.SeverityTypes.Message, Resources.ADM_DesignerMode_Msg);
                }
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Emergency, 
                    Resources.Function_AddSeparator_Msg, 
                    string.Empty, 
                    string.Empty,
                    Resources.ADM_Application_Msg, 
                    Resources.Function_AddSeparator_Msg,
                    GlobalVars.ConfToken.UserSecurity.UserName, 
                    GlobalVars.ConfToken.UserSecurity.UserId,
                    Mode);
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
            finally
            {
                // The connection is closed whether the insert succeeded or failed.
                if (Dman != null)
                    Dman.Close();
            }
        }

        /// <summary>
        /// Adds a placeholder to split the panels
        /// </summary>
        /// <param name="Mode">Could be edit, processparams or reportparams [eo, ppc or rpc]</param>
        /// <param name="Name">Name of the object, process or report</param>
        /// <param name="PropertyName">Property name</param>
        /// <param name="Above">Wherever the placeholder should be added before or after the property</param>
        /// <returns>True when inserted</returns>
        public static bool InsertPlaceHolder(string Mode, string Name, string PropertyName, int Above)
        {
            BaseCollection BA = new BaseCollection();
            DataManager Dman = null;

            try
            {
                // Same designer check and mode switch as InsertSeparator; only the procedures and
                // messages differ.
                if (GlobalVars.ConfToken.UserSecurity.IsDesigner)
                {
                    Dman = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings[GlobalVars.CommonConfigDatabaseId]);

                    // The mode selects the procedure and the FieldNames name field for the
                    // process, report or object; PropertyName and Above are sent in each case.
                    switch (Mode)
                    {
                        case "ppc":
                            BA.Add(FieldNames.ProcessName, Name);
                            BA.Add(FieldNames.PropertyName, PropertyName);
                            BA.Add(FieldNames.Above, Above);

                            if (Dman.ExecuteStored(StoredProcedures.Sp_adm_Process_InsertPlaceHolder, BA))
                            {
                                return true;
                            }
                            else
                            {
                                throw Dman.LastException;
                            }
                        case "rpc":
                            BA.Add(FieldNames.ReportName, Name);
                            BA.Add(FieldNames.PropertyName, PropertyName);
                            BA.Add(FieldNames.Above, Above);

                            if (Dman.ExecuteStored(StoredProcedures.Sp_adm_Report_InsertPlaceHolder, BA))
                            {
                                return true;
                            }
                            else
                            {
                                throw Dman.LastException;
                            }
                        default:
                            BA.Add(FieldNames.ObjectName, Name);
                            BA.Add(FieldNames.PropertyName, PropertyName);
                            BA.Add(FieldNames.Above, Above);

                            if (Dman.ExecuteStored(StoredProcedures.Sp_adm_InsertPlaceHolder, BA))
                            {
                                // Object placeholders reload the object's property configuration;
                                // process and report ones do not.
                                GlobalVars.ConfToken.ObjectsConfiguration.Reload(Name, ObjectSettings.eReloadType.Properties);
                                return true;
                            }
                            else
                            {
                                throw Dman.LastException;
                            }
                    }
                }
                else
                {
                    throw new LocalizedException(Resources.Function_InsertPlaceHolder_Msg, LocalizedException.SeverityTypes.Message, Resources.ADM_DesignerMode_Msg);
                }
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Emergency, 
                    Resources.Function_AddPlaceholder_Msg, 
                    string.Empty, 
                    string.Empty,
                    Resources.ADM_Application_Msg, 
                    Resources.Function_AddPlaceholder_Msg,
                    GlobalVars.ConfToken.UserSecurity.UserName, 
                    GlobalVars.ConfToken.UserSecurity.UserId,
                    Mode);
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
            finally
            {
                // Closes the connection in both outcomes.
                if (Dman != null)
                    Dman.Close();
            }
        }

        /// <summary>
        /// Gets the properties of an object that have no definition yet
        /// </summary>
        /// <param name="ObjectName">Name of the object</param>
        /// <returns>Names of the properties</returns>
        public static List<string> GetNewProperties(string ObjectName)
        {
            try
            {
                // Restricted to designers, like the other layout operations.
                if (GlobalVars.ConfToken.UserSecurity.IsDesigner)
                {
                    List<string> retValue = new List<string>();

                    // Collects, in collection order, the names of the object's properties whose
                    // HasDefinition is false; those are the names AddNewProperties can give a
                    // design row.
                    foreach (Objects.Settings.ObjectProperty prop in GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].Properties.Values)
                    {
                        if (!prop.HasDefinition)
                        {
                            retValue.Add(prop.Name);
                        }
                    }

                    return retValue;
                }
                else
                {
                    throw new LocalizedException(Resources.Function_AddNewProperties_Msg, LocalizedException.SeverityTypes.Message, Resources.ADM_DesignerMode_Msg);
                }
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Critical, Resources.Function_GetEditTemplate_Msg, ObjectName, string.Empty,
                    string.Empty, Resources.Function_GetNewProperties_Msg,
                    GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId,
                    string.Empty);
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Adds new fields added to database from database explorer at first load
        /// </summary>
        /// <param name="ObjectName">Name of the object</param>
        /// <param name="FieldName">Name of the field</param>
        /// <param name="FieldType">Type of the field</param>
        /// <param name="TableName">Table of the field, the object table when empty</param>
        /// <returns>True when added</returns>
        public static bool AddNewFields(string ObjectName, string FieldName, int FieldType, string TableName = "")
        {
            // Recorded for the log once the object's connection id is known.
            string ConnString = string.Empty;

            try
            {
                if (GlobalVars.ConfToken.UserSecurity.IsDesigner)
                {
                    EFieldTypeTemplate outValue;
                    
                    // Enum.TryParse on the number's text accepts any integer, defined or not.
                    // Example: 3 gives Varchar250, while 42 parses but reaches the default case
                    // and raises the field type error.
                    if (!Enum.TryParse(FieldType.ToString(), out outValue))
                    {
                        throw new LocalizedException(Resources.Function_AddNewFields_FieldType_Msg, LocalizedException.SeverityTypes.Error);
                    }

                    ObjectSettings Settings = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName];

                    // The column is added through the object's own connection.
                    DataManager Dman = new DataManager(Settings.ConnStringId, false);

                    ConnString = Settings.ConnStringId;

                    // A blank table name means the object's own table.
                    if (Util.IsBlank(TableName))
                        TableName = Settings.TableName;

                    FieldSettings FSet = null;

                    // Each case builds FieldSettings with the same flags; only CLR type, size,
                    // DbType and, for decimals, precision and scale change. Sizes are 50, 100, 250
                    // or 1000 for text, and -1 for the MAX text and every non-text type.
                    switch (outValue)
                    {
                        case EFieldTypeTemplate.Varchar50:
                            FSet = new FieldSettings(Dman, FieldName, Settings.Schema, false, false, true, typeof(string), false, TableName, 50, false, DbType.String);
                            break;
                        case EFieldTypeTemplate.Varchar100:
                            FSet = new FieldSettings(Dman, FieldName, Settings.Schema, false, false, true, typeof(string), false, TableName, 100, false, DbType.String);
                            break;
                        case EFieldTypeTemplate.Varchar250:
                            FSet = new FieldSettings(Dman, FieldName, Settings.Schema, false, false, true, typeof(string), false, TableName, 250, false, DbType.String);
                            break;
                        case EFieldTypeTemplate.Varchar1000:
                            FSet = new FieldSettings(Dman, FieldName, Settings.Schema, false, false, true, typeof(string), false, TableName, 1000, false, DbType.String);
                            break;
                        case EFieldTypeTemplate.VarcharMAX:
                            FSet = new FieldSettings(Dman, FieldName, Settings.Schema, false, false, true, typeof(string), false, TableName, -1, false, DbType.String);
                            break;
                        case EFieldTypeTemplate.Integer32:
                            FSet = new FieldSettings(Dman, FieldName, Settings.Schema, false, false, true, typeof(int), false, TableName, -1, false, DbType.Int32);
                            break;
                        case EFieldTypeTemplate.Decimal182:
                            // Decimal182 gives precision 18 with scale 2; Decimal184 below uses
                            // scale 4.
                            FSet = new FieldSettings(Dman, FieldName, Settings.Schema, false, false, true, typeof(decimal), false, TableName, -1, false, DbType.Decimal, 18, 2);
                            break;
                        case EFieldTypeTemplate.Decimal184:
                            FSet = new FieldSettings(Dman, FieldName, Settings.Schema, false, false, true, typeof(decimal), false, TableName, -1, false, DbType.Decimal, 18, 4);
                            break;
                        case EFieldTypeTemplate.Bit:
                            FSet = new FieldSettings(Dman, FieldName, Settings.Schema, false, false, true, typeof(bool), false, TableName, -1, false, DbType.Boolean);
                            break;
                        case EFieldTypeTemplate.DateOnly:
                            FSet = new FieldSettings(Dman, FieldName, Settings.Schema, false, false, true, typeof(DateTime), false, TableName, -1, false, DbType.Date);
                            break;
                        case EFieldTypeTemplate.DateWithTime:
                            FSet = new FieldSettings(Dman, FieldName, Settings.Schema, false, false, true, typeof(DateTime), false, TableName, -1, false, DbType.DateTime);
                            break;
                        default:
                            throw new LocalizedException(Resources.Function_AddNewFields_FieldType_Msg, LocalizedException.SeverityTypes.Error);
                    }

                    // AddColumnToTable reports failure through LastException, which is checked
                    // right after.
                    Dman.AddColumnToTable(FSet);

                    if (Dman.LastException != null)
                    {
                        throw Dman.LastException;
                    }

                    // The object configuration is reloaded so the new column exists as a property
                    // before AddNewProperties reads it.
                    GlobalVars.ConfToken.ObjectsConfiguration.Reload(ObjectName);

                    string[] propToAdd = { FieldName };

                    // The design row for the new column is created by AddNewProperties, whose
                    // result is returned.
                    return AddNewProperties(ObjectName, propToAdd);
                }
                else
                {
                    throw new LocalizedException(Resources.Function_AddNewFields_Msg, LocalizedException.SeverityTypes.Message, Resources.ADM_DesignerMode_Msg);
                }
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Critical, Resources.Function_GetEditTemplate_Msg, ObjectName, string.Empty,
                    ConnString, Resources.Function_AddNewFields_Msg,
                    GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId,
                    Resources.ADM_FieldName_Msg + FieldName);
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Adds a property that is not bound to a database field
        /// </summary>
        /// <param name="ObjectName">Name of the object</param>
        /// <param name="PropertyName">Name of the property</param>
        /// <param name="PropertyLabel">Label of the property</param>
        /// <returns>True when added</returns>
        public static bool AddNewDetachedProperty(string ObjectName, string PropertyName, string PropertyLabel)
        {
            string ConnString = string.Empty;

            try
            {
                if (GlobalVars.ConfToken.UserSecurity.IsDesigner)
                {
                    // The new property is placed after the existing design: for a collection to
                    // the right of the right-most column, for a single object below the lowest
                    // property.
                    int PosX = 0;
                    int PosY = 0;

                    if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                    {
                        foreach (Objects.Settings.ObjectProperty prop in GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].Properties.Values)
                        {
                            // PosX becomes one past a larger PositionX. Example: defined
                            // properties at X 0, 2 and 1 give PosX 3.
                            if (prop.HasDefinition)
                                if (prop.PositionX > PosX)
                                    PosX = prop.PositionX + 1;
                        }
                    }
                    else
                    {
                        foreach (Objects.Settings.ObjectProperty prop in GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].Properties.Values)
                        {
                            // PosY is the largest bottom edge. Example: Y 0 with height 2 and Y 3
                            // with height 1 give PosY 4.
                            if (prop.HasDefinition)
                                if (prop.PositionY + prop.Height > PosY)
                                    PosY = prop.PositionY + prop.Height;
                        }
                    }

                    // Recorded for the log.
                    ConnString = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].ConnStringId;

                    // A detached property is a row inserted through an entity on
                    // "ad_object_properties", the same store AddNewProperties writes to.
                    EntityObject Ent = new EntityObject("ad_object_properties", GlobalVars.ConfToken);

                    Ent["ObjectName"] = ObjectName;
                    Ent["PropertyName"] = PropertyName;
                    Ent["PropLabel"] = PropertyLabel;
                    // IsDetached marks a property with no database column; it starts as an input
                    // of GridSpan 4 and RowSpan 1, with the object's Offline setting.
                    Ent["IsDetached"] = true;
                    Ent["ControlType"] = "input";
                    Ent["GridSpan"] = 4;
                    Ent["RowSpan"] = 1;
                    Ent["Offline"] = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].Offline;

                    if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                    {
                        Ent["PositionX"] = PosX;
                        Ent["PositionY"] = 0;
                        PosX = PosX + 1;
                    }
                    else
                    {
                        Ent["PositionX"] = 0;
                        Ent["PositionY"] = PosY;
                        PosY = PosY + Convert.ToInt32(Ent["RowSpan"]);
                    }

                    // Insert is called with true; a failure carries the entity's LastException and
                    // the property name in upper case.
                    if (!Ent.Insert(true))
                        throw new LocalizedException(Ent.LastException, Resources.Function_DetachPropInsert_Msg, new string[1] { PropertyName.ToUpper() });

                    // Reloading makes the new property appear in the object's configuration.
                    GlobalVars.ConfToken.ObjectsConfiguration.Reload(ObjectName, ObjectSettings.eReloadType.Properties);
                    return true;
                }
                else
                {
                    throw new LocalizedException(Resources.Function_AddNewFields_Msg, LocalizedException.SeverityTypes.Message, Resources.ADM_DesignerMode_Msg);
                }
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Critical, Resources.Function_GetEditTemplate_Msg, ObjectName, string.Empty,
                    ConnString, Resources.Function_AddNewDetachedProperty_Msg,
                    GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId,
                    Resources.Property_name_Msg + PropertyName);
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }
        
        /// <summary>
        /// Adds new objects properties added to database from database explorer at first load
        /// </summary>
        /// <param name="ObjectName">Name of the object</param>
        /// <param name="Properties">Names of the properties</param>
        /// <returns>True when added</returns>
        public static bool AddNewProperties(string ObjectName, string[] Properties)
        {
            try
            {
                if (GlobalVars.ConfToken.UserSecurity.IsDesigner)
                {
                    // Same placement rule as AddNewDetachedProperty, computed once before the loop
                    // and then advanced per inserted property.
                    int PosX = 0;
                    int PosY = 0;

                    if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                    {
                        foreach (Objects.Settings.ObjectProperty prop in GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].Properties.Values)
                        {
                            if (prop.HasDefinition)
                                if (prop.PositionX > PosX)
                                    PosX = prop.PositionX + 1;
                        }
                    }
                    else
                    {
                        foreach (Objects.Settings.ObjectProperty prop in GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].Properties.Values)
                        {
                            if (prop.HasDefinition)
                                if (prop.PositionY + prop.Height > PosY)
                                    PosY = prop.PositionY + prop.Height;
                        }
                    }

                    // This connection to the configuration database is used only to copy design
                    // settings from a collection's default child.
                    DataManager Dman = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings[GlobalVars.CommonConfigDatabaseId]);

                    foreach (string newProp in Properties)
                    {
                        // System fields Id, AttachmentId, CreationDate and CreationUserId are
                        // skipped here; the comparison ignores case.
                        if ((newProp.ToLower() != FieldNames.Id.ToLower() && newProp.ToLower() != FieldNames.AttachmentId.ToLower()) && (newProp.ToLower() != FieldNames.CreationDate.ToLower() && newProp.ToLower() != FieldNames.CreationUserId.ToLower()))
                        {
                            // Save is true only for a name equal to the array's last entry and is
                            // passed to Insert; if that last name is a skipped system field, no
                            // insert in the loop receives true.
                            bool Save = false;

                            if (newProp == Properties[Properties.Length - 1])
                                Save = true;

                            EntityObject Ent = new EntityObject("ad_object_properties", GlobalVars.ConfToken);

                            // The property must already be in the object's configuration, which is
                            // why AddNewFields reloads before calling here; its control type, lock
                            // and required state seed the new row.
                            Objects.Settings.ObjectProperty OProp = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].Properties[newProp];

                            Ent["ObjectName"] = ObjectName;
                            Ent["PropertyName"] = newProp;
                            // The label starts as the property name.
                            Ent["PropLabel"] = newProp;
                            Ent["ControlType"] = OProp.ControlType;
                            Ent["Locked"] = OProp.Locked;
                            Ent["RequiredProp"] = OProp.IsRequired;
                            Ent["GridSpan"] = 4;
                            Ent["RowSpan"] = 1;
                            Ent["Offline"] = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].Offline;

                            if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                            {
                                // For a collection the default child's design row is copied first;
                                // the copy leaves positions, GridSpan, Width, Height and the names
                                // alone, and PositionX and PositionY are set right after it.
                                AddCustomPropertyLabels(Dman, Ent, ObjectName, newProp);

                                Ent["PositionX"] = PosX;
                                Ent["PositionY"] = 0;
                                PosX = PosX + 1;
                            }
                            else
                            {
                                // A single object gets the next free row in column 0; PosY then
                                // moves down by the RowSpan held at this point.
                                Ent["PositionX"] = 0;
                                Ent["PositionY"] = PosY;
                                PosY = PosY + Convert.ToInt32(Ent["RowSpan"]);

                                // Text areas span the full 12-column width and three rows.
                                if (OProp.ControlType == "textarea")
                                {
                                    Ent["GridSpan"] = 12;
                                    Ent["RowSpan"] = 3;
                                }
                            }

                            // The first failing insert stops the loop and raises an error naming
                            // that property.
                            if (!Ent.Insert(Save))
                                throw new LocalizedException(Ent.LastException, Resources.Function_DetachPropInsert_Msg, new string[1] { newProp.ToUpper() });
                        }
                    }

                    // The configuration is reloaded once, after all inserts.
                    GlobalVars.ConfToken.ObjectsConfiguration.Reload(ObjectName, ObjectSettings.eReloadType.Properties);
                }
                else
                {
                    throw new LocalizedException(Resources.Function_AddNewFields_Msg, LocalizedException.SeverityTypes.Message, Resources.ADM_DesignerMode_Msg);
                }

                return true;
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Critical, Resources.Function_GetEditTemplate_Msg, ObjectName, string.Empty,
                    GlobalVars.CommonConfigDatabaseId, Resources.Function_AddNewProperties_Msg,
                    GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId,
                    string.Empty);
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Copies the definition of the property in the default child object to the new property of a collection
        /// </summary>
        /// <param name="Dman">Data manager of the configuration database</param>
        /// <param name="Ent">New property definition</param>
        /// <param name="DedicatedObject">Name of the collection</param>
        /// <param name="PropertyName">Name of the property</param>
        private static void AddCustomPropertyLabels(DataManager Dman, EntityObject Ent, string DedicatedObject, string PropertyName)
        {
            // The collection's DefaultChild is the object whose property design is copied.
            string DefaultChild = GlobalVars.ConfToken.ObjectsConfiguration[DedicatedObject].DefaultChild;

            // Nothing is copied when the default child has no design for that property.
            if ((GlobalVars.ConfToken.ObjectsConfiguration[DefaultChild].Properties[PropertyName].HasDefinition))
            {
                // Parameters are built as SqlClient SqlParameter values of NVarChar(100).
                List<DbParameter> Parameters = new List<DbParameter>
                {
                    new SqlParameter(FieldNames.ObjectName, SqlDbType.NVarChar, 100){ Value = DefaultChild },
                    new SqlParameter(FieldNames.PropertyName, SqlDbType.NVarChar, 100){ Value = PropertyName },
                };

                // Query_GetObjectPropertiesPos is run with the child's name and the property name;
                // only the first returned row is used.
                DataTable dt = Dman.DataTable(SQLQueries.Query_GetObjectPropertiesPos, Parameters);

                if (dt.Rows.Count > 0)
                {
                    DataRow dr = dt.Rows[0];

                    // Every column other than the layout and identity columns listed below is
                    // copied onto Ent under its column name, overwriting a value the caller
                    // already set under that name. The continue statements apply to the foreach.
                    foreach (DataColumn dc in dt.Columns)
                    {
                        switch (dc.ColumnName.ToLower())
                        {
                            case "positionx":
                                continue;

                            case "positiony":
                                continue;

                            case "gridspan":
                                continue;

                            case "width":
                                continue;

                            case "height":
                                continue;

                            case "objectname":
                                continue;

                            case "propertyname":
                                continue;

                            default:
                                Ent[dc.ColumnName] = dr[dc.ColumnName];
                                continue;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Checks the dependencies of every property that causes a refresh of the form
        /// </summary>
        /// <param name="ObjectName">Name of the object</param>
        /// <param name="ProcessName">Name of the process</param>
        /// <param name="ReportName">Name of the report</param>
        /// <param name="IsNew">Whether the object is new</param>
        /// <param name="IsView">Whether the form is in view mode</param>
        /// <param name="Properties">Current values of the form</param>
        /// <returns>Actions to apply to the form</returns>
        private static List<FormAction> ProcessDependencies(string ObjectName, string ProcessName, string ReportName, bool IsNew, bool IsView, KeyValuePairs[] Properties)
        {
            // Stays null, and the empty action list is returned, when no process, report or object
            // name is given.
            Objects.Settings.ObjectPropertyCollection Collection = null;

            List<FormAction> Actions = new List<FormAction>();

            // Configuration source order: process, then report, then object.
            if (!Util.IsBlank(ProcessName))
            {
                try
                {
                    ProcessConfig _Pconfig = new ProcessConfig(ProcessName);
                    Collection = _Pconfig.Params;
                }
                catch (Exception ex)
                {
                    throw new LocalizedException(ex, Resources.Function_GetProcessParamsTemplate_Msg, new string[1] { ProcessName });
                }
            }
            else if (!Util.IsBlank(ReportName))
            {
                try
                {
                    ReportSettings _Rconfig = new ReportSettings(ReportName);
                    Collection = _Rconfig.Params;
                }
                catch (Exception ex)
                {
                    throw new LocalizedException(ex, Resources.Function_GetReportParamsTemplate_Msg, new string[1] { ReportName });
                }
            }
            else if (!Util.IsBlank(ObjectName))
            {
                Collection = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].Properties;
            }

            if (Collection == null)
                return Actions;

            // Form values are converted to their configured types so placeholder substitution and
            // comparisons see typed values.
            BaseCollection FormValuesCollection = Util.KeyValuePairsToCollection(Properties);

            //Parse properties value into the correct format
            FormValuesCollection = ParsevaluesToCorrectType(Collection, ref FormValuesCollection);

            // Each property marked CauseRefresh yields one action per dependency when the form
            // holds a value for it; that value, as text, is the trigger CheckProperty compares
            // against, and DBNull compares as "".
            foreach (Objects.Settings.ObjectProperty prop in Collection.Values)
            {
                if (prop.CauseRefresh)
                {
                    foreach (Objects.Settings.ObjectDependantProperty dependency in prop.DependingProperties)
                    {
                        if (FormValuesCollection.ContainsKey(prop.Name))
                        {
                            FormAction action = CheckProperty(dependency, Collection[dependency.DependantPropertyName], FormValuesCollection, FormValuesCollection[prop.Name].ToString(), IsView, IsNew);
                            // Actions are appended without merging, so two dependencies targeting
                            // the same property give two actions.
                            Actions.Add(action);
                        }
                    }
                }
            }

            return Actions;
        }

        /// <summary>
        /// Checks the dependencies of every property that causes a refresh of the form
        /// </summary>
        /// <param name="ObjectName">Name of the object</param>
        /// <param name="ProcessName">Name of the process</param>
        /// <param name="ReportName">Name of the report</param>
        /// <param name="IsNew">Whether the object is new</param>
        /// <param name="IsView">Whether the form is in view mode</param>
        /// <param name="Properties">Current values of the form</param>
        /// <returns>Actions to apply to the form</returns>
        public static List<FormAction> ProcessAllDependencies(string ObjectName, string ProcessName, string ReportName, bool IsNew, bool IsView, KeyValuePairs[] Properties)
        {
            try
            {
                // Wraps the private overload so failures are logged with the object name before
                // being rethrown.
                return ProcessDependencies(ObjectName, ProcessName, ReportName, IsNew, IsView, Properties);
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Critical, Resources.Function_GetEditTemplate_Msg, ObjectName, string.Empty,
                    Resources.ADM_Application_Msg, Resources.Function_ProcessAllDependencies_Msg,
                    GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId,
                    string.Empty);
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Checks the dependencies of every row of a list
        /// </summary>
        /// <param name="ObjectRowDependency">Rows to check</param>
        /// <returns>Actions to apply, by row id</returns>
        public static BaseCollection ProcessAllListDependencies(List<ObjectRowDependencyHelper> ObjectRowDependency)
        {
            // Results are keyed by RowId, so each grid row's actions can be matched back to it.
            BaseCollection retVal = new BaseCollection();

            foreach (ObjectRowDependencyHelper Dependency in ObjectRowDependency)
            {
                // Rows without values are skipped; the others are checked outside view mode with
                // their own IsNew. Errors are not caught here.
                if(!Util.IsNull(Dependency.Properties))
                    retVal.Add(Dependency.RowId, ProcessDependencies(Dependency.ObjectName, string.Empty, string.Empty, Dependency.IsNew, false, Dependency.Properties));
            }

            return retVal;
        }

        /// <summary>
        /// Row of a list whose dependencies must be checked
        /// </summary>
        public class ObjectRowDependencyHelper
        {
            /// <summary>
            /// Key under which ProcessAllListDependencies returns this row's actions.
            /// </summary>
            public string RowId { get; set; }
            public string ObjectName { get; set; }
            public bool IsNew { get; set; }
            /// <summary>
            /// Current values of the row; null makes the row skipped.
            /// </summary>
            public KeyValuePairs[] Properties { get; set; }
        }

        /// <summary>
        /// Executes a process linked to a single property in the current form
        /// </summary>
        /// <param name="ObjectName">Object name context</param>
        /// <param name="ProcessName">Name of the process</param>
        /// <param name="ReportName">Name of the report</param>
        /// <param name="PropertyName">Name of the property that has mode changed (SELECT, POPUP, or BUTTON)</param>
        /// <param name="Properties">Current values of the form</param>
        /// <param name="only_value_and_required">Only checks the value and the required state of the dependencies</param>
        /// <returns>Actions to apply to the form</returns>
        public static List<FormAction> ProcessDependencies(string ObjectName, string ProcessName, string ReportName, string PropertyName, KeyValuePairs[] Properties, bool only_value_and_required = false)
        {
            // Handles a change of one property: runs its on-change process if configured,
            // evaluates its configured dependencies, and merges both into one action per dependant
            // property.
            try
            {
                Translator Tra = new Translator();

                List<FormAction> FormActions = new List<FormAction>();
                Objects.Settings.ObjectPropertyCollection Collection = null;

                // Configuration source order: process, then report, then object. PropertyName must
                // exist in the chosen collection.
                if (!Util.IsBlank(ProcessName))
                {
                    try
                    {
                        ProcessConfig _Pconfig = new ProcessConfig(ProcessName);
                        Collection = _Pconfig.Params;
                    }
                    catch (Exception ex)
                    {
                        throw new LocalizedException(ex, Resources.Function_GetProcessParamsTemplate_Msg, new string[1] { ProcessName });
                    }
                }
                else if (!Util.IsBlank(ReportName))
                {
                    try
                    {
                        ReportSettings _Rconfig = new ReportSettings(ReportName);
                        Collection = _Rconfig.Params;
                    }
                    catch (Exception ex)
                    {
                        throw new LocalizedException(ex, Resources.Function_GetReportParamsTemplate_Msg, new string[1] { ReportName });
                    }
                }
                else if (!Util.IsBlank(ObjectName))
                {
                    Collection = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].Properties;
                }

                // An on-change process, when configured, runs first; its actions are merged with
                // the configured dependencies below.
                if (!Util.IsBlank(Collection[PropertyName].OnChangeProcessName))
                {
                    BaseCollection FormValues = new BaseCollection();

                    foreach (KeyValuePairs prop in Properties)
                    {
                        // Only values the client may edit and see are sent to the process: not
                        // ClientReadOnly, CanEdit and CanView. Each key must exist in the
                        // configuration.
                        if (!Collection[prop.Key].ClientReadOnly && Collection[prop.Key].CanEdit && Collection[prop.Key].CanView)
                        {
                            // Values are converted by configured type: blank to DBNull, Guid
                            // through Guid.Parse, TimeSpan after a TryParse check, date-times
                            // after removing "--@time,", anything else with Convert.ChangeType in
                            // the invariant culture. Example: "12" for System.Int32 becomes 12.
                            if (Util.IsBlank(prop.Value))
                            {
                                FormValues.Add(prop.Key, DBNull.Value);
                            }
                            else if (Collection[prop.Key].DataType.ToString().ToLower() == "system.guid")
                            {
                                FormValues.Add(prop.Key, Guid.Parse(prop.Value.ToString()));
                            }
                            else if (Collection[prop.Key].DataType.ToString().ToLower() == "system.timespan")
                            {
                                TimeSpan whatever;

                                if (!TimeSpan.TryParse(prop.Value.ToString(), out whatever))
                                    throw new LocalizedException(Resources.Function_ParseSQLValue_TimeError_Msg, LocalizedException.SeverityTypes.Error);

                                FormValues.Add(prop.Key, TimeSpan.Parse(prop.Value.ToString(), System.Globalization.CultureInfo.InvariantCulture));
                            }
                            else if (Collection[prop.Key].DataType.ToString().ToLower().Contains("datetime"))
                            {
                                // The "--@time," text is stripped before Convert.ToDateTime, which
                                // parses with the current culture.
                                DateTime value = Convert.ToDateTime(prop.Value.ToString().Replace("--@time,", string.Empty));
                                
                                FormValues.Add(prop.Key, Convert.ChangeType(value, Type.GetType(Collection[prop.Key].DataType), System.Globalization.CultureInfo.InvariantCulture));
                            }
                            else
                            {
                                FormValues.Add(prop.Key, Convert.ChangeType(prop.Value, Type.GetType(Collection[prop.Key].DataType), System.Globalization.CultureInfo.InvariantCulture));
                            }
                        }
                    }
                    
                    // The sender carries names but no entity, so the internal ProcessDependencies
                    // picks the form configuration by process, report or object name.
                    FormActions = Edit.ProcessDependencies(Collection[PropertyName].OnChangeProcessName, new FormSender()
                    { 
                        ObjectName = ObjectName,
                        ProcessName = ProcessName,
                        ReportName = ReportName,
                        PropertyName = PropertyName,
                        FormValues = FormValues
                    });

                    // New SQL from the process is encrypted before it leaves the server, matching
                    // the encrypted sentence GetComboData decrypts.
                    Encryption Enc = new Encryption();

                    foreach (FormAction action in FormActions)
                    {
                        if (action.changeSQL && !Util.IsBlank(action.newSQL))
                        {
                            action.newSQL = Enc.Encrypt(action.newSQL);
                        }
                    }
                }

                // The configured dependencies of the changed property.
                ArrayList Dependencies = Collection[PropertyName].DependingProperties;

                // Values for CheckProperty are converted separately from the process values,
                // through ParsevaluesToCorrectType, and include values the process did not
                // receive.
                BaseCollection CollFormValues = Util.KeyValuePairsToCollection(Properties);

                //Parse properties value into the correct format
                CollFormValues = Edit.ParsevaluesToCorrectType(Collection, ref CollFormValues);

                foreach (Objects.Settings.ObjectDependantProperty property in Dependencies)
                {
                    // Dependencies are evaluated outside view mode and as new, so value
                    // dependencies run here; the trigger is the changed property's value as text,
                    // which must be present in Properties.
                    FormAction action = CheckProperty(property, Collection[property.DependantPropertyName], CollFormValues, CollFormValues[PropertyName].ToString(), false, true, only_value_and_required);
                                    
                    // When the process already returned an action for the same property, the
                    // dependency's changes are copied onto it flag by flag, so the dependency wins
                    // where both set something and the process's other changes stay. Example:
                    // process sets Status value, dependency hides Status: one action with both.
                    FormAction fa = FormActions.Find(x => x.PropertyName == action.PropertyName);

                    if (fa == null)
                    {
                        FormActions.Add(action);
                    }
                    else
                    {
                        if (action.changeClass)
                        {
                            fa.changeClass = true;
                            fa.newClass = action.newClass;
                        }

                        if (action.changeEnabled)
                        {
                            fa.changeEnabled = true;
                            fa.newEnabled = action.newEnabled;
                        }

                        if (action.changeValue)
                        {
                            fa.changeValue = true;
                            fa.newValue = action.newValue;
                        }

                        if (action.changeVisibility)
                        {
                            fa.changeVisibility = true;
                            fa.newVisibility = action.newVisibility;
                        }

                        if (action.changeLabel)
                        {
                            fa.changeLabel = true;
                            // Labels are translated when merged.
                            fa.newLabel = Tra.Translate(action.newLabel);
                        }

                        if (action.changeSQL)
                        {
                            fa.changeSQL = true;
                            fa.newSQL = action.newSQL;
                            fa.newSqlItems = action.newSqlItems;
                        }

                        if (action.changeCustomProperty)
                        {
                            fa.changeCustomProperty = true;
                            fa.newCustomProperty = action.newCustomProperty;
                            fa.newSqlItems = action.newSqlItems;
                        }
                    }
                }

                return FormActions;
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Critical, Resources.Function_GetEditTemplate_Msg, ObjectName, string.Empty,
                    Resources.ADM_Application_Msg, Resources.Function_ProcessDependencies_Msg,
                    GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId,
                    string.Format(Resources.Property_name_Msg, PropertyName));
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Checks the dependencies of a filter property of a search
        /// </summary>
        /// <param name="SearchId">Id of the search</param>
        /// <param name="ObjectName">Name of the object</param>
        /// <param name="PropertyObjectName">Object of the changed filter property</param>
        /// <param name="PropertyName">Name of the changed filter property</param>
        /// <param name="Properties">Current values of the filter</param>
        /// <returns>Actions to apply to the filter</returns>
        public static List<FilterAction> ProcessFilterDependencies(string SearchId, string ObjectName, string PropertyObjectName, string PropertyName, KeyValuePairs[] Properties)
        {
            try
            {
                List<FilterAction> FilterActions = new List<FilterAction>();

                // Filters of a collection are stored on its DefaultChild.
                string vObjectName = ObjectName;

                if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                {
                    vObjectName = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].DefaultChild;
                }

                ObjectPropertyCollection ObjectPropertyCollection = new ObjectPropertyCollection();
                // A blank object name yields no filters and therefore no actions.
                SearchSettingsCollection FiltersCollection = (!Util.IsBlank(vObjectName)) ? List.LoadFilters(vObjectName) : new SearchSettingsCollection();

                SearchPropertyCollection FilterProperties = new SearchPropertyCollection();

                // The first search with the given id supplies the filter properties; with no match
                // the set stays empty.
                foreach (SearchSettings filter in FiltersCollection.Values)
                {
                    if (filter.SearchId == SearchId)
                    {
                        FilterProperties = filter.Properties;
                        break;
                    }
                }

                List<ObjectDependantFilterProperty> Collection = new List<ObjectDependantFilterProperty>();

                // The configuration of every filter property is gathered for parsing, and the
                // dependencies of the changed property are taken from the entry matching both
                // object and property name.
                foreach (SearchProperty Prop in FilterProperties.Values)
                {
                    ObjectPropertyCollection.Add(Prop.Config);

                    if (Prop.ObjectName == PropertyObjectName && Prop.PropertyName == PropertyName)
                    {
                        Collection = Prop.DependingFilterProperties;
                    }
                }
                foreach (ObjectDependantFilterProperty Prop in Collection)
                {
                    // Filter values are keyed through KeyValuePairsToUniqueKeyCollection before
                    // being parsed into the SQL.
                    FilterAction action = CheckFilterProperty(Prop, FilterProperties, ObjectPropertyCollection, Util.KeyValuePairsToUniqueKeyCollection(Properties));

                    // Actions are merged by object and property name; only SQL changes are copied
                    // onto an existing one.
                    FilterAction fa = FilterActions.Find(x => x.PropertyName == action.PropertyName && x.ObjectName == action.ObjectName);

                    if (fa == null)
                    {
                        FilterActions.Add(action);
                    }
                    else
                    {
                        if (action.changeSQL)
                        {
                            fa.changeSQL = true;
                            fa.newSQL = action.newSQL;
                            fa.newSqlItems = action.newSqlItems;
                        }
                    }
                }

                return FilterActions;
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Critical, Resources.Function_GetEditTemplate_Msg, ObjectName, string.Empty,
                    Resources.ADM_Application_Msg, Resources.Function_ProcessFilterDependencies_Msg,
                    GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId,
                    string.Format(Resources.Property_name_Msg, PropertyName));
                LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error);
                return null;
            }
        }

        /// <summary>
        /// Runs the validator of a property
        /// </summary>
        /// <param name="ObjectName">Name of the object</param>
        /// <param name="ProcessName">Name of the process</param>
        /// <param name="ReportName">Name of the report</param>
        /// <param name="PropertyName">Name of the property</param>
        /// <param name="Properties">Current values of the form</param>
        /// <returns>False when the validator returns zero or false</returns>
        public static bool ValidateProperty(string ObjectName, string ProcessName, string ReportName, string PropertyName, KeyValuePairs[] Properties)
        {
            try
            {
                ObjectProperty Validation = null;
                Encryption Enc = new Encryption();

                Objects.Settings.ObjectPropertyCollection Collection = null;

                if (!Util.IsBlank(ProcessName))
                {
                    try
                    {
                        ProcessConfig _Pconfig = new ProcessConfig(ProcessName);
                        Collection = _Pconfig.Params;
                    }
                    catch (Exception ex)
                    {
                        throw new LocalizedException(ex, Resources.Function_GetProcessParamsTemplate_Msg, new string[1] { ProcessName });
                    }
                }
                else if (!Util.IsBlank(ReportName))
                {
                    try
                    {
                        ReportSettings _Rconfig = new ReportSettings(ReportName);
                        Collection = _Rconfig.Params;
                    }
                    catch (Exception ex)
                    {
                        throw new LocalizedException(ex, Resources.Function_GetReportParamsTemplate_Msg, new string[1] { ReportName });
                    }
                }
                else if (!Util.IsBlank(ObjectName))
                {
                    Collection = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].Properties;
                }

                // The property must exist in the chosen configuration; its validator SQL is stored
                // encrypted and decrypted below.
                Validation = Collection[PropertyName];

                // The validator runs on the property's own connection id.
                DataManager Dman = new DataManager(Validation.ConnStringId, false);

                string sqlValidator = Enc.DeCrypt(Validation.SQLValidator);

                BaseCollection FormValuesCollection = Util.KeyValuePairsToCollection(Properties);

                //Parse properties value into the correct format
                FormValuesCollection = Edit.ParsevaluesToCorrectType(Collection, ref FormValuesCollection);

                // AddDefaultValues fills placeholders from the typed form values and runs the
                // validator.
                var val = AddDefaultValues(sqlValidator, FormValuesCollection, Dman, Collection);

                // A blank result passes. Otherwise a type name containing "int" fails on 0,
                // "decimal" on 0 and "bool" on false; any other type passes. Example: 1 passes, 0
                // fails, "no" as text passes.
                if (!Util.IsBlank(val))
                {
                    if (val.GetType().ToString().ToLower().Contains("int"))
                    {
                        if ((int)val == 0)
                        {
                            return false;
                        }
                    }
                    else if (val.GetType().ToString().ToLower().Contains("decimal"))
                    {
                        if ((decimal)val == 0M)
                        {
                            return false;
                        }
                    }
                    else if (val.GetType().ToString().ToLower().Contains("bool"))
                    {
                        if (!(bool)val)
                        {
                            return false;
                        }
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Critical, Resources.Function_GetEditTemplate_Msg, ObjectName, string.Empty,
                    Resources.ADM_Application_Msg, Resources.Function_ValidateProperty_Msg,
                    GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId,
                    string.Format(Resources.Property_name_Msg, PropertyName));
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Converts the values of the form to the data type of their properties
        /// </summary>
        /// <param name="Collection">Configuration of the properties</param>
        /// <param name="FormValuesCollection">Values of the form</param>
        /// <returns>Values of the form with the correct type</returns>
        private static BaseCollection ParsevaluesToCorrectType(Objects.Settings.ObjectPropertyCollection Collection, ref BaseCollection FormValuesCollection)
        {
            // Iterates by index so values can be replaced while walking the keys; keys without
            // configuration keep their values unchanged.
            for (int i = 0; i <= FormValuesCollection.Count - 1; i++)
            {
                try
                {
                    // ParseSQLValue converts the value to the configured data type, named in
                    // lowercase, for example "system.int32".
                    if (Collection.Contains(FormValuesCollection.Keys.ElementAt(i)))
                        FormValuesCollection[FormValuesCollection.Keys.ElementAt(i)] = SQLUtilities.ParseSQLValue(FormValuesCollection[FormValuesCollection.Keys.ElementAt(i)],
                                                                                                    Collection[FormValuesCollection.Keys.ElementAt(i)].DataType.ToString().ToLower());
                }
                catch (Exception)
                {
                    // A conversion failure is reported with the key's name.
                    throw new LocalizedException(Resources.Function_LoadCollectionOnProperties_ElementTypeNotValid_Msg, new string[1] { FormValuesCollection.Keys.ElementAt(i) });
                }
            }

            // The same collection, changed in place, is both returned and passed back through ref.
            return FormValuesCollection;
        }

        /// <summary>
        /// Gets the changes that a dependency applies to its dependant property
        /// </summary>
        /// <param name="Dependency">Dependency configuration</param>
        /// <param name="PropertyConfig">Configuration of the dependant property</param>
        /// <param name="formValuesColection">Values of the form</param>
        /// <param name="Value">Value of the property that changed</param>
        /// <param name="IsView">Whether the form is in view mode</param>
        /// <param name="IsNew">Whether the object is new</param>
        /// <param name="only_value_and_required">Only checks the value and the required state</param>
        /// <returns>Action to apply to the form</returns>
        private static FormAction CheckProperty(ObjectDependantProperty Dependency, ObjectProperty PropertyConfig, BaseCollection formValuesColection, string Value, bool IsView = false, bool IsNew = true, bool only_value_and_required = false)
        {
            // One action describes every change a dependency makes to its dependant property.
            // Sections run in a fixed order: custom property, enabled, visibility, required, combo
            // SQL, value, class, label; the combo SQL reads the custom property chosen first.
            // only_value_and_required keeps just required and value; IsView skips enabled,
            // required and combo SQL.
            FormAction Action = new FormAction() { PropertyName = Dependency.DependantPropertyName, TriggerPropertyName = Dependency.PropertyName };

            // The connection id may hold placeholders, filled from the form values.
            string ConnStringA = Dependency.ConnStringId;

            if (ConnStringA.Contains("{"))
            {
                ConnStringA = DependencieParser(ConnStringA, formValuesColection);
            }

            // One connection serves all of this dependency's SQL checks; only the custom
            // property's list uses its own.
            DataManager Dman = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings[ConnStringA]);

            // Translates the label returned by SQLLabel.
            Translator Tra = new Translator();

            //The custom property is skipped when only the value and the required state are checked
            if (!only_value_and_required)
            {
                //Some properties have defined a SQL sentence that returns a custom property to be applied to the dependency
                if (!Util.IsBlank(Dependency.SQLCustomProperty) || (!Util.IsBlank(Dependency.PropertyValue) && !Util.IsBlank(Dependency.CusPropName)))
                {
                    //Action PropertyChange, to change property setting, because there are dependency settings
                    Action.changeCustomProperty = true;
                    // SQLString holds the custom property's list sentence, set only when that
                    // property is a dropdown or modal.
                    string SQLString = string.Empty;

                    if (!Util.IsBlank(Dependency.SQLCustomProperty))
                    {
                        // The custom property SQL has placeholders filled from form values; a
                        // non-empty result is the serialized property.
                        string _SQLCustomPropertyA = DependencieParser(Dependency.SQLCustomProperty, formValuesColection);
                        string customProperty = Dman.GetValue(_SQLCustomPropertyA)?.ToString();

                        //check it was an error.
                        if (!Util.IsBlank(Dman.LastException))
                        {
                            // SQL errors are recorded on the action for administrators, and
                            // evaluation continues with the empty result.
                            SaveDependencyError(_SQLCustomPropertyA, Dman.LastException.Message, DependencyType.Custom, ref Action);
                        }

                        // An empty result falls back to the configured property, so the form
                        // returns to its normal settings when the condition no longer holds.
                        if (!string.IsNullOrEmpty(customProperty))
                        {
                            //When SQL value returns a value, the new custom property is set
                            Action.newCustomProperty = new Objects.Settings.ObjectProperty(customProperty);
                        }
                        else
                        {
                            // otherwise the original is set
                            Action.newCustomProperty = PropertyConfig;
                        }
                    }
                    else if (!Util.IsBlank(Dependency.PropertyValue) && !Util.IsBlank(Dependency.CusPropName))
                    {
                        // The trigger value is compared with each '|'-separated entry, ignoring
                        // case; a match applies the named custom property, no match restores the
                        // configured one.
                        string[] comboValues = Dependency.PropertyValue.Split('|');
                        bool valueFound = false;

                        foreach (string cValue in comboValues)
                        {
                            if (cValue.ToLower() == Value.ToLower())
                            {
                                valueFound = true;
                                Action.newCustomProperty = new Objects.Settings.ObjectProperty(Dependency.CusPropName);
                                break;
                            }
                        }

                        if (!valueFound)
                        {
                            Action.newCustomProperty = PropertyConfig;
                        }
                    }

                    //If the new custom property is a combo, selects the new SQL sentence to run
                    if (Action.newCustomProperty.ControlType == "dropdown" || Action.newCustomProperty.ControlType == "modal")
                    {
                        // A dropdown or modal custom property gets its list now, from its own
                        // connection id, with the edit sentence preferred when set; errors here
                        // are not recorded.
                        DataManager CustomDman = new DataManager(Action.newCustomProperty.ConnStringId, false);

                        SQLString = Action.newCustomProperty._SQlSentence;

                        if (!Util.IsBlank(Action.newCustomProperty._SQLEditSentence))
                            SQLString = Action.newCustomProperty._SQLEditSentence;

                        DataTable Res = CustomDman.DataTable(SQLString);

                        if (Res != null && Res.Rows.Count > 0)
                        {
                            Action.newSqlItems = SQLUtilities.DataTableToList(Res, GlobalVars.ConfToken);
                        }
                    }
                }
            }

            // Enabled state is not evaluated in view mode or when only value and required are
            // wanted.
            if (!only_value_and_required && !IsView)
            {
                //It checks if the readonly should be changed
                if (!Util.IsBlank(Dependency.SQLEnabled) || !Util.IsBlank(Dependency.EnabledValues) || !Util.IsBlank(Dependency.DisabledValues))
                {
                    //Action PropertyChange, to change property setting, because there are dependency settings
                    Action.changeEnabled = true;

                    // Precedence: SQLEnabled first, then EnabledValues, then DisabledValues. The
                    // SQL result enables only for "1" or "true" in any case; blank or any other
                    // result disables. Example: 0 gives newEnabled false.
                    if (!Util.IsBlank(Dependency.SQLEnabled))
                    {
                        //Specific sentence specified to check if the dependent property should be readonly or editable
                        string sqlEnabled = DependencieParser(Dependency.SQLEnabled, formValuesColection);

                        object newVal = Dman.GetValue(sqlEnabled);
                        //check it was an error.
                        if (!Util.IsBlank(Dman.LastException))
                        {
                            SaveDependencyError(sqlEnabled, Dman.LastException.Message, DependencyType.Enabled, ref Action);
                        }

                        if (!Util.IsBlank(newVal))
                        {
                            if (newVal.ToString() == "1" || newVal.ToString().ToLower() == "true")
                            {
                                //Property should be enabled
                                Action.newEnabled = true;
                            }
                            else
                            {
                                //Property must be readonly
                                Action.newEnabled = false;
                            }
                        }
                        else
                            //Property must not be enabled (in case SQLEnabled fields returns an emtpy value
                            Action.newEnabled = false;
                    }
                    else if (!Util.IsBlank(Dependency.EnabledValues))
                    {
                        //Values specified to define which property should be readonly or editable
                        string[] ValsEnabled = Dependency.EnabledValues.Split('|');

                        // EnabledValues is an allow list: disabled unless the trigger value
                        // matches. Example: "A|B" with "b" enables.
                        Action.newEnabled = false;

                        foreach (string val in ValsEnabled)
                        {
                            if (val.ToLower() == Value.ToLower())
                            {
                                Action.newEnabled = true;
                                break;
                            }
                        }
                    }
                    else
                    {
                        //Values specified to define which property should be readonly or editable
                        string[] ValsDisabled = Dependency.DisabledValues.Split('|');

                        // DisabledValues is a deny list: enabled unless the trigger value matches.
                        Action.newEnabled = true;

                        foreach (string val in ValsDisabled)
                        {
                            if (val.ToLower() == Value.ToLower())
                            {
                                Action.newEnabled = false;
                                break;
                            }
                        }
                    }
                }
            }

            // Visibility is skipped only when value and required alone are wanted; unlike enabled,
            // it is evaluated in view mode too.
            if (!only_value_and_required)
            {
                //It checks if the visibility should be changed
                if (!Util.IsBlank(Dependency.SQLVisible) || !Util.IsBlank(Dependency.VisibleValues) || !Util.IsBlank(Dependency.HiddenValues))
                {
                    //Action PropertyChange, to change property setting, because there are dependency settings
                    Action.changeVisibility = true;

                    // Same precedence and reading as enabled: SQLVisible, then VisibleValues, then
                    // HiddenValues; "1" or "true" shows, anything else or blank hides.
                    if (!Util.IsBlank(Dependency.SQLVisible))
                    {
                        //Specific sentence specified to check if the dependent property should be hidden or visible
                        string sqlVisibility = DependencieParser(Dependency.SQLVisible, formValuesColection);

                        object newVal = Dman.GetValue(sqlVisibility);

                        //check it was an error.
                        if (!Util.IsBlank(Dman.LastException))
                        {
                            SaveDependencyError(sqlVisibility, Dman.LastException.Message, DependencyType.Visibility, ref Action);
                        }

                        if (!Util.IsBlank(newVal))
                        {
                            if (newVal.ToString() == "1" || newVal.ToString().ToLower() == "true")
                            {
                                //Property should be visible
                                Action.newVisibility = true;
                            }
                            else
                            {
                                //Property should be hidden
                                Action.newVisibility = false;
                            }
                        }
                        else
                            //Property should be hidden (in case SQLVisible fields returns an emtpy value
                            Action.newVisibility = false;
                    }
                    else if (!Util.IsBlank(Dependency.VisibleValues))
                    {
                        //Values specified to define which property should be hidden or visible
                        string[] ValsVisible = Dependency.VisibleValues.Split('|');

                        // VisibleValues hides unless the trigger value matches.
                        Action.newVisibility = false;

                        foreach (string val in ValsVisible)
                        {
                            if (val.ToLower() == Value.ToLower())
                            {
                                Action.newVisibility = true;
                                break;
                            }
                        }
                    }
                    else
                    {
                        //Values specified to define which property should be hidden or visible
                        string[] ValsHidden = Dependency.HiddenValues.Split('|');

                        // HiddenValues shows unless the trigger value matches.
                        Action.newVisibility = true;

                        foreach (string val in ValsHidden)
                        {
                            if (val.ToLower() == Value.ToLower())
                            {
                                Action.newVisibility = false;
                                break;
                            }
                        }
                    }
                }
            }

            if (!IsView)
            {
                //It checks if the required state should be changed
                if (!Util.IsBlank(Dependency.SQLRequired) || !Util.IsBlank(Dependency.RequiredValues) || !Util.IsBlank(Dependency.NotRequiredValues))
                {
                    //Action PropertyChange, to change property setting, because there are dependency settings
                    Action.changeRequired = true;

                    // Required follows the same pattern, SQLRequired, then RequiredValues, then
                    // NotRequiredValues, and is evaluated even when only value and required are
                    // wanted; view mode skips it.
                    if (!Util.IsBlank(Dependency.SQLRequired))
                    {
                        //Specific sentence specified to check if the dependent property should be required
                        string sqlRequired = DependencieParser(Dependency.SQLRequired, formValuesColection);

                        object newVal = Dman.GetValue(sqlRequired);
                        //check it was an error.
                        if (!Util.IsBlank(Dman.LastException))
                        {
                            SaveDependencyError(sqlRequired, Dman.LastException.Message, DependencyType.Required, ref Action);
                        }

                        if (!Util.IsBlank(newVal))
                        {
                            if (newVal.ToString() == "1" || newVal.ToString().ToLower() == "true")
                            {
                                //Property IS required and must be filled
                                Action.newRequired = true;
                            }
                            else
                            {
                                //Property IS NOT required and does not need to be filled
                                Action.newRequired = false;
                            }
                        }
                        else
                            //Property is not required (in case SQLRequired fields returns an emtpy value
                            Action.newRequired = false;
                    }
                    else if (!Util.IsBlank(Dependency.RequiredValues))
                    {
                        //Values specified to define which property IS required and must be filled
                        string[] ValsRequired = Dependency.RequiredValues.Split('|');

                        // RequiredValues: not required unless the trigger value matches.
                        Action.newRequired = false;

                        foreach (string val in ValsRequired)
                        {
                            if (val.ToLower() == Value.ToLower())
                            {
                                Action.newRequired = true;
                                break;
                            }
                        }
                    }
                    else
                    {
                        //Values specified to define which property IS NOT required and does not need to be filled
                        string[] ValsNotRequired = Dependency.NotRequiredValues.Split('|');

                        // NotRequiredValues: required unless the trigger value matches.
                        Action.newRequired = true;

                        foreach (string val in ValsNotRequired)
                        {
                            if (val.ToLower() == Value.ToLower())
                            {
                                Action.newRequired = false;
                                break;
                            }
                        }
                    }
                }
            }

            if (!only_value_and_required && !IsView)
            {
                //It checks if the SQL should be changed on a combo
                if (!Util.IsBlank(Dependency.SQLComboSentence) || !Util.IsBlank(Dependency.SQLComboFilter))
                {
                    //Action PropertyChange, to change property setting, because there are dependency settings
                    Action.changeSQL = true;

                    Encryption Enc = new Encryption();

                    // When a custom property was chosen, it replaces PropertyConfig for the rest
                    // of the method, so control type, security object, value parsing and
                    // CascadeDependencies all come from it.
                    if (Action.changeCustomProperty)
                    {
                        PropertyConfig = Action.newCustomProperty;
                    }

                    string Sentence;

                    // A full SQLComboSentence replaces the list SQL; otherwise SQLComboFilter is
                    // added to the property's sentence, its edit sentence when that is set.
                    if (!Util.IsBlank(Dependency.SQLComboSentence))
                    {
                        Sentence = Dependency.SQLComboSentence;
                    }
                    else
                    {
                        Sentence = PropertyConfig._SQlSentence;

                        if (!Util.IsBlank(PropertyConfig._SQLEditSentence))
                            Sentence = PropertyConfig._SQLEditSentence;

                        Sentence = SQLUtilities.AddWhere(Sentence, Dependency.SQLComboFilter);
                    }

                    // A property with a SecurityObject gets the user's visibility filter of that
                    // object's DefaultChild added to the new sentence.
                    if (!Util.IsBlank(PropertyConfig.SecurityObject))
                        Sentence = SQLUtilities.AddWhere(Sentence, GlobalVars.ConfToken.UserSecurity.GetCollectionVisibleFilter(GlobalVars.ConfToken.ObjectsConfiguration[PropertyConfig.SecurityObject].DefaultChild));

                    // Placeholders are filled from the form values, with text quotes doubled, and
                    // "~" characters removed.
                    string _SQLComboSentenceA = DependencieParser(Sentence, formValuesColection, null);

                    // The client receives the sentence encrypted, the form in which GetComboData
                    // expects it.
                    Action.newSQL = Enc.Encrypt(_SQLComboSentenceA);

                    // List controls also get their rows now, so the form can refresh without
                    // another request; SQL errors are recorded for administrators.
                    if (PropertyConfig.ControlType == "dropdown" || PropertyConfig.ControlType == "modal" || PropertyConfig.ControlType == "autocomplete")
                    {
                        DataTable Res = Dman.DataTable(_SQLComboSentenceA);

                        //check it was an error.
                        if (!Util.IsBlank(Dman.LastException))
                        {
                            SaveDependencyError(_SQLComboSentenceA, Dman.LastException.Message, DependencyType.SQL, ref Action);
                        }

                        if (Res != null && Res.Rows.Count > 0)
                        {
                            Action.newSqlItems = SQLUtilities.DataTableToList(Res, GlobalVars.ConfToken);
                        }
                    }
                }
            }

            //It checks if the value of the dependency property should be changed
            if (IsNew || PropertyConfig.DetachedFromDB)
            {
                // Values are set only for new records or properties detached from the database, so
                // a dependency does not change loaded data of an existing record. Any exception
                // inside is swallowed, leaving the action as far as it got.
                try
                {
                    if (!Util.IsBlank(Dependency.SQLValue))
                    {
                        //Action PropertyChange, to change property setting, because there are dependency settings
                        Action.changeValue = true;

                        // SQLValue is filled from the current form values and its result becomes
                        // the new value.
                        string SQLValueA = DependencieParser(Dependency.SQLValue, formValuesColection);

                        //Execute the sentence specified
                        object newVal = Dman.GetValue(SQLValueA);
                        //check it was an error.
                        if (!Util.IsBlank(Dman.LastException))
                        {
                            SaveDependencyError(SQLValueA, Dman.LastException.Message, DependencyType.Value, ref Action);
                        }

                        //Set the new value of the dependency property
                        formValuesColection[Action.PropertyName] = SQLUtilities.ParseSQLValue(newVal, PropertyConfig.DataType.ToString().ToLower());

                        // The new value has already been written into the shared form values, so
                        // class and label below, and later dependencies evaluated on the same
                        // collection, see it. Date results are cut to their date part: a value at
                        // 14:30 becomes midnight of the same day.
                        if (newVal != null && newVal.GetType().ToString().ToLower().Contains("date"))
                        {
                            newVal = DateTime.Parse(((DateTime)newVal).ToString("yyyy-MM-dd"));
                        }

                        Action.newValue = newVal;
                    }
                }
                catch (Exception)
                {
                }
            }

            if (!only_value_and_required)
            {
                //It checks if the class of the dependency property should be changed
                if (!Util.IsBlank(Dependency.SQLClass))
                {
                    //Action PropertyChange, to change property setting, because there are dependency settings
                    Action.changeClass = true;

                    // The class is the SQL result as text; on an error it stays unset and the
                    // error is recorded.
                    string SQLClassA = DependencieParser(Dependency.SQLClass, formValuesColection);

                    object newVal = Dman.GetValue(SQLClassA);

                    //check it was an error.
                    if (!Util.IsBlank(Dman.LastException))
                    {
                        SaveDependencyError(SQLClassA, Dman.LastException.Message, DependencyType.Class, ref Action);
                    }
                    else
                    {
                        Action.newClass = newVal.ToString();
                    }
                }

                //It checks if the label of the dependency property should be changed
                if (!Util.IsBlank(Dependency.SQLLabel))
                {
                    //Action PropertyChange, to change property setting, because there are dependency settings
                    Action.changeLabel = true;

                    // The label result is translated before being sent; on an error it stays
                    // unset.
                    string SQLLabelA = DependencieParser(Dependency.SQLLabel, formValuesColection);

                    object newVal = Dman.GetValue(SQLLabelA);
                    //check it was an error.
                    if (!Util.IsBlank(Dman.LastException))
                    {
                        SaveDependencyError(SQLLabelA, Dman.LastException.Message, DependencyType.Label, ref Action);
                    }
                    else
                    {
                        Action.newLabel = Tra.Translate(newVal.ToString());
                    }
                }
            }

            // Taken from PropertyConfig, which is the custom property when the combo SQL section
            // replaced it.
            Action.cascadeDependencies = PropertyConfig.CascadeDependencies;
            return Action;
        }

        /// <summary>
        /// Adds a dependency error to the action when the user is administrator
        /// </summary>
        /// <param name="sql">Sentence that failed</param>
        /// <param name="LastExceptionMessage">Message of the error</param>
        /// <param name="type">Type of dependency</param>
        /// <param name="Action">Action of the dependency</param>
        /// <returns>Always true</returns>
        private static bool SaveDependencyError(string sql, string LastExceptionMessage, DependencyType type, ref FormAction Action)
        {
            //checks if is admin, else doesn't save or display the errors
            if (GlobalVars.ConfToken.UserSecurity.IsAdministrator)
            {
                // Errors are kept only for administrators; other users get no error details. The
                // method returns true in both cases.
                Action.dependencyErrors.Add(new DependencyError() { Type = type, LastExceptionMessage = LastExceptionMessage, SqlSentence = sql });
            }

            return true;
        }

        /// <summary>
        /// Gets the changes that a filter dependency applies to its dependant filter property
        /// </summary>
        /// <param name="Dependency">Dependency configuration</param>
        /// <param name="PropertyConfigCollection">Filter properties of the search</param>
        /// <param name="PropertyConfigRealCollection">Configuration of the filter properties</param>
        /// <param name="formValuesColection">Values of the filter</param>
        /// <returns>Action to apply to the filter</returns>
        private static FilterAction CheckFilterProperty(ObjectDependantFilterProperty Dependency, SearchPropertyCollection PropertyConfigCollection, ObjectPropertyCollection PropertyConfigRealCollection, BaseCollection formValuesColection)
        {
            // The dependant's configuration comes from the collection built from the search's
            // filter properties.
            ObjectProperty PropertyConfig = PropertyConfigRealCollection[Dependency.DependantPropertyName];

            FilterAction Action = new FilterAction() { PropertyName = Dependency.DependantPropertyName, ObjectName = Dependency.DependantObjectName, };

            string ConnStringB;

            // The property's own connection id is used when set, otherwise its object's.
            if (!Util.IsBlank(PropertyConfig.ConnStringId))
            {
                ConnStringB = PropertyConfig.ConnStringId;
            }
            else
            {
                ConnStringB = GlobalVars.ConfToken.ObjectsConfiguration[PropertyConfig.ObjectName].ConnStringId;
            }

            DataManager Dman = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings[ConnStringB]);

            //It checks if the SQL should be changed on a combo
            if (!Util.IsBlank(Dependency.SQLComboSentence) || !Util.IsBlank(Dependency.SQLComboFilter))
            {
                //Action PropertyChange, to change property setting, because there are dependency settings
                Action.changeSQL = true;

                Encryption Enc = new Encryption();

                string Sentence;

                // A full sentence wins; otherwise SQLComboFilter is added to the property's
                // _SQlSentence. Unlike CheckProperty, the edit sentence is not consulted.
                if (!Util.IsBlank(Dependency.SQLComboSentence))
                {
                    Sentence = Dependency.SQLComboSentence;
                }
                else
                {
                    Sentence = PropertyConfig._SQlSentence;

                    Sentence = SQLUtilities.AddWhere(Sentence, Dependency.SQLComboFilter);
                }

                // The user's visibility filter for the security object's DefaultChild is added.
                if (!Util.IsBlank(PropertyConfig.SecurityObject))
                    Sentence = SQLUtilities.AddWhere(Sentence, GlobalVars.ConfToken.UserSecurity.GetCollectionVisibleFilter(GlobalVars.ConfToken.ObjectsConfiguration[PropertyConfig.SecurityObject].DefaultChild));

                // Placeholders are filled by DependencieFilterParser, which understands
                // multi-value filter entries.
                string _SQLComboSentenceA = DependencieFilterParser(Sentence, formValuesColection, PropertyConfigRealCollection, PropertyConfigCollection);

                // Encrypted before reaching the client, as for form dependencies.
                Action.newSQL = Enc.Encrypt(_SQLComboSentenceA);

                // List controls get their rows now; SQL errors are not recorded here.
                if (PropertyConfig.ControlType == "dropdown" || PropertyConfig.ControlType == "modal" || PropertyConfig.ControlType == "autocomplete")
                {
                    DataTable Res = Dman.DataTable(_SQLComboSentenceA);

                    if (Res != null && Res.Rows.Count > 0)
                    {
                        Action.newSqlItems = SQLUtilities.DataTableToList(Res, GlobalVars.ConfToken);
                    }
                }
            }

            return Action;
        }

        /// <summary>
        /// Replaces the default variables and the form values in a sentence
        /// </summary>
        /// <param name="Sentence">Sentence to parse</param>
        /// <param name="Container">Values of the form</param>
        /// <param name="Properties">Configuration of the properties</param>
        /// <returns>Parsed sentence</returns>
        private static string DependencieParser(string Sentence, BaseCollection Container, ObjectPropertyCollection Properties = null)
        {
            // Matches the shortest text between braces, so "{a} and {b}" yields two placeholders.
            Regex regex = new Regex(@"\{.*?\}");
            if (Sentence.Contains("{"))
            {
                // User default variables are replaced first; form values fill what remains.
                Sentence = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(Sentence);

                if (Sentence.Contains("{"))
                {
                    foreach (Match match in regex.Matches(Sentence))
                    {
                        // Placeholders without a matching form value stay as written, and Replace
                        // changes every occurrence of the token at once. Example: "Id =
                        // {CustomerId}" with CustomerId "O'Hara" gives "Id = O''Hara"; surrounding
                        // quotes must be in the sentence itself.
                        if (Container.ContainsKey(match.Value.TrimStart('{').TrimEnd('}')))
                        {
                            Sentence = Sentence.Replace(match.Value, FormatSentenceValue(Container[match.Value.TrimStart('{').TrimEnd('}')]));
                        }
                    }
                }
            }
            // "~" is removed from every sentence, with or without placeholders. Example: "a~b"
            // becomes "ab".
            return Sentence.Replace("~", string.Empty);
        }

        /// <summary>
        /// Formats a form value to be placed in a sentence, doubling the quotes of text values
        /// </summary>
        /// <param name="Value">Value of the form</param>
        /// <returns>Value as text for the sentence</returns>
        private static string FormatSentenceValue(object Value)
        {
            // Strings get single quotes doubled; other values use ToString, which follows the
            // current culture for numbers and dates, and DBNull gives an empty string.
            if (Value is string text)
                return text.Replace("'", "''");

            return Value.ToString();
        }

        /// <summary>
        /// Checks that a field name only holds identifier characters
        /// </summary>
        /// <param name="FieldName">Name of the field</param>
        /// <returns>The same field name</returns>
        private static string CheckFieldName(string FieldName)
        {
            // Accepts one or more letters, digits, underscores, dots and square brackets. Example:
            // "dbo.Customers" and "[Code]" pass; "Code = 1" or null throws ArgumentException.
            if (FieldName == null || !Regex.IsMatch(FieldName, @"^[\w\.\[\]]+$"))
                throw new ArgumentException("Invalid field name", nameof(FieldName));

            return FieldName;
        }

        /// <summary>
        /// Replaces the default variables and the filter values in a sentence
        /// </summary>
        /// <param name="Sentence">Sentence to parse</param>
        /// <param name="Container">Values of the filter</param>
        /// <param name="Properties">Configuration of the filter properties</param>
        /// <param name="configProperties">Filter properties of the search</param>
        /// <returns>Parsed sentence</returns>
        private static string DependencieFilterParser(string Sentence, BaseCollection Container, ObjectPropertyCollection Properties, SearchPropertyCollection configProperties)
        {
            // Placeholders may carry a qualifier after '|', as in "{Status}" or "{Status|text}".
            Regex regex = new Regex(@"\{.*?\}");
            if (Sentence.Contains("{"))
            {
                Sentence = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(Sentence);

                if (Sentence.Contains("{"))
                {
                    foreach (Match match in regex.Matches(Sentence))
                    {
                        // values[0] is the filter property name, values[1] the optional qualifier.
                        string[] values = match.Value.TrimStart('{').TrimEnd('}').Split('|');
                        string propNameToSearch = values[0];

                        string dataType = string.Empty;

                        string[] vals = new string[] { };
                        List<string> itemsList = new List<string>();

                        if (Container.ContainsKey(propNameToSearch))
                        {
                            // The configured data type of the property is read first; it is
                            // replaced by "string" for list filters without a qualifier.
                            dataType = Properties[propNameToSearch].DataType.ToString().ToLower();

                            foreach (SearchProperty property in configProperties.Values)
                            {
                                if (property.PropertyName == propNameToSearch)
                                {
                                    // A filter value may hold several '|'-separated parts; a blank
                                    // value becomes the single item "null".
                                    vals = (!Util.IsBlank(Container[propNameToSearch])) ? Container[propNameToSearch].ToString().Split('|') : new string[] { "null" };

                                    string propType = property.Type.ToString().ToLower();

                                    // For list types the qualifier picks one part of the value:
                                    // "text" picks index 0, any other qualifier index 1. Example:
                                    // value "3|Closed" with "{Status|text}" gives "3", with
                                    // "{Status|id}" gives "Closed".
                                    if (propType == "dropdown" || propType == "dropdownex" || propType == "modal" || propType == "modalex")
                                    {
                                        int val = -1;
                                        if (values.Length > 1)
                                        {
                                            val = (values[1].ToLower() == "text") ? 0 : 1;
                                        }

                                        // Without a qualifier the whole list is treated as text.
                                        dataType = (val == -1) ? "string" : dataType;

                                        if (!Util.IsBlank(Container[propNameToSearch]))
                                        {
                                            vals = (val != -1) ? new string[] { vals[val] } : vals;
                                        }
                                    }

                                    // Each part is converted by ParseSQLValue with its third
                                    // argument true, and the parts are joined with commas.
                                    // Example: "1|2" unqualified on a list filter gives two
                                    // converted text values separated by a comma.
                                    foreach (string v in vals)
                                    {
                                        itemsList.Add(SQLUtilities.ParseSQLValue(v, dataType, true).ToString());
                                    }

                                    string data = string.Join(",", itemsList);

                                    Sentence = Sentence.Replace(match.Value, data);
                                    // The first search property with that name settles the
                                    // replacement.
                                    break;
                                }
                            }
                        }
                    }
                }
            }
            // "~" is removed from the result, as in DependencieParser.
            return Sentence.Replace("~", string.Empty);
        }

        /// <summary>
        /// Replaces the default variables and the form values in a sentence and runs it
        /// </summary>
        /// <param name="Sentence">Sentence to run</param>
        /// <param name="Container">Values of the form</param>
        /// <param name="Dman">Data manager used to run the sentence</param>
        /// <param name="Properties">Configuration of the properties</param>
        /// <returns>Value returned by the sentence</returns>
        private static object AddDefaultValues(string Sentence, BaseCollection Container, DataManager Dman, Objects.Settings.ObjectPropertyCollection Properties = null)
        {
            // Same substitution as DependencieParser, except that it also runs the sentence and
            // handles multi-value properties.
            Regex regex = new Regex(@"\{.*?\}");
            if (Sentence.Contains("{"))
            {
                Sentence = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(Sentence);

                if (Sentence.Contains("{"))
                {
                    foreach (Match match in regex.Matches(Sentence))
                    {
                        if (Container.ContainsKey(match.Value.TrimStart('{').TrimEnd('}')))
                        {
                            string sea = match.Value.TrimStart('{').TrimEnd('}');

                            // A "prepopulateobject" property holds several values split on the
                            // first character of its Separator. The sentence runs once per value;
                            // the first non-blank result that converts to false returns false,
                            // otherwise true. Example: "1,2" with separator "," runs two queries.
                            if (!Util.IsBlank(Properties) && Properties[sea].WebComponent == "prepopulateobject")
                            {
                                foreach (string item in Container[sea].ToString().Split(Properties[sea].Separator.ToCharArray()[0]))
                                {
                                    // Only this placeholder is replaced in each trial sentence,
                                    // with quotes doubled and "~" removed; placeholders after it
                                    // in the sentence are not filled yet.
                                    string Tmpsentence = Sentence.Replace(match.Value, FormatSentenceValue(item)).Replace("~", string.Empty);

                                    object eval = Dman.GetValue(Tmpsentence);

                                    if (!Util.IsBlank(eval))
                                    {
                                        if (!Convert.ToBoolean(eval))
                                        {
                                            return false;
                                        }
                                    }
                                }

                                return true;
                            }
                            else
                            {
                                // Ordinary values are placed as text with quotes doubled.
                                Sentence = Sentence.Replace(match.Value, FormatSentenceValue(Container[sea]));
                            }
                        }
                    }
                }
            }
            // The final sentence, with "~" removed, runs and its single value is returned.
            return Dman.GetValue(Sentence.Replace("~", string.Empty));
        }

        /// <summary>
        /// Saves the dependencies of a property of an object, process or report
        /// </summary>
        /// <param name="ObjectName">Name of the object</param>
        /// <param name="ProcessName">Name of the process</param>
        /// <param name="ReportName">Name of the report</param>
        /// <param name="PropertyName">Name of the property</param>
        /// <param name="Dependencies">Dependencies to save, null to remove them</param>
        /// <returns>True when saved</returns>
        public static bool SaveDependenciesConfig(string ObjectName, string ProcessName, string ReportName, string PropertyName, DependencyHelper[] Dependencies)
        {
            try
            {
                if (GlobalVars.ConfToken.UserSecurity.IsDesigner)
                {
                    // Start and end times are logged around the save.
                    DateTime StartTime = DateTime.Now;
                    
                    // Dependencies are stored in the common configuration database.
                    DataManager DMan = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings[GlobalVars.CommonConfigDatabaseId]);

                    string SPName = string.Empty;

                    BaseCollection BA;
                    
                    // A non-null array saves the dependencies as one table parameter; null selects
                    // the removal procedure and sends only the property name and owner.
                    if (Dependencies != null)
                    {
                        BA = new BaseCollection();
                        BA.Add(FieldNames.PropertyName, PropertyName);
                        BA.Add(FieldNames.Dependencies, SQLUtilities.ArrayToDatatable(Dependencies));
                    }
                    else
                    {
                        BA = new BaseCollection();
                        BA.Add(FieldNames.PropertyName, PropertyName);
                    }                    

                    // Owner precedence: process, then report, then object; each picks its own save
                    // or remove procedure.
                    if (!Util.IsBlank(ProcessName))
                    {
                        BA.Add(FieldNames.ProcessName, ProcessName);

                        if (Dependencies != null)
                            SPName = StoredProcedures.Sp_adm_Process_SetDependeciesDesign;
                        else
                            SPName = StoredProcedures.Sp_adm_Process_RemoveDependeciesDesign;
                    }
                    else if (!Util.IsBlank(ReportName))
                    {
                        BA.Add(FieldNames.ReportName, ReportName);

                        if (Dependencies != null)
                            SPName = StoredProcedures.Sp_adm_Report_SetDependeciesDesign;
                        else
                            SPName = StoredProcedures.Sp_adm_Report_RemoveDependeciesDesign;
                    }
                    else
                    {
                        BA.Add(FieldNames.ObjectName, ObjectName);

                        if (Dependencies != null)
                            SPName = StoredProcedures.Sp_adm_SetDependeciesDesign;
                        else
                            SPName = StoredProcedures.Sp_adm_RemoveDependeciesDesign;
                    }

                    // A false result rethrows the DataManager's LastException.
                    if (DMan.ExecuteStored(SPName, BA))
                    {
                        DateTime EndTime = DateTime.Now;

                        if (!Util.IsBlank(ProcessName))
                        {
                            ProcessManager.LogExternalAction(GlobalVars.ConfToken, StartTime, EndTime, "UI", "SaveDependenciesProcessConfig", "DetailedInfo", "Process " + ObjectName + " property " + PropertyName + " has been changed");
                        }
                        else if (!Util.IsBlank(ReportName))
                        {
                            ProcessManager.LogExternalAction(GlobalVars.ConfToken, StartTime, EndTime, "UI", "SaveDependenciesReportConfig", "DetailedInfo", "Report " + ObjectName + " property " + PropertyName + " has been changed");
                        }
                        else
                        {
                            // Only object dependencies are reloaded into the configuration cache,
                            // so later forms use them; process and report changes are only logged.
                            GlobalVars.ConfToken.ObjectsConfiguration.Reload(ObjectName, ObjectSettings.eReloadType.Properties);
                            ProcessManager.LogExternalAction(GlobalVars.ConfToken, StartTime, EndTime, "UI", "SaveDependenciesEditConfig", "DetailedInfo", "EditObject " + ObjectName + " property " + PropertyName + " has been changed");
                        }

                        return true;
                    }
                    else
                    {
                        throw DMan.LastException;
                    }
                }
                else
                {
                    // Non-designers get a Message-severity error, logged and rewrapped below.
                    throw new LocalizedException(Resources.Function_SaveDependenciesConfig_Msg, LocalizedException.SeverityTypes.Message, Resources.ADM_DesignerMode_Msg);
                }
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Critical, Resources.Function_GetEditTemplate_Msg, ObjectName, string.Empty,
                    Resources.ADM_Application_Msg, Resources.ADM_Design_mode_Msg,
                    GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId,
                    string.Format(Resources.Property_name_Msg, PropertyName));
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Saves the dependencies of a filter property of a search
        /// </summary>
        /// <param name="SearchId">Id of the search</param>
        /// <param name="ObjectName">Name of the object</param>
        /// <param name="PropertyName">Name of the property</param>
        /// <param name="Dependencies">Dependencies to save, null to remove them</param>
        /// <returns>True when saved</returns>
        public static bool SaveFilterDependenciesConfig(string SearchId, string ObjectName, string PropertyName, DependencyFilterHelper[] Dependencies)
        {
            try
            {
                if (GlobalVars.ConfToken.UserSecurity.IsDesigner)
                {
                    DateTime StartTime = DateTime.Now;

                    DataManager DMan = new DataManager(GlobalVars.ConfToken.UserSecurity.ConnectionStrings[GlobalVars.CommonConfigDatabaseId]);

                    string SPName = string.Empty;

                    BaseCollection BA;

                    // Null Dependencies means remove, as in SaveDependenciesConfig.
                    if (Dependencies != null)
                    {
                        BA = new BaseCollection();
                        BA.Add(FieldNames.PropertyName, PropertyName);
                        BA.Add(FieldNames.Dependencies, SQLUtilities.ArrayToDatatable(Dependencies));
                    }
                    else
                    {
                        BA = new BaseCollection();
                        BA.Add(FieldNames.PropertyName, PropertyName);
                    }

                    // SearchId must be GUID text; anything else fails in the Guid constructor and
                    // is logged. With a blank id no procedure name is chosen.
                    if (!Util.IsBlank(SearchId))
                    {
                        Guid sId = new Guid(SearchId);
                        BA.Add(FieldNames.ObjectName, ObjectName);
                        BA.Add(FieldNames.SearchId, sId);

                        if (Dependencies != null)
                            SPName = StoredProcedures.Sp_design_filter_SetDependeciesDesign;
                        else
                            SPName = StoredProcedures.Sp_design_filter_RemoveDependeciesDesign;
                    }

                    if (DMan.ExecuteStored(SPName, BA))
                    {
                        DateTime EndTime = DateTime.Now;

                        // The object's filter design is reloaded so searches use the new
                        // dependencies.
                        GlobalVars.ConfToken.ObjectsConfiguration.Reload(ObjectName, Objects.Settings.ObjectSettings.eReloadType.FilterPropertiesDesign);
                        ProcessManager.LogExternalAction(GlobalVars.ConfToken, StartTime, EndTime, "UI", "SaveDependenciesFilterConfig", "DetailedInfo", "EditObject " + ObjectName + " property " + PropertyName + " filter " + SearchId + " Has been changed");

                        return true;
                    }
                    else
                    {
                        throw DMan.LastException;
                    }
                }
                else
                {
                    throw new LocalizedException(Resources.Function_SaveDependenciesConfig_Msg, LocalizedException.SeverityTypes.Message, Resources.ADM_DesignerMode_Msg);
                }
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Critical, Resources.Function_GetEditTemplate_Msg, ObjectName, string.Empty,
                    Resources.ADM_Application_Msg, Resources.ADM_Design_mode_Msg,
                    GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId,
                    string.Format(Resources.Property_name_Msg, PropertyName));
                LocalizedException.ThrowLocalizedException(ex, LocalizedException.SeverityTypes.Error);
                return false;
            }
        }

        /// <summary>
        /// Gets the configuration of the property of the current object
        /// </summary>
        /// <param name="ObjectName">Name of the object</param>
        /// <returns>Helper with the configuration of the form</returns>
        public static EditHelper GetEditConfig(string ObjectName)
        {
            try
            {
                DefaultTemplate template;

                // Collections use the "blocks" default template, single objects the "eo" one; the
                // id is "blank" either way.
                if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                {
                    template = GlobalVars.ConfToken.EnvironmentSettings.DefaultTemplates["blocks"];
                }
                else
                {
                    template = GlobalVars.ConfToken.EnvironmentSettings.DefaultTemplates["eo"];
                }

                // Returns the configured properties and Offline flag with no record data.
                return new EditHelper()
                {
                    Template = new Objects.Settings.Template()
                    {
                        Id = "blank",
                        ObjectName = ObjectName,
                        TemplateType = template.TemplateType,
                        Body = template.Body,
                        Footer = template.Footer,
                        Header = template.Header,
                        Description = template.Description
                    },
                    Properties = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].Properties,
                    Offline = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].Offline
                };
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Critical, Resources.Function_GetEditTemplate_Msg, ObjectName, string.Empty,
                    Resources.ADM_Application_Msg, Resources.Function_GetEditTemplateConfig_Msg,
                    GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId,
                    string.Empty);
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Gets the configuration of the process form
        /// </summary>
        /// <param name="ProcessName">Name of the process</param>
        /// <returns>Helper with the configuration of the form</returns>
        public static ProcessParamsHelper GetProcessParamsConfig(string ProcessName)
        {
            Translator Tra = new Translator();

            try
            {
                if (Util.IsBlank(ProcessName))
                    throw new LocalizedException(Resources.You_must_specify_a_Process_Msg, LocalizedException.SeverityTypes.Error);

                ProcessConfig _Pconfig;
                try
                {
                    _Pconfig = new ProcessConfig(ProcessName);
                }
                catch (Exception ex)
                {
                    throw new LocalizedException(ex, Resources.Function_GetProcessParamsTemplate_Msg, new string[1] { ProcessName });
                }
                // Returns the raw parameter configuration, without the default resolution and
                // security settings GetProcessParamsTemplate applies.
                return new ProcessParamsHelper
                {
                    Template = GetBasicTemplate(null),
                    Properties = _Pconfig.Params,
                };
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, Resources.Function_GetEditTemplate_Msg, null, null,
                    Resources.ADM_Application_Msg, Resources.Function_GetProcessParamsTemplate_Msg,
                    GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId,
                    string.Format(Resources.Process_name_Msg, ProcessName));
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Gets the configuration of the report form
        /// </summary>
        /// <param name="ReportName">Name of the report</param>
        /// <returns>Helper with the configuration of the form</returns>
        public static ReportParamsHelper GetReportParamsConfig(string ReportName)
        {
            Translator Tra = new Translator();

            try
            {
                if (Util.IsBlank(ReportName))
                    throw new LocalizedException(Resources.You_must_specify_a_report_name_Msg, LocalizedException.SeverityTypes.Error);

                ReportSettings _Rconfig;
                try
                {
                    _Rconfig = new ReportSettings(ReportName);
                }
                catch (Exception ex)
                {
                    throw new LocalizedException(ex, Resources.Function_GetReportParamsTemplate_Msg, new string[1] { ReportName });
                }
                // Returns the raw report parameters, without the default resolution
                // GetReportParamsTemplate applies.
                return new ReportParamsHelper
                {
                    Template = GetBasicTemplate(null),
                    Properties = _Rconfig.Params,
                };
            }
            catch (Exception ex)
            {
                Sentinel.logControllerErrors(ex, Sentinel.eErrorSeverity.Error, Resources.Function_GetEditTemplate_Msg, null, null,
                    Resources.ADM_Application_Msg, Resources.Function_GetReportParamsTemplate_Msg,
                    GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId,
                    string.Format(Resources.Report_name_Msg, ReportName));
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Error);
            }
        }

        /// <summary>
        /// Gets the basic configuration of a property
        /// </summary>
        /// <param name="ObjectName">Name of the object</param>
        /// <param name="PropertyName">Name of the property</param>
        /// <returns>Always null</returns>
        public static EditHelper GetPropertyBasicConfig(string ObjectName, string PropertyName)
        {
            // Returns null without reading its arguments.
            return null;
        }

        /// <summary>
        /// Dependency of a property, as saved from the designer
        /// </summary>
        [Serializable()]
        public class DependencyHelper
        {
            /// <summary>
            /// Arrays of these go to SaveDependenciesConfig, which hands them to
            /// SQLUtilities.ArrayToDatatable as one table parameter.
            /// </summary>
            public string ObjectName { get; set; }
            public string PropertyName { get; set; }
            public string DependingPropertyName { get; set; }
            public int Order { get; set; }
            public bool Active { get; set; }
            public string Descrip { get; set; }
            public string SQLValue { get; set; }
            public string SQLComboSentence { get; set; }
            public string SQLComboFilter { get; set; }
            public string SQLEnabled { get; set; }
            public string EnabledValues { get; set; }
            public string DisabledValues { get; set; }
            public string SQLVisible { get; set; }
            public string VisibleValues { get; set; }
            public string HiddenValues { get; set; }
            public string SQLClass { get; set; }
            public string SQLRequired { get; set; }
            public string RequiredValues { get; set; }
            public string NotRequiredValues { get; set; }
            public string SQLLabel { get; set; }
            public string PropertyValue { get; set; }
            public string CusPropName { get; set; }
            public string SQLCustomProperty { get; set; }
            public string ConnStringId { get; set; }
        }

        /// <summary>
        /// Dependency of a filter property, as saved from the designer
        /// </summary>
        public class DependencyFilterHelper
        {
            /// <summary>
            /// Arrays of these go to SaveFilterDependenciesConfig, converted to one table parameter
            /// the same way.
            /// </summary>
            public string ObjectName { get; set; }
            public string PropertyName { get; set; }
            public string DependingObjectName { get; set; }
            public string DependingPropertyName { get; set; }
            public string SQLComboSentence { get; set; }
            public string SQLComboFilter { get; set; }
            public bool Active { get; set; }
            public string Descrip { get; set; }
            public int Order { get; set; }
            public string ConnStringId { get; set; }
        }

        /// <summary>
        /// New position and size of a property
        /// </summary>
        [Serializable()]
        public class PropertyResize
        {
            /// <summary>
            /// Name is the object, process or report; ResizeProperties reads it from the first
            /// element only, for reload and logging.
            /// </summary>
            public string Name { get; set; }
            public string PropertyName { get; set; }
            public int PositionX { get; set; }
            public int PositionY { get; set; }
            public int Width { get; set; }
            public int Height { get; set; }
        }

        /// <summary>
        /// Helper with basic edit configuration
        /// </summary>
        [Serializable()]
        public class EditHelper
        {
            /// <summary>
            /// Template.Data holds the form's values, Properties their configuration.
            /// </summary>
            public Objects.Settings.Template Template;
            public Objects.Settings.ObjectPropertyCollection Properties;
            public ModuleToolbar Buttons;
            public string ObjectName;
            public string ObjectWhere;
            public string Title;
            /// <summary>
            /// Set only when the module has viewers enabled.
            /// </summary>
            public BaseCollection CurrentViewers;
            public bool Offline;
            /// <summary>
            /// Starts empty; GetEditTemplate replaces it with the entity's template list plus the
            /// "ed" entry.
            /// </summary>
            public BaseCollection TemplateList = new BaseCollection();
        }

        /// <summary>
        /// Helper with basic report configuration
        /// </summary>
        [Serializable()]
        public class ReportParamsHelper
        {
            public string ReportName;
            public Objects.Settings.Template Template;
            public ObjectReportsParamCollection Properties;
            public ModuleToolbar Buttons;
            public string ObjectName;
            public string ObjectWhere;
            public string Title;
        }

        /// <summary>
        /// Helper with basic process configuration
        /// </summary>
        [Serializable()]
        public class ProcessParamsHelper
        {
            public string ProcessName;
            public Objects.Settings.Template Template;
            public ProcessParamCollection Properties;
            public ModuleToolbar Buttons;
            public string ObjectName;
            public string ObjectWhere;
            public string Title;
            public string RunButtonText;
            public string RunButtonIconName;
            /// <summary>
            /// Copied as configured from the process; GetProcessParamsConfig leaves it unset.
            /// </summary>
            public string JSforParams;
        }

        /// <summary>
        /// Enum with main types of fields that could be added from database explorer to designer
        /// </summary>
        public enum EFieldTypeTemplate
        {
            /// <summary>
            /// AddNewFields receives these numbers as FieldType; 1 to 11 are the defined values and
            /// map to its cases.
            /// </summary>
            Varchar50 = 1,
            Varchar100 = 2,
            Varchar250 = 3,
            Varchar1000 = 4,
            /// <summary>
            /// Built with size -1, as are the non-text types.
            /// </summary>
            VarcharMAX = 5,
            Integer32 = 6,
            Decimal182 = 7,
            Decimal184 = 8,
            Bit = 9,
            DateOnly = 10,
            DateWithTime = 11
        }
    }
}
