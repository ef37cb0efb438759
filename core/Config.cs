using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Data.Common;
using System.Linq;
using OBRIVIA.Utilities.General;

namespace OBRIVIA
{
    /// <summary>
    /// The application's settings, connection strings and data providers, read once from its config
    /// file (web.config or App.config). Read before any HTTP context exists: under Mono, System.Web
    /// outside a hosted application replaces the config system with one that can't read App.config.
    /// </summary>
    public static class Config
    {
        public static AppSettingCollection AppSettings { get; } = new AppSettingCollection();

        // The offline apps' names: the connection of their data, the sync type, columns of their tables and keys of their results.
        public const string AppID = "DataConnectionString";
        public const string AppPath = "~/App/";
        public const string TypeFullSync = "Full";
        public const string EntityActive = "Active";
        public const string ColumnAppName = "AppName";
        public const string ColumnHasError = "HasError";
        public const string ColumnObjectName = "ObjectName";
        public const string ColumnB64 = "B64";
        public const string ColumnDocGuid = "DocGuid";
        public const string ReceivedData = "ReceivedData";
        public const string ResultData = "Result";
        public const string JSDefaultScript = "JSDefaultScript";
        /// <summary>The date format that SQL Server reads the same in every language.</summary>
        public const string MagicDataFormat = "yyyyMMdd HH:mm:ss";

        private static readonly Dictionary<string, ConnectionStringSettings> connectionStrings = new Dictionary<string, ConnectionStringSettings>(StringComparer.OrdinalIgnoreCase);
        private static readonly DataTable providers;

        static Config()
        {
            foreach (string key in ConfigurationManager.AppSettings.AllKeys)
            {
                AppSettings[key] = new KeyValueConfigurationElement(key, ConfigurationManager.AppSettings[key]);
            }
            foreach (ConnectionStringSettings settings in ConfigurationManager.ConnectionStrings)
            {
                connectionStrings[settings.Name] = settings;
            }
            providers = DbProviderFactories.GetFactoryClasses();
            // System.Net reads its settings through the same config system on first use (RestSharp's calls).
            _ = System.Net.WebRequest.DefaultWebProxy;
            _ = System.Net.WebRequest.Create("http://127.0.0.1/");
            _ = System.Net.ServicePointManager.DefaultConnectionLimit;
            // So does the DataContractSerializer of WCF clients' messages (the push service's).
            new System.Runtime.Serialization.DataContractSerializer(typeof(KeyValuePair<string, int>)).WriteObject(System.IO.Stream.Null, new KeyValuePair<string, int>());
        }

        /// <summary>The connection string of that name, or null.</summary>
        public static ConnectionStringSettings ConnectionString(string name)
        {
            return name != null && connectionStrings.TryGetValue(name, out var settings) ? settings : null;
        }

        /// <summary>The data provider registered under that invariant name.</summary>
        public static DbProviderFactory GetFactory(string providerName)
        {
            foreach (DataRow provider in providers.Rows)
            {
                if (string.Equals((string)provider["InvariantName"], providerName, StringComparison.OrdinalIgnoreCase))
                {
                    return DbProviderFactories.GetFactory(provider);
                }
            }
            return DbProviderFactories.GetFactory(providerName);
        }
    }

    /// <summary>Settings by name; a name that is not set reads as an empty value.</summary>
    /// <summary>The settings by name, without case; also readable as ISetting values (Rss.GetVersionInfo reads them so).</summary>
    public class AppSettingCollection : Dictionary<string, KeyValueConfigurationElement>, IDictionary<string, ISetting>
    {
        /// <summary>The mark kept in MyCache while the settings read are current: MyCache.Clear, as a process clears it after saving configuration, takes it away.</summary>
        private const string CurrentMark = "OBRIVIA.Config.AppSettings";
        private bool marked;

        public AppSettingCollection() : base(StringComparer.OrdinalIgnoreCase) { }

        public new KeyValueConfigurationElement this[string key]
        {
            get
            {
                // Once the cache has been cleared, the Settings rows are read again.
                if (Caching.MyCache.GetItem(CurrentMark) == null)
                {
                    Caching.MyCache.AddItem(CurrentMark, true, -1);
                    if (marked)
                    {
                        Reload();
                    }
                    marked = true;
                }
                return TryGetValue(key, out var value) ? value : new KeyValueConfigurationElement(key, null);
            }
            set { base[key] = value; }
        }

        public bool Contains(string key) => ContainsKey(key);

        /// <summary>A setting as ISetting: its value.</summary>
        private sealed class Setting : ISetting
        {
            private readonly KeyValueConfigurationElement element;

            public Setting(KeyValueConfigurationElement element)
            {
                this.element = element;
            }

            public string Value => element.Value;
        }

        private IEnumerable<KeyValuePair<string, ISetting>> Settings => Keys.Select(key => new KeyValuePair<string, ISetting>(key, new Setting(this[key])));

        ISetting IDictionary<string, ISetting>.this[string key]
        {
            get { return new Setting(this[key]); }
            set { this[key] = new KeyValueConfigurationElement(key, value.Value); }
        }

        ICollection<string> IDictionary<string, ISetting>.Keys => Keys;
        ICollection<ISetting> IDictionary<string, ISetting>.Values => Settings.Select(pair => pair.Value).ToList();
        bool ICollection<KeyValuePair<string, ISetting>>.IsReadOnly => false;
        void IDictionary<string, ISetting>.Add(string key, ISetting value) => Add(key, new KeyValueConfigurationElement(key, value.Value));
        void ICollection<KeyValuePair<string, ISetting>>.Add(KeyValuePair<string, ISetting> item) => Add(item.Key, new KeyValueConfigurationElement(item.Key, item.Value.Value));
        bool ICollection<KeyValuePair<string, ISetting>>.Contains(KeyValuePair<string, ISetting> item) => ContainsKey(item.Key);
        bool ICollection<KeyValuePair<string, ISetting>>.Remove(KeyValuePair<string, ISetting> item) => Remove(item.Key);
        void ICollection<KeyValuePair<string, ISetting>>.CopyTo(KeyValuePair<string, ISetting>[] array, int index) => Settings.ToList().CopyTo(array, index);
        IEnumerator<KeyValuePair<string, ISetting>> IEnumerable<KeyValuePair<string, ISetting>>.GetEnumerator() => Settings.GetEnumerator();

        bool IDictionary<string, ISetting>.TryGetValue(string key, out ISetting value)
        {
            value = ContainsKey(key) ? new Setting(this[key]) : null;
            return value != null;
        }

        /// <summary>Reads the rows of the Settings table over the settings, as a saved setting takes effect.</summary>
        public void Reload()
        {
            var dm = new Data.DataManager("ConfConnectionString");
            try
            {
                foreach (DataRow row in dm.DataTable("select SettingName, SettingValue from Settings").Rows)
                {
                    this[(string)row[0]] = new KeyValueConfigurationElement((string)row[0], row[1] as string);
                }
            }
            finally { dm.Close(); }
        }
    }
}
