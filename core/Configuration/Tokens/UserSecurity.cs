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
        public UserProfile Profile { get; }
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
            Profile.ActiveInterface().refreshNodes(this);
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
            foreach (var pair in Vars())
            {
                vars.Add(new System.Xml.Linq.XElement("var", new System.Xml.Linq.XAttribute("name", pair.Key), new System.Xml.Linq.XAttribute("value", Convert.ToString(pair.Value))));
            }
            return vars.ToString(System.Xml.Linq.SaveOptions.DisableFormatting);
        }

        /// <summary>The SQL filter of the object's rows that the user sees: all for an administrator, none without rights, else the role's VisibleFilter.</summary>
        public string GetCollectionVisibleFilter(string objectName)
        {
            if (IsAdministrator)
            {
                return "1 = 1";
            }
            if (!ObjectSecurity.TryGetValue(objectName, out Objects.Security.UserObjectSecurity security) || !security._Visible)
            {
                return "1 = 0";
            }
            return Util.IsBlank(security._VisibleFilter) ? "1 = 1" : ParseDefaultVars(security._VisibleFilter);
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

        private BaseCollection Vars() => new BaseCollection { { "UserId", UserId }, { "UserName", UserName }, { "Email", Email }, { "Reference", Reference }, { "RoleId", RoleId }, { "RoleName", RoleName } };

        /// <summary>The text with each {UserId}, {UserName}, {Email}, {Reference}, {RoleId} and {RoleName} (or @#UserId#@, ...) replaced by the user's value; \{ escapes a brace.</summary>
        public string ParseDefaultVars(string text)
        {
            var vars = Vars();
            return System.Text.RegularExpressions.Regex.Replace(text, @"(?<!\\)\{(\w+)\}|@#(\w+)#@", m => vars.TryGetValue(m.Groups[1].Value + m.Groups[2].Value, out object value) ? Convert.ToString(value) : m.Value);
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
        /// <summary>The rows a list (combo) shows per page.</summary>
        public int DefaultDropDownRows { get; set; } = 20;
    }
}
