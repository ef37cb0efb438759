using System;
using System.Data;
using OBRIVIA.Data;
using OBRIVIA.flxDataManager;
using OBRIVIA.Environment;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Configuration.Tokens
{
    /// <summary>
    /// A user's session on the application: the configuration database, the user's security
    /// (loaded by user name) and the connections the user works with.
    /// </summary>
    [Serializable]
    public class ConfToken
    {
        public const string ConfConnStringIdDefault = "ConfConnectionString";

        public UserSecurity UserSecurity { get; private set; }
        public string ConnStringId { get; private set; }
        public string ConfConnString => UserSecurity.ConnectionStrings[ConnStringId].ConnString;
        public eDBType ConfDBType => UserSecurity.ConnectionStrings[ConnStringId].DBType;
        public ObjectSettingsCollection ObjectsConfiguration { get; }
        public EnvironmentSettings EnvironmentSettings { get; }

        /// <summary>Opens the configuration database (the first connection given) and loads the user.</summary>
        public ConfToken(UserConnectionCollection connections, string userName)
        {
            ConnStringId = ConfConnStringIdDefault;
            foreach (string name in connections.Keys)
            {
                ConnStringId = name;
                break;
            }

            var dm = new DataManager(connections[ConnStringId]);
            DataTable user = dm.DataTable(
                "select UserId, UserName, Email, Reference, IsAdministrator, IsDesigner, RoleId, RoleName, InterfaceName from sysUser where UserName = @UserName",
                new BaseCollection { { "@UserName", userName } });
            if (user == null)
            {
                throw dm.LastException;
            }
            if (user.Rows.Count == 0)
            {
                throw new UnauthorizedAccessException("Unknown user " + userName + ".");
            }
            UserSecurity = new UserSecurity(user.Rows[0], connections);
            DataTable vars = dm.DataTable("select VarName, VarValue from sysUserVar where UserName = @UserName", new BaseCollection { { "@UserName", userName } }) ?? throw dm.LastException;
            foreach (DataRow variable in vars.Rows)
            {
                UserSecurity.DefaultVars[(string)variable["VarName"]] = variable["VarValue"] as string;
            }
            ObjectsConfiguration = new ObjectSettingsCollection(this);
            EnvironmentSettings = new EnvironmentSettings(this);
        }

        /// <summary>A data manager on the user's connection of that name, or on the config file's.</summary>
        public DataManager GetDataManager(string connStringId)
        {
            return new DataManager(DataManager.Resolve(connStringId, UserSecurity.ConnectionStrings));
        }

        /// <summary>The file path of a path in the application's folder ("~/a/b", "/a/b" or "\a\b").</summary>
        public string MapPath(string path)
        {
            return System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, path.TrimStart('~', '/', '\\').Replace('\\', System.IO.Path.DirectorySeparatorChar));
        }

        /// <summary>The file path of a path in the images folder (setting ImagesPath: a folder, or one under the application's "~/...").</summary>
        public string MapImagePath(string path)
        {
            string root = Config.AppSettings["ImagesPath"].Value;
            root = root.StartsWith("~") ? MapPath(root) : root;
            return System.IO.Path.Combine(root, path.TrimStart('~', '/', '\\').Replace('\\', System.IO.Path.DirectorySeparatorChar));
        }

        /// <summary>The image an image property shows when it has none (setting EmptyImage).</summary>
        public string EmptyImg => Config.AppSettings["EmptyImage"].Value;

        /// <summary>The configuration database's connection.</summary>
        public UserConnection Connection() => UserSecurity.ConnectionStrings[ConnStringId];

        /// <summary>The file path of a path in the application's public documents folder.</summary>
        public string MapDocumentPath(string path) => path.StartsWith(MapPath("~/Documents/")) ? path : MapPath("~/Documents/" + path.TrimStart('~', '/', '\\'));

        /// <summary>The application's address on the server ("/app/").</summary>
        public string AppFullPath => ResolveUrl("~/");

        /// <summary>An application-relative address ("~/a") as an address on the server ("/app/a").</summary>
        public string ResolveUrlFullPath(string url) => Web.GlobalVars.GetPath() + url.TrimStart('~', '/');

        public string ResolveUrl(string url) => url.StartsWith("~") ? (System.Web.HttpRuntime.AppDomainAppVirtualPath ?? "").TrimEnd('/') + url.Substring(1) : url;
    }
}
