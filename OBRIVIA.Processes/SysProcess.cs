/*
 * Sets or clears an application-wide maintenance date, or forces screens to refresh, by building a
 * process event and pushing it through the SignalR provider taken from the service container. Both
 * methods report their outcome in two places: the bool they return, and the Success and
 * LastException fields of the ref ProcessHelper. The maintenance toggle also stores the date in a
 * settings record first and fills Ret.JSCode.
 */
using OBRIVIA.Objects;
using System;
using static OBRIVIA.Processing.ProcessManager;
using OBRIVIA.Utilities.General;
using OBRIVIA.Interfaces.SignalR.Events;

namespace OBRIVIA
{
    public partial class SysProcess
    {
        #region Methods

        /// <summary>
        /// Whether to activate/inactivate the maintenance mode
        /// </summary>
        public static bool ToggleMaintenanceMode(EntityObject Entity, DateTime? MaintenanceDate, DateTime? currentClientTime, ref ProcessHelper Ret)
        {
            try
            {
                ISignalRProvider oProvider = (ISignalRProvider)OBRIVIA.ServiceProvider.Provider.GetService(typeof(ISignalRProvider));
                EventHelper oEventHelper = new EventHelper();

                oEventHelper.EventClass = eEventClass.Process;
                oEventHelper.EventType = eEventType.Executed;
                oEventHelper.masterIdentity = ProcessTexts.MaintenanceEventName();

                // A blank MaintenanceDate leaves detailIdentity null. That null is written to the
                // settings field and sent in the event, which clears the maintenance date.
                if (Util.IsBlank(MaintenanceDate))
                {
                    oEventHelper.detailIdentity = null;
                }
                else
                {
                    int hour;

                    DateTime universal = DateTime.Now.ToUniversalTime();
                    // Both timestamps go through the same format-then-ParseExact round trip, so
                    // they are subtracted in the same shape. A null provider makes ParseExact use
                    // the current culture.
                    DateTime systemTime = DateTime.ParseExact(universal.ToString(ProcessTexts.SourceDateFormat()), ProcessTexts.ParseDateFormat(), null);

                    // If currentClientTime is null here, .Value throws, and the catch below
                    // returns false.
                    DateTime clientTime = DateTime.ParseExact(currentClientTime.Value.ToString(ProcessTexts.SourceDateFormat()), ProcessTexts.ParseDateFormat(), null);

                    // The offset is the server's current UTC time minus the client's clock,
                    // truncated to whole hours, so half-hour zones lose their fraction. Example:
                    // server 14:00 UTC, client 16:00 gives -2, and a client maintenance time of
                    // 18:00 becomes 16:00 UTC once the offset is added below. The reformatted
                    // systemTime and clientTime are both used here.
                    hour = (int)(systemTime - clientTime).TotalHours;

                    oEventHelper.detailIdentity = MaintenanceDate.Value.AddHours(hour).ToString(ProcessTexts.MaintenanceDateFormat());
                }

                var oEntity = new EntityObject(ProcessTexts.SettingsObjectName(), ProcessTexts.SettingsFilter(), Ret.ConfToken);
                oEntity[ProcessTexts.MaintenanceDateField()] = oEventHelper.detailIdentity;

                // The event is fired only after the setting is saved. This way clients are never
                // told about a maintenance date that failed to persist.
                if (oEntity.Update(true, null, null))
                {
                    oProvider.FireGenericAllUserEvent(oEventHelper);

                    // The script receives either an unquoted null literal or the date wrapped in
                    // quotes, so the client code can tell a cleared date from a set one.
                    Ret.JSCode = string.Format(ProcessTexts.MaintenanceScript(), Util.IsBlank(oEventHelper.detailIdentity) ? ProcessTexts.NullLiteral() : ProcessTexts.Quote() + oEventHelper.detailIdentity + ProcessTexts.Quote());

                    Ret.Success = true;

                    return true;
                }
                else
                {
                    // A failed update is not an exception, so its error is copied from the entity.
                    Ret.LastException = oEntity.LastException;
                    Ret.Success = false;

                    return false;
                }
            }
            catch (Exception ex)
            {
                // Every failure ends here, including a failed service lookup or cast.
                Ret.Success = false;
                Ret.LastException = ex;

                return false;
            }
        }

        /// <summary>
        /// Refreshes all screens from all users. Irrespective of whether they are loggedin or not.
        /// </summary>
        public static bool RefreshScreen(EntityObject Entity, string UserName, ref ProcessHelper Ret)
        {
            try
            {
                ISignalRProvider oProvider = (ISignalRProvider)OBRIVIA.ServiceProvider.Provider.GetService(typeof(ISignalRProvider));
                EventHelper oEventHelper = new EventHelper();

                oEventHelper.EventClass = eEventClass.Process;
                oEventHelper.EventType = eEventType.Executed;
                oEventHelper.masterIdentity = ProcessTexts.RefreshEventName();

                // A blank UserName sends the refresh to all users; otherwise only the named user
                // is targeted.
                if (Util.IsBlank(UserName))
                    oProvider.FireGenericAllUserEvent(oEventHelper);
                else
                    // send to specific user
                    oProvider.FireGenericUserIDEvent(oEventHelper, UserName);

                Ret.Success = true;

                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;

                return false;
            }
        }

        #endregion
    }
}
