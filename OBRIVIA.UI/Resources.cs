/*
 * Holds the UI's fixed texts as constants in nested static classes: user messages, bare function
 * names, a SQL template, page markers, file-browser literals and message keys. Nothing here runs;
 * callers read the values, so changing a value changes what they show, query or match. Messages
 * use two kinds of slot: ___1 and ___2 markers, and {0} and {1} slots in composite-format style.
 */
namespace OBRIVIA.UI
{
    /// <summary>Named texts of the UI.</summary>
    public static class Resources
    {
        /// <summary>
        /// Each value is the shown text; ADM_Application_Msg holds only a short label, while the
        /// other ADM_ messages are full sentences about changes only a designer may make.
        /// </summary>
        public const string ADM_Application_Msg = "UI";
        public const string ADM_Design_mode_Msg = "The designer mode is needed for this change.";
        public const string ADM_DesignerMode_Msg = "Only a designer may change the configuration.";
        public const string ADM_FieldName_Msg = "The field name is not valid.";
        /// <summary>
        /// The markers need not appear in number order: ___2 names the view and comes before ___1,
        /// while the next message puts ___1 first.
        /// </summary>
        public const string Cannot_get_data_from_combo_view_Msg = "Cannot get the data of view ___2 of ___1.";
        public const string Cannot_get_valueData_combo_Msg = "Cannot get the text of the value of ___1, property ___2.";
        /// <summary>
        /// Its slots are {0} and {1}, not the ___1 and ___2 markers that its neighbours use.
        /// </summary>
        public const string Cannot_get_values_for_combos_Msg = "Cannot get the values of the list of {0}, property {1}.";
        public const string Checking_config_Msg = "The module has no object configured.";
        public const string Class_not_found_in_DLL_Msg = "Class ___1 not found in its assembly.";
        /// <summary>
        /// Most Function_ constants hold a bare function name, but some hold a full message (the
        /// field type, template, parameter and time ones). Some values also differ from their
        /// constant's name, such as GetEditConfig and ResizeProperties.
        /// </summary>
        public const string Function_AddNewDetachedProperty_Msg = "AddNewDetachedProperty";
        public const string Function_AddNewFields_FieldType_Msg = "The field type is not valid.";
        public const string Function_AddNewFields_Msg = "AddNewFields";
        public const string Function_AddNewProperties_Msg = "AddNewProperties";
        public const string Function_AddPlaceholder_Msg = "AddPlaceholder";
        public const string Function_AddSeparator_Msg = "AddSeparator";
        public const string Function_DetachPropInsert_Msg = "Cannot insert the property ___1.";
        public const string Function_GetBasicTemplate_Msg = "Cannot get the basic template of ___1.";
        public const string Function_GetComboDataView_Msg = "GetComboDataView";
        public const string Function_GetComboData_Msg = "GetComboData";
        public const string Function_GetComboText_Msg = "GetComboText";
        public const string Function_GetEditTemplateConfig_Msg = "GetEditConfig";
        public const string Function_GetEditTemplate_Msg = "GetEditTemplate";
        public const string Function_GetNewProperties_Msg = "GetNewProperties";
        public const string Function_GetProcessParamsTemplate_Msg = "Cannot get the parameters of process ___1.";
        public const string Function_GetReportParamsTemplate_Msg = "Cannot get the parameters of report ___1.";
        public const string Function_InsertPlaceHolder_Msg = "InsertPlaceHolder";
        public const string Function_LoadCollectionOnProperties_ElementTypeNotValid_Msg = "The value of ___1 is not of its type.";
        public const string Function_ParseSQLValue_TimeError_Msg = "The time is not valid.";
        public const string Function_ProcessAllDependencies_Msg = "ProcessAllDependencies";
        public const string Function_ProcessDependencies_Msg = "ProcessDependencies";
        public const string Function_ProcessFilterDependencies_Msg = "ProcessFilterDependencies";
        public const string Function_ResizeProperty_Msg = "ResizeProperties";
        public const string Function_SaveDependenciesConfig_Msg = "SaveDependenciesConfig";
        public const string Function_ValidateProperty_Msg = "ValidateProperty";
        /// <summary>
        /// Holds the same text as UI_Literals.Default, but the two are separate constants, so
        /// changing one leaves the other as it is.
        /// </summary>
        public const string Interface_Templates_default = "Default";
        public const string Method_not_found_in_CLass_Msg = "Method ___1 not found in its class.";
        public const string Process_did_not_executed_Msg = "The process did not run.";
        /// <summary>
        /// Process_name_Msg, Property_name_Msg and Report_name_Msg each take a single {0} slot for
        /// a name.
        /// </summary>
        public const string Process_name_Msg = "Process: {0}";
        public const string Process_type_not_supported_Msg = "The process type is not supported.";
        public const string Property_name_Msg = "Property: {0}";
        public const string Report_name_Msg = "Report: {0}";
        public const string You_must_specify_a_Process_Msg = "A process name is needed.";
        public const string You_must_specify_a_report_name_Msg = "A report name is needed.";
        /// <summary>
        /// Starts with a colon and a space, so it reads as a suffix to some preceding text.
        /// </summary>
        public const string objProc_needed_Msg = ": an object, process or report name is needed.";

        /// <summary>
        /// The {0} goes inside single quotes, so it is compared as text against NAME, and the query
        /// returns the VALUE column of every matching row.
        /// </summary>
        public static class QueriesCommon
        {
            /// <summary>The extensions (.a|.b, or * for all) of a file property's ExtensionId ({0}).</summary>
            public const string ExtensionGet_1 = "SELECT VALUE FROM OBRIVIA_Configurations WHERE NAME = '{0}'";
        }

        /// <summary>
        /// Holds only the opening brace, the same character that Utils tests with Contains("{")
        /// before it resolves variables.
        /// </summary>
        public static class Queries
        {
            /// <summary>The start of a variable, e.g. {UserId}.</summary>
            public const string Generic_DataBase_SearchVariables = "{";
        }

        /// <summary>
        /// KeyWord, Value and BackgroundColor are all lower case, unlike the other literals here.
        /// </summary>
        public static class UI_Literals
        {
            /// <summary>Blazor's escaped @ (@@), replaced by a plain @.</summary>
            public const string Blazor = "@@";
            public const string BlazorReplace = "@";
            public const string KeyWord = "keyword";
            public const string Value = "value";
            public const string BackgroundColor = "backgroundcolor";
            /// <summary>Every extension.</summary>
            public const string All = "*";
            /// <summary>The file browser's actions.</summary>
            public const string Get = "Get";
            public const string Remove = "Remove";
            public const string Add = "Add";
            public const string Zip = "Zip";
            /// <summary>The document types the file browser writes.</summary>
            public const string Default = "Default";
            public const string DataString = "DataString";
            /// <summary>A module's folder is application-relative ("~/...") and never climbs out of it.</summary>
            public const string VarSymbol = "~";
            /// <summary>
            /// Besides this exact "..", Utils.IsParentSegment also rejects longer dot runs such as
            /// "..." or ".. ".
            /// </summary>
            public const string DotDot = "..";
            /// <summary>
            /// SlashBar and PathSeparator both hold a forward slash, but they are separate
            /// constants, so either can change alone.
            /// </summary>
            public const string SlashBar = "/";
            public const string PathSeparator = "/";
            /// <summary>A module's object and filter taken from the page (as Utils.GetModuleInfo reads them).</summary>
            public const string ObjectMarker = "#object#";
            /// <summary>
            /// These markers are the same lower-case text that Utils.GetModuleInfo compares against
            /// after lowering the configured value, so "#WHERE#" matches as well.
            /// </summary>
            public const string ObjectWhereMarker = "#where#";
            /// <summary>
            /// Both are fixed names; the zip name already includes its extension.
            /// </summary>
            public const string ZipFileName = "Download.zip";
            public const string TempName = "Temp";
        }

        /// <summary>
        /// Each value repeats its constant's name. Two constants share the m219404 prefix but hold
        /// different values, so they stay distinct.
        /// </summary>
        public static class Messages
        {
            public const string m219311_ValidHTMLField = "m219311_ValidHTMLField";
            public const string m219401_ValidExtension = "m219401_ValidExtension";
            public const string m219402_ValidFileExtension = "m219402_ValidFileExtension";
            public const string m219403_ValidateDocument = "m219403_ValidateDocument";
            public const string m219404_ErrorRemovingDocument = "m219404_ErrorRemovingDocument";
            public const string m219404_ValidDocument = "m219404_ValidDocument";
            public const string m219406_LocationCreated = "m219406_LocationCreated";
            public const string m219407_InvalidPathText = "m219407_InvalidPathText";
            public const string m219408_ErrorAppendingDocument = "m219408_ErrorAppendingDocument";
        }
    }
}
