/*
 * These static methods of the partial class Entity sit between callers and the EntityObject and
 * EntityCollection types, and handle reading, inserting, updating and deleting records, listing
 * processes, paging views, counting rows, fetching templates and reading configuration.
 * GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection decides whether a single
 * EntityObject or an EntityCollection is built, and every entity is constructed with
 * GlobalVars.ConfToken. Most public methods first pass the key and filter conditions through
 * CheckViewCondition, then construct the entity, check its Can* permission flags and convert
 * values between client form and the property's configured DataType. Failures are logged through
 * Sentinel.logControllerErrors with the ConnStringId captured so far and rethrown wrapped in
 * LocalizedException, so callers see a single exception type.
 */
using OBRIVIA.Objects;
using OBRIVIA.Objects.Settings;
using OBRIVIA.User.Interface.UserNavigateNodes;
using OBRIVIA.Utilities.Cryptography;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using OBRIVIA.Environment;
using OBRIVIA.Web;
using OBRIVIA.Exceptions;

namespace OBRIVIA.UI
{

    
    public partial class Entity
    {
       /// <summary>
       /// Loads the single object matched by ObjectWhere and returns only its basic properties,
       /// with values made easy to serialize: DateTime values become UTC, TimeSpan values become
       /// strings and byte arrays become base64. ObjectName, ObjectWhere and the process fields of
       /// the returned helper are left unset.
       /// </summary>
       public static EntityHelper ReadEntity(String ObjectName,String ObjectWhere)
        {
            // ConnStringId stays NA until the entity is built, so an exception from validation or
            // construction is logged with NA in place of a connection id.
            string ConnStringId = NA;
            try
            {
                // A null where is replaced by NA, so that CheckViewCondition and the EntityObject
                // constructor both receive a string.
                if (ObjectWhere == null)
                    ObjectWhere = NA;
                // The key condition is validated before the entity is constructed, so a rejected
                // condition never reaches the data layer.
                CheckViewCondition("ERROR_OBJECT_KEY_PRIMES", ObjectWhere);
                //creats the object.
                EntityObject Entity = new EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken);
                ConnStringId = Entity.Configuration.ConnStringId;

                // The permission check runs after the object is loaded; the exception it raises
                // goes through the catch below, where it is logged and wrapped.
                if (!Entity.CanView)
                    throw new InvalidOperationException("LOCALIZE_B602D53D629D3B0C9B0233B1EE1873CDA7569E7F");


                EntityHelper returnValue = new EntityHelper {Properties = Entity.BasicProperties()};


                // Values are recognised by the lowercased full name of their runtime type, and
                // blank values are left as they are. For example, a 3-byte array becomes a
                // 4-character base64 string, and a TimeSpan of 90 minutes becomes "01:30:00".
                foreach (BasicProperty basicProperty in returnValue.Properties.Values)
                {
                    if (!Util.IsBlank(basicProperty.Value) && basicProperty.Value.GetType().ToString().ToLower().Contains("datetime"))
                        basicProperty.Value = ((DateTime)basicProperty.Value).ToUniversalTime();
                    else if (!Util.IsBlank(basicProperty.Value) && basicProperty.Value.GetType().ToString().ToLower().Contains("timespan"))
                        basicProperty.Value = ((TimeSpan)basicProperty.Value).ToString();
                    else if (!Util.IsBlank(basicProperty.Value) && basicProperty.Value.GetType().ToString().ToLower() == "system.byte[]")
                        basicProperty.Value = Convert.ToBase64String((byte[])basicProperty.Value, 0, ((byte[])basicProperty.Value).Length);

                }
                return returnValue;
            }
            catch (Exception exp)
            {
                // ErrorLogDetail is passed through unchanged. The original exception is then
                // wrapped so callers only handle LocalizedException.
                OBRIVIA.Environment.Sentinel.logControllerErrors(exp, OBRIVIA.Environment.Sentinel.eErrorSeverity.Error, ErrorLogDetail, ObjectName, ObjectWhere, ConnStringId, "ReadEntity", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId);
                throw new LocalizedException(exp);
            }
        }


        /// <summary>
        /// Page size GetTemplate falls back to when the caller gives none; GetView uses the literal
        /// "5000" instead.
        /// </summary>
        private const int DefaultPageSize = 5000;
       /// <summary>
       /// Builds a new entity, copies each writable incoming value after converting it to the
       /// property's DataType, applies the session-signature checks for two object names, then
       /// inserts. It returns the stored properties, the new key where string and the outcome of
       /// the processes that ran. When dm is supplied, the entity is constructed with that
       /// DataManager instead of the two-argument constructor.
       /// </summary>
       public static EntityHelper InsertEntity(String ObjectName, KeyValuePairs[] Properties, string LastProcessName = null, string LastAfterProcessName = null, OBRIVIA.Data.DataManager dm = null)
        {
            string ConnStringId = NA;
            try
            {
                EntityObject Entity;
                if (dm != null)
                {
                    Entity = new EntityObject(ObjectName, GlobalVars.ConfToken, dm);
                }
                else
                {
                    Entity = new EntityObject(ObjectName, GlobalVars.ConfToken);

                }

                ConnStringId = Entity.Configuration.ConnStringId;

                //fills up all the properties in the structure.


                foreach (KeyValuePairs property in Properties)
                {

                    // A value is written only when the property is not client-read-only and the
                    // user can both edit and view it. Other keys are skipped silently rather than
                    // rejected, so a client may send a full record back unchanged.
                    if (!Entity.Properties()[property.Key].ClientReadOnly && Entity.Properties()[property.Key].CanEdit && Entity.Properties()[property.Key].CanView)
                    {
                        // The branch order matters: blank values become DBNull first, so none of
                        // the parsers below ever sees a blank string. After that come Guid,
                        // TimeSpan, any DateTime-like type and byte arrays, and the last branch
                        // falls back to Convert.ChangeType with the invariant culture. For
                        // example, "12.5" for a System.Decimal property becomes 12.5 whatever the
                        // server culture is.
                        if (Util.IsBlank(property.Value))
                            Entity[property.Key] = DBNull.Value;
                        else if (Entity.Properties()[property.Key].DataType.ToString().ToLower() == "system.guid")
                            Entity[property.Key] = Guid.Parse(property.Value.ToString());
                        else if (Entity.Properties()[property.Key].DataType.ToString().ToLower() == "system.timespan")
                        {
                            // TryParse is used only to turn a badly formed value into a localized
                            // error; the parsed ts is discarded and the value is parsed again
                            // below with the invariant culture.
                            if (!TimeSpan.TryParse(property.Value.ToString(), out TimeSpan ts))
                            {
                                throw new LocalizedException("LOCALIZE_7D05294A64335F7C4290431801D73658FC2FFC6A", LocalizedException.SeverityTypes.Error);

                        }
                            Entity[property.Key] = TimeSpan.Parse(property.Value.ToString(), System.Globalization.CultureInfo.InvariantCulture);
                        }
                        else if (Entity.Properties()[property.Key].DataType.ToString().ToLower().Contains("datetime"))
                        {
                            // Every "Z" character is removed before parsing, so a UTC-marked ISO
                            // string is parsed without its UTC marker. The result is then
                            // converted to the exact configured type, which is resolved by name
                            // with Type.GetType.
                            DateTime myDate = DateTime.Parse(property.Value.ToString().Replace("Z", NA));
                            Entity[property.Key] = Convert.ChangeType(myDate, Type.GetType(Entity.Properties()[property.Key].DataType), System.Globalization.CultureInfo.InvariantCulture);
                        }
                        else if (Entity.Properties()[property.Key].DataType.ToString().ToLower() == "system.byte[]")
                        {
                            // A data URL keeps only the text after "base64,", where 7 is the
                            // length of that marker. For example, "data:x;base64,AAAA" becomes
                            // "AAAA", which decodes to 3 bytes. The trimmed text is written back
                            // into the incoming pair before decoding.
                            if (property.Value.ToString().StartsWith("data:"))
                                property.Value = property.Value.ToString().Substring(property.Value.ToString().IndexOf("base64,") + 7);
                            Entity[property.Key] = Convert.FromBase64String(property.Value.ToString());
                        }
                        else
                            Entity[property.Key] = Convert.ChangeType(property.Value, Type.GetType(Entity.Properties()[property.Key].DataType), System.Globalization.CultureInfo.InvariantCulture);
                    }
                }

                //verify form session integrity
                if (ObjectName.ToLower().Equals("user_session") || ObjectName.ToLower().Equals("user_localsettings"))
                {
                    // For these two object names, the insert is refused when
                    // UseSessionSignatureKey is on and either SessionSignatureKey or
                    // SessionSignatureLocked is on. Both flags are read through ICurrent.LGetValue
                    // and Convert.ToBoolean. The checks run after values are assigned but before
                    // CanInsert and Insert, so a refusal writes nothing.
                    ICurrent iCurrent = (ICurrent)ServiceProvider.Provider.GetService(typeof(ICurrent));

                    if (Convert.ToBoolean(iCurrent.LGetValue("UseSessionSignatureKey")) && Convert.ToBoolean(iCurrent.LGetValue("SessionSignatureKey")))
                        throw new InvalidOperationException("LOCALIZE_BFE6C6FEEF6FA604E764C709056CFB434BC3A707");

                    if (Convert.ToBoolean(iCurrent.LGetValue("UseSessionSignatureKey")) && Convert.ToBoolean(iCurrent.LGetValue("SessionSignatureLocked")))
                        throw new InvalidOperationException("ERROR_SESSION_SIGNATURE_LOCKED");


                }
                // Without insert permission an InvalidOperationException is raised, which the
                // catch logs and wraps.
                if (Entity.CanInsert)
                {           
                    
                    // A false result means the entity recorded its failure, and that LastException
                    // is rethrown so it is logged with this method's context.
                    if (Entity.Insert(true, LastProcessName, LastAfterProcessName)) {
                        // ObjectWhere is taken from the entity's KeyWhereString after the insert,
                        // which lets the caller address the new record in later calls such as
                        // ReadEntity or UpdateEntity.
                        EntityHelper returnValue = new EntityHelper
                        {
                            Properties = Entity.BasicProperties(),
                            ObjectWhere = Entity.KeyWhereString,
                            ObjectName = Entity.Name,
                            JSCode = Entity.LastReturnvalues.JSCode,
                            LastProcessName = Entity.LastReturnvalues.LastProcessName,
                            LastAfterProcessName = Entity.LastReturnvalues.LastAfterProcessName,
                            WarningMessage = Entity.LastReturnvalues.WarningMessage,
                            SuccessMessage = Entity.LastReturnvalues.SuccessMessage
                        };
                        // Only when a process returned JSCode are the property values reformatted
                        // to strings by BasicPropertyCollectionProcess; otherwise they keep their
                        // native types.
                        if (!Util.IsBlank(returnValue.JSCode))
                            returnValue.Properties = BasicPropertyCollectionProcess(returnValue.Properties);
                        return returnValue;
                    }
                    else
                        throw Entity.LastException;
                }
                else
                    throw new InvalidOperationException("LOCALIZE_0BAE62936C78CE63AB1722A3E9248F4587AF222A");
            }
            catch (Exception exp)
            {
                // No where condition exists for an insert, so NA is logged in that slot.
                OBRIVIA.Environment.Sentinel.logControllerErrors(exp, OBRIVIA.Environment.Sentinel.eErrorSeverity.Error, ErrorLogDetail, ObjectName, NA, ConnStringId, "InsertEntity", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId);
                throw new LocalizedException(exp);
            }
        }

        /// <summary>
        /// Rewrites the collection's values in place and returns the same collection. Blank values
        /// are skipped. A DateTime is formatted as it stands with a literal T and Z, so
        /// 14:05:09.250 appears as "…T14:05:09.250Z", and a value whose type name contains "money"
        /// becomes its ToString() text.
        /// </summary>
        private static BasicPropertyCollection BasicPropertyCollectionProcess(BasicPropertyCollection returnValue)
        {
            foreach (BasicProperty basicProperty in returnValue.Values)
            {
                if (!Util.IsBlank(basicProperty.Value))
                {
                    if (basicProperty.Value.GetType().ToString().ToLower().Contains("datetime"))
                        basicProperty.Value = ((DateTime)basicProperty.Value).ToString("yyyy-MM-ddTHH:mm:ss.fffZ");
                    else if (basicProperty.Value.GetType().ToString().ToLower().Contains("money"))
                        basicProperty.Value = basicProperty.Value.ToString();
                }
            }
            return returnValue;
        }

        /// <summary>
        /// Loads the existing object matched by ObjectWhere, applies writable incoming values with
        /// the same conversion rules as InsertEntity, and saves them when CanUpdate allows it. It
        /// returns the refreshed properties and process outcome. ObjectWhere is not normalised
        /// here, and a blank condition passes CheckViewCondition unchecked.
        /// </summary>
        public static EntityHelper UpdateEntity(String ObjectName, String ObjectWhere, KeyValuePairs[] Properties, string LastProcessName = null, string LastAfterProcessName = null)
        {
            string ConnStringId = NA;
            try
            {
                CheckViewCondition("ERROR_OBJECT_KEY_PRIMES", ObjectWhere);
                //creates the EntityObject for the object
                EntityObject Entity = new EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken);
                ConnStringId = Entity.Configuration.ConnStringId;


                //fills up all the properties in the structure.
                foreach (KeyValuePairs property in Properties)
                {
                    // Same filter and conversion chain as in InsertEntity: read-only, non-editable
                    // or non-viewable properties are ignored, and blank values become DBNull.
                    if (!Entity.Properties()[property.Key].ClientReadOnly && Entity.Properties()[property.Key].CanEdit && Entity.Properties()[property.Key].CanView)
                    {
                        if (Util.IsBlank(property.Value))
                            Entity[property.Key] = DBNull.Value;
                        else if (Entity.Properties()[property.Key].DataType.ToString().ToLower() == "system.guid")
                            Entity[property.Key] = Guid.Parse(property.Value.ToString());
                        else if (Entity.Properties()[property.Key].DataType.ToString().ToLower() == "system.timespan")
                        {
                            if (!TimeSpan.TryParse(property.Value.ToString(), out TimeSpan ts))
                            {
                                throw new LocalizedException("LOCALIZE_7D05294A64335F7C4290431801D73658FC2FFC6A", LocalizedException.SeverityTypes.Error);
                            }
                            Entity[property.Key] = TimeSpan.Parse(property.Value.ToString(), System.Globalization.CultureInfo.InvariantCulture);
                        }
                        else if (Entity.Properties()[property.Key].DataType.ToString().ToLower().Contains("datetime"))
                        {
                            DateTime myDate = DateTime.Parse(property.Value.ToString().Replace("Z", NA));
                            Entity[property.Key] = Convert.ChangeType(myDate, Type.GetType(Entity.Properties()[property.Key].DataType), System.Globalization.CultureInfo.InvariantCulture);
                        }
                        else if (Entity.Properties()[property.Key].DataType.ToString().ToLower() == "system.byte[]")
                        {
                            if (property.Value.ToString().StartsWith("data:"))
                                property.Value = property.Value.ToString().Substring(property.Value.ToString().IndexOf("base64,") + 7);
                            Entity[property.Key] = Convert.FromBase64String(property.Value.ToString());
                        }
                        else
                            Entity[property.Key] = Convert.ChangeType(property.Value, Type.GetType(Entity.Properties()[property.Key].DataType), System.Globalization.CultureInfo.InvariantCulture);
                    }
                }

                // The permission is checked only after the values have been assigned, so a denied
                // update has still altered the in-memory entity, but nothing is saved.
                if (Entity.CanUpdate)
                {
                    if (Entity.Update(true, LastProcessName, LastAfterProcessName))
                    {
                        EntityHelper returnValue = new EntityHelper
                        {
                            Properties = Entity.BasicProperties(),
                            ObjectWhere = Entity.KeyWhereString,
                            ObjectName = Entity.Name,
                            JSCode = Entity.LastReturnvalues.JSCode,
                            LastProcessName = Entity.LastReturnvalues.LastProcessName,
                            LastAfterProcessName = Entity.LastReturnvalues.LastAfterProcessName,
                            WarningMessage = Entity.LastReturnvalues.WarningMessage,
                            SuccessMessage = Entity.LastReturnvalues.SuccessMessage
                        };
                        if (!Util.IsBlank(returnValue.JSCode))
                            returnValue.Properties = BasicPropertyCollectionProcess(returnValue.Properties);
                        return returnValue;
                    }
                    else
                        throw Entity.LastException;
                }
                else
                    throw new InvalidOperationException("LOCALIZE_36B4DD44C42E00C8386F18BE10D2DF45F405BCF4");
            }
            catch (Exception exp)
            {
                OBRIVIA.Environment.Sentinel.logControllerErrors(exp, OBRIVIA.Environment.Sentinel.eErrorSeverity.Error, ErrorLogDetail, ObjectName, ObjectWhere, ConnStringId, "UpdateEntity", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId);
                throw new LocalizedException(exp);
            }
        }

        /// <summary>
        /// Returns the delete-confirmation text from either the collection or the single object,
        /// depending on configuration. Errors are wrapped but not logged here.
        /// </summary>
        public static string GetDeleteConfirm(String ObjectName, String ObjectWhere)
        {
            try
            {
                CheckViewCondition("ERROR_OBJECT_KEY_PRIMES", ObjectWhere);
                if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                    return new EntityCollection(ObjectName, ObjectWhere, GlobalVars.ConfToken).DeleteConfirm;
                else
                    return new EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken).DeleteConfirm;
            }
            catch (Exception exp)
            {
                throw new LocalizedException(exp);
            }
        }

        /// <summary>
        /// Routes a delete to DeleteCollection or DeleteEntity by configuration, and the collection
        /// path ignores both process names. Those methods already log and wrap their own failures,
        /// and their LocalizedException is passed to LocalizedException once more here.
        /// </summary>
        public static EntityHelper Delete(String ObjectName, String ObjectWhere, String LastProcessName = null, String LastAfterProcessName = null)
        {
            try
            {
                if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                    return DeleteCollection(ObjectName, ObjectWhere);
                else
                    return DeleteEntity(ObjectName, ObjectWhere, LastProcessName, LastAfterProcessName);
            }
            catch (Exception exp)
            {
                throw new LocalizedException(exp);
            }
        }

        /// <summary>
        /// Deletes the single object matched by ObjectWhere and returns only the process outcome,
        /// because no record is left to describe.
        /// </summary>
        public static EntityHelper DeleteEntity(String ObjectName, String ObjectWhere, String LastProcessName = null, String LastAfterProcessName = null)
        {
            string ConnStringId = NA;
            try
            {
                CheckViewCondition("ERROR_OBJECT_KEY_PRIMES", ObjectWhere);
                EntityObject Entity = new EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken);

                ConnStringId = Entity.Configuration.ConnStringId;
                // Since && binds tighter than ||, this reads CanDelete || (ObjectWhere not blank
                // && IsNew). A delete is therefore also attempted without CanDelete when a
                // condition was given and the entity reports IsNew.
                if (Entity.CanDelete || !Util.IsBlank(ObjectWhere) && Entity.IsNew)
                {
                    if (Entity.Delete(true, LastProcessName, LastAfterProcessName))
                        return new EntityHelper()
                        {
                            JSCode = Entity.LastReturnvalues.JSCode,
                            LastProcessName = Entity.LastReturnvalues.LastProcessName,
                            LastAfterProcessName = Entity.LastReturnvalues.LastAfterProcessName,
                            WarningMessage = Entity.LastReturnvalues.WarningMessage,
                            SuccessMessage = Entity.LastReturnvalues.SuccessMessage
                        };
                    else
                        throw Entity.LastException;
                }
                else
                    throw new InvalidOperationException("LOCALIZE_FC00F59D41673291CD4DA0553ED8A5A016A9FA79");
            }
            catch (Exception exp)
            {
                OBRIVIA.Environment.Sentinel.logControllerErrors(exp, OBRIVIA.Environment.Sentinel.eErrorSeverity.Error, ErrorLogDetail, ObjectName, ObjectWhere, ConnStringId, "DeleteEntity", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId);
                throw new LocalizedException(exp);
            }
        }

        /// <summary>
        /// Deletes every member of the collection matched by ObjectWhere and returns an empty
        /// helper on success.
        /// </summary>
        private static EntityHelper DeleteCollection(String ObjectName, String ObjectWhere)
        {
            string ConnStringId = NA;
            // A blank condition is rejected before the try block, so this exception is not logged
            // here; it reaches the caller's wrapping in Delete.
            if (Util.IsBlank(ObjectWhere))
                throw new InvalidOperationException("LOCALIZE_357613B5F71A931E6E03CFF78D239C8A389F16C8");
            try
            {
                CheckViewCondition("ERROR_OBJECT_KEY_PRIMES", ObjectWhere);
                EntityCollection Entity = new EntityCollection(ObjectName, ObjectWhere, GlobalVars.ConfToken);

                ConnStringId = Entity.Configuration.ConnStringId;
                // Delete permission is read from the configuration of the collection's
                // DefaultChild, not from the collection itself.
                if (GlobalVars.ConfToken.ObjectsConfiguration[Entity.Configuration.DefaultChild].CanDelete)
                {
                    // On failure the exception recorded by the collection's DataManager is
                    // rethrown, not one kept on the collection.
                    if (Entity.Delete(false))
                        return new EntityHelper();
                    else
                        throw Entity.DataManager.LastException;
                }
                else
                    throw new InvalidOperationException("LOCALIZE_FC00F59D41673291CD4DA0553ED8A5A016A9FA79");
            }
            catch (Exception exp)
            {
                OBRIVIA.Environment.Sentinel.logControllerErrors(exp, OBRIVIA.Environment.Sentinel.eErrorSeverity.Error, ErrorLogDetail, ObjectName, ObjectWhere, ConnStringId, "DeleteEntity", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId);
                throw new LocalizedException(exp);
            }
        }


        /// <summary>
        /// This function returns the collection of processes to be performed in the user interface.
        /// </summary>
        /// <param name="ObjectName">Object name to look for processes</param>
        /// <param name="ObjectWhere">Object where sentence to define keys conditions</param>
        /// <param name="Options">Process option for menu 'M', buttons 'B' or all 'A' = all</param>
        /// <param name="Defaults">Default definitions for processes</param>
        /// <returns>Navigation nodes with processes definition</returns>
        public static NavigationNodes GetProcesses(String ObjectName, String ObjectWhere, String Options, KeyValuePairs[] Defaults = null)
        {
            // Options picks the process nodes: blank returns four nodes (button, menu, report and
            // the entity's default node), while "b", "m" or "r", in any case, return just one. Any
            // other value, including "a", returns an empty collection. Defaults are not passed to
            // the report node.
            string ConnStringId = NA;
            try
            {
                CheckViewCondition("ERROR_OBJECT_KEY_PRIMES", ObjectWhere);
                IEntity Entity;
                if (!GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                    Entity = new EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken);
                else
                    Entity = new EntityCollection(ObjectName, ObjectWhere, GlobalVars.ConfToken);

                ConnStringId = Entity.Configuration.ConnStringId;

                NavigationNodes returnValue = new NavigationNodes();

                if (Util.IsBlank(Options))
                {
                    returnValue.Add(Entity.NavigationNode(eNodeType.EntityButtonProcess, Defaults));
                    returnValue.Add(Entity.NavigationNode(eNodeType.EntityMenuProcess, Defaults));
                    returnValue.Add(Entity.NavigationNode(eNodeType.EntityReportProcess));
                    returnValue.Add(Entity.NavigationNode());
                }
                else if (Options.ToLower() == "b")
                    returnValue.Add(Entity.NavigationNode(eNodeType.EntityButtonProcess, Defaults));
                else if (Options.ToLower() == "m")
                    returnValue.Add(Entity.NavigationNode(eNodeType.EntityMenuProcess, Defaults));
                else if (Options.ToLower() == "r")
                    returnValue.Add(Entity.NavigationNode(eNodeType.EntityReportProcess));

                return returnValue;
            }
            catch (Exception exp)
            {
                OBRIVIA.Environment.Sentinel.logControllerErrors(exp, OBRIVIA.Environment.Sentinel.eErrorSeverity.Error, ErrorLogDetail, ObjectName, ObjectWhere, ConnStringId, "GetProcesses", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId);
                throw new LocalizedException(exp);
            }
        }


        /// <summary>
        /// Returns silently for a blank condition. An encrypted condition is decrypted first so
        /// that SQLUtilities.InvalidConditionReason inspects the plain text. A null reason means
        /// the condition is accepted; otherwise a LocalizedException is raised carrying the given
        /// name and the reason. The decrypted text stays local, so callers keep passing the
        /// original value on.
        /// </summary>
        public static void CheckViewCondition(string name, String condition)
        {

            if (Util.IsBlank(condition))
                return;

            Encryption encription = new Encryption();
            if (encription.IsEncrypted(condition))
                condition = encription.DeCrypt(condition);

            String invalidConditionReason = SQLUtilities.InvalidConditionReason(condition);

            if (invalidConditionReason != null)
                throw new LocalizedException("ERROR_INVALID_VIEW_CONDITION",new String[] { name, invalidConditionReason });
        }
        /// <summary>
        /// This function gets a view for an objects.
        /// </summary>
        /// <param name="ObjectName">Object Name</param>
        /// <param name="ObjectWhere">Object Where</param>
        /// <param name="ViewName">View name</param>
        /// <param name="Page">Page number</param>
        /// <param name="PageSize">Page size</param>
        /// <param name="Filter">Complete (object properties) Filter to be applied</param>
        /// <param name="OrderBy">Ordering properties</param>
        /// <param name="WithDescrips">With description properties included</param>
        /// <param name="Defaults">Default values before performing the object view action</param>
        /// <returns>The object view in page format</returns>
        public static List<BaseCollection> GetView(String ObjectName, String ObjectWhere, String ViewName, String Page, String PageSize, String Filter, String OrderBy, bool WithDescrips = false, KeyValuePairs[] Defaults = null)
        {
            // Page defaults to "0" and PageSize to "5000", and both are passed to int.Parse, so
            // non-numeric text raises a FormatException that the catch logs and wraps.
            string ConnStringId = NA;
            try
            {
                if (ObjectWhere == null)
                    ObjectWhere = NA;
                if (Util.IsBlank(Page))
                    Page = "0";

                if (Util.IsBlank(PageSize))
                    PageSize = "5000";
                if (Util.IsBlank(Filter))
                    Filter = NA;
                if (Util.IsBlank(OrderBy))
                    OrderBy = NA;
                CheckViewCondition("ERROR_OBJECT_KEY_PRIMES", ObjectWhere);
                CheckViewCondition("ERROR_FILTER", Filter);
              
                // Four paths follow. Without a view name, a collection is paged with GetPageData
                // and a single object returns its full data. With a view name, both kinds go
                // through GetDataView. Every path converts the table with
                // SQLUtilities.DataTableToList.
                if (Util.IsBlank(ViewName))
                {
                    if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                    {
                        EntityCollection Entity = new EntityCollection(ObjectName, ObjectWhere, GlobalVars.ConfToken);

                        // GetPageData takes WithDescrips before OrderBy, unlike GetDataView, whose
                        // OrderBy follows Filter directly.
                        DataTable dt = Entity.GetPageData(int.Parse(Page), int.Parse(PageSize), Filter, WithDescrips, OrderBy);
                        ConnStringId = Entity.Configuration.ConnStringId;
                        return SQLUtilities.DataTableToList(dt, GlobalVars.ConfToken);

                    }
                    else
                    {
                        EntityObject Entity = new EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken);

                        // When the entity reports IsNew, an empty list is returned without a
                        // permission check or a view log entry.
                        if (!Entity.IsNew)
                        {

                            if (!Entity.CanView)
                                throw new InvalidOperationException("LOCALIZE_B602D53D629D3B0C9B0233B1EE1873CDA7569E7F");
                            // Only the first table of GetData is returned, and the view is logged
                            // through LogView after the data has been read.
                            DataTable dt = Entity.GetData.Tables[0];
                            ConnStringId = Entity.Configuration.ConnStringId;

                            Entity.LogView();
                            return SQLUtilities.DataTableToList(dt, GlobalVars.ConfToken);
                        }
                        else
                            return new List<BaseCollection>();
                    }
                }
                else
                {
                    if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                    {
                        EntityCollection Entity = new EntityCollection(ObjectName, ObjectWhere, GlobalVars.ConfToken);


                        // Defaults are used only on the named-view paths, and ViewName selects
                        // which view definition the collection applies.
                        DataTable dt = Entity.GetDataView(ViewName, int.Parse(Page), int.Parse(PageSize), Filter, OrderBy, null, Defaults);
                        ConnStringId = Entity.Configuration.ConnStringId;


                        return SQLUtilities.DataTableToList(dt, GlobalVars.ConfToken);
                    }
                    else
                    {
                        EntityObject Entity = new EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken);

                        // The object overload of GetDataView takes an extra NA argument before the
                        // null and Defaults. This path has no CanView check of its own and logs
                        // the view after reading.
                        DataTable dt = Entity.GetDataView(ViewName, int.Parse(Page), int.Parse(PageSize), Filter, OrderBy, NA, null, Defaults);
                        ConnStringId = Entity.Configuration.ConnStringId;

                        Entity.LogView();
                        return SQLUtilities.DataTableToList(dt, GlobalVars.ConfToken);
                    }

                }

            }
            catch (Exception exp)
            {
                OBRIVIA.Environment.Sentinel.logControllerErrors(exp, OBRIVIA.Environment.Sentinel.eErrorSeverity.Error, ErrorLogDetail, ObjectName, ObjectWhere, ConnStringId, "GetView", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId);
                throw new LocalizedException(exp);
            }
        }




        /// <summary>
        /// Returns the row count of a view for either a collection or a single object, after both
        /// the key condition and the filter pass CheckViewCondition. Filter is not normalised, so a
        /// blank filter is skipped by the check and passed on as given.
        /// </summary>
        public static int GetViewCount(String ObjectName, String ObjectWhere, String ViewName, String Filter)
        {
            string ConnStringId = NA;
            try
            {
                if (ObjectWhere == null)
                    ObjectWhere = NA;
                CheckViewCondition("ERROR_OBJECT_KEY_PRIMES", ObjectWhere);
                CheckViewCondition("ERROR_FILTER", Filter);


                if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                {
                    EntityCollection Entity = new EntityCollection(ObjectName, ObjectWhere, GlobalVars.ConfToken);
                    ConnStringId = Entity.Configuration.ConnStringId;


                    return Entity.GetDataViewCount(ViewName, Filter);

                }
                else
                {

                    EntityObject Entity = new EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken);

                    ConnStringId = Entity.Configuration.ConnStringId;

                    return Entity.GetDataViewCount(ViewName, Filter);
                }
            }
            catch (Exception exp)
            {
                OBRIVIA.Environment.Sentinel.logControllerErrors(exp, OBRIVIA.Environment.Sentinel.eErrorSeverity.Error, ErrorLogDetail, ObjectName, ObjectWhere, ConnStringId, "GetViewCount", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId);
                throw new LocalizedException(exp);
            }
        }


        /// <summary>
        /// This function returns the columns names list for a list of fields.
        /// </summary>
        /// <param name="ObjectName">Object Name</param>
        /// <param name="ViewName">View name</param>
        /// <returns>The list of columns names.</returns>
        public static List<BaseCollection> GetViewColumnsNames(String ObjectName, String ViewName)
        {
            try
            {
                // For a collection, the name is swapped for its child's ObjectName, so column
                // names always come from a single-object configuration. The object is then built
                // without a where condition, and failures are wrapped but not logged.
                if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                    ObjectName = new EntityCollection(ObjectName, GlobalVars.ConfToken).ChildConfiguration.ObjectName;
                return new EntityObject(ObjectName, GlobalVars.ConfToken).GetViewColumnsNames(ViewName, NA);

            }
            catch (Exception exp)
            {
                throw new LocalizedException(exp);
            }
        }

        /// <summary>
        /// This function returns the list and values of the first template of the default template list.
        /// </summary>
        /// <param name="ObjectName">Object Name</param>
        /// <param name="ObjectWhere">Filter Where</param>
        /// <param name="TemplateType">Template type name</param>
        /// <param name="Page">Values Page</param>
        /// <param name="PageSize">Values page size</param>
        /// <param name="Filter">Filter to return values</param>
        /// <param name="OrderBy">Values OrderBy</param>
        /// <returns>The list and values.</returns>
        public static TemplateHelper GetTemplateByType(String ObjectName, String ObjectWhere, String TemplateType, String Page, String PageSize, String Filter, String OrderBy)
        {
            // Requires both an object name and a template type, then delegates to GetTemplate with
            // TemplateId set to NA so that the first template of that type is chosen.
            try
            {
                if (Util.IsBlank(ObjectName))
                    throw new LocalizedException("WRN_REQUIRED_OBJECT", LocalizedException.SeverityTypes.Error);
                if (Util.IsBlank(TemplateType))
                    throw new LocalizedException("LOCALIZE_FC99FD426C38270AAC2E8EB6922B5C65FEC5D3C0", LocalizedException.SeverityTypes.Error);

                return GetTemplate(ObjectName, ObjectWhere, NA, TemplateType, Page, PageSize, Filter, OrderBy);


            }
            catch (Exception exp)
            {
                // "Templates" fills the ConnStringId slot of the log entry, because no entity is
                // built in this method.
                OBRIVIA.Environment.Sentinel.logControllerErrors(exp, OBRIVIA.Environment.Sentinel.eErrorSeverity.Error, ErrorLogDetail, ObjectName, ObjectWhere, "Templates", "GetTemplateByType", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId);
                throw new LocalizedException(exp);
            }
        }

        /// Returns values for a specific template type.
        /// <param name="ObjectName">Object Name</param>
        /// <param name="ObjectWhere">Filter Where</param>
        /// <param name="TemplateId">Template identification name</param>
        /// <param name="Page">Values Page</param>
        /// <param name="PageSize">Values page size</param>
        /// <param name="Filter">Filter to return values</param>
        /// <param name="OrderBy">Values OrderBy</param>
        /// <returns>The list and values.</returns>
        public static TemplateHelper GetTemplateById(String ObjectName, String ObjectWhere, String TemplateId, String Page, String PageSize, String Filter, String OrderBy)
        {
            // Requires both an object name and a template id, then delegates to GetTemplate with
            // TemplateType set to NA so the template is fetched by id.
            try
            {
                if (Util.IsBlank(ObjectName))
                    throw new LocalizedException("WRN_REQUIRED_OBJECT", LocalizedException.SeverityTypes.Error);
                if (Util.IsBlank(TemplateId))
                    throw new LocalizedException("LOCALIZE_DC8CE8F15FC708869137C7ECCB1B5363706565D7", LocalizedException.SeverityTypes.Error);

                return GetTemplate(ObjectName, ObjectWhere, TemplateId, NA, Page, PageSize, Filter, OrderBy);


            }
            catch (Exception exp)
            {
                OBRIVIA.Environment.Sentinel.logControllerErrors(exp, OBRIVIA.Environment.Sentinel.eErrorSeverity.Error, ErrorLogDetail, ObjectName, ObjectWhere, "Templates", "GetTemplateById", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId);
                throw new LocalizedException(exp);
            }
        }


        /// Returns values for the first template of the default template list.
        /// <param name="ObjectName">Object Name</param>
        /// <param name="ObjectWhere">Filter Where</param>
        /// <param name="TemplateId">Template identification name, if TemplateId is not provided the first tebmplate is provided.</param>
        /// <param name="TemplateType">Template type filter for the template list.</param>
        /// <param name="Page">Values Page</param>
        /// <param name="PageSize">Values page size</param>
        /// <param name="Filter">Filter to return values</param>
        /// <param name="OrderBy">Values OrderBy</param>
        /// <returns>The list and values.</returns>
        private static TemplateHelper GetTemplate(String ObjectName, String ObjectWhere, String TemplateId, String TemplateType, String Page, String PageSize, String Filter, String OrderBy)
        {
            // Both references start as null, and only the one that matches the configuration is
            // assigned; IsCollection records which one was used.
            EntityObject Entity = null;
            EntityCollection Collect = null;
            Template Template;
            try
            {
                if (Util.IsBlank(ObjectName))
                    throw new LocalizedException("WRN_REQUIRED_OBJECT", LocalizedException.SeverityTypes.Error);
                    if (ObjectWhere == null)
                    ObjectWhere = NA;
    
                // Unlike GetView, a missing page size falls back to the DefaultPageSize constant.
                if (Util.IsBlank(Page))
                    Page = "0";
                if (Util.IsBlank(PageSize))
                    PageSize = DefaultPageSize.ToString();
                if (Util.IsBlank(Filter))
                    Filter = NA;
                if (Util.IsBlank(OrderBy))
                    OrderBy = NA;
                CheckViewCondition("ERROR_OBJECT_KEY_PRIMES", ObjectWhere);
                CheckViewCondition("ERROR_FILTER", Filter);



                bool IsCollection = false;
                if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                {
                    Collect = new EntityCollection(ObjectName, ObjectWhere, GlobalVars.ConfToken);
                    IsCollection = true;
                    // Without a TemplateId the first value of the type-filtered template list is
                    // used, and First throws InvalidOperationException when that list is empty.
                    if (Util.IsBlank(TemplateId))
                        Template = Collect.GetTemplateList(TemplateType).Values.First();
                    else
                        Template = Collect.GetTemplate(TemplateId);

                }
                else
                {
                    Entity = new EntityObject(ObjectName, ObjectWhere, GlobalVars.ConfToken);
                    // Only the single-object path checks CanView; the collection path goes
                    // straight to template lookup.
                    if (!Entity.CanView)
                        throw new InvalidOperationException("LOCALIZE_B602D53D629D3B0C9B0233B1EE1873CDA7569E7F");
                    if (Util.IsBlank(TemplateId))
                        Template = Entity.GetTemplateList(TemplateType).Values.First();
                    else
                        Template = Entity.GetTemplate(TemplateId);
                }
                // The template's where sentence is added to the caller's filter. For example,
                // Filter "A = 1" with WhereSentence "B = 2" gives "A = 1 AND (B = 2)". A blank
                // filter is replaced by the where sentence alone.
                if (!Util.IsBlank(Template.WhereSentence))
                {
                    if (Util.IsBlank(Filter)) Filter = Template.WhereSentence;
                    else Filter = Filter + " AND (" + Template.WhereSentence + ")";
                }


                DataTable dt;
                if (IsCollection)
                {
                    // A collection template without a data view is paged with WithDescrips fixed
                    // at false; one with a view uses GetDataView.
                    if (Util.IsBlank(Template.DataViewName))
                        dt = Collect.GetPageData( int.Parse(Page), int.Parse(PageSize), Filter, false, OrderBy);
                    else
                        dt = Collect.GetDataView(Template.DataViewName, int.Parse(Page), int.Parse(PageSize), Filter, OrderBy);

                }
                else
                {
                    // A single-object template without a data view returns the object's full first
                    // table, ignoring page, filter and ordering.
                    if (!Util.IsBlank(Template.DataViewName))
                        dt = Entity.GetDataView(Template.DataViewName, int.Parse(Page), int.Parse(PageSize), Filter, OrderBy);
                    else
                        dt = Entity.GetData.Tables[0];

                }

                // The rows are keyed by List.SetTableDataKeys using the object name passed in,
                // even when that name is a collection.
                return new TemplateHelper()
                {
                    Template = Template,
                    TemplateData = List.SetTableDataKeys(SQLUtilities.DataTableToList(dt, GlobalVars.ConfToken), ObjectName, false)
                };
            }
            catch (Exception exp)
            {
                // Failures are wrapped with this method's name and Error severity but not logged,
                // because the public callers above log them.
                throw new LocalizedException(exp, "GetTemplate", LocalizedException.SeverityTypes.Error);
            }
            finally
            {
                // The locals are cleared only after the return value is built, and the
                // TemplateHelper already holds its own reference to the template.
                Collect = null;
                Entity = null;
                Template = null;
            }


        }


        /// <summary>
        /// This function gets the configuration for the given object.
        /// </summary>
        /// <param name="ObjectName">object name</param>
        /// <returns>Configuration information</returns>
        public static ObjBasicConfig getConfig(String ObjectName)
        {
            // For a collection, the configuration of its DefaultChild is returned instead, so
            // callers always receive a single-object configuration.
            try
            {
                if (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                    ObjectName = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].DefaultChild;


                return GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].getObjBasicConfig();

            }
            catch (Exception exp)
            {
                // The name logged is the resolved child name when the swap above had already
                // happened.
                OBRIVIA.Environment.Sentinel.logControllerErrors(exp, OBRIVIA.Environment.Sentinel.eErrorSeverity.Error, ErrorLogDetail, ObjectName, NA, "Templates", "getConfig", GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId);
                throw new LocalizedException(exp);
            }
        }


        /// <summary>
        /// Serializable result of the entity operations. ReadEntity fills only Properties;
        /// InsertEntity and UpdateEntity fill every member; DeleteEntity fills only the process and
        /// message members; DeleteCollection leaves all of them unset.
        /// </summary>
        [Serializable]
        public class EntityHelper
        {
            /// <summary>
            /// Property values after the conversion for the client, either raw types or strings
            /// when JSCode was returned.
            /// </summary>
            public BasicPropertyCollection Properties { get; set; }
            public String ObjectName { get; set; }
            /// <summary>
            /// Key condition of the record written, taken from KeyWhereString after an insert or
            /// update.
            /// </summary>
            public String ObjectWhere { get; set; }
            public String JSCode { get; set; }
            public String WarningMessage { get; set; }
            public String SuccessMessage { get; set; }
            /// <summary>
            /// Process names reported by the entity after the operation, copied from
            /// LastReturnvalues.
            /// </summary>
            public String LastProcessName { get; set; }
            public String LastAfterProcessName { get; set; }  

        }

        /// <summary>
        /// Serializable result of GetTemplate that pairs the chosen template definition with its
        /// rows after SetTableDataKeys has been applied.
        /// </summary>
        [Serializable]
        public class TemplateHelper
        {
            public Template Template { get; set; }
            public List<BaseCollection> TemplateData { get; set; }

        }

    }
}
