/*
 * Installs a structure together with the structures it relates to by running statement rows stored
 * for each of them against target databases. AddStrucutresRelations collects the related ids
 * recursively. CreateObject puts them in order and runs each structure's statements on one
 * Data.DataManager per distinct target key. After each structure it runs a per-structure statement
 * on a source connection. All of this work stays inside transactions, which are committed
 * (destinations first) only once the loop over every structure finishes; a cache reload follows.
 */
using System.Collections.Generic;
using System.Data;
using static OBRIVIA.Processing.ProcessManager;
using OBRIVIA.Utilities.General;


namespace OBRIVIA
{
    public class StructuresObjects
    {
        /// <summary>
        /// Depth-first walk: each related id not yet in structuresToInstall is appended and then
        /// expanded in turn, so the Contains check drops duplicates and ends cycles. Each recursion
        /// level opens and closes its own connection. The caller's list is changed in place and
        /// returned, but an exception at any depth yields null instead. Example: A relating to B
        /// and B relating to C gives [B, C].
        /// </summary>
        public static List<string> AddStrucutresRelations(string StructureId, List<string> structuresToInstall)
        {
            Data.DataManager DB = new Data.DataManager(oa.oi.x());
            try
            {
                DataTable _Table = DB.DataTable(string.Format(oa.oi.IW(), StructureId));
                if (_Table != null)
                {
                    foreach (DataRow _Row in _Table.Rows)
                    {
                        if (!structuresToInstall.Contains(_Row[oa.oi.Iw()].ToString()))
                        {
                            structuresToInstall.Add(_Row[oa.oi.Iw()].ToString());
                            AddStrucutresRelations(_Row[oa.oi.Iw()].ToString(), structuresToInstall);
                        }
                    }
                }
            }
            catch (System.Exception)
            {
                return null;
            }
            finally
            {
                if (DB != null)
                {
                    DB.Close();
                    DB = null;
                }
            }
            return structuresToInstall;
        }

        public static bool CreateObject(string StructureId, ref ProcessHelper Ret)
        {
            // Despite its name this holds destination Data.DataManager objects, keyed by the value
            // in the oa.oi.aW() column. Statements that share that key therefore reuse one
            // connection and one transaction.
            BaseCollection DataManager = new BaseCollection();

            Data.DataManager SourceDataManager = new Data.DataManager(oa.oi.x());
            List<string> structuresToInstall = new List<string>();

            try
            {
                structuresToInstall = AddStrucutresRelations(StructureId, structuresToInstall);
                // Reversing puts the last-discovered related structures first, and the requested
                // structure is appended last. For A relating to B and B relating to C, the install
                // order becomes C, B, A.
                structuresToInstall.Reverse();
                structuresToInstall.Add(StructureId);

                SourceDataManager.BeginTrans();

                foreach (string structureToInstallItem in structuresToInstall)
                {
                    try
                    {
                        DataTable StructureTable = SourceDataManager.DataTable(string.Format(oa.oi.IX(), structureToInstallItem));
                        if (StructureTable != null)
                        {
                            foreach (DataRow StructureTableDataRow in StructureTable.Rows)
                            {
                                if (!DataManager.ContainsKey(StructureTableDataRow[oa.oi.aW()].ToString()))
                                    DataManager.Add(StructureTableDataRow[oa.oi.aW()].ToString(), new Data.DataManager(StructureTableDataRow[oa.oi.aW()].ToString()));
                                Data.DataManager DestDataManager = (Data.DataManager)DataManager[StructureTableDataRow[oa.oi.aW()].ToString()];

                                // A destination transaction is started only on first use, so every
                                // later statement with the same key joins it.
                                if (!DestDataManager.InTrans)
                                    DestDataManager.BeginTrans();

                                DestDataManager.ExecuteSql(StructureTableDataRow[oa.oi.Ib()].ToString());
                                if (DestDataManager.LastException != null)
                                {
                                    Ret.Success = false;
                                    Ret.LastException = DestDataManager.LastException;
                                    return false;
                                }

                            }
                        }

                        // Once a structure's statements have run, a statement built from
                        // oa.oi.Ix() and the structure id runs inside the source transaction. If
                        // it fails, the source is rolled back and closed.
                        string InstallStructureId = string.Format(oa.oi.Ix(), structureToInstallItem);
                        SourceDataManager.ExecuteSql(InstallStructureId);
                        if (SourceDataManager.LastException != null)
                        {
                            SourceDataManager.RollbackTrans();
                            SourceDataManager.Close();

                            Ret.Success = false;
                            Ret.LastException = SourceDataManager.LastException;
                            return false;
                        }
                    }
                    catch (System.Exception ex)
                    {
                        // Rolls back every destination still in a transaction, then rethrows so
                        // the outer catch rolls back the source as well.
                        foreach (Data.DataManager item in DataManager.Values)
                        {
                            if (item.InTrans)
                            {
                                item.RollbackTrans();
                                item.Close();
                            }
                        }

                        Ret.Success = false;
                        Ret.LastException = ex;
                        throw;
                    }
                }

                // Destinations are committed before the source, so the source changes commit only
                // after every destination commit has run.
                foreach (Data.DataManager item in DataManager.Values)
                {
                    if (item.InTrans)
                    {
                        item.CommitTrans();
                        item.Close();

                    }
                }


                SourceDataManager.CommitTrans();
                SourceDataManager.Close();

                ProcessHelper ProcessHelper = new ProcessHelper();

                SysProcess.ReloadCache(null, ref ProcessHelper);
                Ret.JSCode = oa.oi.IY();
                Ret.Success = true;
                return true;
            }
            catch (System.Exception ex)
            {
                SourceDataManager.RollbackTrans();
                SourceDataManager.Close();

                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }
            finally
            {
                // Closes the source and every destination on all exit paths, including the early
                // returns inside the loop.
                if (SourceDataManager != null)
                {
                    SourceDataManager.Close();
                    SourceDataManager = null;
                }

                foreach (Data.DataManager DM in DataManager.Values)
                {
                    if (DM != null)
                    {
                        DM.Close();
                    }
                }


            }
        }
    }
}
