using System;
using OBRIVIA.Objects;
using static OBRIVIA.Processing.ProcessManager;

namespace OBRIVIA.Tests
{
    /// <summary>The .NET processes of tests/test_data.sql's rows (sysTestRename, sysTestRenameByVal, sysTestFail).</summary>
    public static class TestProcesses
    {
        public static bool Rename(ref ProcessHelper Ret, string Name, EntityObject Entity)
        {
            Entity["Name"] = Name;
            Ret.SuccessMessage = "renamed";
            return Entity.Update();
        }

        /// <summary>An overload that sysTestRename's parameters don't fit (no data manager is given): never run.</summary>
        public static bool Rename(ref ProcessHelper Ret, OBRIVIA.Data.DataManager dm, EntityObject Entity)
        {
            throw new InvalidOperationException("the overload that the parameters don't fit ran");
        }

        public static bool RenameByVal(int Quantity, EntityObject Entity, string Name, ProcessHelper Ret)
        {
            Entity["Name"] = Name;
            Entity["Quantity"] = Quantity;
            return Entity.Update();
        }

        /// <summary>Asks the browser before going on (sysTestAsk, db: sysTestSaved's BeforeUpdate).</summary>
        public static bool Ask(ProcessHelper Ret)
        {
            Ret.JSCode = "confirm('Save?')";
            return true;
        }

        public static bool Fail(EntityObject Entity, ProcessHelper Ret)
        {
            throw new InvalidOperationException("failed on purpose");
        }
    }
}
