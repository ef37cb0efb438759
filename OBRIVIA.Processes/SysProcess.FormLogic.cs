/*
 * Works out the list of FormAction instructions the client applies to other fields of an
 * auditing-plan form, either after a user edits one field or when the form first loads. The
 * instructions are new SQL or column lists for dependent selects, and new visibility and required
 * flags. aSender.PropertyName chooses which blocks run; a blank name runs every block, so the
 * whole form is set up in one pass. SQL filters come from the ObjectName value, and column lists
 * come from an EntityObject loaded from it. On success Ret.Success is true and the list is
 * returned; on failure Ret.Success is false, LastException is set and null is returned.
 */
using OBRIVIA.Caching;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.Interfaces.SignalR.Events;
using OBRIVIA.Objects;
using OBRIVIA.Objects.Settings;
using OBRIVIA.PowerBI.Services;
using static OBRIVIA.Processing.ProcessManager;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;
using OBRIVIA.Web;
using System;
using System.Collections.Generic;
using static OBRIVIA.Exceptions.LocalizedException;

namespace OBRIVIA
{
    /// <summary>
    /// Defines the <see cref="SysProcess" />
    /// </summary>
    public partial class SysProcess
    {
        /// <summary>
        /// ProcessDependeciesTimeline
        /// </summary>
        /// <param name="aSender">The aSender<see cref="FormSender"/></param>
        /// <param name="Ret">The Ret<see cref="ProcessHelper"/></param>
        /// <returns>The <see cref="List{FormAction}"/></returns>
        public static List<FormAction> ProcessDependeciesTimeline(FormSender aSender, ref ProcessHelper Ret)
        {
            // Every block sits in one try, so an exception anywhere drops the actions gathered so
            // far and goes to the catch. One example is Convert.ToBoolean meeting text that is not
            // a boolean. Convert.ToBoolean of null returns false, so an unset flag counts as off.
            try
            {
                List<FormAction> returnValue = new List<FormAction>();

                // One scratch list of property names is shared by all blocks. The later blocks
                // clear it before refilling; the first block adds straight away because the list
                // is still empty.
                List<string> properties = new List<string>();

                #region ObjectName
                // Runs on first load (blank name) and whenever ObjectName changes, because all six
                // selects are filtered by it.
                if (Util.IsBlank(aSender.PropertyName) || aSender.PropertyName == "ObjectName")
                {
                    properties.AddRange(new List<string>() {
                        "DepartmentSelect",
                        "EvaluateeSelect",
                        "EvaluatorSelect",
                        "SelectedFormsSelect",
                        "UnSelectedFormsSelect",
                        "HoverPlaceholdersSelect"
                    });
                    foreach (string aProperty in properties)
                    {
                        // Each select takes its base SQL sentence from the AuditioningPlan object
                        // configuration. SQLUtilities.AddWhere adds a condition on
                        // [AuditingPlan].[Company], and ParseDefaultVars is applied to the result.
                        // Single quotes in the value are doubled, so A'B becomes 'A''B'. A null
                        // ObjectName concatenates as an empty string, so the filter reads
                        // [Company]=''.
                        returnValue.Add(new FormAction()
                        {
                            PropertyName = aProperty,
                            changeSQL = true,
                            newSQL = GlobalVars.ConfToken.UserSecurity.ParseDefaultVars(SQLUtilities.AddWhere(GlobalVars.ConfToken.ObjectsConfiguration["AuditioningPlan"].Properties[aProperty]._SQlSentence, "[AuditingPlan].[Company]='" + aSender.FormValues["ObjectName"]?.ToString()?.Replace("'", "''") + "'", true))
                        });
                    }
                }
                #endregion ObjectName

                #region Evaluator/Evaluatee
                // The column lists depend on the company and on the view picked in
                // DepartmentSelect or EvaluateeSelect. This block therefore runs on load, on a
                // company change, or when one of those two selects changes.
                if (Util.IsBlank(aSender.PropertyName) || aSender.PropertyName == "ObjectName" || aSender.PropertyName == "DepartmentSelect" || aSender.PropertyName == "EvaluateeSelect")
                {
                    // With a blank company there is nothing to load an EntityObject from, so no
                    // column-list actions are emitted at all.
                    if (!Util.IsBlank(aSender.FormValues["ObjectName"]))
                    {
                        // Loaded once and shared by the evaluator and evaluatee lists below; its
                        // GetViewColumnsNames supplies each list's items.
                        EntityObject aAuditioningPlan = new EntityObject(aSender.FormValues["ObjectName"].ToString(), GlobalVars.ConfToken);

                        // Evaluator column selects follow DepartmentSelect, so an EvaluateeSelect
                        // change skips them.
                        if (Util.IsBlank(aSender.PropertyName) || aSender.PropertyName == "ObjectName" || aSender.PropertyName == "DepartmentSelect")
                        {
                            properties.Clear();
                            properties.AddRange(new List<string>() {
                                "EvaluatorFilterSelect",
                                "EvaluatorAscColumnSelect",
                                "EvaluatorDescColumnSelect",
                                "EvaluatorDefaultColumnSelect"
                            });
                            foreach (string aProperty in properties)
                            {

                                // The view argument is null when DepartmentSelect is blank or when
                                // ObjectName itself just changed, so a department picked under the
                                // previous company is ignored. The second argument is the
                                // SQLValueField configured for the same property on the
                                // AuditingTable object. The items go in newSqlItems, not newSQL.
                                returnValue.Add(new FormAction()
                                {
                                    PropertyName = aProperty,
                                    changeSQL = true,
                                    newSqlItems = aAuditioningPlan.GetViewColumnsNames(Util.IsBlank(aSender.FormValues["DepartmentSelect"]) || aSender.PropertyName == "ObjectName" ? null : aSender.FormValues["DepartmentSelect"].ToString(), GlobalVars.ConfToken.ObjectsConfiguration["AuditingTable"].Properties[aProperty].SQLValueField)
                                }
                                );
                            }
                        }

                        // Mirrors the evaluator block for the eight evaluatee and
                        // evaluatee-location selects, keyed on EvaluateeSelect instead of
                        // DepartmentSelect.
                        if (Util.IsBlank(aSender.PropertyName) || aSender.PropertyName == "ObjectName" || aSender.PropertyName == "EvaluateeSelect")
                        {
                            properties.Clear();
                            properties.AddRange(new List<string>() {
                                "EvaluateeFilterSelect",
                                "EvaluateeAscColumnSelect",
                                "EvaluateeDescColumnSelect",
                                "EvaluateeDefaultColumnSelect",
                                "EvaluateeLocationColumnSelect",
                                "EvaluateeLocationAscColumnSelect",
                                "EvaluateeLocationDescColumnSelect",
                                "EvaluateeLocationDefaultColumnSelect"
                            });
                            foreach (string aProperty in properties)
                            {
                                // Same null rule as the evaluator lists: a blank EvaluateeSelect
                                // or a company change passes null as the view.
                                returnValue.Add(new FormAction()
                                {
                                    PropertyName = aProperty,
                                    changeSQL = true,
                                    newSqlItems = aAuditioningPlan.GetViewColumnsNames(Util.IsBlank(aSender.FormValues["EvaluateeSelect"]) || aSender.PropertyName == "ObjectName" ? null : aSender.FormValues["EvaluateeSelect"].ToString(), GlobalVars.ConfToken.ObjectsConfiguration["AuditingTable"].Properties[aProperty].SQLValueField)
                                }
                                );
                            }
                        }
                    }
                }
                #endregion Evaluator/Evaluatee

                #region Evaluator/Evaluatee visibility
                // Let A be AuditingTableActionListSelect and S be SortSelect. Because && binds
                // tighter than ||, the flag below is !A || (S && A), which equals !A || S. A=false
                // gives true whatever S is; A=true with S=false gives false; A=true with S=true
                // gives true.
                if (Util.IsBlank(aSender.PropertyName) || aSender.PropertyName == "AuditingTableActionListSelect" || aSender.PropertyName == "SortSelect")
                {
                    properties.Clear();
                    properties.AddRange(new List<string>() {
                        "EvaluatorSelect",
                        "SelectedFormsSelect",
                        "UnSelectedFormsSelect"
                    });
                    foreach (string aProperty in properties)
                    {
                        // UnSelectedFormsSelect only changes visibility; the other two also become
                        // required exactly when they are visible.
                        returnValue.Add(new FormAction
                        {
                            PropertyName = aProperty,
                            changeVisibility = true,
                            newVisibility = !Convert.ToBoolean(aSender.FormValues["AuditingTableActionListSelect"]) || Convert.ToBoolean(aSender.FormValues["SortSelect"]) && Convert.ToBoolean(aSender.FormValues["AuditingTableActionListSelect"]),
                            changeRequired = aProperty != "UnSelectedFormsSelect",
                            newRequired = !Convert.ToBoolean(aSender.FormValues["AuditingTableActionListSelect"]) || Convert.ToBoolean(aSender.FormValues["SortSelect"]) && Convert.ToBoolean(aSender.FormValues["AuditingTableActionListSelect"]),
                        });
                    }

                    properties.Clear();
                    properties.AddRange(new List<string>() {
                        "ParamsSelect",
                        "EvaluateeLocationColumnSelect"
                    });
                    // These two are visible only when S && A, so they are hidden whenever the
                    // action list is off. That is the opposite of the group above, which is
                    // visible when A is false.
                    foreach (string aProperty in properties)
                    {
                        returnValue.Add(new FormAction
                        {
                            PropertyName = aProperty,
                            changeVisibility = true,
                            newVisibility = Convert.ToBoolean(aSender.FormValues["SortSelect"]) && Convert.ToBoolean(aSender.FormValues["AuditingTableActionListSelect"]),
                        });
                    }
                }

                // With P for PaginationEnabledSelect, this group shows only when A && P; for
                // example A=true with P=false hides all eight.
                if (Util.IsBlank(aSender.PropertyName) || aSender.PropertyName == "AuditingTableActionListSelect" || aSender.PropertyName == "PaginationEnabledSelect")
                {
                    properties.Clear();
                    properties.AddRange(new List<string>() {
                        "FilterSelect",
                        "DepartmentSelect",
                        "EvaluatorFilterSelect",
                        "EvaluatorAscColumnSelect",
                        "EvaluatorDescColumnSelect",
                        "EvaluatorDefaultColumnSelect",
                        "PlaceHoldersVisibilitySelect",
                        "EvaluateeAscColumnSelect"
                    });
                    foreach (string aProperty in properties)
                    {
                        // Required follows visibility for five of the eight properties.
                        // EvaluatorDescColumnSelect, EvaluatorDefaultColumnSelect and
                        // PlaceHoldersVisibilitySelect keep their required setting unchanged.
                        returnValue.Add(new FormAction
                        {
                            PropertyName = aProperty,
                            changeVisibility = true,
                            newVisibility = Convert.ToBoolean(aSender.FormValues["AuditingTableActionListSelect"]) && Convert.ToBoolean(aSender.FormValues["PaginationEnabledSelect"]),
                            changeRequired = aProperty != "EvaluatorDescColumnSelect" && aProperty != "EvaluatorDefaultColumnSelect" && aProperty != "PlaceHoldersVisibilitySelect",
                            newRequired = Convert.ToBoolean(aSender.FormValues["AuditingTableActionListSelect"]) && Convert.ToBoolean(aSender.FormValues["PaginationEnabledSelect"]),
                        });
                    }
                }

                // Combines both earlier rules: visible and required when (!A || S) && P, so this
                // block listens to all three flags. Example: A=true, S=false, P=true gives (false
                // || false) && true = false; A=false with P=true gives true.
                if (Util.IsBlank(aSender.PropertyName) || aSender.PropertyName == "AuditingTableActionListSelect" || aSender.PropertyName == "SortSelect" || aSender.PropertyName == "PaginationEnabledSelect")
                {
                    returnValue.Add(new FormAction
                    {
                        PropertyName = "HoverPlaceholdersSelect",
                        changeVisibility = true,
                        newVisibility = (!Convert.ToBoolean(aSender.FormValues["AuditingTableActionListSelect"]) || Convert.ToBoolean(aSender.FormValues["SortSelect"]) && Convert.ToBoolean(aSender.FormValues["AuditingTableActionListSelect"])) && Convert.ToBoolean(aSender.FormValues["PaginationEnabledSelect"]),
                        changeRequired = true,
                        newRequired = (!Convert.ToBoolean(aSender.FormValues["AuditingTableActionListSelect"]) || Convert.ToBoolean(aSender.FormValues["SortSelect"]) && Convert.ToBoolean(aSender.FormValues["AuditingTableActionListSelect"])) && Convert.ToBoolean(aSender.FormValues["PaginationEnabledSelect"])
                    });
                }

                // Visible when S && P; A is not read here.
                if (Util.IsBlank(aSender.PropertyName) || aSender.PropertyName == "SortSelect" || aSender.PropertyName == "PaginationEnabledSelect")
                {
                    returnValue.Add(new FormAction
                    {
                        PropertyName = "EnableHoverSelect",
                        changeVisibility = true,
                        newVisibility = Convert.ToBoolean(aSender.FormValues["SortSelect"]) && Convert.ToBoolean(aSender.FormValues["PaginationEnabledSelect"])
                    });
                }

                // These two also depend on EnableHoverSelect, so they are visible and required
                // only when S, P and the hover flag are all true. EnableHoverSelect is itself
                // shown only when S && P.
                if (Util.IsBlank(aSender.PropertyName) || aSender.PropertyName == "SortSelect" || aSender.PropertyName == "PaginationEnabledSelect" || aSender.PropertyName == "EnableHoverSelect")
                {
                    properties.Clear();
                    properties.AddRange(new List<string>() {
                        "TooltipTitleSelect",
                        "HoverPlaceHoldersListSelect"
                    });
                    foreach (string aProperty in properties)
                    {
                        returnValue.Add(new FormAction
                        {
                            PropertyName = aProperty,
                            changeVisibility = true,
                            newVisibility = Convert.ToBoolean(aSender.FormValues["SortSelect"]) && Convert.ToBoolean(aSender.FormValues["PaginationEnabledSelect"]) && Convert.ToBoolean(aSender.FormValues["EnableHoverSelect"]),
                            changeRequired = true,
                            newRequired = Convert.ToBoolean(aSender.FormValues["SortSelect"]) && Convert.ToBoolean(aSender.FormValues["PaginationEnabledSelect"]) && Convert.ToBoolean(aSender.FormValues["EnableHoverSelect"])
                        });
                    }
                }
                #endregion Evaluator/Evaluatee visibility

                // Success is set only after every block has run without throwing.
                Ret.Success = true;
                return returnValue;
            }
            catch (Exception ex)
            {
                // On failure callers get null, not an empty list, so they must check Ret.Success
                // before using the result.
                Ret.Success = false;
                Ret.LastException = ex;
                return null;
            }
        }
    }
}
