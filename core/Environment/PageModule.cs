using System;
using System.Data;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Environment
{
    /// <summary>A module's place on a page (a row of sysPageModule) with what the page needs of the module (sysModule).</summary>
    [Serializable]
    public class PageModule
    {
        public string ModuleName { get; set; }
        public string LayoutPositionId { get; set; }
        public int Order { get; set; }
        public string TabName { get; set; }
        public string RelationWhere { get; set; }
        /// <summary>A query whose value 0 keeps the module off the page ({Column} of the page's row, the user's variables).</summary>
        public string SQLEnabled { get; set; }
        public string ConnStringID { get; set; }
        public string WebComponent { get; set; }
        /// <summary>The object the module shows (sysModule.ObjectName).</summary>
        public string ModuleObjectName { get; set; }
        public bool ShowWhenNew { get; set; }
        public bool InitHidden { get; set; }
        public string IconName { get; set; }
        public string IconClass { get; set; }
        public string IconImage { get; set; }
        /// <summary>The values a new row of the module's object takes from the page's row.</summary>
        public BaseCollection ObjectDefaults { get; set; }

        public PageModule() { }

        internal PageModule(DataRow module)
        {
            ModuleName = (string)module["ModuleName"];
            LayoutPositionId = Util.ObjectToStr(module["LayoutPositionId"]);
            Order = Convert.ToInt32(module["ModuleOrder"]);
            TabName = Util.ObjectToStr(module["TabName"]);
            RelationWhere = Util.ObjectToStr(module["RelationWhere"]);
            SQLEnabled = Util.ObjectToStr(module["SQLEnabled"]);
            ConnStringID = Util.ObjectToStr(module["ConnStringID"]);
            WebComponent = Util.ObjectToStr(module["WebComponent"]);
            ModuleObjectName = Util.ObjectToStr(module["ObjectName"]);
            ShowWhenNew = Util.StrToBool(module["ShowWhenNew"]);
            IconName = Util.ObjectToStr(module["IconName"]);
            IconClass = Util.ObjectToStr(module["IconClass"]);
        }
    }
}
