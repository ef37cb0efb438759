namespace OBRIVIA.Interfaces.SignalR.Events
{
    public enum eEventClass { Process, Push }

    public enum eEventType { Executed, Updated, Info, Notify }

    /// <summary>An event pushed to the browsers: its kind, and what it is about (master and detail).</summary>
    public class EventHelper
    {
        public eEventClass EventClass { get; set; }
        public eEventType EventType { get; set; }
        public string masterIdentity { get; set; }
        public string detailIdentity { get; set; }
        public object sender { get; set; }

        public EventHelper() { }

        public EventHelper(eEventClass eventClass, eEventType eventType)
        {
            EventClass = eventClass;
            EventType = eventType;
        }
    }

    /// <summary>Pushes events to the users' browsers; the host registers it in ServiceProvider.</summary>
    public interface ISignalRProvider
    {
        void FireGenericAllUserEvent(EventHelper eventHelper);
        void FireGenericUserIDEvent(EventHelper eventHelper, string userName);
        void FireGenericUserEvent(EventHelper eventHelper, string userName);
        /// <summary>Pushes the event to the one browser connection of that id (a service's answer to the page that waits for it).</summary>
        void PushFromService(EventHelper eventHelper, string connectionId);
    }
}
