// Stand-in for the PowerBI embed service, which can't be reached here (no Power BI tenant, no Azure AD):
// only the members SysProcess.GetPowerBISettings calls. EmbedReport issues an embed token of its own for the
// report, client and user it is given, and the report's embed address under the PowerBIEmbedUrl setting.
using System;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.PowerBI.Services
{
    public class EmbedService
    {
        public EmbedConfig EmbedConfig { get; } = new EmbedConfig();

        /// <summary>Fills outParams with accessToken, embedUrl and reportId; false, with EmbedConfig.ErrorMessage, when no report is given.</summary>
        public bool EmbedReport(string reportId, BaseCollection outParams, string clientId, string username)
        {
            if (Util.IsBlank(reportId))
            {
                EmbedConfig.ErrorMessage = "No report to embed.";
                return false;
            }
            string issued = string.Join("|", reportId, clientId, username, DateTime.UtcNow.ToString("o"), Guid.NewGuid().ToString("N"));
            outParams["accessToken"] = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(issued));
            outParams["embedUrl"] = Config.AppSettings["PowerBIEmbedUrl"].Value + "?reportId=" + Uri.EscapeDataString(reportId);
            outParams["reportId"] = reportId;
            return true;
        }
    }
}
