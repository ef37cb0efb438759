using System;
using System.Collections.Generic;
using System.Data;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Environment
{
    /// <summary>A module of the UI: its row of sysModule (the object or SQL sentence it shows, its texts and toolbar) and its filters per page.</summary>
    [Serializable]
    public class ModuleDefinition
    {
        private readonly Dictionary<string, string> pageFilters = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public string ObjectName { get; }
        public string ObjectFilter { get; }
        public string SQLSentence { get; set; }
        public string ConnStringID { get; }
        public string JsonOptions { get; }
        public string HTMLText { get; }
        public string Header { get; }
        public string Footer { get; }
        public string Empty { get; }
        public string IconClass { get; }
        public string Title { get; }
        public string CssText { get; }
        public string ScriptText { get; }
        public ModuleToolbar Toolbar { get; }
        /// <summary>The scheduler (CRM_SCHEDULERS_CONFIG) the module shows, or an empty string.</summary>
        public string SchedulerName { get; }
        public string ModuleName { get; }
        /// <summary>The address of the feed the module shows (Rss).</summary>
        public string Path { get; }
        public string TransformFilePath { get; }
        /// <summary>XSLT parameters: "name=value name=value".</summary>
        public string Params { get; }
        /// <summary>The template the module's form shows, or empty for the object's own.</summary>
        public string TemplateId { get; }
        /// <summary>The chart's settings (FLEXIWEB_CHARTSETTINGS) and the columns of its SQL sentence: label, value and series.</summary>
        public string ChartSettingName { get; }
        public string Labels { get; }
        public string ChartValues { get; }
        public string Series { get; }
        public string ChartTypeId { get; }
        public string ChartBackground { get; }
        public string ChartBorder { get; }
        /// <summary>The series' chart types and labels when the SQL sentence holds several, separated by |.</summary>
        public string MixedChartTypes { get; }
        public string MixedChartLabels { get; }
        public bool ChartLineBorderDash { get; }
        public bool ChartLineFill { get; }
        /// <summary>How long the browser may keep the module's data, in seconds.</summary>
        public int Cache { get; }
        /// <summary>The Kanban board (flxApp_KanbanSettings), planner (flxApp_Planner) or timeline (cgTimelineSetting) the module shows.</summary>
        public string KanbanSettingsName { get; }
        public string PlannerSettings { get; }
        public string TimelineSettingName { get; }
        /// <summary>Whether the module shows who else is viewing it.</summary>
        public bool ModuleViewers { get; }
        /// <summary>The rows the module shows at a time (0: its default).</summary>
        public int PageSize { get; }
        /// <summary>The module's kind (Grid, Sql, ...).</summary>
        public string TypeId { get; }
        public string Descrip { get; }
        /// <summary>Whether the list shows its search box.</summary>
        public bool Searcher { get; }
        public ModulePager Pager { get; }
        /// <summary>The buttons of each of the list's rows.</summary>
        public ModuleToolbar GridBar { get; }

        public ModuleDefinition(DataRow module, DataTable pageFilters, ConfToken confToken)
        {
            ObjectName = Util.ObjectToStr(module["ObjectName"]);
            ObjectFilter = Util.ObjectToStr(module["ObjectFilter"]);
            SQLSentence = Util.ObjectToStr(module["SQLSentence"]);
            ConnStringID = Util.ObjectToStr(module["ConnStringID"]);
            JsonOptions = Util.ObjectToStr(module["JsonOptions"]);
            HTMLText = Util.ObjectToStr(module["HTMLText"]);
            Header = Util.ObjectToStr(module["Header"]);
            Footer = Util.ObjectToStr(module["Footer"]);
            Empty = Util.ObjectToStr(module["Empty"]);
            IconClass = Util.ObjectToStr(module["IconClass"]);
            Title = Util.ObjectToStr(module["Title"]);
            CssText = Util.ObjectToStr(module["CssText"]);
            ScriptText = Util.ObjectToStr(module["ScriptText"]);
            SchedulerName = Util.ObjectToStr(module["SchedulerName"]);
            ModuleName = Util.ObjectToStr(module["ModuleName"]);
            Path = Util.ObjectToStr(module["Path"]);
            TransformFilePath = Util.ObjectToStr(module["TransformFilePath"]);
            Params = Util.ObjectToStr(module["Params"]);
            TemplateId = Util.ObjectToStr(module["TemplateId"]);
            ChartSettingName = Util.ObjectToStr(module["ChartSettingName"]);
            Labels = Util.ObjectToStr(module["Labels"]);
            ChartValues = Util.ObjectToStr(module["ChartValues"]);
            Series = Util.ObjectToStr(module["Series"]);
            ChartTypeId = Util.ObjectToStr(module["ChartTypeId"]);
            ChartBackground = Util.ObjectToStr(module["ChartBackground"]);
            ChartBorder = Util.ObjectToStr(module["ChartBorder"]);
            MixedChartTypes = Util.ObjectToStr(module["MixedChartTypes"]);
            MixedChartLabels = Util.ObjectToStr(module["MixedChartLabels"]);
            ChartLineBorderDash = Util.StrToBool(module["ChartLineBorderDash"]);
            ChartLineFill = Util.StrToBool(module["ChartLineFill"]);
            Cache = Util.IsBlank(module["Cache"]) ? 0 : System.Convert.ToInt32(module["Cache"]);
            KanbanSettingsName = Util.ObjectToStr(module["KanbanSettingsName"]);
            PlannerSettings = Util.ObjectToStr(module["PlannerSettings"]);
            TimelineSettingName = Util.ObjectToStr(module["TimelineSettingName"]);
            ModuleViewers = Util.StrToBool(module["ModuleViewers"]);
            PageSize = Util.IsBlank(module["PageSize"]) ? 0 : System.Convert.ToInt32(module["PageSize"]);
            TypeId = Util.ObjectToStr(module["TypeId"]);
            Descrip = Util.ObjectToStr(module["Descrip"]);
            Searcher = Util.StrToBool(module["Searcher"]);
            Pager = new ModulePager { PagerType = Util.ObjectToStr(module["PagerType"]) };
            if (!Util.IsBlank(module["GridBarId"]))
            {
                GridBar = new ModuleToolbar((string)module["GridBarId"], confToken.ConfConnString, confToken.ConfDBType, confToken.UserSecurity);
            }
            if (!Util.IsBlank(module["ToolbarId"]))
            {
                Toolbar = new ModuleToolbar((string)module["ToolbarId"], confToken.ConfConnString, confToken.ConfDBType, confToken.UserSecurity);
            }
            foreach (DataRow filter in pageFilters.Rows)
            {
                this.pageFilters[(string)filter["PageName"]] = (string)filter["Filter"];
            }
        }

        /// <summary>The module's filter on that page, or an empty string.</summary>
        public string GetPageFilter(string pageName) => pageFilters.TryGetValue(pageName, out string filter) ? filter : "";

        internal ModuleDefinition Copy() => (ModuleDefinition)MemberwiseClone();
    }
}
