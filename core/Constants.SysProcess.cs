namespace OBRIVIA
{
    /// <summary>
    /// The texts, names and SQL of SysProcess's jobs (OBRIVIA.Processes): the table changes since a date, the plain mail, and the
    /// scripting of procedures and functions (their header lines, folders and file names).
    /// </summary>
    public static partial class Constants
    {
        public const string STRING_EMPTY = "";
        public const string EMPTY_SPACE = " ";
        public const string COMMA_SEPARATOR = ",";
        public const string SEMI_COLON = ";";
        public const string UNDERSCORE = "_";
        public const string BACKSLASH = "\\";
        public const string SINGLE_QUOTATION_MARK = "'";
        public const string CLOSED_PARENTHESIS = ")";
        public const string PIPE_DATA_SEPARATOR = "|";
        public const string SENTENCE_REM_DELIMITER = "--";
        public const string END_PROCESS_LINE = "GO";
        public const string SQL_FILE_EXTENSION = ".sql";
        public const string ZIP_FILE_EXTENSION = ".zip";
        public const string TEXT_PLAIN = "text/plain";
        public const string VALUE = "Value";
        public const string VALUE_LITERAL = "value";

        // The table changes: for a table, its rows changed (ModifiedDate) after the date, serialized as a
        // Unicode literal of a JSON array, N'[{...},{...}]', whose rows the job keeps between the brackets.
        public const string STRING_PROJECT_COMPARISSON_RET = "SELECT 'N''[' || coalesce((SELECT string_agg(row_to_json(c)::text, ',') FROM (SELECT * FROM ";
        public const string SYSPROCESS_TABLE_CHANGES_WHERE = " WHERE ";
        public const string BRACKET_CLOSURE = "[";
        public const string CLOSED_PARENTHESIS_QUERY_ESCAPE = "].ModifiedDate > '";
        public const string BRACKET_CLOSURE_ESCAPED = "'";
        public const string SYSPROCESS_TABLE_CHANGES_END = ") c), '') || ']''' AS Serialized";
        public const string SERIALIZED_NAME = "Serialized";

        public const string SYSPROCESS_SEND_EMAIL_OK = "Email sent";

        // The result sets of a scripting procedure: each script's file name and text.
        public const string BUSINESS_PROC_ALIAS = "Alias";
        public const string BUSINESS_PROC_DATA = "Data";
        public const string LOCALIZATION_SUCCESFULLY_WRITTEN = "Scripts written to ";
        public const string LOCALIZATION_UNSUCCESFULLY_WRITTEN = "The scripts folder was not found: they are downloaded as a zip";
        public const string JS_CONCAT_RESOLVE_URL = "window.open('{0}');";
        public const string SYSPROCESS_EXPORT_FOLDER = "ScriptExportFolder";
        public const string SYSPROCESS_ROOT_LOCAL_EXPORT = "~/";
        public const string SYSPROCESS_EXPORT_TABLE_FOLDER = "\\Database\\Tables";
        public const string SYSPROCESS_EXPORT_TABLE_FOLDER_PATH = "\\Tables";
        public const string SYSPROCESS_EXPORT_STORED_NEW_ROOT = "\\Database\\";
        public const string SYSPROCESS_TEMP_FOLDER = "~/temp/";
        public const string SYSTEM_TEMP_TIMESTAMP_PREFIX = "Script_";
        public const string SYSPROCESS_TIME_FORMAT = "HHmmss";
        public const string SYSPROCESS_DATE_FORMAT = "yyyyMMdd";

        // A scripted procedure's or function's lines: what is dropped, and how its header is rewritten.
        public const string SYSPROCESS_HEAD_USE = "USE ";
        public const string SYSPROCESS_HEAD_GO = "GO";
        public const string SYSPROCESS_HEAD_REM = "/****** ";
        public const string SYSPROCESS_HEAD_SET_IDENTITY = "SET IDENTITY_INSERT";
        public const string SYSPROCESS_HEAD_PRINT_PROGRESS = "PRINT ";
        public const string SYSPROCESS_HEAD_RISE_ERROR = "RAISERROR";
        public const string SYSPROCESS_HEAD_EXEC = "EXEC ";
        public const string SYSPROCESS_HEAD_SP = "sp_";
        public const string SYSPROCESS_HEAD_BEGIN_CREATE_PROC = "CREATE PROCEDURE";
        public const string SYSPROCESS_HEAD_BEGIN_DECLARATION = "DECLARE ";
        public const string SYSPROCESS_HEAD_ADD_CONFIGURATION = "@Configuration";
        public const string SYSPROCESS_HEAD_CONFIGURATION_PATH = "@ConfigurationPath";
        public const string SYSPROCESS_HEAD_GRANT_OPTIONS = @"\s+WITH\s+EXECUTE\s+AS\s+\w+";
        public const string SYSPROCESS_HEAD_DEPENDENCE = @"\[dbo\]\.";
        public const string SYSPROCESS_HEAD_DEPENDENCE_REPLACE = "";
        public const string SYSPROCESS_HEAD_LINE_BREAK = "\r\n";
        public const string SYSPROCESS_HEAD_PARAM_SEPARATOR = ",";
        public const string SYSPROCESS_REGEXP_BRACKETS = @"@\w+[^,)]*";
        public const string SYSPROCESS_PARSE_CONFIGURATION_RGX = @"@Configuration\s+\w+\s*=\s*'(?<value>[^']*)'";
        public const string SYSPROCESS_PARSE_CONFIGURATION_DECLARATION = @"@Configuration\s+\w+(?=[^=]*";
        public const string SYSPROCESS_PARSE_CONFIGURATION_DECLARATION_RGX_V = ")";
        public const string SYSPROCESS_PARSE_CONFIGURATION_DECLARATION_REPLACE = "";
        public const string SYSPROCESS_PARSE_CONFIGURATION_PATH_RGX = @"'[^']*'";
    }
}
