using System;

namespace OBRIVIA.Utilities
{
    /// <summary>A file in the application's folder, offered for download.</summary>
    public class Download
    {
        public string Path { get; set; }
        /// <summary>Whether the file is deleted once it has been downloaded.</summary>
        public bool DeleteAfterDownload { get; set; }
        /// <summary>Until when the link serves the file.</summary>
        public DateTime ExpiredDate { get; set; } = DateTime.MaxValue;

        /// <summary>
        /// The file's link (fileName: the name to save it under, unused here): in the application's folder, its
        /// address as GetLink(absolute) gives it; elsewhere, the file's own URI on the server. The start has no
        /// download handler, so ExpiredDate and DeleteAfterDownload are only kept.
        /// </summary>
        public string GetLink(bool absolute, string fileName)
        {
            string full = System.IO.Path.GetFullPath(Path);
            return full.StartsWith(AppDomain.CurrentDomain.BaseDirectory) ? GetLink(absolute) : new Uri(full).AbsoluteUri;
        }

        /// <summary>The file's address: application-relative ("~/download/a.csv"), or absolute in a request.</summary>
        public string GetLink(bool absolute)
        {
            string relative = System.IO.Path.GetFullPath(Path).Substring(System.AppDomain.CurrentDomain.BaseDirectory.Length).Replace('\\', '/').TrimStart('/');
            return (absolute ? Web.GlobalVars.GetPath() : "~/") + relative;
        }
    }
}
