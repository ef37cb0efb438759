using System;
using System.Collections.Generic;
using System.Data;
using OBRIVIA.Data;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Objects.Security
{
    /// <summary>The rights of a user's role on an object: its row of sysObjectRight.</summary>
    [Serializable]
    public class UserObjectSecurity
    {
        public bool _CanUpdate;
        public bool _CanInsert;
        /// <summary>Whether the role sees the object's rows (it has a rights row).</summary>
        public bool _Visible;
    }

    /// <summary>The user's rights by object name: the objects that have a sysObjectRight row for the user's role.</summary>
    [Serializable]
    public class UserObjectSecurityCollection : Dictionary<string, UserObjectSecurity>
    {
        public UserObjectSecurityCollection(DataManager dm, int roleId) : base(StringComparer.OrdinalIgnoreCase)
        {
            DataTable rights = dm.DataTable("select ObjectName, CanUpdate, CanInsert from sysObjectRight where RoleId = @RoleId", new BaseCollection { { "@RoleId", roleId } })
                ?? throw dm.LastException;
            foreach (DataRow row in rights.Rows)
            {
                this[(string)row["ObjectName"]] = new UserObjectSecurity { _CanUpdate = (bool)row["CanUpdate"], _CanInsert = (bool)row["CanInsert"], _Visible = true };
            }
        }

        protected UserObjectSecurityCollection(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }

        public bool Contains(string objectName) => ContainsKey(objectName);
    }
}
