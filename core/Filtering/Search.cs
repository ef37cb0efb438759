using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using OBRIVIA.Data;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;
using OBRIVIA.Web;

namespace OBRIVIA.Filtering
{
    /// <summary>
    /// The searches of the lists (flxFilter_Searches and their properties in flxFilter_SearchProperties)
    /// and the global search over objects (flxFilter_SearchCriteria, ordered and checked per user).
    /// </summary>
    public static class Search
    {
        /// <summary>
        /// The filter of a search: for each property of the search that a value is given for, the property's
        /// column compared with the value by the property's operator (=, like, in with values separated by |,
        /// &lt;, &lt;=, &gt;, &gt;=), joined with and, and the search's own condition (searchWhere, where @UserId
        /// stands for the user).
        /// </summary>
        public static string GetSearchWhere(string searchId, string searchWhere, filterHelper[] filterValues, string objectName, string userId)
        {
            var conditions = new List<string>();
            if (!Util.IsBlank(searchWhere))
            {
                conditions.Add("(" + searchWhere.Replace("@UserId", SQLUtilities.FormatField(typeof(string), userId)) + ")");
            }
            var dm = new DataManager(GlobalVars.ConfToken.ConnStringId);
            DataTable properties = dm.DataTable("select ObjectName, PropertyName, Operator from flxFilter_SearchProperties where SearchId = @SearchId order by PropertyOrder", new BaseCollection { { "@SearchId", new Guid(searchId) } })
                ?? throw dm.LastException;
            foreach (filterHelper filter in filterValues ?? new filterHelper[0])
            {
                DataRow property = properties.Rows.Cast<DataRow>().FirstOrDefault(row => string.Equals((string)row["PropertyName"], filter.PropertyName, StringComparison.OrdinalIgnoreCase));
                if (property == null || Util.IsBlank(filter.Value))
                {
                    continue;
                }
                string propertyObject = Util.IsBlank(property["ObjectName"]) ? objectName : (string)property["ObjectName"];
                ObjectSettings settings = GlobalVars.ConfToken.ObjectsConfiguration[propertyObject];
                Type type = settings.Properties.TryGetValue(filter.PropertyName, out ObjectProperty config) ? Type.GetType(config.DataType) ?? typeof(string) : typeof(string);
                string column = settings.TableName + "." + property["PropertyName"];
                string op = Util.IsBlank(property["Operator"]) ? "=" : ((string)property["Operator"]).Trim().ToLower();
                if (op == "like")
                {
                    conditions.Add(column + " like " + SQLUtilities.FormatField(typeof(string), "%" + filter.Value + "%"));
                }
                else if (op == "in")
                {
                    conditions.Add(column + " in (" + string.Join(", ", filter.Value.Split('|').Select(value => SQLUtilities.FormatField(type, value))) + ")");
                }
                else
                {
                    conditions.Add(column + " " + op + " " + SQLUtilities.FormatField(type, filter.Value));
                }
            }
            return string.Join(" and ", conditions);
        }

        /// <summary>The global search's objects (all, or obj's) that the user has checked, each with the rows whose search fields contain find.</summary>
        public static BaseCollection GetSearchCriterias(string userId, string find, string obj)
        {
            var result = new BaseCollection();
            foreach (SearchCriteria criteria in Criterias(userId, obj, out DataTable fields))
            {
                if (!criteria.Checked)
                {
                    continue;
                }
                ObjectSettings settings = GlobalVars.ConfToken.ObjectsConfiguration[criteria.ObjectName];
                string searchFields = (string)fields.Rows.Cast<DataRow>().First(row => (string)row["SearchId"] == criteria.SearchId)["SearchFields"];
                criteria.Where = string.Join(" or ", searchFields.Replace(" ", "").Split(',').Select(field => settings.TableName + "." + field + " like " + SQLUtilities.FormatField(typeof(string), "%" + find + "%")));
                var dm = GlobalVars.ConfToken.GetDataManager(settings.ConnStringId);
                criteria.Count = Convert.ToInt32(dm.GetValue("select count(*) from " + settings.TableName + " where " + criteria.Where) ?? throw dm.LastException);
                result.Add(criteria.SearchId, criteria);
            }
            return result;
        }

        /// <summary>All the global search's objects, as the user ordered and checked them.</summary>
        public static BaseCollection GetUserSearchCriteriaSettings(string userId)
        {
            var result = new BaseCollection();
            foreach (SearchCriteria criteria in Criterias(userId, null, out _))
            {
                result.Add(criteria.SearchId, criteria);
            }
            return result;
        }

        /// <summary>Stores the user's order of the global search's objects: a table of Key (the search id) and Value (its place).</summary>
        public static bool SaveUserSearchCriteriaOrder(string userId, DataTable order)
        {
            var dm = new DataManager(GlobalVars.ConfToken.ConnStringId);
            foreach (DataRow row in order.Rows)
            {
                if (!dm.ExecuteSql(UserRow + "update flxFilter_UserSearchCriteria set Ord = @Ord where UserId = @UserId and SearchId = @SearchId",
                    new BaseCollection { { "@UserId", userId }, { "@SearchId", Convert.ToString(row["Key"]) }, { "@Ord", Convert.ToInt32(row["Value"]) } }))
                {
                    throw dm.LastException;
                }
            }
            return true;
        }

        /// <summary>Stores whether the global search looks in the object of that search id for the user.</summary>
        public static bool SaveUserSearchCriteriaCheck(string userId, string searchId, bool check)
        {
            var dm = new DataManager(GlobalVars.ConfToken.ConnStringId);
            if (!dm.ExecuteSql(UserRow + "update flxFilter_UserSearchCriteria set Checked = @Checked where UserId = @UserId and SearchId = @SearchId",
                new BaseCollection { { "@UserId", userId }, { "@SearchId", searchId }, { "@Checked", check } }))
            {
                throw dm.LastException;
            }
            return true;
        }

        /// <summary>The joins configured for the object's table (sysObjectJoin, in order), each with {0} standing for the table's name.</summary>
        public static string getAditionalJoins(string table, ObjectSettings settings, DataManager db)
        {
            var dm = new DataManager(GlobalVars.ConfToken.ConnStringId);
            DataTable joins = dm.DataTable("select JoinText from sysObjectJoin where ObjectName = @ObjectName order by JoinOrder", new BaseCollection { { "@ObjectName", settings.ObjectName } })
                ?? throw dm.LastException;
            return string.Concat(joins.Rows.Cast<DataRow>().Select(row => " " + string.Format((string)row["JoinText"], table)));
        }

        /// <summary>Makes the user's row of a search criteria, unless it exists.</summary>
        private const string UserRow = "insert into flxFilter_UserSearchCriteria (UserId, SearchId) select @UserId, @SearchId "
            + "where not exists (select 1 from flxFilter_UserSearchCriteria where UserId = @UserId and SearchId = @SearchId); ";

        private static List<SearchCriteria> Criterias(string userId, string obj, out DataTable fields)
        {
            var dm = new DataManager(GlobalVars.ConfToken.ConnStringId);
            fields = dm.DataTable("select c.SearchId, c.ObjectName, c.Description, c.SearchFields, coalesce(u.Ord, c.Ord) as Ord, coalesce(u.Checked, true) as Checked from flxFilter_SearchCriteria c "
                + "left join flxFilter_UserSearchCriteria u on u.SearchId = c.SearchId and u.UserId = @UserId "
                + "where @ObjectName = '' or c.ObjectName = @ObjectName order by coalesce(u.Ord, c.Ord), c.SearchId",
                new BaseCollection { { "@UserId", userId }, { "@ObjectName", Util.IsBlank(obj) ? "" : obj } }) ?? throw dm.LastException;
            return fields.Rows.Cast<DataRow>().Select(row => new SearchCriteria
            {
                SearchId = (string)row["SearchId"],
                ObjectName = (string)row["ObjectName"],
                Description = Util.ObjectToStr(row["Description"]),
                Order = Convert.ToInt32(row["Ord"]),
                Checked = Convert.ToBoolean(row["Checked"])
            }).ToList();
        }
    }
}
