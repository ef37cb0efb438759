using System.Data;
using OBRIVIA.Data;
using OBRIVIA.Objects;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;

namespace OBRIVIA.Processing
{
    /// <summary>The process flxget_entityobjects: the objects an offline app's mobile database holds, and their data views.</summary>
    public static class MobileSchema
    {
        /// <summary>Data: Result, each object of the app with its table (oflAppObject); dataviews_list, each of their data views (TableName: the view's name).</summary>
        public static bool EntityObjects(IEntity Entity, string AppName, ref ProcessManager.ProcessHelper Ret)
        {
            DataManager dm = Ret.ConfToken.GetDataManager(Config.AppID);
            var app = new BaseCollection { { "@AppName", AppName } };
            DataTable objects = dm.DataTable("select o.ObjectName, o.TableName from oflAppObject a join sysObject o on o.ObjectName = a.ObjectName where a.AppName = @AppName order by o.ObjectName", app) ?? throw dm.LastException;
            DataTable views = dm.DataTable("select v.ObjectName, v.ViewName as TableName from oflAppObject a join sysObjectDataView v on v.ObjectName = a.ObjectName where a.AppName = @AppName order by v.ObjectName, v.ViewName", app) ?? throw dm.LastException;
            Ret.Data[Config.ResultData] = objects.DataTableToList(Ret.ConfToken);
            Ret.Data["dataviews_list"] = views.DataTableToList(Ret.ConfToken);
            return true;
        }
    }
}
