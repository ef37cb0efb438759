using System;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>A preset filter of an object's list (flxs_Preset), as its toolbar offers it.</summary>
    [Serializable]
    public class PresetSetting
    {
        public string PresetName { get; set; }
        public string Title { get; set; }
        public string ObjectName { get; set; }
        public string IconClass { get; set; }
        public string IconName { get; set; }
        public string TitleClass { get; set; }
        public int Order { get; set; }
    }
}
