/*
 * Builds a module's content from a configured SQL statement and returns it as HTML, or as raw
 * DataSet XML when no stylesheet is set. GetHTML first resolves the object name, replacing a
 * collection object with its configured DefaultChild. It then loads the module definition and
 * builds an EntityObject only when both an object name and a where clause are present.
 * getHtmlFromSQLModuleDefinition expands placeholders through that entity, appends the module's
 * filter, runs the query and applies the XSL transform. The toolbar is built by the entity from
 * the module's toolbar, or taken unchanged when there is no entity.
 */
using System;
using System.Data;
using System.Linq;
using OBRIVIA.Environment;
using OBRIVIA.Exceptions;
using OBRIVIA.Web;
using System.Xml.Xsl;
using OBRIVIA.Objects;
using OBRIVIA.Utilities.General;
using OBRIVIA.Data;
using OBRIVIA.Utilities.SQL;

namespace OBRIVIA.UI
{
    public class SQLFeed
    {
        #region"Public methods"

        /// <summary>
        /// Serializable pair returned by GetHTML so the rendered markup and its toolbar travel
        /// together.
        /// </summary>
        [Serializable()]
        public class SQLFeedHelper
        {
            public string Html;
            public ModuleToolbar Buttons;
        }

        /// <summary>
        /// Any exception raised here, including ones from configuration lookups, reaches the caller
        /// wrapped in a LocalizedException.
        /// </summary>
        public static SQLFeedHelper GetHTML(string ObjectName,
                                            string ObjectWhere,
                                            string ModuleName,
                                            string PageName)
        {
            try
            {
                string strObjectName = ObjectName;
                // The blank check comes first, so a blank name never reaches the
                // ObjectsConfiguration indexer.
                if ((!Util.IsBlank(ObjectName)) && (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection))
                {
                    strObjectName = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].DefaultChild;
                }

                // Both the object name and the where clause are passed by ref, so the steps below
                // use whatever values GetModuleInfo leaves in them, not necessarily the caller's.
                ModuleDefinition objModuleInfo = Utils.GetModuleInfo(ref strObjectName,
                                                                     ref ObjectWhere,
                                                                     ModuleName,
                                                                     PageName);

                //Condiciones
                string ObjName = strObjectName;
                string strWhere = ObjectWhere;

                EntityObject objEntity;
                SQLFeedHelper objSQLFeedHelper = new SQLFeedHelper();

                // An entity needs both a name and a condition; if either is blank, the SQL runs
                // without placeholder expansion and the module's toolbar is used as configured.
                if ((!Util.IsBlank(ObjName)) && (!Util.IsBlank(strWhere)))
                {
                    objEntity = new EntityObject(ObjName, strWhere, GlobalVars.ConfToken);
                    objSQLFeedHelper.Html = getHtmlFromSQLModuleDefinition(objEntity, objModuleInfo);
                    objSQLFeedHelper.Buttons = objEntity.GetToolBar(objModuleInfo.Toolbar);
                }
                else
                {
                    objSQLFeedHelper.Html = getHtmlFromSQLModuleDefinition(null, objModuleInfo);
                    objSQLFeedHelper.Buttons = objModuleInfo.Toolbar;
                }
                return objSQLFeedHelper;
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Exception);
            }
        }

        /// <summary>
        /// Runs in a fixed order: expand the SQL, add the filter, prepare the XSL arguments, query,
        /// then either return the XML or transform it.
        /// </summary>
        private static string getHtmlFromSQLModuleDefinition(EntityObject Entity, ModuleDefinition ObjectModuleInfo)
        {
            // A module rendered through this path must define SQLSentence; otherwise this fails
            // before any database work.
            if (Util.IsBlank(ObjectModuleInfo.SQLSentence))
            {
                throw new LocalizedException("PelleNo.SQLFeed.getHtmlFromSQLModuleDefinition: there is not SQL sentence defined.",
                                                LocalizedException.SeverityTypes.Exception);
            }

            string strSQLSentence = ObjectModuleInfo.SQLSentence;

            string strObjectFilter = "";
            string strXSLFile = "";
            try
            {
                if (Entity != null)
                {
                    strSQLSentence = Entity.ParseString(strSQLSentence);
                }

                // The filter is expanded through the entity when one exists and is used literally
                // otherwise; it is added to the SQL only when the result is non-blank.
                if (!Util.IsBlank(ObjectModuleInfo.ObjectFilter))
                {
                    if (Entity != null)
                    {
                        strObjectFilter = Entity.ParseString(ObjectModuleInfo.ObjectFilter);
                    }
                    else
                    {
                        strObjectFilter = ObjectModuleInfo.ObjectFilter;
                    }
                }

                if (!Util.IsBlank(strObjectFilter))
                {
                    strSQLSentence = SQLUtilities.AddWhere(strSQLSentence, strObjectFilter);
                }

                if (!Util.IsBlank(ObjectModuleInfo.TransformFilePath))
                {
                    strXSLFile = ObjectModuleInfo.TransformFilePath;
                }

                DataSet objDataSet;
                XsltArgumentList objXslArgumentList = new XsltArgumentList();

                string strAppPath = GlobalVars.ConfToken.AppFullPath;

                // The stylesheet receives AppFullPath and ModuleName as parameters in the empty
                // namespace, and can call Utils.XSLHelper methods under the urn:Utils namespace.
                objXslArgumentList.AddParam("AppFullPath", "", strAppPath);

                Utils.XSLHelper objUtils = new Utils.XSLHelper();
                objXslArgumentList.AddExtensionObject("urn:Utils", objUtils);

                objXslArgumentList.AddParam("ModuleName", "", ObjectModuleInfo.ModuleName);


                string[] arrParams;
                if (!Util.IsBlank(ObjectModuleInfo.Params))
                {
                    string strParams = ObjectModuleInfo.Params;
                    if (!Util.IsNull(Entity))
                    {
                        strParams = Entity.ParseString(strParams);
                    }

                    // Params is a space-separated list of name=value pairs with quotes removed,
                    // e.g. Mode="list" Size=10 gives Mode=list and Size=10. A token without '='
                    // has no second element, so the indexing below throws, and the exception is
                    // rewrapped by the catch.
                    string[] arrOriginalParams = strParams.Split(' ');

                    for (int i = 0; i <= arrOriginalParams.Count() - 1; i++)
                    {
                        arrParams = arrOriginalParams[i].Split('=');
                        objXslArgumentList.AddParam(arrParams[0].Trim(), "", arrParams[1].Replace("\"", "").Trim());
                    }
                }

                // The connection is closed as soon as the DataSet is filled; GetXml then works on
                // the in-memory data.
                DataManager objDM = new DataManager(ObjectModuleInfo.ConnStringID);
                objDataSet = objDM.DataSet(strSQLSentence);
                objDM.Close();

                string strXML = objDataSet.GetXml();

                // With no transform file the raw DataSet XML is returned; otherwise the stylesheet
                // path is resolved through MapPath.
                if (Util.IsBlank(strXSLFile))
                {
                    return strXML.ToString();
                }
                else
                {
                    return Util.GetHtmlFromXML(GlobalVars.ConfToken.MapPath(strXSLFile), objXslArgumentList, strXML.ToString());
                }
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex, LocalizedException.SeverityTypes.Exception);
            }
        }

        #endregion"Public methods"
    }
}
