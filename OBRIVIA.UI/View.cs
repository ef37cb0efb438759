/*
 * Builds what the UI needs to display one record and records the parameters for a view extension
 * class. GetViewTemplate resolves the form class, decrypts an encrypted identifier, and loads
 * module information and the entity. It checks the user's view rights and chooses a template,
 * either one overridden by the module's HTML, the default main template or a named one. It then
 * fills in properties, the toolbar and any toolbars embedded in the template through
 * ParseToolbars. It runs the object's load process to change CSS classes and visibility, loads
 * list values and, if the module asks for it, fetches the current viewers. GenerateViewParameters
 * scans an entity's extension class text for {{name}} tokens and inserts a view-parameter row for
 * each name not yet stored.
 */
using System;
using OBRIVIA.Objects;
using OBRIVIA.Web;
using System.Collections.Generic;
using OBRIVIA.Environment;
using System.Collections;
using static OBRIVIA.UI.Security;
using System.Security.Principal;
using OBRIVIA.Utilities;
using OBRIVIA.Processing;
using static OBRIVIA.Processing.ProcessManager;
using OBRIVIA.Utilities.General;
using General = OBRIVIA.Utilities.General;
using OBRIVIA.Exceptions;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Data;
using System.Linq;
using OBRIVIA.Utilities.Cryptography;
using System.Text.RegularExpressions;

namespace OBRIVIA.UI
{
	/// <summary>
	/// View related UI interaction helper
	/// </summary>
	public class View
	{
		/// <summary>
		/// View Helper, Wrapper of Entity Template and other variables 
		/// </summary>
		[Serializable]
		public class ViewHelper
		{
			public Template Template;
			public ModuleToolbar Buttons;
			public string ObjectName;
			public bool IsNew;
			public string ObjectWhere;
			public string Title;
			/// <summary>
			/// Initialised so it is never null, though GetViewTemplate replaces it with the
			/// entity's view template list.
			/// </summary>
			public BaseCollection TemplateList = new BaseCollection();
			/// <summary>
			/// Left null unless the module has ModuleViewers enabled.
			/// </summary>
			public BaseCollection CurrentViewers;
			/// <summary>
			/// Set only when the main template is requested, so it is null for named templates.
			/// </summary>
			public ObjectPropertyCollection Properties;
			public TemplateToolbarCollection TemplateToolbarCollection;
		}


		/// <summary>
		/// Get View Helper based on different criteria for regular view
		/// </summary>
		/// <param name="ObjectName">Object name or class name</param>
		/// <param name="ObjectWhere">Object identifier</param>
		/// <param name="ModuleName">Module name</param>
		/// <param name="PageName">Page Name including Extension</param>
		/// <param name="TemplateId">Template id to display, if blank the main will be used</param>
		public static ViewHelper GetViewTemplate(string ObjectName, string ObjectWhere, string ModuleName, string PageName, string TemplateId, KeyValuePairs[] Defaults = null)
		{
			// Declared outside the try so the catch can pass it to the error log; it stays empty
			// if the failure happens before the entity configuration is read.
			string LogConnString = string.Empty;
			try
			{
				var formClassName = ObjectName;
				// For a collection class the form is built for its DefaultChild class instead, and
				// that name is what later steps and the result use.
				if ((!General.Util.IsBlank(ObjectName)) && (GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].IsCollection))
				{
					formClassName = GlobalVars.ConfToken.ObjectsConfiguration[ObjectName].DefaultChild;
				}

                // To decrypt object where if passing in encrypted string. ObjectQuerystring passes ObjectWhere in encrypted format.
                Encryption enc = new Encryption();
                // Identifiers that IsEncrypted does not recognise pass through unchanged, so both
                // plain and encrypted forms are accepted.
                if (!General.Util.IsBlank(ObjectWhere) && enc.IsEncrypted(ObjectWhere))
                {
                    ObjectWhere = enc.DeCrypt(ObjectWhere);
                }

				// Runs after decryption so the module sees the plain identifier; both
				// formClassName and ObjectWhere are passed by ref and may be replaced.
				var moduleInfo = Utils.GetModuleInfo(ref formClassName, ref ObjectWhere, ModuleName, PageName, Defaults);

                var EntBase = new EntityObject(formClassName, ObjectWhere, GlobalVars.ConfToken);
				var Ret = new ViewHelper();

				// A missing right raises a Warning, but the catch below logs it and rewraps it as
				// Critical.
				if (!GlobalVars.ConfToken.UserSecurity.CanViewObject(EntBase.Configuration, ObjectWhere, EntBase.DataManager))
					throw new LocalizedException(Objects.BaseValues.LabelValues.lblNoAccessToTheRecord, LocalizedException.SeverityTypes.Warning, Objects.BaseValues.Values.View);  // User doesn't have rights

				LogConnString = EntBase.Configuration.ConnStringId;

				// The view templates are followed by an extra entry mapping Main to Detail, so the
				// main template can be chosen from the list.
				Ret.TemplateList = EntBase.GetBasicTemplateList(Objects.BaseValues.Values.View);
				Ret.TemplateList.Add(Objects.BaseValues.Values.Main, Objects.BaseValues.Values.Detail);

				// A TemplateId passed in wins; the module's template is used only when none was
				// given. The single & evaluates both tests.
				if ((General.Util.IsBlank(TemplateId)) & !(General.Util.IsBlank(moduleInfo.TemplateId)))
					TemplateId = moduleInfo.TemplateId;

				List<FormAction> action;

				// Three cases follow. With no id, the view template type is used, and its body,
				// header, footer, empty text, script and CSS are replaced when the module supplies
				// HTML. The lowercased id Main selects the default template. Any other id loads
				// that named template.
				if (General.Util.IsBlank(TemplateId))
				{
					if (General.Util.IsBlank(moduleInfo.HTMLText))
					{
						Ret.Template = EntBase.GetTemplateType(Objects.BaseValues.Values.View, Defaults);
					}
					else
					{
						var objTemplate = EntBase.GetTemplateType(Objects.BaseValues.Values.View, Defaults);
						objTemplate.Body = moduleInfo.HTMLText;
						objTemplate.Header = moduleInfo.Header;
						objTemplate.Footer = moduleInfo.Footer;
						objTemplate.Empty = moduleInfo.Empty;
						objTemplate.ScriptText = moduleInfo.ScriptText;
						objTemplate.CSSText = moduleInfo.CssText;
						Ret.Template = objTemplate;
					}
				}
				else if (TemplateId.ToLower() == Objects.BaseValues.Values.Main)
					Ret.Template = EntBase.GetDefaultTemplate(Objects.BaseValues.Values.View);
				else
					Ret.Template = EntBase.GetTemplate(TemplateId, Defaults);

				Ret.ObjectName = formClassName;

				// This test is exact and case-sensitive, so only a null id or one equal to
				// Values.Main loads the property collection.
				if (((TemplateId == null) || (TemplateId == Objects.BaseValues.Values.Main)))
					Ret.Properties = EntBase.Properties();

				Ret.IsNew = EntBase.IsNew;
				Ret.ObjectWhere = ObjectWhere;
				// The entity's toolbar builder is given the module toolbar, and the module toolbar
				// is used directly only if the entity is blank.
				Ret.Buttons = (!(General.Util.IsBlank(EntBase)) ? EntBase.GetToolBar(moduleInfo.Toolbar, null) : moduleInfo.Toolbar);
				Ret.Title = EntBase.Description;

				if (Ret.Template != null && EntBase != null)
				{
					Ret.TemplateToolbarCollection = ParseToolbars(Ret.Template, EntBase);
				}

				action = null;
				// The current template data values become the process globals, keyed by property
				// name, so the load process sees the values as they will be displayed.
				if (!General.Util.IsBlank(GlobalVars.ConfToken.ObjectsConfiguration[Ret.ObjectName].LoadProcessName))
				{
					var globals = new BaseCollection();
					foreach (BasicProperty objProp in Ret.Template.Data.Values)
						globals.Add(objProp.Name, objProp.Value);

                    action = Edit.ProcessDependencies(GlobalVars.ConfToken.ObjectsConfiguration[Ret.ObjectName].LoadProcessName, new FormSender
					{
						Entity = EntBase,
						FormValues = globals,
						Defaults = Defaults
					});

					// Setting Class, Visibility etc
					foreach (FormAction curAction in action)
					{
						// Actions naming a property may set its CSS class or hide it;
						// newVisibility false gives Hide true.
						if (!General.Util.IsBlank(curAction.PropertyName) && curAction.changeClass)
							Ret.Properties[curAction.PropertyName].CssClass = curAction.newClass;
						if (!General.Util.IsBlank(curAction.PropertyName) && curAction.changeVisibility)
							Ret.Properties[curAction.PropertyName].Hide = !curAction.newVisibility;
                    }
				}

				if ((Ret.Properties != null))
				{
					foreach (ObjectProperty objProp in Ret.Properties.Values)
					{
						// The first action found for the property decides. With no action, or one
						// that does not change the SQL, or one that supplies new SQL, list values
						// are loaded. Only changeSQL with blank newSQL skips loading.
						if (((action == null) || (action.Find(actionItem => actionItem.PropertyName == objProp.Name) == null) || (!action.Find(actionItem => actionItem.PropertyName == objProp.Name).changeSQL || !General.Util.IsBlank(action.Find(actionItem => actionItem.PropertyName == objProp.Name).newSQL))))
							objProp.LoadListvalues(GlobalVars.ConfToken);
					}
				}

				if ((!General.Util.IsBlank(moduleInfo)) && moduleInfo.ModuleViewers)
				{
					// The returned collection replaces the empty one created on the next line, so
					// only these viewers reach the result.
					var @params = Page.GetSetModuleViewers(GlobalVars.ConfToken.UserSecurity.UserId, ModuleName, ObjectName, ObjectWhere, false);
					Ret.CurrentViewers = new BaseCollection();
					Ret.CurrentViewers = @params;
				}

				return Ret;
			}
			catch (Exception e)
			{
                // The error is logged with the object, module, page and template before being
                // rethrown as a critical localized exception.
                Sentinel.logControllerErrors(e, Sentinel.eErrorSeverity.ErrorCritical, "GetViewTemplate", ObjectName, ObjectWhere, LogConnString, Constants.Product, GlobalVars.ConfToken.UserSecurity.UserName, GlobalVars.ConfToken.UserSecurity.UserId, $"Method: {ModuleName}.{PageName}, TemplateId:{TemplateId}");
				throw new LocalizedException(e, LocalizedException.SeverityTypes.Critical);
			}
		}

		/// <summary>
		/// Parse toolbars used in the template
		/// </summary>
		/// <param name="template">Object template type that is going to be parsed</param>
		/// <param name="modEntity">Entity object that the template will be based on</param>
		/// <returns>Collection of template toolbar objects</returns>
		public static TemplateToolbarCollection ParseToolbars(Template template, EntityObject modEntity)
		{
			// The lazy group ends each match at the first closing braces, so adjacent tokens such
			// as {{FY_A}}{{FY_B}} are matched separately.
			Regex objTokenRegex = new Regex(@"({{FY_(.*?)}})");
			TemplateToolbarCollection toolbarCollection = new TemplateToolbarCollection();

			var matchesCollection = new BaseCollection
			{
				{"body", objTokenRegex.Matches(template.Body)},
				{"header", objTokenRegex.Matches(template.Header)},
				{"footer", objTokenRegex.Matches(template.Footer)}
			};

			// Creating collection of Toolbars from the template
			foreach (var matchCol in matchesCollection)
			{
				foreach (Match match in (IEnumerable)matchCol.Value)
				{
					// Braces are trimmed from both ends, so "{{FY_TOOLBAR|main}}" becomes
					// "FY_TOOLBAR|main".
					string token = match.Value.TrimStart('{').TrimEnd('}');

					if (token.Contains("TOOLBAR"))
					{
						// The part after the first pipe becomes the toolbar id, for example
						// "main".
						var key = token.Split('|')[1];

                        // The same toolbar used in body, header or footer is built once, on its
                        // first match.
                        if(!toolbarCollection.Contains(key))
                        {
                            var toolbar = modEntity.GetToolBar(new ModuleToolbar(key, GlobalVars.ConfToken.ConfConnString, GlobalVars.ConfToken.ConfDBType, GlobalVars.ConfToken.UserSecurity), null);
                            var tbObj = new TemplateToolbar();
                            tbObj.ToolbarId = key;
                            tbObj.Toolbar = toolbar;
                            toolbarCollection.Add(key, tbObj);
                        }
                    }
				}
			}

			return toolbarCollection;
		}

		/// <summary>
		/// Returns true and sets Ret.Success when every token is handled; any exception is caught
		/// instead, stored in Ret.LastException, and the method returns false.
		/// </summary>
		public static bool GenerateViewParameters(EntityObject Entity, ref ProcessHelper Ret)
		{
			try
			{
				string objectClass = Entity["extensionclass"].ToString();
				string nameSpace = Entity["customNameSpace"].ToString();
				string assemblyName = Entity["assemblyName"].ToString();

				var matchesCollection = Regex.Matches(objectClass, @"({{(.*?)}})");
				foreach (Match Match in matchesCollection)
				{
					// Two characters are stripped from each end, so "{{OrderId}}" yields the
					// column name "OrderId".
					string columnName = Match.Value.Substring(2, Match.Value.Length - 4);
					// The row key joins namespace, assembly and column with underscores, and
					// single quotes are doubled because the key sits inside a quoted SQL literal.
					var EntBase = new EntityObject("FYSys_ViewParameters", "extensionid = '" + (nameSpace + "_" + assemblyName + "_" + columnName).Replace("'", "''") + "'", GlobalVars.ConfToken);
					// Only names with no stored row are inserted, and existing rows are left as
					// they are.
					if (EntBase.IsNew)
					{
						EntBase["customNameSpace"] = nameSpace;
						EntBase["assemblyName"] = assemblyName;
						EntBase["columnName"] = columnName;
						EntBase["parameterName"] = columnName;
						EntBase["parameterType"] = "String";
						EntBase["parameterDomain"] = "[*],150,524288,N";
						if (!EntBase.Insert(true, null, null))
						{
							// A failed insert is turned into an exception so the catch reports it
							// through Ret.
							throw new Exception("An error occured generating the parameter: " + columnName);
						}
					}
				}

				Ret.Success = true;

                return true;
			}
			catch (Exception ex)
			{
				Ret.Success = false;
				Ret.LastException = ex;
                return false;
			}
		}
	}
}
