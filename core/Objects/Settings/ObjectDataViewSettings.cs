using System;
using System.Collections.Generic;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>A data view of an object (a row of sysObjectDataView): a SQL sentence that gives the object's rows with the columns a UI view shows.</summary>
    [Serializable]
    public class ObjectDataViewSettings
    {
        public string Name { get; set; }
        public string SQLSentence { get; set; }
        /// <summary>The connection the sentence runs on: the object's own unless the view names one.</summary>
        public string ConnStringId { get; set; }
        /// <summary>The view's key columns.</summary>
        public string[] PrimaryKeys { get; set; } = new string[0];
        /// <summary>The view an object shows when none is named.</summary>
        public bool IsDefault { get; set; }
        /// <summary>Whether the Web API offers the view.</summary>
        public bool WebApiCanView { get; set; }
    }

    /// <summary>An object's data views by name; names are compared without case.</summary>
    [Serializable]
    public class ObjectDataViewCollection : Dictionary<string, ObjectDataViewSettings>
    {
        public ObjectDataViewCollection() : base(StringComparer.OrdinalIgnoreCase) { }

        protected ObjectDataViewCollection(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }

        public bool Contains(string viewName) => viewName != null && ContainsKey(viewName);
    }
}
