/*
 * Names the configuration stored procedures as string constants whose values equal their names.
 * The text must match a procedure that exists in the database, so renaming a value renames the
 * procedure that gets called.
 */
namespace OBRIVIA.UI
{
    /// <summary>The configuration procedures the form designer runs.</summary>
    public static class StoredProcedures
    {
        /// <summary>
        /// The Set*Design, separator and placeholder procedures each come in three variants: one
        /// for object properties (no prefix or adm), one for processes and one for reports.
        /// </summary>
        public const string Sp_adm_Process_SetParamsDesign = "Sp_adm_Process_SetParamsDesign";
        public const string Sp_adm_Report_SetParamsDesign = "Sp_adm_Report_SetParamsDesign";
        public const string Sp_adm_SetPropertiesDesign = "Sp_adm_SetPropertiesDesign";
        public const string Sp_InsertSeparator_Process = "Sp_InsertSeparator_Process";
        public const string Sp_InsertSeparator_Report = "Sp_InsertSeparator_Report";
        public const string Sp_adm_InsertSeparator = "Sp_adm_InsertSeparator";
        public const string Sp_adm_Process_InsertPlaceHolder = "Sp_adm_Process_InsertPlaceHolder";
        public const string Sp_adm_Report_InsertPlaceHolder = "Sp_adm_Report_InsertPlaceHolder";
        public const string Sp_adm_InsertPlaceHolder = "Sp_adm_InsertPlaceHolder";
        /// <summary>
        /// The dependency procedures pair Set with Remove for objects, processes, reports and
        /// filters; the spelling Dependecies is part of each procedure name and must match the
        /// database.
        /// </summary>
        public const string Sp_adm_SetDependeciesDesign = "Sp_adm_SetDependeciesDesign";
        public const string Sp_adm_RemoveDependeciesDesign = "Sp_adm_RemoveDependeciesDesign";
        public const string Sp_adm_Process_SetDependeciesDesign = "Sp_adm_Process_SetDependeciesDesign";
        public const string Sp_adm_Process_RemoveDependeciesDesign = "Sp_adm_Process_RemoveDependeciesDesign";
        public const string Sp_adm_Report_SetDependeciesDesign = "Sp_adm_Report_SetDependeciesDesign";
        public const string Sp_adm_Report_RemoveDependeciesDesign = "Sp_adm_Report_RemoveDependeciesDesign";
        /// <summary>
        /// The filter pair uses the design_filter prefix instead of adm.
        /// </summary>
        public const string Sp_design_filter_SetDependeciesDesign = "Sp_design_filter_SetDependeciesDesign";
        public const string Sp_design_filter_RemoveDependeciesDesign = "Sp_design_filter_RemoveDependeciesDesign";
    }
}
