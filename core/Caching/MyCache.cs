/*
 * Keeps values in one process-wide concurrent dictionary, each with a UTC expiry and an optional
 * sliding period. Expired entries are removed only when a read finds them, since nothing sweeps
 * them.
 */
using System;
using System.Collections.Concurrent;

namespace OBRIVIA.Caching
{
    /// <summary>An in-process cache of items by key, each kept for a time or, with a negative time, until removed.</summary>
    public static class MyCache
    {
        private class Entry
        {
            public object Value;
            public DateTime Expires;
            public TimeSpan Sliding;
        }

        private static readonly ConcurrentDictionary<string, Entry> items = new ConcurrentDictionary<string, Entry>();

        public static void AddItem(string key, object value, int seconds)
        {
            // Negative seconds keep the item until it is removed. 30 keeps it for 30 seconds. 0
            // sets an expiry of now, which a later read finds already past.
            AddItem(key, value, seconds < 0 ? TimeSpan.MaxValue : TimeSpan.FromSeconds(seconds), false);
        }

        public static void AddItem(string key, object value, TimeSpan keepFor, bool sliding)
        {
            // This replaces any entry under the key. A MaxValue period maps to DateTime.MaxValue
            // instead of being added to the current time.
            items[key] = new Entry
            {
                Value = value,
                Expires = keepFor == TimeSpan.MaxValue ? DateTime.MaxValue : DateTime.UtcNow + keepFor,
                Sliding = sliding ? keepFor : TimeSpan.Zero
            };
        }

        public static object GetItem(string key)
        {
            if (!items.TryGetValue(key, out Entry entry))
            {
                return null;
            }
            // The comparison is strict, so an entry read at its exact expiry tick is still
            // returned.
            if (entry.Expires < DateTime.UtcNow)
            {
                items.TryRemove(key, out _);
                return null;
            }
            // Each successful read of a sliding entry moves its expiry to the current time plus
            // its period.
            if (entry.Sliding != TimeSpan.Zero)
            {
                entry.Expires = DateTime.UtcNow + entry.Sliding;
            }
            return entry.Value;
        }

        public static void RemoveItem(string key)
        {
            items.TryRemove(key, out _);
        }

        public static void Clear()
        {
            items.Clear();
        }
    }
}
