using System;
using System.IO;

namespace OBRIVIA.Tests
{
    /// <summary>The host's current request as the processes see it in the tests: the tests' folder, no request, and no licence to check.</summary>
    internal class TestCurrent : ICurrent
    {
        public string MapPath(string path) => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, path.TrimStart('~', '/', '\\'));
        public string BaseUrl => "";
        public string FullUrl => "";
        public string AbsoluteUri => "";
        public string UserIp => "127.0.0.1";
        public string UserBrowser => "";
        public bool IsMockContext => true;
        public object LGetValue(string key) => null;
        public string LGetCurrentProduct() => "CRM";
        public void lCheckValue(string path) => throw new UnauthorizedAccessException("No licence value at " + path);
    }
}
