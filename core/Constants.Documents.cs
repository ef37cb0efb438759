/*
 * Holds the names and text pieces the document handling builds its SQL and paths from. There are
 * two storages: the sys* tables of its own storage and the tables of the ERP's storage. Most
 * filters are built by joining an opening fragment, a value, a connector, another value and a
 * closing fragment. The queries take their value at {0} through string.Format, except
 * sSelectStarFrom. Several constants share a value, so a column name and the upload parameter of
 * the same name are interchangeable.
 */
namespace OBRIVIA
{
    /// <summary>
    /// The names, filters and texts of OBRIVIA.UI's DocumentManager. Its own storage (mode "obrivia", db/74_documents.sql):
    /// sysDocObjectConfig (an object's document settings), sysDocument (a stored file), sysDocReference (a file on a
    /// record) and the view sysDocReferenceView over them; the ERP storage names the ERP's document tables (as
    /// BrireZa's Gasto.vb does).
    /// </summary>
    public static partial class Constants
    {
        // The storage modes and the document types and actions (DocumentType, DocAction); OBRIVIA.Processes' Offline stores a synced
        // document with DocumentType "I" and DocAction "True".
        public const string oOBRIVIA = "obrivia";
        /// <summary>
        /// sBase64 and sDisk are the document type and action values; the storage modes around them
        /// are plain text, compared as given.
        /// </summary>
        public const string sFileSystem = "FileSystem";
        public const string sBase64 = "I";
        public const string sCloud = "Cloud";
        public const string sCloudDropbox = "CloudDropbox";
        public const string sCloudDrive = "CloudDrive";
        public const string sCloudOneDrive = "CloudOneDrive";
        public const string sDisk = "True";
        public const string sDropBox = "DropBox";
        /// <summary>
        /// sDropBox and sDropBoxCategory hold the same text, so a value equal to one always equals
        /// the other.
        /// </summary>
        public const string sDropBoxCategory = "DropBox";

        // Objects, tables, procedures and connection.
        public const string sDataManager = "DataConnectionString";
        /// <summary>
        /// Go by the values, not the names: sDoc_type names the settings table, sDoc_configuration
        /// the reference table, sDoc_object_references the view and sDoc_objects the stored files.
        /// </summary>
        public const string sDoc_type = "sysDocObjectConfig";
        public const string sDoc_configuration = "sysDocReference";
        public const string sDoc_object_references = "sysDocReferenceView";
        public const string sDoc_objects = "sysDocument";
        public const string sUploadFile = "sysDocUploadFile";
        public const string sRefreshDocumentId = "sysDocRefreshDocument";
        public const string sDocumentAll = "";
        public const string sDoc_object_erp = "AHORA_Documentos_Tablas";
        public const string sDocumentsERP = "AHORA_Documento";
        public const string sDocumentContentsERP = "AHORA_Documento_Documento";
        public const string sFindDocumentExtensions = "AHORA_Documento_Tabla";
        /// <summary>
        /// Same value as sDataManager, so both resolve the same connection.
        /// </summary>
        public const string sDoc_objects_category = "DataConnectionString";

        // Columns of the object's settings (sysDocObjectConfig and its extensions).
        public const string oDocTable = "KeyField";
        public const string sDocTable = "Mode";
        public const string sDocID = "ERPObjectName";
        public const string sextensionsOnName = "ExtensionOnName";
        /// <summary>
        /// A size in megabytes; sParen and sMB can wrap it after sDocumentSizeError, so 5 gives
        /// "The document is larger than allowed (5 MB)".
        /// </summary>
        public const string sDocumentSize = "MaxSizeMB";
        public const string sSettingRootPath = "RootPath";
        public const string sChkObjects = "FolderPerObject";
        public const string sDefaultCategory = "DefaultCategoryId";
        public const string sDocumentType = "CategoryFilter";
        public const string sExtensionsId = "ExtensionId";
        public const string sExtensionName = "Extensions";
        /// <summary>
        /// Each cloud service has four settings columns: folder create, folder link, file create
        /// and file link.
        /// </summary>
        public const string sDropBoxFolderCreate = "DropboxFolderCreate";
        public const string sDropBoxFolderLink = "DropboxFolderLink";
        public const string sDropBoxFilesCreate = "DropboxFileCreate";
        public const string sDropBoxFileLink = "DropboxFileLink";
        public const string sDriveFolderCreate = "DriveFolderCreate";
        public const string sDriveFolderLink = "DriveFolderLink";
        public const string sDriveFilesCreate = "DriveFileCreate";
        public const string sDriveFileLink = "DriveFileLink";
        public const string sDiskFolderCreate = "DiskFolderCreate";
        public const string sDiskFolderLink = "DiskFolderLink";
        public const string sDiskFilesCreate = "DiskFileCreate";
        public const string sDiskFileLink = "DiskFileLink";

        // Columns of the documents and their references, and the upload's parameters of the same names.
        public const string sObjectReferencesGuid = "DocGuid";
        /// <summary>
        /// Pairs such as sObjectReferencesGuid and sdocGuid, or soProgress and sPartialUploadParam,
        /// hold one text each, so renaming the column means changing every constant that holds it.
        /// </summary>
        public const string sdocGuid = "DocGuid";
        public const string sObjectReferencesTableName = "ObjectName";
        /// <summary>
        /// "ObjectId" is the column that the filter fragments sDoc_object_flx and sAndObjectId
        /// compare against.
        /// </summary>
        public const string sDocIDParam = "ObjectId";
        public const string sdocumentname = "DocumentName";
        public const string sDocumentNameColumn = "DocumentName";
        public const string sDocumentExtensionColumn = "Extension";
        public const string sDocumentTypeColumnName = "DocumentType";
        public const string ssaved_as = "DocumentType";
        public const string screationdate = "CreationDate";
        public const string sdocument_fcategory = "Category";
        public const string sObjectReferencesCategoriaColumn = "CategoryId";
        public const string sDocumentCategoryColumn = "CategoryId";
        public const string sdocumentdescription = "Description";
        public const string sdocumenttablename = "Origin";
        public const string sfileiconclass = "IconClass";
        public const string soProgress = "InProgress";
        public const string sPartialUploadParam = "InProgress";
        public const string sCloudIdParam = "CloudId";
        public const string sPath = "Path";

        // Columns of the ERP's documents.
        public const string sdocument_reference = "Id";
        public const string sDocumentIdColumn = "Id";
        public const string sdocument_name = "Nombre";
        public const string sdocument_origin = "Origen";
        public const string sERPcreationdate = "FechaDocumento";
        public const string sCategoryId = "IdClasificacion";
        public const string sCategory = "Clasificacion";
        public const string sDescription = "Descripcion";
        public const string sERPiconclass = "IconClass";
        public const string sERPsaved_as = "Origen";
        public const string sdocument_source = "Revision_Entero";
        public const string sContentSourceColumn = "Revision_Entero";
        /// <summary>
        /// sDocumentSourceValue and sDocumentOwnerValue are the texts "1" and "0", not numbers, so
        /// they are compared or concatenated as strings.
        /// </summary>
        public const string sDocumentSourceValue = "1";
        public const string sIsFileColumn = "Cerrado";
        public const string sOwnerColumn = "Revision_Decimal";
        public const string sDocumentOwnerValue = "0";
        public const string sFileNameColumn = "Documento";
        public const string sERPObjectColumn = "Tabla";
        public const string sreferenceID = "IdDoc";
        /// <summary>
        /// Sits between a document's id and its extension, so "abc" and "pdf" give "abc_1_0.pdf".
        /// </summary>
        public const string sGuidExtensionSeparator = "_1_0.";
        public const string sDefaultIconClass = "fa fa-file-o";
        public const string sUploadPath = "Fichero";

        // Filters: each is followed by a value and closed by the next piece (sInjectionQuotes* close them).
        public const string sEmpty = "";
        public const string oMetaDouble = "?";
        /// <summary>
        /// sInjectionQuotes closes a fragment that opened only a quote, as in sWhereGuid +
        /// "Invoice" + sInjectionQuotes, which gives "ObjectName = 'Invoice'".
        /// sInjectionQuotesClose and sInjectionQuotesP close a fragment that also opened a
        /// parenthesis. sInjectionQuotesCal closes sAnd, which opens a parenthesis with no quote.
        /// </summary>
        public const string sInjectionQuotes = "'";
        public const string sInjectionQuotesClose = "')";
        public const string sInjectionQuotesP = "')";
        public const string sInjectionQuotesCal = ")";
        public const string sWhereGuid = "ObjectName = '";
        public const string sPoint = " = '";
        /// <summary>
        /// Traced: sDoc_object_flx + "5" + sTableName + "Invoice" + sInjectionQuotesClose gives
        /// "(ObjectId = '5' and ObjectName = 'Invoice')". sDoc_object_flx_path is the same without
        /// the parenthesis, for filters closed by sInjectionQuotes.
        /// </summary>
        public const string sDoc_object_flx = "(ObjectId = '";
        public const string sDoc_object_flx_path = "ObjectId = '";
        public const string sTableName = "' and ObjectName = '";
        /// <summary>
        /// These start with " and", so they are appended to an existing condition: sCondGuid + "g"
        /// + sInjectionQuotesClose adds " and (DocGuid = 'g')".
        /// </summary>
        public const string sCondGuid = " and (DocGuid = '";
        public const string sAndGuid = " and DocGuid = '";
        public const string sAnd = " and (";
        public const string sConCa = " and (CategoryId = '";
        public const string sWhereReferenceGuid = "DocGuid = '";
        public const string sWhereDocumentGuid = "DocGuid = '";
        public const string sAndObjectName = "' and ObjectName = '";
        public const string sAndObjectId = "' and ObjectId = '";
        /// <summary>
        /// The ERP counterpart of sDoc_object_flx: sDocumentByERPName + "12" + sErpObjectCondition
        /// + "T" + sInjectionQuotesClose gives "(IdDoc = '12' and Tabla = 'T')".
        /// </summary>
        public const string sDocumentByERPName = "(IdDoc = '";
        public const string sDocumentPathByERPName = "IdDoc = '";
        public const string sErpObjectCondition = "' and Tabla = '";
        public const string sCondReference = " and (Id = '";
        public const string sCondERPGuid = " and Id = '";
        public const string sConCaERP = " and (IdClasificacion = '";
        public const string sWhereRef = "Id = '";
        public const string sAndTablename = "' and Tabla = '";
        public const string sAndReferenceId = "' and IdDoc = '";
        public const string sWhereERPDocGuid = "Id = '";

        // Queries ({0}: the value named).
        public const string sSelectStarFrom = "select c.*, e.Extensions from sysDocObjectConfig c left join sysDocExtension e on e.ExtensionId = c.ExtensionId where c.ObjectName = '";
        /// <summary>
        /// sSelectStarFrom ends inside an open quote that this closes, so sSelectStarFrom +
        /// "Invoice" + sQueryObjectsConfig ends with "where c.ObjectName = 'Invoice'". Its left
        /// join still returns an object whose ExtensionId has no sysDocExtension row, with
        /// Extensions null.
        /// </summary>
        public const string sQueryObjectsConfig = "'";
        /// <summary>
        /// Uses an inner join, unlike sSelectStarFrom, so an object with no matching extension row
        /// gives no row at all.
        /// </summary>
        public const string sArrayfromExtensions = "select e.Extensions from sysDocObjectConfig c join sysDocExtension e on e.ExtensionId = c.ExtensionId where c.ObjectName = '{0}'";
        public const string sSelectOnlyDocumentpathFromDoc_ObjectsWhereGuidEquals = "select Path from sysDocument where DocGuid = '{0}'";
        public const string sSelectStar = "select CategoryId, Category from sysDocCategory";
        public const string sSelectCategoriesERP = "select IdClasificacion, Descripcion from Documentos_Clasificacion";
        public const string sSelectDocPatthFromTableColumnEqualsFromObjectDoc = "select c.Valor + dbo.DamePathFicheros(d.Documento) as Path from Documentos_Documento_CEESI d, ceesi_configuracion c where c.parametro = 'PATHFICHEROS' and d.Id = '{0}'";
        /// <summary>
        /// "top 1" keeps a single row even if the configuration table holds several PATHFICHEROS
        /// rows.
        /// </summary>
        public const string sFindObjectNameSentenceSql = "select top 1 Valor + dbo.DamePathFicheros('{0}') from ceesi_configuracion where parametro = 'PATHFICHEROS'";
        public const string sFindObjectNameRootSql = "select Origen from Documentos_Tipo where extension = '{0}'";

        // Files and paths.
        public const string sAllowAllDocs = ".*";
        public const string sDocExtensionExe = ".exe";
        public const string sDocExtensionDll = ".dll";
        public const string sPointChar = ".";
        public const string sSlash = "/";
        /// <summary>
        /// sBarra is one backslash and soThreeBars is "~\"; ConfToken.MapPath trims the leading ~,
        /// slashes and backslashes of either form before joining to the application folder.
        /// </summary>
        public const string sBarra = "\\";
        public const string sTriBarra = "~/";
        public const string soThreeBars = "~\\";
        public const string sUploadFileINameSeparator = "_";
        /// <summary>
        /// A regex character class that matches one of \ / : * ? " &lt; &gt; | per match, the
        /// characters Windows forbids in file names.
        /// </summary>
        public const string sUrlRedirectRegEx = @"[\\/:*?""<>|]";
        /// <summary>
        /// Through ConfToken.MapPath this becomes the Documents\Temp folder under the application's
        /// base directory.
        /// </summary>
        public const string sFolderPath = "~/Documents/Temp/";
        public const string sDownloadFilePrefix = "Documents_";
        /// <summary>
        /// With DateTime.ToString these give eight date digits and six time digits on a 24-hour
        /// clock.
        /// </summary>
        public const string sDownloadDatePattern = "yyyyMMdd";
        public const string sDownloadTimePattern = "HHmmss";
        public const string sZipExtension = ".zip";
        /// <summary>
        /// string.Format puts the address at {0}, giving window.open('address','_blank').
        /// </summary>
        public const string soPopOut = "window.open('{0}','_blank');";

        // Texts (translation keys) and the labels of logged errors.
        public const string sParen = " (";
        public const string sMB = " MB)";
        public const string sDocumentSizeError = "The document is larger than allowed";
        public const string sCantUploadExe = "Programs (.exe, .dll) can't be uploaded";
        public const string sExtensionNotAllowed = "The document's extension is not allowed";
        public const string sDocumentsNotFound = "Document not found";
        public const string sNotPermisionsToView = "You may not view the documents";
        public const string sErrorFindingDocTable = "Error finding the document's path";
        public const string sErrorInsertingDocument = "Error inserting the document";
        public const string sErrorInsertingDocumentERP = "Error inserting the document in the ERP";
        public const string sErrorInsertingReference = "Error linking the document";
        public const string sErrorWritingFile = "Error writing the file on disk";
        public const string sDownloadDocumentsProblem = "The documents could not be downloaded";
        public const string sCouldNotCreateFile = "The attachment could not be made";
        public const string sMailProblem = "The mail could not be sent";
        public const string sSendMailProblem = "The documents could not be sent";
        public const string sDocRes = "DocumentManager";
        public const string sRemoveDocuments = "DownloadAllDocuments";
        public const string sDownloadDocuments = "DownloadAllDocuments";
        public const string sMot = "Mail";
        public const string sSend = "sendSelectedDocuments";
        public const string soSendMail = "sendSelectedDocuments";
    }
}
