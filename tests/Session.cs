using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using OBRIVIA.Mocks;
using OBRIVIA.Web;

namespace OBRIVIA.Tests
{
    /// <summary>Logs a seeded user in as BrireZaUnitTest's UnitTest does: a mocked context, then the user's token in its session.</summary>
    internal static class Session
    {
        public static ConfToken LogIn(string userName)
        {
            HttpContextManager.SetCurrentContext(MockHelper.GetMockedHttpContext(), userName);
            var confToken = new ConfToken(new UserConnectionCollection("ConfConnectionString", "DataConnectionString"), userName);
            GlobalVars.SetConfToken(confToken);
            return confToken;
        }
    }
}
