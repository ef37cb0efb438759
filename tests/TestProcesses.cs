using System;
using OBRIVIA.Objects;
using static OBRIVIA.Processing.ProcessManager;

namespace OBRIVIA.Tests
{
    /// <summary>The .NET processes of db/30_objects.sql's test rows (sysTestRename, sysTestRenameByVal, sysTestFail).</summary>
    public static class TestProcesses
    {
        public static bool Rename(ref ProcessHelper Ret, string Name, EntityObject Entity)
        {
            Entity["Name"] = Name;
            Ret.SuccessMessage = "renamed";
            return Entity.Update();
        }

        public static bool RenameByVal(int Quantity, EntityObject Entity, string Name, ProcessHelper Ret)
        {
            Entity["Name"] = Name;
            Entity["Quantity"] = Quantity;
            return Entity.Update();
        }

        public static bool Fail(EntityObject Entity, ProcessHelper Ret)
        {
            throw new InvalidOperationException("failed on purpose");
        }
    }
}
