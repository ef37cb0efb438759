using System;
using System.Data;
using OBRIVIA.Data;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Configuration.Tokens
{
    /// <summary>Who the user is and what the user may do, from the user's row of sysUser.</summary>
    [Serializable]
    public class UserSecurity
    {
        public string UserId { get; }
        public string UserName { get; }
        public string Email { get; }
        public string Reference { get; }
        public bool IsAdministrator { get; }
        public bool IsDesigner { get; }
        public int RoleId { get; }
        public string RoleName { get; }
        public UserProfile Profile { get; private set; }
        /// <summary>The session's context variables by name: the user's own values, and those a process sets.</summary>
        public BaseCollection DefaultVars { get; }
        public UserConnectionCollection ConnectionStrings { get; }
        private Objects.Security.UserObjectSecurityCollection objectSecurity;
        /// <summary>The user's role's rights by object (sysObjectRight), loaded on first use.</summary>
        public Objects.Security.UserObjectSecurityCollection ObjectSecurity => objectSecurity ?? (objectSecurity = new Objects.Security.UserObjectSecurityCollection(new DataManager(), RoleId));
        /// <summary>The account the user's mail goes from: the user's address, under the user's name.</summary>
        public Security.EmailAccount EmailAccountSettings => Util.IsBlank(Email) ? null : new Security.EmailAccount { Account = Email, VisibleName = UserName };

        public UserSecurity(DataRow user, UserConnectionCollection connections)
        {
            UserId = Convert.ToString(user["UserId"]);
            UserName = Convert.ToString(user["UserName"]);
            Email = Convert.ToString(user["Email"]);
            Reference = Convert.ToString(user["Reference"]);
            IsAdministrator = Convert.ToBoolean(user["IsAdministrator"]);
            IsDesigner = Convert.ToBoolean(user["IsDesigner"]);
            RoleId = user["RoleId"] == DBNull.Value ? 0 : Convert.ToInt32(user["RoleId"]);
            RoleName = Convert.ToString(user["RoleName"]);
            Profile = new UserProfile(Convert.ToString(user["InterfaceName"]));
            ConnectionStrings = connections;
            DefaultVars = new BaseCollection { { "UserId", UserId }, { "UserName", UserName }, { "Email", Email }, { "Reference", Reference }, { "RoleId", RoleId }, { "RoleName", RoleName } };
            Profile.ActiveInterface().refreshNodes(this);
        }

        /// <summary>Makes the profile of that name (its interface) the user's for the session, with its navigation.</summary>
        public void ChangeProfile(string profile)
        {
            var changed = new UserProfile(profile);
            changed.ActiveInterface().refreshNodes(this);
            Profile = changed;
        }

        /// <summary>Sets an item of the security of a row of an object (the security type), by the row's key values, for a security id (sysSecurity).</summary>
        public bool SetSecurity(string securityType, string securityKey, string securityKey2, string securityItem, string securityItemValue, string securityId, string securityKey3)
        {
            var dm = new DataManager();
            var values = new BaseCollection
            {
                { "@Type", securityType }, { "@Key", securityKey }, { "@Key2", securityKey2 ?? "" }, { "@Key3", securityKey3 ?? "" },
                { "@Id", securityId }, { "@Item", securityItem }, { "@Value", securityItemValue }
            };
            if (!dm.ExecuteSql("delete from sysSecurity where SecurityType = @Type and SecurityKey = @Key and SecurityKey2 = @Key2 and SecurityKey3 = @Key3 and SecurityId = @Id and SecurityItem = @Item; " +
                "insert into sysSecurity (SecurityType, SecurityKey, SecurityKey2, SecurityKey3, SecurityId, SecurityItem, SecurityItemValue) values (@Type, @Key, @Key2, @Key3, @Id, @Item, @Value)", values))
            {
                throw dm.LastException;
            }
            return true;
        }

        /// <summary>The user's variables as XML, for stored procedures: &lt;vars&gt;&lt;var name="UserId" value="..."/&gt;...&lt;/vars&gt;.</summary>
        public string ContextVarsToXML()
        {
            var vars = new System.Xml.Linq.XElement("vars");
            foreach (var pair in DefaultVars)
            {
                vars.Add(new System.Xml.Linq.XElement("var", new System.Xml.Linq.XAttribute("name", pair.Key), new System.Xml.Linq.XAttribute("value", Convert.ToString(pair.Value))));
            }
            return vars.ToString(System.Xml.Linq.SaveOptions.DisableFormatting);
        }

        /// <summary>Whether the user sees the object's row that where selects (a new row: whether the user sees the object).</summary>
        public bool CanViewObject(Objects.Settings.ObjectSettings settings, string where, DataManager dm)
        {
            if (!settings.CanView)
            {
                return false;
            }
            if (IsAdministrator || Util.IsBlank(where))
            {
                return true;
            }
            object count = dm.GetValue("select count(*) from " + settings.TableName + " where (" + where + ") and (" + GetCollectionVisibleFilter(settings.ObjectName) + ")");
            return Convert.ToInt32(count ?? throw dm.LastException) > 0;
        }

        /// <summary>Whether the user may insert, update or delete rows of the object: the user's rights on it (ObjectSettings); no row's filter or values narrow them.</summary>
        public bool CanInsertObject(Objects.Settings.ObjectSettings settings, string where, BaseCollection values, DataManager dm) => settings.CanInsert;

        public bool CanUpdateObject(Objects.Settings.ObjectSettings settings, string where, DataManager dm) => settings.CanUpdate;

        public bool CanDeleteObject(Objects.Settings.ObjectSettings settings, string where, DataManager dm) => settings.CanDelete;

        /// <summary>Whether the user may change the object's property: an administrator, or a role that may update the object.</summary>
        public bool CanEditProperty(string objectName, string propertyName) => IsAdministrator || ObjectSecurity.TryGetValue(objectName, out Objects.Security.UserObjectSecurity security) && security._CanUpdate;

        /// <summary>The text with each {UserId}, {UserName}, {Email}, {Reference}, {RoleId}, {RoleName} or other context variable (or @#UserId#@, ...) replaced by its value; \{ escapes a brace.</summary>
        public string ParseDefaultVars(string text)
        {
            var vars = DefaultVars;
            return System.Text.RegularExpressions.Regex.Replace(text, @"(?<!\\)\{(\w+)\}|@#(\w+)#@", m => vars.TryGetValue(m.Groups[1].Value + m.Groups[2].Value, out object value) ? Convert.ToString(value) : m.Value);
        }

        /// <summary>Whether the user may open the page: an administrator, or a role with a row in sysPageRight.</summary>
        public bool CanViewPage(string pageName)
        {
            return IsAdministrator || HasRow("select count(*) from sysPageRight where PageName = @Name and RoleId = @RoleId", pageName);
        }

        /// <summary>Whether the user sees the object's rows: an administrator, or a role with a rights row (sysObjectRight).</summary>
        public bool CanViewCollection(string objectName)
        {
            return IsAdministrator || HasRow("select count(*) from sysObjectRight where ObjectName = @Name and RoleId = @RoleId", objectName);
        }

        /// <summary>Whether a page of the object shows the module: the user sees the rows of the module's own object, if it has one.</summary>
        public bool CanViewObjectModule(Objects.Settings.IObjectSettings settings, string where, string moduleName)
        {
            var dm = new DataManager();
            object moduleObject = dm.GetValue("select m.ObjectName from sysModule m join sysObject o on o.ObjectName = m.ObjectName where m.ModuleName = @Name", new BaseCollection { { "@Name", moduleName } });
            return Util.IsBlank(moduleObject) || CanViewCollection((string)moduleObject);
        }

        /// <summary>Whether the user sees the property of a search: the user sees the property's object.</summary>
        public bool CanViewFilterProperty(string searchId, string objectName, string propertyName) => CanViewProperty(objectName, propertyName);

        /// <summary>Whether the user sees the property: the user sees its object.</summary>
        public bool CanViewProperty(string objectName, string propertyName) => CanViewCollection(objectName);

        /// <summary>The filter of the object's rows that the user sees: the role's VisibleFilter (sysObjectRight), all rows without one.</summary>
        public string GetCollectionVisibleFilter(string objectName)
        {
            var dm = new DataManager();
            object filter = dm.GetValue("select VisibleFilter from sysObjectRight where ObjectName = @Name and RoleId = @RoleId", new BaseCollection { { "@Name", objectName }, { "@RoleId", RoleId } });
            return IsAdministrator || Util.IsBlank(filter) ? "1 = 1" : ParseDefaultVars((string)filter);
        }

        /// <summary>The text with each {Key} (or @#Key#@) of the values replaced by its value.</summary>
        public string ParseKeyPairsValues(string text, KeyValuePairs[] values)
        {
            foreach (KeyValuePairs pair in values ?? new KeyValuePairs[0])
            {
                text = text.Replace("{" + pair.Key + "}", Convert.ToString(pair.Value)).Replace("@#" + pair.Key + "#@", Convert.ToString(pair.Value));
            }
            return text;
        }

        private bool HasRow(string sql, string name)
        {
            var dm = new DataManager();
            object count = dm.GetValue(sql, new BaseCollection { { "@Name", name }, { "@RoleId", RoleId } }) ?? throw dm.LastException;
            return Convert.ToInt32(count) > 0;
        }
    }

    /// <summary>The user's profile: the interface (device layout) the user works in.</summary>
    [Serializable]
    public class UserProfile
    {
        private readonly UserInterface activeInterface;

        public UserProfile(string interfaceName)
        {
            activeInterface = new UserInterface { InterfaceName = interfaceName };
        }

        public UserInterface ActiveInterface() => activeInterface;
    }

    [Serializable]
    public partial class UserInterface
    {
        public string InterfaceName { get; set; }

        /// <summary>The rows a list shows at a time when its module sets none: the DefaultPageSize setting, else 20.</summary>
        public int DefaultPageSize => int.TryParse(Config.AppSettings["DefaultPageSize"].Value, out int size) ? size : 20;
        /// <summary>The rows a list (combo) shows per page.</summary>
        public int DefaultDropDownRows { get; set; } = 20;
    }
}
