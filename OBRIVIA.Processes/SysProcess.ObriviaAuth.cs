/*
 * Stores OAuth credentials received on a webhook callback and then notifies the waiting client.
 * The request query supplies the token, token secret, connection id and success_url. These values
 * become parameters for a stored procedure run through DataManager. Once that call succeeds, an
 * info event carrying the webhook id and token is pushed over SignalR to that connection id. Any
 * failure is recorded on Ret rather than thrown.
 */
using System;
using System.Diagnostics;
using System.Net.Mail;
using Microsoft.AspNetCore.Http;
using System.Collections.Generic;

using OBRIVIA.Interfaces.SignalR.Events;
using static OBRIVIA.Processing.ProcessManager;
using OBRIVIA.Data;
using OBRIVIA.Objects;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities;
using AhoraMind;

namespace OBRIVIA
{
    public partial class SysProcess
    {
        /// <summary>
        /// Returns Ret.Success, which the success path leaves untouched, so the caller must set it
        /// beforehand; only the catch block changes it, to false.
        /// </summary>
        public static bool SaveObriviaAuth(EntityObject Entity, string WebhookId, dynamic Request, ref ProcessHelper Ret)
        {
            try
            {
                // If Util.Validate returns true for the token or for success_url, an
                // ArgumentException is raised before any database work.
                if (OBRIVIA.Utilities.General.Util.Validate(Request.Query["oauth_token"]))              
                    throw new ArgumentException(Localization.Translations.DZX);
                if (OBRIVIA.Utilities.General.Util.Validate(Request.Query["success_url"]))
                    throw new ArgumentException(Localization.Translations.DZY);
                EntityObject EntityWebhook = new EntityObject(Localization.Translations.iQ, Ret.ConfToken);
                DataManager DM = new DataManager(Ret.ConfToken.ConfConnString, Ret.ConfToken.ConfDBType);                
                BaseCollection Parameters = new BaseCollection();
                Parameters.Add(Localization.Translations.iR, Request.Query["connection_id"]);
                Parameters.Add(Localization.Translations.iU, Localization.Translations.iV);
                Parameters.Add(Localization.Translations.cv, Request.Query["oauth_token"]);
                Parameters.Add(Localization.Translations.dR, Request.Query["oauth_token_secret"]);                
                // Two columns are written as explicit database nulls rather than being left out of
                // the collection.
                Parameters.Add(Localization.Translations.iS, DBNull.Value);
                Parameters.Add(Localization.Translations.iT, DBNull.Value);
                Parameters.Add(Localization.Translations.cQ, System.DateTime.Now.AddSeconds(Request.Query["success_url"]));
                Parameters.Add(Localization.Translations.JU, WebhookId);
                DM.ExecuteStored(Localization.Translations.iX, Parameters);
                // DataManager reports errors through LastException instead of throwing, so the
                // exception is rethrown here to reach the catch block and skip the SignalR push.
                if (DM.LastException != null)
                    throw DM.LastException;  
                EventHelper EH = new EventHelper(eEventClass.Process, eEventType.Info);                
                Dictionary<string, object> sender = new Dictionary<string, object>();
                sender.Add(Localization.Translations.JU, WebhookId);                
                sender.Add(Localization.Translations.cv, Request.Query["oauth_token"]);
                EH.sender = sender;
                EH.masterIdentity = Localization.Translations.iY;
                // The provider comes from the global service provider, and the event goes only to
                // the connection id taken from the query.
                ISignalRProvider SignalRProvider = (ISignalRProvider)ServiceProvider.Provider.GetService(typeof(ISignalRProvider));
                SignalRProvider.PushFromService(EH, Request.Query["connection_id"]);
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
            }
            return Ret.Success;            
        }  
    }
}
