namespace OBRIVIA.UI
{
    /// <summary>Named values of the UI's modules.</summary>
    public static class Modules
    {
        /// <summary>Uploads.</summary>
        public static class u
        {
            /// <summary>Where a standard module's upload goes: a folder of the application (Utils.RoothPath).</summary>
            public const string ModuleStandard = "FisicalServer";
        }
    }
}
