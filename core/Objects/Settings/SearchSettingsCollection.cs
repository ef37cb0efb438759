/*
 * Holds an object's searches, keyed by id with case ignored, and builds them in Load from three
 * queries: the properties of all the object's searches, their dependencies, and the searches
 * themselves in id order. Each search then takes its own property rows, matched in memory by
 * SearchId. Each property takes the dependency rows that match both its SearchId and its
 * PropertyName. Clone gives callers new dictionaries and new SearchSettings and SearchProperty
 * objects. Config and the dependency lists stay shared with the original.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using OBRIVIA.Data;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Objects.Settings
{
    /// <summary>An object's searches (flxFilter_Searches) by id, each with its properties, in order.</summary>
    [Serializable]
    public class SearchSettingsCollection : Dictionary<string, SearchSettings>
    {
        public SearchSettingsCollection() : base(StringComparer.OrdinalIgnoreCase) { }

        protected SearchSettingsCollection(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }

        /// <summary>A copy whose searches and properties the caller may change.</summary>
        public SearchSettingsCollection Clone()
        {
            // Only the containers are copied: Config and DependingFilterProperties still refer to
            // the same objects, so changing an entry of a copied dependency list changes the
            // original's too.
            var copy = new SearchSettingsCollection();
            foreach (SearchSettings settings in Values)
            {
                var properties = new SearchPropertyCollection();
                foreach (KeyValuePair<string, SearchProperty> property in settings.Properties)
                {
                    // Keys are taken from the source dictionary as they are, not rebuilt from
                    // PropertyName.
                    properties.Add(property.Key, new SearchProperty { ObjectName = property.Value.ObjectName, PropertyName = property.Value.PropertyName, Operator = property.Value.Operator, Type = property.Value.Type, Config = property.Value.Config, DependingFilterProperties = property.Value.DependingFilterProperties });
                }
                // The copy is keyed by SearchId rather than by the source key; Load always makes
                // the two equal.
                copy.Add(settings.SearchId, new SearchSettings { SearchId = settings.SearchId, Name = settings.Name, AppliesTo = settings.AppliesTo, Properties = properties });
            }
            return copy;
        }

        /// <summary>The searches of the object.</summary>
        internal static SearchSettingsCollection Load(DataManager dm, string objectName)
        {
            var searches = new SearchSettingsCollection();
            // One parameter collection serves all three queries, since each filters on the same
            // object name.
            var name = new BaseCollection { { "@ObjectName", objectName } };
            // The properties of every search come in one query ordered by PropertyOrder and are
            // filtered per search below, so each search visits its rows in that order.
            DataTable properties = dm.DataTable("select p.SearchId, p.ObjectName, p.PropertyName, p.Operator, p.Type from flxFilter_SearchProperties p join flxFilter_Searches s on s.flxFilter_Searches_Id = p.SearchId "
                + "where s.flxFilter_Searches_ObjectName = @ObjectName order by p.PropertyOrder", name) ?? throw dm.LastException;
            // Dependency rows are likewise read once for the whole object and matched in memory
            // for each property.
            DataTable dependencies = dm.DataTable("select d.* from flxFilter_SearchDependencies d join flxFilter_Searches s on s.flxFilter_Searches_Id = d.SearchId "
                + "where s.flxFilter_Searches_ObjectName = @ObjectName", name) ?? throw dm.LastException;
            // Searches are read in id order and added in that order.
            foreach (DataRow search in (dm.DataTable("select flxFilter_Searches_Id, flxFilter_Searches_Name, flxFilter_Searches_AppliesTo from flxFilter_Searches where flxFilter_Searches_ObjectName = @ObjectName order by flxFilter_Searches_Id", name) ?? throw dm.LastException).Rows)
            {
                // SearchId goes through Convert.ToString, so a numeric id becomes text (7 becomes
                // "7"); the matching below compares these texts, ignoring case.
                var settings = new SearchSettings { SearchId = Convert.ToString(search[0]), Name = Util.ObjectToStr(search[1]), AppliesTo = Util.ObjectToStr(search[2]), Properties = new SearchPropertyCollection() };
                foreach (DataRow property in properties.Rows.Cast<DataRow>().Where(row => string.Equals(Convert.ToString(row["SearchId"]), settings.SearchId, StringComparison.OrdinalIgnoreCase)))
                {
                    // The property is keyed by PropertyName, so a search that lists the same
                    // property twice makes Add throw. A blank ObjectName falls back to the
                    // searched object, and the same holds for a dependency's DependantObjectName.
                    // Operator is cast and must hold text.
                    settings.Properties.Add((string)property["PropertyName"], new SearchProperty
                    {
                        ObjectName = Util.IsBlank(property["ObjectName"]) ? objectName : (string)property["ObjectName"],
                        PropertyName = (string)property["PropertyName"],
                        Operator = (string)property["Operator"],
                        Type = Util.ObjectToStr(property["Type"]),
                        DependingFilterProperties = dependencies.Rows.Cast<DataRow>()
                            .Where(row => string.Equals(Convert.ToString(row["SearchId"]), settings.SearchId, StringComparison.OrdinalIgnoreCase) && string.Equals((string)row["PropertyName"], (string)property["PropertyName"], StringComparison.OrdinalIgnoreCase))
                            .Select(row => new ObjectDependantFilterProperty
                            {
                                DependantObjectName = Util.IsBlank(row["DependantObjectName"]) ? objectName : (string)row["DependantObjectName"],
                                DependantPropertyName = (string)row["DependantPropertyName"],
                                SQLComboSentence = Util.ObjectToStr(row["SQLComboSentence"]),
                                SQLComboFilter = Util.ObjectToStr(row["SQLComboFilter"])
                            }).ToList()
                    });
                }
                // Add throws if two ids differ only in case, since the dictionary ignores case.
                searches.Add(settings.SearchId, settings);
            }
            return searches;
        }
    }
}
