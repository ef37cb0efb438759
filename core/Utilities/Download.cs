namespace OBRIVIA.Utilities
{
    /// <summary>A file in the application's folder, offered for download.</summary>
    public class Download
    {
        public string Path { get; set; }

        /// <summary>The file's application-relative address ("~/download/a.csv").</summary>
        public string GetLink() => GetLink(false);

        /// <summary>The file's address: application-relative ("~/download/a.csv"), or absolute in a request.</summary>
        public string GetLink(bool absolute)
        {
            string relative = System.IO.Path.GetFullPath(Path).Substring(System.AppDomain.CurrentDomain.BaseDirectory.Length).Replace('\\', '/').TrimStart('/');
            return (absolute ? Web.GlobalVars.GetPath() : "~/") + relative;
        }
    }
}
