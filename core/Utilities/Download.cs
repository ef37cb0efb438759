using System;
using System.Collections.Concurrent;

namespace OBRIVIA.Utilities
{
    /// <summary>A file offered for download.</summary>
    public class Download
    {
        /// <summary>By their link, the files that the host serves or removes: those outside the application, those removed after their download.</summary>
        private static readonly ConcurrentDictionary<string, Download> offered = new ConcurrentDictionary<string, Download>();

        public string Path { get; set; }

        /// <summary>The name the file is offered under; empty for its own name.</summary>
        public string Name { get; set; }

        /// <summary>Whether the file is a temporary one (a zip made for this download), removed once it is downloaded.</summary>
        public bool DeleteAfterDownload { get; set; }

        /// <summary>Until when the link is offered.</summary>
        public DateTime ExpiredDate { get; set; }

        /// <summary>
        /// The file's address: application-relative ("~/download/a.csv"), or absolute in a request; name, when given, is the name it is offered under.
        /// A file outside the application is offered as "~/download.axd?id=..." until its ExpiredDate.
        /// </summary>
        public string GetLink(bool absolute = false, string name = null)
        {
            Name = name ?? Name;
            string path = System.IO.Path.GetFullPath(Path);
            bool inside = path.StartsWith(System.AppDomain.CurrentDomain.BaseDirectory);
            string relative = inside ? path.Substring(System.AppDomain.CurrentDomain.BaseDirectory.Length).Replace('\\', '/').TrimStart('/') : "download.axd?id=" + Guid.NewGuid().ToString("N");
            if (!inside || DeleteAfterDownload)
            {
                offered[relative] = this;
            }
            return (absolute ? Web.GlobalVars.GetPath() : "~/") + relative;
        }

        /// <summary>The file offered under an application-relative link (without "~/"), while its link lasts; null for any other.</summary>
        public static Download Offered(string link)
        {
            return offered.TryGetValue(link, out Download download) && (download.ExpiredDate == default || download.ExpiredDate > DateTime.Now) ? download : null;
        }

        /// <summary>After the file was served by its link: one removed after its download is deleted and no longer offered.</summary>
        public void Downloaded(string link)
        {
            if (DeleteAfterDownload && offered.TryRemove(link, out _))
            {
                System.IO.File.Delete(Path);
            }
        }
    }
}
