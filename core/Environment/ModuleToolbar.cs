/*
 * Holds a toolbar's buttons as a case-insensitive dictionary keyed by ButtonName. It is filled
 * from sysToolbarButton for one toolbar id in ButtonOrder. ModuleDefinition builds one for a
 * module's Toolbar and one for its GridBar.
 */
using System;
using System.Collections.Generic;
using System.Data;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using OBRIVIA.flxDataManager;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Environment
{
    /// <summary>A toolbar's buttons (rows of sysToolbarButton), by button name.</summary>
    [Serializable]
    public class ModuleToolbar : Dictionary<string, ToolbarButton>
    {
        public ModuleToolbar() : base(StringComparer.OrdinalIgnoreCase) { }

        /// <summary>Removes the button (by value).</summary>
        public bool Remove(ToolbarButton button) => Remove(button.ButtonName);

        /// <summary>
        /// Opens its own DataManager on the connection string and database type it is given, not
        /// the token's.
        /// </summary>
        public ModuleToolbar(string toolbarId, string confConnString, eDBType confDBType, UserSecurity userSecurity) : this()
        {
            var dm = new DataManager(confConnString, confDBType);
            DataTable buttons = dm.DataTable("select ButtonName, TypeId, Text, ProcessName from sysToolbarButton where ToolbarId = @ToolbarId order by ButtonOrder",
                new BaseCollection { { "@ToolbarId", toolbarId } }) ?? throw dm.LastException;
            foreach (DataRow button in buttons.Rows)
            {
                // Add throws ArgumentException on a repeated ButtonName, including one that
                // differs only in case. The whole toolbar then fails to load.
                Add((string)button["ButtonName"], new ToolbarButton
                {
                    ButtonName = (string)button["ButtonName"],
                    TypeId = Util.ObjectToStr(button["TypeId"]),
                    Text = Util.ObjectToStr(button["Text"]),
                    ProcessName = Util.ObjectToStr(button["ProcessName"])
                });
            }
        }

        /// <summary>
        /// Dictionary implements ISerializable, so this constructor is needed for a serialized
        /// toolbar to be read back.
        /// </summary>
        protected ModuleToolbar(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }
    }

    [Serializable]
    public class ToolbarButton
    {
        public string ButtonName { get; set; }
        public string TypeId { get; set; }
        public string Text { get; set; }
        public string ProcessName { get; set; }
    }
}
