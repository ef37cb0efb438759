using System;
using System.Collections.Generic;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>A user's saved searches (flxGridSearch) by id.</summary>
    [Serializable]
    public class UserSavedSearchesCollection : Dictionary<string, UserSavedSearches>
    {
        public UserSavedSearchesCollection() { }

        protected UserSavedSearchesCollection(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }
    }

    /// <summary>The values (as the filter form sent them) a user saved for a search, the user's own or generic.</summary>
    [Serializable]
    public class UserSavedSearches
    {
        public string Id { get; set; }
        public string SearchId { get; set; }
        public string Name { get; set; }
        public string Values { get; set; }
        public bool Generic { get; set; }
    }
}
