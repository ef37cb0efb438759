using System;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>A relation of an object to the rows of another (a row of sysObjectRelation).</summary>
    [Serializable]
    public class ObjectRelationSettings
    {
        public string RelationName { get; set; }
        /// <summary>The related object (a collection of the related rows).</summary>
        public string ObjectName { get; set; }
        public string Description { get; set; }
        /// <summary>The join: each parent field with its child field, "ParentField=ChildField", separated by '|'.</summary>
        public string Relation { get; set; }
        /// <summary>The fields a new related row takes from its parent row: the join.</summary>
        public string Defaults => Relation;
        /// <summary>Whether the REST calls may insert related rows with a row (sysObjectRelation.WebApiCanInsert).</summary>
        public bool CanInsert { get; set; }
    }
}
