#region Using directives
using System;
using System.Collections;
using System.Data;

using OBRIVIA.Data;
using OBRIVIA.Environment;
using OBRIVIA.Exceptions;
using OBRIVIA.Objects;
using OBRIVIA.Utilities;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;
using static OBRIVIA.Web.GlobalVars;
#endregion

namespace OBRIVIA.UI
{
    /// <summary>
    /// Class used to hold all the items to render a funnel chart.
    /// </summary>
    public class Funnel
    {
        #region Public Methods

        /// <summary>
        /// Method used to obtain the data to render study chart with the funnel style.
        /// </summary>
        /// <param name="ObjectName">Name of the main object that contains the data in the module's SQL Statement.</param>
        /// <param name="ObjectWhere">Where statement used to obtain the values from the object.</param>
        /// <param name="AdditionalWhere">Additional where filter that is going to be added to the current where.</param>
        /// <param name="ModuleName">Name of the module that contains the data and SQL Statement to take into account.</param>
        /// <param name="PageName">Name of the page that is containing the study chart.</param>
        /// <returns>Funnel helper object that contains the data of the funnel chart to render.</returns>
        public static FunnelHelper GetHTML(string ObjectName, string ObjectWhere, string AdditionalWhere, string ModuleName, string PageName)
        {
            // * Initiate Variables *
            EntityObject vEntityObject;
            ModuleDefinition vModuleConfig;
            FunnelHelper outFunnelHelper = new FunnelHelper();

            try
            {
                // * Validation of collections *
                string vObjectName = ObjectName;
                if (!Util.IsBlank(ObjectName) && ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                {
                    vObjectName = ConfToken.ObjectsConfiguration[ObjectName].DefaultChild;
                }

                // * Get Config in Module *
                vModuleConfig = Utils.GetModuleInfo(ref vObjectName, ref ObjectWhere, ModuleName, PageName, null);

                string vModuleObj = vObjectName;
                string vModuleWhere = ObjectWhere;
                if (!Util.IsBlank(vModuleObj) && !Util.IsBlank(vModuleWhere))
                {
                    // * Instance and Parse Object*
                    vEntityObject = new EntityObject(vModuleObj, vModuleWhere, ConfToken);
                    outFunnelHelper.Data = GetData(vEntityObject, vModuleConfig, AdditionalWhere);
                }
                else
                {
                    outFunnelHelper.Data = GetData(null, vModuleConfig, AdditionalWhere);
                }
                outFunnelHelper.Options = vModuleConfig.JsonOptions;

                return outFunnelHelper;
            }
            catch (Exception vErr)
            {
                LocalizedException.ThrowLocalizedException(vErr, LocalizedException.SeverityTypes.Error);
            }
            return outFunnelHelper;
        }
        #endregion

        #region Private Methods

        private static ArrayList GetData(EntityObject vEntityObject, ModuleDefinition vModuleConfig, string vAdditionalWhere)
        {
            // * Variables *
            string vSQL = vModuleConfig.SQLSentence;
            string vFilterWhere = String.Empty;
            DataTable vData;
            DataManager vDataMngr = null;
            ArrayList vResult = new ArrayList();

            try
            {
                if (Util.IsBlank(vSQL))
                {
                    return vResult;
                }

                // * Parse Entity SQL if it has a body *
                if (vEntityObject != null)
                {
                    vSQL = vEntityObject.ParseString(vSQL, false);
                }

                // * Add Static Where *
                if (!Util.IsBlank(vModuleConfig.ObjectFilter))
                {
                    if (vEntityObject != null)
                    {
                        vFilterWhere = vEntityObject.ParseString(vModuleConfig.ObjectFilter, false);
                    }
                    else
                    {
                        vFilterWhere = vModuleConfig.ObjectFilter;
                    }
                }

                // * Add Where From Parameters *
                if (!Util.IsBlank(vFilterWhere))
                {
                    vSQL = SQLUtilities.AddWhere(vSQL, vFilterWhere, true);
                }

                if (!Util.IsBlank(vAdditionalWhere))
                {
                    vSQL = SQLUtilities.AddWhere(vSQL, vAdditionalWhere, true);
                }

                // * Get Data *
                vDataMngr = new DataManager(vModuleConfig.ConnStringID);
                vData = vDataMngr.DataTable(vSQL);
                // * Add to return object *
                if (vData.Rows.Count > 0)
                {
                    foreach (DataRow vItem in vData.Rows)
                    {
                        FunnelData vFunnelData = new FunnelData();
                        foreach (DataColumn vCol in vData.Columns)
                        {
                            string vColName = vCol.ToString().ToLower();
                            if (vColName == Resources.UI_Literals.KeyWord)
                            {
                                vFunnelData.label = vItem[vCol].ToString();
                            }
                            else if (vColName == Resources.UI_Literals.Value)
                            {
                                vFunnelData.value = decimal.Parse(vItem[vCol].ToString());
                            }
                            else if (vColName == Resources.UI_Literals.BackgroundColor)
                            {
                                vFunnelData.backgroundColor = vItem[vCol].ToString();
                            }
                        }

                        vResult.Add(vFunnelData);
                    }
                }

                return vResult;
            }
            catch (Exception vErr)
            {
                throw new LocalizedException(vErr, Resources.Messages.m219311_ValidHTMLField, LocalizedException.SeverityTypes.Error);
            }
            finally
            {
                if (vDataMngr != null)
                {
                    vDataMngr.Close();
                }
            }

        }
        #endregion


        #region Public Classes
        [Serializable]
        public class FunnelHelper
        {
            public ArrayList Data;

            public string Options;
        }

        [Serializable]
        public class FunnelData
        {
            public string label;

            public decimal value;

            public string backgroundColor;
        }
        #endregion
    }
}
