// Stand-in for the SignalR hub (no browsers here): keeps each fired event in memory with the user it
// was sent to, or none for an event to all users, and reads a user's events back.
using System.Collections.Generic;
using System.Linq;
using OBRIVIA.Interfaces.SignalR.Events;

namespace OBRIVIA.Stubs.SignalR
{
    public class InMemorySignalRProvider : ISignalRProvider
    {
        private readonly List<KeyValuePair<string, EventHelper>> fired = new List<KeyValuePair<string, EventHelper>>();

        public void FireGenericAllUserEvent(EventHelper eventHelper) => Fire(null, eventHelper);

        public void FireGenericUserIDEvent(EventHelper eventHelper, string userName) => Fire(userName, eventHelper);

        public void FireGenericUserEvent(EventHelper eventHelper, string userName) => Fire(userName, eventHelper);

        /// <summary>Kept under the connection's id, read back as Events(connectionId).</summary>
        public void PushFromService(EventHelper eventHelper, string connectionId) => Fire(connectionId, eventHelper);

        private void Fire(string userName, EventHelper eventHelper)
        {
            lock (fired) { fired.Add(new KeyValuePair<string, EventHelper>(userName, eventHelper)); }
        }

        /// <summary>The events that reached the user (those to all users included), in the order fired.</summary>
        public List<EventHelper> Events(string userName)
        {
            lock (fired) { return fired.Where(f => f.Key == null || f.Key == userName).Select(f => f.Value).ToList(); }
        }
    }
}
