using System;
using System.Collections.Generic;
using System.Data;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.flxDataManager;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Environment
{
    /// <summary>A skin (theme) of the UI: its variables (sysSkinVariable), as the application keeps them in memory.</summary>
    [Serializable]
    public class Skin
    {
        public string SkinId { get; }
        /// <summary>The skin's variables by name.</summary>
        public Dictionary<string, SkinVariable> Variables { get; } = new Dictionary<string, SkinVariable>(StringComparer.OrdinalIgnoreCase);

        /// <summary>The skin of that id with its variables, read from the configuration database.</summary>
        public Skin(string skinId, DataManager dm)
        {
            DataTable variables = dm.DataTable("select VarName, VarValue from sysSkinVariable where SkinId = @SkinId", new BaseCollection { { "@SkinId", skinId } })
                ?? throw dm.LastException;
            if (variables.Rows.Count == 0)
            {
                throw new LocalizedException("Skin " + skinId + " is not configured.");
            }
            SkinId = skinId;
            foreach (DataRow variable in variables.Rows)
            {
                Variables.Add((string)variable["VarName"], new SkinVariable { VarName = (string)variable["VarName"], VarValue = variable["VarValue"] as string });
            }
        }

        /// <summary>Saves the variables' values as the application holds them now.</summary>
        public bool updateCachedVars(string connString, eDBType dbType)
        {
            var dm = new DataManager(connString, dbType);
            foreach (SkinVariable variable in Variables.Values)
            {
                if (!dm.ExecuteSql("update sysSkinVariable set VarValue = @VarValue where SkinId = @SkinId and VarName = @VarName",
                    new BaseCollection { { "@VarValue", variable.VarValue }, { "@SkinId", SkinId }, { "@VarName", variable.VarName } }))
                {
                    throw dm.LastException;
                }
            }
            return true;
        }
    }
}
