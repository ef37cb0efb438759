// Stand-in for DacFx (package Microsoft.SqlServer.DacFx), which does not load on Mono (its type initializer needs
// System.Diagnostics.Eventing.EventProvider) and whose deploy script is a diff of the package's model against a live
// SQL Server: only the members Addons calls. A .dacpac is a zip; the deploy script here is the SQL the package itself
// carries: its pre-deployment script (predeploy.sql), then its post-deployment script (postdeploy.sql), each ended by GO.
// The model (model.xml) is neither compared with the target database nor turned into DDL; the target and the options
// are not read.
using System.IO;
using System.IO.Compression;
using System.Text;

namespace Microsoft.SqlServer.Dac
{
    public class DacPackage
    {
        internal string[] Scripts { get; private set; }

        public static DacPackage Load(string fileName)
        {
            using (var zip = new ZipArchive(File.OpenRead(fileName), ZipArchiveMode.Read))
            {
                return new DacPackage { Scripts = new[] { Read(zip, "predeploy.sql"), Read(zip, "postdeploy.sql") } };
            }
        }

        private static string Read(ZipArchive zip, string name)
        {
            var entry = zip.GetEntry(name);
            if (entry == null)
                return null;
            using (var reader = new StreamReader(entry.Open()))
            {
                return reader.ReadToEnd();
            }
        }
    }

    public class DacDeployOptions
    {
        public bool CreateNewDatabase { get; set; }
        public bool GenerateSmartDefaults { get; set; }
        public bool IncludeCompositeObjects { get; set; }
        public bool CommentOutSetVarDeclarations { get; set; }
    }

    public class DacServices
    {
        public DacServices(string connectionString)
        {
        }

        public string GenerateDeployScript(DacPackage package, string targetDatabaseName, DacDeployOptions options)
        {
            var script = new StringBuilder();
            foreach (string part in package.Scripts)
            {
                if (part != null)
                    script.Append(part).Append("\r\nGO\r\n");
            }
            return script.ToString();
        }
    }
}
