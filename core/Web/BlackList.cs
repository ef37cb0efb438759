using System;
using System.Collections.Generic;
using System.Data;
using System.Text.RegularExpressions;
using OBRIVIA.Data;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Web
{
    /// <summary>A list of patterns (sysBlackList, by list name) that no argument of a request may match.</summary>
    public class BlackList
    {
        private readonly List<string> patterns = new List<string>();

        /// <summary>Why the last check failed: the argument and the pattern it matched.</summary>
        public string LastError { get; private set; }

        public BlackList(string listName)
        {
            var dm = new DataManager();
            DataTable rows = dm.DataTable("select Pattern from sysBlackList where ListName = @ListName", new BaseCollection { { "@ListName", listName } }) ?? throw dm.LastException;
            foreach (DataRow row in rows.Rows)
            {
                patterns.Add((string)row["Pattern"]);
            }
        }

        /// <summary>Whether no argument's value matches a pattern of the list (case aside).</summary>
        public bool Check(string method, IDictionary<string, object> arguments)
        {
            LastError = null;
            foreach (KeyValuePair<string, object> argument in arguments)
            {
                foreach (string pattern in patterns)
                {
                    if (Regex.IsMatch(Convert.ToString(argument.Value) ?? "", pattern, RegexOptions.IgnoreCase))
                    {
                        LastError = method + ": " + argument.Key + " matches " + pattern;
                        return false;
                    }
                }
            }
            return true;
        }
    }
}
