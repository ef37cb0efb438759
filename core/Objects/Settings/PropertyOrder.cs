using System;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>A column a list is ordered by, ascending or descending.</summary>
    [Serializable]
    public class PropertyOrder
    {
        public string PropertyName { get; set; }
        public bool Asc { get; set; } = true;
    }
}
