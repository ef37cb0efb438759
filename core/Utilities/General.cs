using System;
using System.Collections.Generic;
using System.Linq;

namespace OBRIVIA.Utilities.General
{
    /// <summary>Named values (parameters, a row): names are compared without case.</summary>
    [Serializable]
    public class BaseCollection : Dictionary<string, object>
    {
        public BaseCollection() : base(StringComparer.OrdinalIgnoreCase) { }

        public string ToJson() => Newtonsoft.Json.JsonConvert.SerializeObject(this);

        protected BaseCollection(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }
    }

    /// <summary>A name and its value, as the UI and processes pass them.</summary>
    [Serializable]
    public class KeyValuePairs
    {
        public string Key { get; set; }
        public object Value { get; set; }

        public KeyValuePairs() { }

        public KeyValuePairs(string key, object value)
        {
            Key = key;
            Value = value;
        }

        /// <summary>A name given as another value (e.g. a JSON token), kept as its text.</summary>
        public KeyValuePairs(object key, object value) : this(Convert.ToString(key), value) { }
    }

    public static class Str
    {
        public const string EMPTY = "";
    }

    public static partial class Util
    {
        static readonly Random random = new Random();

        public static int RandomNumber() => random.Next();

        /// <summary>Writes the message to the trace listeners under that source (Mono has no Windows event log).</summary>
        public static void LogEvent(string message, System.Diagnostics.EventLogEntryType type, string source)
        {
            System.Diagnostics.Trace.WriteLine(source + " " + type + ": " + message);
        }

        /// <summary>True for null, DBNull and a string of white space only.</summary>
        public static bool IsBlank(object value)
        {
            return value == null || value == DBNull.Value || (value is string text && text.Trim().Length == 0);
        }

        public static bool IsNull(object value) => value == null || value == DBNull.Value;

        /// <summary>The properties of a JSON object's text as name and value pairs.</summary>
        public static KeyValuePairs[] StringObjectToKeyValuePairs(string text)
        {
            return Newtonsoft.Json.Linq.JObject.Parse(text).Properties().Select(p => new KeyValuePairs(p.Name, p.Value.ToObject<object>())).ToArray();
        }

        /// <summary>True when the value fails validation: it is missing (null, DBNull or blank).</summary>
        public static bool Validate(object value) => IsBlank(value) || value is Newtonsoft.Json.Linq.JValue token && IsBlank(token.Value);

        /// <summary>True when the program runs under Visual Studio (which sets VisualStudioVersion for what it starts).</summary>
        public static bool IsRunningInVisualStudio() => System.Environment.GetEnvironmentVariable("VisualStudioVersion") != null;

        /// <summary>Not blank (IsBlank).</summary>
        public static bool HasValue(object value) => !IsBlank(value);

        public static System.Xml.XmlDocument GetXMLFromUrl(string url)
        {
            var document = new System.Xml.XmlDocument();
            document.Load(url);
            return document;
        }

        /// <summary>The XML transformed by the XSLT file.</summary>
        public static string GetHtmlFromXML(string xslFile, System.Xml.Xsl.XsltArgumentList arguments, string xml)
        {
            var transform = new System.Xml.Xsl.XslCompiledTransform();
            transform.Load(new System.Xml.XmlTextReader(xslFile), null, new System.Xml.XmlUrlResolver());
            var html = new System.IO.StringWriter();
            using (var writer = System.Xml.XmlWriter.Create(html, transform.OutputSettings))
            {
                transform.Transform(new System.Xml.XmlTextReader(new System.IO.StringReader(xml)), arguments, writer, new System.Xml.XmlUrlResolver());
            }
            return html.ToString();
        }

        /// <summary>The value as text; null and DBNull read as an empty string.</summary>
        public static string ObjectToStr(object value)
        {
            return value == null || value == DBNull.Value ? string.Empty : Convert.ToString(value);
        }

        /// <summary>The text with each occurrence of find, in any case, replaced by replacement.</summary>
        public static string ReplaceStr(string text, string find, string replacement)
        {
            return System.Text.RegularExpressions.Regex.Replace(text, System.Text.RegularExpressions.Regex.Escape(find), m => replacement, System.Text.RegularExpressions.RegexOptions.IgnoreCase);
        }

        public static string FormatedReplace(string text, string find, string replacement) => ReplaceStr(text, find, replacement);

        /// <summary>True for a true Boolean, a number other than zero, and the texts true, on, yes, si and s (any case).</summary>
        public static bool StrToBool(object value)
        {
            string text = ObjectToStr(value).Trim().ToLowerInvariant();
            return double.TryParse(text, out double number) ? number != 0 : text == "true" || text == "on" || text == "yes" || text == "si" || text == "s";
        }

        public static bool ConvertToBoolean(object value) => StrToBool(value);

        /// <summary>The file's bytes as base64; empty when there is no such file.</summary>
        public static string imgPathToB64(string path)
        {
            return System.IO.File.Exists(path) ? Convert.ToBase64String(System.IO.File.ReadAllBytes(path)) : "";
        }

        /// <summary>
        /// An image turned upright as its EXIF orientation says, written back without its EXIF data in the format of its
        /// extension; bytes that are no image come back as they are.
        /// </summary>
        public static byte[] RotateAndDeleteExif(byte[] content, string extension)
        {
            try
            {
                using (var input = new System.IO.MemoryStream(content))
                using (var image = System.Drawing.Image.FromStream(input))
                using (var output = new System.IO.MemoryStream())
                {
                    const int orientationId = 0x0112;
                    if (Array.IndexOf(image.PropertyIdList, orientationId) >= 0)
                    {
                        switch (image.GetPropertyItem(orientationId).Value[0])
                        {
                            case 3: image.RotateFlip(System.Drawing.RotateFlipType.Rotate180FlipNone); break;
                            case 6: image.RotateFlip(System.Drawing.RotateFlipType.Rotate90FlipNone); break;
                            case 8: image.RotateFlip(System.Drawing.RotateFlipType.Rotate270FlipNone); break;
                        }
                    }
                    foreach (int id in image.PropertyIdList)
                    {
                        image.RemovePropertyItem(id);
                    }
                    string ext = (extension ?? "").TrimStart('.').ToLowerInvariant();
                    image.Save(output, ext == "png" ? System.Drawing.Imaging.ImageFormat.Png : ext == "gif" ? System.Drawing.Imaging.ImageFormat.Gif
                        : ext == "bmp" ? System.Drawing.Imaging.ImageFormat.Bmp : System.Drawing.Imaging.ImageFormat.Jpeg);
                    return output.ToArray();
                }
            }
            catch (ArgumentException)
            {
                return content;
            }
        }

        /// <summary>Copies a folder, its files and its sub-folders into another (made if missing).</summary>
        public static void DirCopy(System.IO.DirectoryInfo source, System.IO.DirectoryInfo target)
        {
            target.Create();
            foreach (System.IO.FileInfo file in source.GetFiles())
            {
                file.CopyTo(System.IO.Path.Combine(target.FullName, file.Name), true);
            }
            foreach (System.IO.DirectoryInfo folder in source.GetDirectories())
            {
                DirCopy(folder, target.CreateSubdirectory(folder.Name));
            }
        }

        /// <summary>The message of the error and of each inner error, one below the other.</summary>
        public static string ReadInnerExceptions(Exception ex)
        {
            return ex.Message + (ex.InnerException == null ? "" : System.Environment.NewLine + "---------" + System.Environment.NewLine + ReadInnerExceptions(ex.InnerException));
        }

        /// <summary>The pairs as a collection (a name given twice is an error); null gives an empty one.</summary>
        public static BaseCollection KeyValuePairsToCollection(KeyValuePairs[] pairs)
        {
            var collection = new BaseCollection();
            foreach (KeyValuePairs pair in pairs ?? new KeyValuePairs[0])
            {
                collection.Add(pair.Key, pair.Value);
            }
            return collection;
        }

        /// <summary>The pairs as a collection, the last value of a name given twice kept.</summary>
        public static BaseCollection KeyValuePairsToUniqueKeyCollection(KeyValuePairs[] pairs)
        {
            var collection = new BaseCollection();
            foreach (KeyValuePairs pair in pairs ?? new KeyValuePairs[0])
            {
                collection[pair.Key] = pair.Value;
            }
            return collection;
        }

        /// <summary>The text with each {Name} of the values replaced by its value.</summary>
        public static string ParseString(string text, BaseCollection values)
        {
            return System.Text.RegularExpressions.Regex.Replace(text, @"\{(\w+)\}", m => values.TryGetValue(m.Groups[1].Value, out object value) ? ObjectToStr(value) : m.Value);
        }

        /// <summary>Appends a dated line to the file at path.</summary>
        public static void LogError(string message, string path)
        {
            System.IO.File.AppendAllText(path, DateTime.Now.ToString("s") + " " + message + System.Environment.NewLine);
        }
    }

    public static class TypeExtensions
    {
        /// <summary>The namespace and name of a class, as error logs name their source.</summary>
        public static string NameSpace(this Type type) => type.FullName;
    }
}
