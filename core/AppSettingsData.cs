namespace OBRIVIA
{
    /// <summary>Names of application settings (Config.AppSettings) and their default values.</summary>
    public static class AppSettingsData
    {
        public static class TAG
        {
            public const string key_FORMRECOGNIZER_ENDPOINT = "FormRecognizer:Endpoint";
            public const string key_FORMRECOGNIZER_SUBSCRIPTIONKEY = "FormRecognizer:SubscriptionKey";
            public const string key_FORMRECOGNIZER_STORAGENAME = "FormRecognizer:StorageName";
            public const string key_FORMRECOGNIZER_STORAGEKEY = "FormRecognizer:StorageKey";
            public const string key_FORMRECOGNIZER_CONTAINERNAME = "FormRecognizer:ContainerName";
            public const string key_FORMRECOGNIZER_APIVERSION = "FormRecognizer:ApiVersion";
            /// <summary>The API version taken when the setting is absent: the v2.1 routes.</summary>
            public const string key_FORMRECOGNIZER_APIVERSION_DEFAULT = "2.1";
        }
    }
}
