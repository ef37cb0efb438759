using System;

namespace OBRIVIA.Utilities
{
    /// <summary>A file in the application's folder, offered for download.</summary>
    public class Download
    {
        public string Path { get; set; }

        /// <summary>The name the file is offered under; empty for its own name.</summary>
        public string Name { get; set; }

        /// <summary>Whether the file is a temporary one (a zip made for this download).</summary>
        public bool DeleteAfterDownload { get; set; }

        /// <summary>Until when the link is offered.</summary>
        public DateTime ExpiredDate { get; set; }

        /// <summary>The file's address: application-relative ("~/download/a.csv"), or absolute in a request; name, when given, is the name it is offered under.</summary>
        public string GetLink(bool absolute = false, string name = null)
        {
            Name = name ?? Name;
            string relative = System.IO.Path.GetFullPath(Path).Substring(System.AppDomain.CurrentDomain.BaseDirectory.Length).Replace('\\', '/').TrimStart('/');
            return (absolute ? Web.GlobalVars.GetPath() : "~/") + relative;
        }
    }
}
