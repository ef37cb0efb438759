/*
 * Handles the message feed attached to records of configured objects: it reads messages for a
 * record, posts new messages and replies, edits and deletes them, and lists the people who can be
 * mentioned. Each public method first loads the object's row from SConfiguration_L, which supplies
 * the primary-key column name, the mention flags and the mention data source. It then checks
 * permissions on the message entity and, where used, on the target record. After writing a
 * message, SetMessage and UpdateMessage read the row back into a MessageResult and, when mentions
 * are enabled, store chatter notifications and send templated mails. Every exception is rethrown
 * as a Fatal LocalizedException.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OBRIVIA.Data;
using OBRIVIA.Objects;
using OBRIVIA.Exceptions;
using OBRIVIA.Utilities.General;
using OBRIVIA.Web;
using Newtonsoft.Json;
using System.Data;
using System.Net.Http;
using System.Drawing;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Localization;
using OBRIVIA.Mails;
using OBRIVIA.Caching;

namespace OBRIVIA.UI
{
    public class Chatter
    {
        /// <summary>
        /// Lock object used only by GetMailTemplate, so the cache check and the database fill
        /// happen as one step.
        /// </summary>
        static object obj = new object();
        /// <summary>
        /// Shape returned to callers for one message; fields are filled from the columns of the
        /// message data view.
        /// </summary>
        [Serializable()]
        public class MessageResult
        {
            /// <summary>
            /// Parsed from the row's id column, or Guid.Empty when the row could not be read back
            /// after a write.
            /// </summary>
            public Guid messageId;
            public string avatar;
            public string author;
            public string userOwner;
            public DateTime insertionDate;
            public string content;
            public string contentMarked;
            public string parentMessage;
            /// <summary>
            /// Filled with Convert.ToInt16, so a count above 32767 throws and becomes a Fatal
            /// LocalizedException.
            /// </summary>
            public int attachmentsCount;
            public string loginOwner;
            
            /// <summary>
            /// Starts empty, and GetMessages, SetMessage and UpdateMessage all return it empty;
            /// only attachmentsCount reports how many files a message has.
            /// </summary>
            public List<DocumentManager.DocumentResult> attachments = new List<DocumentManager.DocumentResult>();
        }

        /// <summary>
        /// One uploaded file: its name and its content as base64, passed unchanged to
        /// DocumentManager.SetDocument.
        /// </summary>
        public class Attachment
        {
            public string name { get; set; }
            public string base64 { get; set; }
        }

        /// <summary>
        /// One entry a user can mention; email stays null unless the source row had an address
        /// matching the pattern in SetMentions.
        /// </summary>
        public class MentionsResult
        {
            public string id { get; set; }
            public string name { get; set; }
            public string avatar { get; set; }
            public string type { get; set; }
            public string email { get; set; }
        }

        /// <summary>
        /// Result of SetMentions: the mention list plus the object's MentCustomOptions text passed
        /// through as stored.
        /// </summary>
        public class MentionsConfig
        {
            public List<MentionsResult> mentionsResult { get; set; }
            public string customOptions { get; set; }
        }

        /// <summary>
        /// Doubles each single quote so the value can sit inside a single-quoted SQL literal; for
        /// example it's becomes it''s, and null comes back as null.
        /// </summary>
        private static string EscapeSqlValue(string value)
        {
            return value?.Replace("'", "''");
        }

        /// <summary>
        /// Returns the mail template body, read once from the settings table and then served from
        /// the cache.
        /// </summary>
        private static string GetMailTemplate(OBRIVIA.Data.DataManager dataManager)
        {
            string template = string.Empty;
            string cacheKey = "Telnovik_MessageTemplate";
            // The whole check-and-fill runs under the lock, so concurrent callers run the settings
            // query at most once while the cache entry exists.
            lock (obj)
            {
                template = MyCache.GetItem(cacheKey)?.ToString();
                // A cached empty string is not null, so an empty template is cached too and is not
                // queried again.
                if (template == null)
                {
                    string val = dataManager.GetValue("SELECT ItemValue FROM TelnovikInternal_Setting WHERE ItemId = 'MessageTemplate'", null).ToString();
                    template = string.IsNullOrWhiteSpace(val) ? string.Empty : val;
                    MyCache.AddItem(cacheKey, template, -1);
                    // The data manager passed in is closed only on a cache miss; on a hit it is
                    // left as it was.
                    dataManager.Close();
                }
            }
            return template;
        }

        /// <summary>
        /// Builds the inline images for a mention mail as base64 strings keyed by content-ID name;
        /// ForChatter_img matches the cid:ForChatter_img reference in the link SetMessage builds.
        /// </summary>
        private static Dictionary<string, string> ParseImagesInMail(OBRIVIA.Data.DataManager dataManager, string avatar)
        {
            string apartStickerImg = Util.imgPathToB64(GlobalVars.ConfToken.MapPath(dataManager.GetValue("SELECT ItemValue FROM TelnovikInternal_Setting WHERE ItemId = 'Telnovik_ToChatterImg'", null).ToString() ?? string.Empty));
            // A null avatar becomes an empty path before MapPath.
            string avatarImg = Util.imgPathToB64(GlobalVars.ConfToken.MapPath(avatar ?? string.Empty)); ;
            string ForChatterImg = Util.imgPathToB64(GlobalVars.ConfToken.MapPath("~/Images/Icons/ForChatter.png"));

            return new()
            {
                { "apart_sticker_img", apartStickerImg },
                { "avatar_img", avatarImg },
                { "ForChatter_img", ForChatterImg }
            };
        }

        /// <summary>
        /// Returns the messages on one record together with their direct replies, after checking
        /// that the user may view the message collection and the record itself.
        /// </summary>
        public static List<MessageResult> GetMessages(string ObjectName, string ObjectId)
        {
            try
            {
                string DestinationTableName = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].TableName;
                EntityObject eoMessage, eoDestinationObject, eoDestinationConfigObject;
                List<MessageResult> lstMessages;

                // The configuration row supplies the record's primary-key column name, which is
                // used on the next line to load the exact target record.
                eoDestinationConfigObject = new("SConfiguration", "SELECT * FROM SConfiguration_L WITH(NOLOCK) WHERE UPPER(ObjectName) = '" + EscapeSqlValue(ObjectName) + "'", GlobalVars.ConfToken);
                eoDestinationObject = new(ObjectName, DestinationTableName + " WHERE " + eoDestinationConfigObject["PK"].ToString() + "='" + EscapeSqlValue(ObjectId) + "'", GlobalVars.ConfToken);

                eoMessage = new("TelnovikInternal_Message", GlobalVars.ConfToken);

                // Both rights are needed: viewing the message collection and viewing the specific
                // record.
                if (eoMessage.CanViewCollection && eoDestinationObject.CanView)
                {
                    // Top-level messages store the destination object name and id, and replies
                    // store only DestinationParentMessage. The second half of the filter therefore
                    // adds replies whose parent is a top-level message of this record. A reply to
                    // a reply is not included, because its parent has no destination fields.
                    DataTable dtMessages = eoMessage.GetDataView("id,DestinationObjectName,DestinationObjectId,UserOwner,LoginOwner,ParentMessage,InsertionDate,Content,ContentMarked,InternalAvatar,InternalAuthor,DestinationParentMessage,AttachmentsCount",0,5000,
                                                            $"(DestinationObjectName = '{EscapeSqlValue(ObjectName)}' AND DestinationObjectId = '{EscapeSqlValue(ObjectId)}') OR DestinationParentMessage IN (SELECT Id FROM TelnovikInternal_Message WITH(NOLOCK) WHERE DestinationObjectName ='{EscapeSqlValue(ObjectName)}' AND DestinationObjectId = '{EscapeSqlValue(ObjectId)}')",
                                                            string.Empty, string.Empty, null, null, false);

                    lstMessages = new();

                    foreach (DataRow row in dtMessages.Rows)
                    {
                        #region Users
                        // Messages without a user owner are shown under their login name, and the
                        // avatar is set to the literal text Null rather than left empty.
                        if(Convert.IsDBNull(row["UserOwner"]))
                        {
                            row["InternalAuthor"] = Convert.ToString(row["LoginOwner"]);
                            row["InternalAvatar"] = Convert.ToString("Null");    
                        }
                        #endregion  

                        lstMessages.Add(new()
                            {
                            messageId = Guid.Parse(row["id"].ToString()),
                            avatar = row["InternalAvatar"].ToString(),
                            author = row["InternalAuthor"].ToString(),
                            userOwner = row["UserOwner"].ToString(),
                            loginOwner = row["LoginOwner"].ToString(),
                            insertionDate = Convert.ToDateTime(row["InsertionDate"]),
                            content = row["Content"].ToString(),
                            contentMarked = row["ContentMarked"].ToString(),
                            parentMessage = row["DestinationParentMessage"].ToString(),
                            attachmentsCount = Convert.ToInt16(row["AttachmentsCount"])
                        });
                    }
                } 
                else
                {
                    // This permission error is raised inside the try, so the catch below rewraps
                    // it and callers receive it as Fatal.
                    throw new LocalizedException("No_puedes_ver_la_coleccion_de_mensajes_de_OBRIVIA",LocalizedException.SeverityTypes.Error,"Get Permissions");
                }
                return lstMessages;
            }
            catch (Exception ex)
            {
                // Every failure, including the permission error above, reaches the caller as a
                // Fatal LocalizedException.
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Fatal);
            }
           
        }


        /// <summary>
        /// Creates a message on a record, or a reply when DestinationParentMessage is given, stores
        /// its attachments, and returns it as read back from the data view. When the object's
        /// configuration allows mentions, it also stores one chatter entry with a notification per
        /// mentioned entry and mails each mentioned entry that has an Email value.
        /// </summary>
        public static MessageResult SetMessage(string DestinationObjectName, string DestinationObjectId,Guid? DestinationParentMessage, string Content, Attachment[] Attachments, string ContentMarked, string Mentions,string ChatterLink, string Defaults = null)
        {
            try
            {
            
            string DestinationTableName = GlobalVars.ConfToken.ObjectsConfiguration[DestinationObjectName].TableName;

            EntityObject eoDestinationConfigObject = new("SConfiguration", "SELECT * FROM SConfiguration_L WITH(NOLOCK) WHERE UPPER(ObjectName) = '" + EscapeSqlValue(DestinationObjectName) + "'", GlobalVars.ConfToken);
            EntityObject eoDestinationObject = new(DestinationObjectName, DestinationTableName + " WHERE " + eoDestinationConfigObject["PK"].ToString() + "='" + EscapeSqlValue(DestinationObjectId) + "'", GlobalVars.ConfToken);
            EntityObject eoMessage = new("TelnovikInternal_Message", GlobalVars.ConfToken);

            // Requires insert rights on messages and view rights on the target record.
            if (eoMessage.CanInsert && eoDestinationObject.CanView)
            {
                // A reply stores only its parent id and no destination fields, which is why
                // GetMessages finds replies through the parent.
                if (Util.IsNull(DestinationParentMessage))
                {
                    eoMessage["DestinationObjectName"] = DestinationObjectName;
                    eoMessage["DestinationObjectId"] = DestinationObjectId;
                } else
                {
                    eoMessage["DestinationParentMessage"] = DestinationParentMessage;
                }
                eoMessage["Content"] = Content;
                eoMessage["ContentMarked"] = ContentMarked;

                // Owner id and login come from the current security context, not from the caller.
                eoMessage["UserOwner"] = GlobalVars.ConfToken.UserSecurity.UserId;
                eoMessage["LoginOwner"] = GlobalVars.ConfToken.UserSecurity.UserName;

                // Attachments are stored after the insert because they are keyed by the new
                // message's id.
                if (eoMessage.Insert(true))
                {
                    //Ficheros
                    if (Attachments != null && Attachments.Count() > 0)
                    {
                        foreach (Attachment file in Attachments)
                        {
                            DocumentManager.SetDocument("TelnovikInternal_Message", eoMessage["id"].ToString(), file.name, DocumentManager.TYPE_TELNOVIK_ATTACH, file.base64, null, null, null, DocumentManager.BUCKET_FILES, false, false, GlobalVars.ConfToken, string.Empty);
                        }
                    }

                    // The row is read back to get the columns the insert did not set, such as
                    // author, avatar, insertion date and attachment count.
                    DataTable dtMessages = eoMessage.GetDataView("id,DestinationObjectName,DestinationObjectId,UserOwner,LoginOwner,ParentMessage,InsertionDate,Content,ContentMarked,InternalAvatar,InternalAuthor,DestinationParentMessage,AttachmentsCount",0,5000,
                                                                $"id = '{eoMessage["id"].ToString()}'", string.Empty, string.Empty, null, null, false);

                    MessageResult newMsg;

                    // Se foramtea para devolver
                    if (dtMessages.Rows.Count > 0)
                    {
                        newMsg = new()
                        {
                            messageId = Guid.Parse(dtMessages.Rows[0]["id"].ToString()),
                            avatar = dtMessages.Rows[0]["InternalAvatar"].ToString(),
                            author = dtMessages.Rows[0]["InternalAuthor"].ToString(),
                            userOwner = dtMessages.Rows[0]["UserOwner"].ToString(),
                            loginOwner = dtMessages.Rows[0]["LoginOwner"].ToString(),
                            insertionDate = Convert.ToDateTime(dtMessages.Rows[0]["InsertionDate"]),
                            content = dtMessages.Rows[0]["Content"].ToString(),
                            contentMarked = dtMessages.Rows[0]["ContentMarked"].ToString(),
                            parentMessage = dtMessages.Rows[0]["DestinationParentMessage"].ToString(),
                            attachmentsCount = Convert.ToInt16(dtMessages.Rows[0]["AttachmentsCount"])
                        };
                        
                    } else
                    {
                        // If the read-back finds nothing, an empty result with Guid.Empty is
                        // returned and the mention steps below still run.
                        newMsg = new();
                    }

                    // The Mentions JSON is parsed only when user or email mentions are enabled;
                    // otherwise the list stays empty and no notification or mail is produced.
                    List<object> lstMentions = new();
                    if ((Util.ConvertToBoolean(eoDestinationConfigObject["AllowMenUsers"]) || Util.ConvertToBoolean(eoDestinationConfigObject["AllowMentEmails"])))
                    {
                        // Each element is read later through dynamic indexers such as id and
                        // Email.
                        lstMentions = JsonConvert.DeserializeObject<List<object>>(Mentions);
                    }

                    if (lstMentions.Count > 0)
                    {
                    var translator = new Translator();

                    EntityObject desEo = new(DestinationObjectName, eoDestinationConfigObject["PK"] + "='" + EscapeSqlValue(DestinationObjectId) + "'", GlobalVars.ConfToken);
                    // The subject suffix is the value of the configured description field when one
                    // is set; otherwise it is the configured description, translated and then
                    // parsed against the destination record.
                    var desObjDesciption = Util.IsBlank(eoDestinationConfigObject["CustomFieldItemDescriptionWithoutTags"]) ? desEo.ParseString(translator.Translate(desEo.Configuration.ParsedDescription, eTranslation_Areas.Configuration), false).ToString() : eoDestinationObject[eoDestinationConfigObject["CustomFieldItemDescriptionWithoutTags"].ToString()];
                    var Subject = translator.Translate("Message_From_", eTranslation_Areas.Others) + desObjDesciption;
                    
                    if (Util.ConvertToBoolean(eoDestinationConfigObject["AllowMenUsers"]))
                    {
#region Chatter

                        // One chatter record is created per message, and the per-user
                        // notifications below point to it through MessageId.
                        EntityObject ent = new("TelnovikInternal_GenericChatter", GlobalVars.ConfToken);
                        ent["MessageId"] = Guid.NewGuid().ToString();
                        ent["CustomFieldItemDescriptionWithoutTags"] = Subject;
                        ent["Content"] = Content;
                        ent["CreationDate"] = DateTime.Now;
                        // The entry is created with status 0 and an expiry seven days after
                        // creation.
                        ent["ExpirationDate"] = DateTime.Now.AddDays(7);
                        ent["Icon"] = "mdi mdi-chat-outline";
                        ent["Status"] = 0;
                        ent["StatusDate"] = DateTime.Now;
                        ent["DestinationUser"] = "Chatter";
                        ent["DestinationObjectName"] = DestinationObjectName;
                        // Stores the table name plus a WHERE clause on the primary key, the same
                        // locator form used to load the target record.
                        ent["DestinationTableId"] = DestinationTableName + " WHERE " + eoDestinationConfigObject["PK"] + "='" + EscapeSqlValue(DestinationObjectId) + "'";
                        ent["DestinationChatterMessage"] = "New_Chatter_message_from_";
                        ent["DestinationNotificationMessage"] = "New_notification_from_";
                        ent["Defaults"] = Defaults;
#endregion

                        // Notifications are inserted only if the chatter record was saved; the
                        // result of each notification insert is not checked.
                        if (ent.InsertProcess(ent.TableName, ObjectSettings.eUpdateType.Standard, string.Empty))
                        {
                        foreach (object user in lstMentions)
                        {


#region Notification

                            EntityObject noty = new("TelnovikInternal_GenericChatterNotification", GlobalVars.ConfToken);
                            noty["MessageId"] = ent["MessageId"];
                            // The recipient is the id property of the mentioned JSON entry.
                            noty["UserTo"] = ((dynamic)user)["id"].ToString();

                            noty.InsertProcess(noty.TableName, ObjectSettings.eUpdateType.Standard, string.Empty);

#endregion
                        }
                        }
                    }

                    if (Util.ConvertToBoolean(eoDestinationConfigObject["AllowMentEmails"]))
                    {
                            #region MAILS
                        // With a non-blank TelnovikChatterURL setting, the link becomes an anchor
                        // whose href is the setting followed by the passed ChatterLink; for
                        // example base B and link L give href BL. Otherwise the link placeholder
                        // is cleared.
                        if (Config.AppSettings.Contains("TelnovikChatterURL") && !Util.IsBlank(Config.AppSettings["TelnovikChatterURL"].Value))
                                {
                                    var token = Config.AppSettings["TelnovikChatterURL"].Value;
                                    ChatterLink = "<a href='" + string.Format("{0}{1}", token, ChatterLink) + "' target='_blank' >" + "<img src='cid:ForChatter_img' class='forchatter'>" + translator.Translate("For_Chatter", eTranslation_Areas.Others) + "</a>";
                                }
                                else
                                ChatterLink = string.Empty;
                                    
                            // Uses the cached template; GetMailTemplate may close this data
                            // manager on a cache miss.
                            string template = GetMailTemplate(eoMessage.DataManager);

                            template = template.Replace("{title}", translator.Translate("New_message", eTranslation_Areas.Others));
                            // The author comes from the read-back row, so it is empty when that
                            // read found nothing.
                            template = template.Replace("{description_one}", newMsg.author + translator.Translate(" has mentioned you in TELNOVIK as follows", eTranslation_Areas.Others));
                            template = template.Replace("{chatter}", ChatterLink).Replace("{action}", translator.Translate("Go_to_TELNOVIK", eTranslation_Areas.Others));
                            // The message content is inserted into the body as given.
                            template = template.Replace("{msg}",Content);           
                            foreach (object userName in lstMentions)
                            {
                                // Entries without an Email value are skipped, so a mentioned entry
                                // can get a notification and no mail.
                                if (!Util.IsBlank(((dynamic)userName)["Email"]))
                                {
                                    try
                                    {
                                        // Images are built again for each recipient and passed as
                                        // a map, so the template refers to them by content ID. A
                                        // send failure is ignored, so one bad address does not
                                        // stop the other mails or the return.
                                        Mail.Send(((dynamic)userName).Email.ToString(), Subject, template, ParseImagesInMail(eoMessage.DataManager, newMsg.avatar)); 
                                    }
                                    catch
                                    {
                                      
                                    }
                                }
                            }
                            #endregion
                    }
                    }
                

                // By this point the message has been saved, so an exception in the mention steps
                // reaches the caller even though the message exists.
                return newMsg;
                }
                    else
                {
                    throw new LocalizedException("La_colecion_de_mensajes_no_se_ha_creado",LocalizedException.SeverityTypes.Fatal);
                }
              
            }
            else
            {
                // Raised inside the try, so it also reaches the caller rewrapped as Fatal.
                throw new LocalizedException("No_tienes_permiso_para_crear_mensajes_o_el_objeto_destino_no_esta_disponible",LocalizedException.SeverityTypes.Error,"Get Permissions");
            }
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Fatal);
            }

        }


        /// <summary>
        /// Replaces a message's content, adds any new attachments and strips the previous content
        /// from the record's Mentions column, then repeats the mention notification and mail steps
        /// of SetMessage. The mail template here is read fresh on each call rather than from the
        /// cache.
        /// </summary>
        public static MessageResult UpdateMessage(string MessageId, string Content, Attachment[] Attachments, string ContentMarked, string Mentions,  string DestinationObjectName, string DestinationObjectId, string ChatterLink,string Defaults=null){
        
            try
            {
            string DestinationTableName = GlobalVars.ConfToken.ObjectsConfiguration[DestinationObjectName].TableName;

                EntityObject eoDestinationConfigObject, eoMessage , eoDestinationObject;
                MessageResult newMsg;
                DataTable dtMessages;
                string PrevContent;

                eoDestinationConfigObject = new("SConfiguration", "SELECT * FROM SConfiguration_L WITH(NOLOCK) WHERE UPPER(ObjectName) = '" + EscapeSqlValue(DestinationObjectName) + "'", GlobalVars.ConfToken);
                // The message is loaded by id, and its current content is captured before it is
                // overwritten.
                eoMessage = new("TelnovikInternal_Message", string.Format("id = '{0}'", EscapeSqlValue(MessageId.ToString())), GlobalVars.ConfToken);
                eoDestinationObject = new(DestinationObjectName, DestinationTableName + " WHERE " + eoDestinationConfigObject["PK"] + "='" + EscapeSqlValue(DestinationObjectId) + "'", GlobalVars.ConfToken);

                // Only update rights on the loaded message are checked; the target record's view
                // right is not tested here.
                if (eoMessage.CanUpdate)
                {
                    PrevContent = eoMessage["Content"].ToString();

                    eoMessage["Content"] = Content;
                    eoMessage["ContentMarked"] = ContentMarked;

                    if (eoMessage.Update(true))
                {

                    #region Attachments

                    // New files are added alongside the message's existing attachments; none are
                    // removed here.
                    if (Attachments != null && Attachments.Count() > 0)
                    {
                        foreach(Attachment file in Attachments)
                        {
                            DocumentManager.SetDocument("TelnovikInternal_Message", eoMessage["id"].ToString(), file.name, DocumentManager.TYPE_TELNOVIK_ATTACH, file.base64, null, null, null, DocumentManager.BUCKET_FILES, false, false, GlobalVars.ConfToken, string.Empty);
                        }
                    }
                    #endregion  

                    dtMessages = eoMessage.GetDataView("id,DestinationObjectName,DestinationObjectId,UserOwner,LoginOwner,ParentMessage,InsertionDate,Content,ContentMarked,InternalAvatar,InternalAuthor,DestinationParentMessage,AttachmentsCount",0,5000,
                                                            $"id = '{eoMessage["id"].ToString()}'",string.Empty, string.Empty, null, null, false);

                    if (dtMessages.Rows.Count > 0)
                    {
                        // Unlike SetMessage, loginOwner is not copied into this result.
                        newMsg = new()
                        {
                            messageId = Guid.Parse(dtMessages.Rows[0]["id"].ToString()),
                            avatar = dtMessages.Rows[0]["InternalAvatar"].ToString(),
                            author = dtMessages.Rows[0]["InternalAuthor"].ToString(),
                            userOwner = dtMessages.Rows[0]["UserOwner"].ToString(),
                            insertionDate = Convert.ToDateTime(dtMessages.Rows[0]["InsertionDate"]),
                            content = dtMessages.Rows[0]["Content"].ToString(),
                            contentMarked = dtMessages.Rows[0]["ContentMarked"].ToString(),
                            parentMessage = dtMessages.Rows[0]["DestinationParentMessage"].ToString(),
                            attachmentsCount = Convert.ToInt16(dtMessages.Rows[0]["AttachmentsCount"])
                        };                  
                    }
                    else
                    {
                        newMsg = new();
                    }

                    // Runs an UPDATE on the destination row that removes the text
                    // "Name":"<previous content>" from its Mentions column; for example, previous
                    // content Hi removes "Name":"Hi".
                    string update = string.Format("UPDATE {0} SET Mentions = REPLACE(Mentions, '\"Name\":\"{2}\"', '') FROM {1}", DestinationObjectName, DestinationTableName + " WHERE " + eoDestinationConfigObject["PK"] + " = '" + EscapeSqlValue(DestinationObjectId) + "'", EscapeSqlValue(PrevContent));
                    eoMessage.DataManager.ExecuteSql(update);

                    // Same mention parsing and notification steps as in SetMessage; an edit
                    // creates a new chatter record and new notifications.
                    List<object> lstMentions = new();
                    if ((Util.ConvertToBoolean(eoDestinationConfigObject["AllowMenUsers"]) || Util.ConvertToBoolean(eoDestinationConfigObject["AllowMentEmails"])))
                    {
                        lstMentions = JsonConvert.DeserializeObject<List<object>>(Mentions);
                    }

                    if (lstMentions.Count > 0)
                    {
                    var translator = new Translator();
                    EntityObject desEo = new(DestinationObjectName, DestinationTableName + " WHERE " + eoDestinationConfigObject["PK"] + "='" + EscapeSqlValue(DestinationObjectId) + "'", GlobalVars.ConfToken);
                        var desObjDesciption = Util.IsBlank(eoDestinationConfigObject["CustomFieldItemDescriptionWithoutTags"]) ? desEo.ParseString(translator.Translate(desEo.Configuration.ParsedDescription, eTranslation_Areas.Configuration),false).ToString() : eoDestinationObject[eoDestinationConfigObject["CustomFieldItemDescriptionWithoutTags"].ToString()];
                    var subject = translator.Translate("Message_From_", eTranslation_Areas.Others) + desObjDesciption;
                    
                    if (Util.ConvertToBoolean(eoDestinationConfigObject["AllowMenUsers"]))
                    {
                        #region Chatter

                            EntityObject chat = new("TelnovikInternal_GenericChatter", GlobalVars.ConfToken);
                            chat["MessageId"] = Guid.NewGuid().ToString();
                            chat["CustomFieldItemDescriptionWithoutTags"] = subject;
                            chat["Content"] = Content;
                            chat["CreationDate"] = DateTime.Now;
                            chat["ExpirationDate"] = DateTime.Now.AddDays(7);
                            chat["Icon"] = "mdi mdi-chat-outline";
                            chat["Status"] = 0;
                            chat["StatusDate"] = DateTime.Now;
                            chat["DestinationUser"] = "Chatter";
                            chat["DestinationObjectName"] = DestinationObjectName;
                            chat["DestinationTableId"] = DestinationTableName + " WHERE " + eoDestinationConfigObject["PK"] + "='" + EscapeSqlValue(DestinationObjectId) + "'";
                            chat["DestinationChatterMessage"] = "New_Chatter_message_from_";
                            chat["DestinationNotificationMessage"] = "New_notification_from_";
                            chat["Defaults"] = Defaults;
                        #endregion

                            if (chat.InsertProcess(chat.TableName, ObjectSettings.eUpdateType.Standard, string.Empty))
                            {
                        foreach (object user in lstMentions)
                        {


                        #region Notification

                            EntityObject noty = new("TelnovikInternal_GenericChatterNotification", GlobalVars.ConfToken);
                            noty["MessageId"] = chat["MessageId"];
                            noty["UserTo"] = ((dynamic)user)["id"].ToString();
                           
                            noty.InsertProcess(noty.TableName, ObjectSettings.eUpdateType.Standard, string.Empty);

                        #endregion
                        }
                            }
                    }
                    if (Util.ConvertToBoolean(eoDestinationConfigObject["AllowMentEmails"]))
                    {
#region MAILS
                            string chatter, avatar, apartSticker, templateSourseCode;

                            if (Config.AppSettings.Contains("TelnovikChatterURL") && !Util.IsBlank(Config.AppSettings["TelnovikChatterURL"].Value))
                            {
                                var token = Config.AppSettings["TelnovikChatterURL"].Value;
                                ChatterLink = "<a href='" + string.Format("{0}{1}", token, ChatterLink) + "' target='_blank' >" + "<img src='cid:ForChatter_img' class='forchatter'>" + translator.Translate("For_Chatter", eTranslation_Areas.Others) + "</a>";
                            }
                            else
                                ChatterLink = string.Empty;

                            // The variable chatter holds the image named in the settings and
                            // replaces apart_sticker_img; apartSticker holds the ForChatter icon
                            // and replaces ForChatter_img. This is the same pairing
                            // ParseImagesInMail uses.
                            chatter = Util.imgPathToB64(GlobalVars.ConfToken.MapPath(eoMessage.DataManager.GetValue("SELECT ItemValue FROM TelnovikInternal_Setting WHERE ItemId = 'Telnovik_ToChatterImg'", null).ToString()));

                            avatar = Util.imgPathToB64(GlobalVars.ConfToken.MapPath(newMsg.avatar));

                            apartSticker = Util.imgPathToB64(GlobalVars.ConfToken.MapPath("~/Images/Icons/ForChatter.png"));

                            // The template is read directly from the settings table here,
                            // bypassing the cache used by GetMailTemplate.
                            templateSourseCode = eoMessage.DataManager.GetValue("SELECT ItemValue FROM TelnovikInternal_Setting WHERE ItemId = 'MessageTemplate'", null).ToString();

                            // Image names are replaced by their base64 text inside the body
                            // itself, instead of being sent as a separate image map.
                            templateSourseCode = templateSourseCode.Replace("apart_sticker_img", chatter).Replace("ForChatter_img", apartSticker).Replace("{title}", translator.Translate("New_message", eTranslation_Areas.Others));
                            templateSourseCode = templateSourseCode.Replace("avatar_img", avatar).Replace("{description_one}", newMsg.author + translator.Translate(" has mentioned you in TELNOVIK as follows", eTranslation_Areas.Others));
                            templateSourseCode = templateSourseCode.Replace("{chatter}", ChatterLink).Replace("{action}", translator.Translate("Go_to_TELNOVIK", eTranslation_Areas.Others));
                            templateSourseCode = templateSourseCode.Replace("{msg}", Content);

                            foreach (object userName in lstMentions)
                            {
                                if (!Util.IsBlank(((dynamic)userName)["Email"]))
                                {
                                    try
                                    {
                                        // Uses a Send overload with two empty trailing strings and
                                        // no image map; failures are ignored, as in SetMessage.
                                        OBRIVIA.Mails.Mail.Send(((dynamic)userName)["Email"].ToString(), subject, templateSourseCode, "", "");
                                    }
                                    catch(Exception)
                                    {
                                    }                           
                                } 
                            }
#endregion
                    }
                    }
               

                return newMsg;
                } else
                {
                    throw new LocalizedException("La_colecion_de_mensajes_no_se_ha_creado",LocalizedException.SeverityTypes.Fatal);
                }
                }
                else
                {
                    throw new LocalizedException("No_tienes_permiso_para_crear_mensajes_o_el_objeto_destino_no_esta_disponible",LocalizedException.SeverityTypes.Error,"Get Permissions");
                }
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Fatal);
            }

        }


        /// <summary>
        /// Deletes one message if the user has delete rights, then removes its former content from
        /// the destination row's Mentions column. It returns true on success and otherwise throws;
        /// it never returns false.
        /// </summary>
        public static bool DeleteMessage(string MessageId, string DestinationObjectName, string DestinationObjectId)
        {
            try
            {
                string DestinationTableName = GlobalVars.ConfToken.ObjectsConfiguration[DestinationObjectName].TableName;

                EntityObject eoDestinationConfigObject, eoMessage;
                string prevMessageContent;

                eoDestinationConfigObject = new("SConfiguration", "SELECT * FROM SConfiguration_L WITH(NOLOCK) WHERE UPPER(ObjectName) = '" + EscapeSqlValue(DestinationObjectName) + "'", GlobalVars.ConfToken);
                eoMessage = new("TelnovikInternal_Message", string.Format("id = '{0}'", EscapeSqlValue(MessageId.ToString())), GlobalVars.ConfToken);

                if (eoMessage.CanDelete)
                {
                    // The content must be read before the delete, because the cleanup update below
                    // needs it after the row is gone.
                    prevMessageContent = eoMessage["Content"].ToString();
                    if (eoMessage.Delete(true))
                    {
                        // Same Mentions cleanup as in UpdateMessage, using the deleted message's
                        // content.
                        string update = string.Format("UPDATE {0} SET Mentions = REPLACE(Mentions, '\"Name\":\"{2}\"', '') FROM {1}", DestinationObjectName, DestinationTableName + " WHERE " + eoDestinationConfigObject["PK"] + " = '" + EscapeSqlValue(DestinationObjectId) + "'", EscapeSqlValue(prevMessageContent));
                        eoMessage.DataManager.ExecuteSql(update);
                        return true;
                    } else
                    {
                        throw new LocalizedException("No_pudo_borrarse_el_mensaje",LocalizedException.SeverityTypes.Fatal);
                    }
                } else
                {
                    throw new LocalizedException("No_tienes_permiso_para_borrar_el_mensaje",LocalizedException.SeverityTypes.Error,"Get Permissions");
                }
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Fatal);
            }

        }

        /// <summary>
        /// Builds the list of mentionable entries for an object from its configured data source and
        /// column mapping.
        /// </summary>
        public static MentionsConfig SetMentions(string ObjectName)
        {
            try
            {
                EntityObject eoDestinationConfigObject;
                MentionsConfig retorno = new ();
                List<MentionsResult> lstMentions = new ();

                eoDestinationConfigObject = new("SConfiguration", "SELECT * FROM SConfiguration_L WITH(NOLOCK) WHERE UPPER(ObjectName) = '" + EscapeSqlValue(ObjectName) + "'", GlobalVars.ConfToken);

                // MentDataSource names the entity to read from, and MentMapping on the next line
                // is the column list passed to GetDataView. The mapping must yield id and Name
                // columns; Avatar and Email are optional.
                EntityObject eoMentionsObject = new(eoDestinationConfigObject["MentDataSource"].ToString(), GlobalVars.ConfToken);

                DataTable dtMappedCustomers = eoMentionsObject.GetDataView(eoDestinationConfigObject["MentMapping"].ToString(), 0, 5000, string.Empty, string.Empty, string.Empty, null, null, false);

                foreach (DataRow row in dtMappedCustomers.Rows)
                {
                    // An Avatar value of the literal text Null becomes empty, matching the
                    // placeholder GetMessages uses for owners without a user; any other value goes
                    // through ResolveUrl.
                    MentionsResult resultItem = new()
                        {
                        id = row["id"].ToString(),
                        name = row["Name"].ToString(),
                        avatar = (dtMappedCustomers.Columns.Contains("Avatar")) ? (row["Avatar"].ToString() == "Null" ? string.Empty : GlobalVars.ConfToken.ResolveUrl(row["Avatar"].ToString())) : string.Empty, 
                        type = "Customers"
                    };
                    // Email is set only when the column exists and the value matches a
                    // local@domain pattern without spaces; otherwise it stays null.
                    if (dtMappedCustomers.Columns.Contains("Email") && System.Text.RegularExpressions.Regex.IsMatch(row["Email"].ToString(), "^[a-zA-Z0-9.!#$%&’*+/=?^_`{|}~-]+@[a-zA-Z0-9-]+(?:\\.[a-zA-Z0-9-]+)*$"))
                    {
                        resultItem.email = row["Email"].ToString();
                    }

                    lstMentions.Add(resultItem);
                }


                retorno.mentionsResult = lstMentions;
                // The custom options text is passed through as stored.
                retorno.customOptions = eoDestinationConfigObject["MentCustomOptions"].ToString();
                return retorno;
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Fatal);
            }
        }
       
    }
}
