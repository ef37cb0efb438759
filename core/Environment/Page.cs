/*
 * Holds one sysPage row plus its modules. EnvironmentSettings builds it with the internal
 * constructor, then fills Modules through LoadModules.
 */
using System;
using System.Data;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Environment
{
    /// <summary>A screen of the UI (a row of sysPage) and its modules (sysPageModule), in their order.</summary>
    [Serializable]
    public class Page
    {
        public string PageName { get; set; }
        public string Descrip { get; set; }
        public string PageType { get; set; }
        public string ObjectName { get; set; }
        public string LayoutName { get; set; }
        public string Script { get; set; }
        public string IconCssClass { get; set; }
        public string PageWindowDescrip { get; set; }
        /// <summary>
        /// Starts as an empty collection, so a page made with the public constructor has no modules
        /// rather than null.
        /// </summary>
        public PageModules Modules { get; set; } = new PageModules();

        public Page() { }

        internal Page(DataRow page)
        {
            // PageName is cast directly, so a null value throws here. The other columns become
            // strings through ObjectToStr. PageWindowDescrip is not read from the row.
            PageName = (string)page["PageName"];
            Descrip = Util.ObjectToStr(page["Descrip"]);
            PageType = Util.ObjectToStr(page["PageType"]);
            ObjectName = Util.ObjectToStr(page["ObjectName"]);
            LayoutName = Util.ObjectToStr(page["LayoutName"]);
            Script = Util.ObjectToStr(page["Script"]);
            IconCssClass = Util.ObjectToStr(page["IconCssClass"]);
        }
    }
}
