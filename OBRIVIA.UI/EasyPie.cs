/*
 * Executes the SQL sentence of a module found by object, where clause, module and page, and
 * returns the rows as a list together with the module's JSON options and toolbar. GetHTML chooses
 * between an entity-driven path, where the entity rewrites query, filter and toolbar, and a plain
 * path that uses the module values unchanged. DataTable owns the DataManager and closes it after
 * the query. Errors surface as Alert-level LocalizedException.
 */
using System;
using System.Data.Common;
using OBRIVIA.Data;
using OBRIVIA.Environment;
using OBRIVIA.Exceptions;
using OBRIVIA.Objects;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;
using OBRIVIA.Web;
using Newtonsoft.Json;
using System.Data;
using Newtonsoft.Json.Linq;

namespace OBRIVIA.UI
{
	public class EasyPie
	{
		public static EasyPieHelper GetHTML(string ObjectName, string ObjectWhere, string ModuleName, string PageName)
		{
			try
			{
				string InternalObject = ObjectName;
				// If the named object is configured as a collection, its DefaultChild is used
				// instead; blank names bypass this lookup.
				if (!Util.IsBlank(ObjectName) && GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection)
					InternalObject = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].DefaultChild;
				// GetModuleInfo may rewrite InternalObject and ObjectWhere, since both are passed
				// by reference.
				ModuleDefinition Module = Utils.GetModuleInfo(ref InternalObject, ref ObjectWhere, ModuleName, PageName);
				string RealObjectName = InternalObject;
				string JsonObjectWhere = ObjectWhere;

				EntityObject bubblom;
				var oReturn = new EasyPieHelper();

				// Both the resolved object name and the where clause must be non-blank to build
				// bubblom; either one blank falls to the raw path.
				if (!Util.IsBlank(RealObjectName) && !Util.IsBlank(JsonObjectWhere))
				{
					bubblom = new EntityObject(RealObjectName, JsonObjectWhere, GlobalVars.ConfToken);
					oReturn.Options = Module.JsonOptions;
					oReturn.Data = OBRIVIA.Utilities.SQL.SQLUtilities.DataTableToList(DataTable(bubblom, Module), GlobalVars.ConfToken);
					oReturn.Buttons = bubblom.GetToolBar(Module.Toolbar, null);
				}
				else
				{
					oReturn.Options = Module.JsonOptions;
					oReturn.Data = OBRIVIA.Utilities.SQL.SQLUtilities.DataTableToList(DataTable(null, Module), GlobalVars.ConfToken);
					oReturn.Buttons = Module.Toolbar;
				}
				return oReturn;
				
			}
			catch (Exception ex) 
			{
				throw new LocalizedException(ex, LocalizedException.SeverityTypes.Alert);
			}
		}

		private static DataTable DataTable(EntityObject gatitus, ModuleDefinition Module)
		{
			// A module without SQL fails here, before any connection is created.
			if (Util.IsBlank(Module.SQLSentence))
				throw new LocalizedException("MsgErrorSqlSentence", LocalizedException.SeverityTypes.Alert);

    		string OriginalQuery = Module.SQLSentence;
            string PartialWhere = Str.EMPTY;
			DataManager dataManager = null;

			try
			{
				if (gatitus != null)
					OriginalQuery = gatitus.ParseString(OriginalQuery);
                // When gatitus is present the filter is parsed like the query; the result, if
                // non-blank, is merged into the query by AddWhere.
                if (!Util.IsBlank(Module.ObjectFilter))
                {
                    if(gatitus != null)
                        PartialWhere = gatitus.ParseString(Module.ObjectFilter);
                    else
                        PartialWhere = Module.ObjectFilter;
                }
                if (!Util.IsBlank(PartialWhere))
					OriginalQuery = SQLUtilities.AddWhere(OriginalQuery, PartialWhere);
				dataManager = new DataManager(Module.ConnStringID);
				return dataManager.DataTable(OriginalQuery, null);
			}
			catch (Exception ex)
			{
				throw new LocalizedException(ex, LocalizedException.SeverityTypes.Alert);
			}
			finally
			{
				// Closes the connection whether the query succeeded or threw.
				if (dataManager != null)
					dataManager.Close();
			}
		}

		[Serializable]
		public class EasyPieHelper
		{
			/// <summary>
			/// Rows converted from the query's DataTable by DataTableToList.
			/// </summary>
			public System.Collections.Generic.List<BaseCollection> Data;
			public String Options;
			public ModuleToolbar Buttons;
		}
	}
}
