using System;
using System.Collections.Generic;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>What the UI needs to know of an object: its names, keys, rights and properties (name, label, type).</summary>
    [Serializable]
    public class ObjBasicConfig
    {
        public string ObjectName { get; set; }
        public string Description { get; set; }
        public string ParentName { get; set; }
        public string IconClass { get; set; }
        public string ImagePath { get; set; }
        public string[] KeyFields { get; set; }
        public bool CanInsert { get; set; }
        public bool CanUpdate { get; set; }
        public bool CanDelete { get; set; }
        public bool CanView { get; set; }
        public List<BaseCollection> Properties { get; set; } = new List<BaseCollection>();
    }
}
