using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using OBRIVIA.flxDataManager;

namespace OBRIVIA.Data
{
    /// <summary>A connection a user works with: its string, provider and the SQL run around each session.</summary>
    public class UserConnection
    {
        public string ConnStringId { get; set; }
        public string ConnString { get; set; }
        public string ProviderName { get; set; }
        public eDBType DBType { get; set; } = eDBType.MSSQLServer;
        /// <summary>The statements run on each session the connection opens (and before and after each, for an ERP's database).</summary>
        public System.Collections.ArrayList SQLContext { get; set; }
        public System.Collections.ArrayList PreSQLContext { get; set; }
        public System.Collections.ArrayList PostSQLContext { get; set; }

        /// <summary>The connection of that name in the application's config file, or null.</summary>
        public static UserConnection FromConfig(string name)
        {
            ConnectionStringSettings settings = Config.ConnectionString(name);
            if (settings == null)
            {
                return null;
            }
            return new UserConnection { ConnStringId = name, ConnString = settings.ConnectionString, ProviderName = settings.ProviderName };
        }
    }

    /// <summary>Connections by name, as the config file names them.</summary>
    public class UserConnectionCollection : Dictionary<string, UserConnection>
    {
        public UserConnectionCollection() : base(StringComparer.OrdinalIgnoreCase) { }

        public UserConnectionCollection(params string[] connectionNames) : this()
        {
            foreach (string name in connectionNames)
            {
                this[name] = UserConnection.FromConfig(name) ?? throw new ConfigurationErrorsException("Connection string " + name + " is not configured.");
            }
        }

        /// <summary>The configuration database's connection: the first one given.</summary>
        public string ConfConnString => this.First().Value.ConnString;
        public eDBType ConfConnDbType => this.First().Value.DBType;

        /// <summary>The user's connection of that name, else the config file's (e.g. the common database's, "Common").</summary>
        public new UserConnection this[string name]
        {
            get => TryGetValue(name, out UserConnection connection) ? connection : UserConnection.FromConfig(name) ?? throw new KeyNotFoundException("Connection string " + name + " is not configured.");
            set => base[name] = value;
        }

        /// <summary>Whether the user has a connection of that name, or the config file does.</summary>
        public new bool ContainsKey(string name) => base.ContainsKey(name) || UserConnection.FromConfig(name) != null;
    }
}
