/*
 * Produces the values, options and toolbar for a sparkline module. GetHTML resolves a collection
 * object to its default child and lets GetModuleInfo settle the object name and filter. It loads
 * the object only when both are present. GetValues then runs the module's SQL sentence, with the
 * object's fields parsed into it and the module's object filter added as a where clause, and turns
 * each result row into whole numbers as text. The module's JsonOptions are passed through as
 * Options.
 */
using OBRIVIA.Data;
using OBRIVIA.Environment;
using OBRIVIA.Exceptions;
using OBRIVIA.Objects;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;
using OBRIVIA.Web;
using System;
using System.Collections;
using System.Data;

namespace OBRIVIA.UI
{

    public class SparkLine
    {
        #region SparkLine Functions and Serialized Classes
        #region Serialized Classes
        /// <summary>
        /// Values holds one string per row when the query returns one column, or a list of strings
        /// per row when it returns more.
        /// </summary>
        [Serializable]
        public class SparkLineHelper
        {
            public ArrayList Values;
            public string Options;
            public ModuleToolbar Buttons;
        }
        #endregion

        /// <summary>
        /// If either the object name or the filter is blank after GetModuleInfo, no object is
        /// loaded, the SQL runs without object parsing, and the module toolbar is returned as is.
        /// </summary>
        public static SparkLineHelper GetHTML(string ObjectName,
                string ObjectWhere, string ModuleName, string PageName)
        {
            try
            {
                #region Initializes Variables
                string objName = ObjectName;

                if (!Util.IsBlank(ObjectName) && GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
                {
                    objName = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].DefaultChild;
                }

                ModuleDefinition md =
                        Utils.GetModuleInfo(ref objName, ref ObjectWhere, ModuleName, PageName);

                string objN = objName;
                string objW = ObjectWhere;
                EntityObject eo;
                SparkLineHelper sh = new SparkLineHelper();
                #endregion

                if (!Util.IsBlank(objN) && !Util.IsBlank(objW))
                {
                    eo = new EntityObject(objN, objW, GlobalVars.ConfToken);
                    sh.Values = GetValues(eo, md);
                    // The toolbar is built by the loaded object from the module toolbar, falling
                    // back to the module toolbar when eo is blank.
                    sh.Buttons = !Util.IsBlank(eo) ? eo.GetToolBar(md.Toolbar) : md.Toolbar;
                }
                else
                {
                    sh.Values = GetValues(null, md);
                    sh.Buttons = md.Toolbar;
                }

                sh.Options = md.JsonOptions;

                return sh;
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex, OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Critic);
            }
        }

        /// <summary>
        /// eo may be null, in which case the SQL sentence and filter are used without parsing. A
        /// blank SQLSentence throws before the try, so that exception is not wrapped again.
        /// </summary>
        private static ArrayList GetValues(EntityObject eo, ModuleDefinition md)
        {


            #region Initializes Local Variables
            if (Util.IsBlank(md.SQLSentence))
            {
                throw new LocalizedException(nu.oc.kF(), OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Critic);
            }

            string SQLSentence = md.SQLSentence;

            string filter = nu.oc.A();

            #endregion

            try
            {
                #region Parse the Sql Sentence

                if (eo != null)
                {
                    SQLSentence = eo.ParseString(SQLSentence, false);
                }

                #region Filter Part
                if (!Util.IsBlank(md.ObjectFilter))
                {
                    if (eo != null)
                    {
                        filter = eo.ParseString(md.ObjectFilter, false);
                    }
                    else
                    {
                        filter = md.ObjectFilter;
                    }
                }

                if (!Util.IsBlank(filter))
                {
                    // SQLUtilities.AddWhere merges the filter into the sentence's where part.
                    SQLSentence = SQLUtilities.AddWhere(SQLSentence, filter, true);
                }
                #endregion
                #endregion

                #region Get the Data
                DataManager dm = new DataManager(
                        md.ConnStringID);
                DataTable dt = dm.DataTable(SQLSentence);
                // The connection is closed once the table has been read.
                dm.Close();
                #endregion

                #region Add the Data into an ArrayList

                ArrayList values = new ArrayList();
                ArrayList alHelper = new ArrayList();

                if (dt.Rows.Count > 0)
                {
                    foreach (DataRow dr in dt.Rows)
                    {

                        alHelper = new ArrayList();

                        foreach (DataColumn dc in dt.Columns)
                        {
                            // Every column goes through Convert.ToInt32, so a value of 3.6 becomes
                            // "4", while non-numeric text or DBNull throws.
                            alHelper.Add(Convert.ToInt32(dr[dc.ColumnName]).ToString());
                        }

                        // A single-column row adds a bare string, so a one-column query gives a
                        // flat list such as "3", "5", while a two-column query gives a list of
                        // pairs.
                        if (alHelper.Count > 1)
                        {
                            values.Add(alHelper);
                        }
                        else
                        {
                            values.Add(alHelper[0]);
                        }

                    }
                }
                #endregion

                return values;
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex, OBRIVIA.Exceptions.LocalizedException.SeverityTypes.Critic);
            }
        }
        #endregion
    }
}
