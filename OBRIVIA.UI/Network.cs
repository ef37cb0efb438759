/*
 * Builds the node and edge lists for a network graph of related objects. Without details, one
 * stored procedure returns both lists as named tables. With details, the nodes are built in memory
 * from the objects related to a parent entity, and each is linked by an edge from ParentId.
 * In-memory node ids continue the numbering after MaxId.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Web;
using OBRIVIA.Utilities.General;
using OBRIVIA.Utilities.SQL;
using OBRIVIA.Exceptions;
using OBRIVIA.Objects;
using OBRIVIA.Web;
using OBRIVIA.Data;

namespace OBRIVIA.UI
{
    public class Network
    {
        /// <summary>
        /// Serializable container holding one BaseCollection per node or per edge; both lists stay
        /// null until GetData assigns them.
        /// </summary>
        [Serializable]
        public class NetworkHelper
        {
            public List<BaseCollection> Nodes;
            public List<BaseCollection> Edges;
        }

        // Nodos y Vínculos del Gráfico
        public static NetworkHelper GetData(string ObjectName, string ObjectWhere
            , string ModuleName, bool Details, int ParentId, int MaxId, string ParentObjectName, string ParentObjectWhere)
        {
            try
            {
                NetworkHelper Objeto = new NetworkHelper();
                DataSet Result = new DataSet();
                DataManager DM = new DataManager(GlobalVars.ConnStringConfig, false, null, null, null);

                if (!Details)
                {
                    BaseCollection Params = new BaseCollection { { "NOMBREOBJETO", ObjectName }, { "WHEREOBJETO", ObjectWhere }, { "MAXID", MaxId } };
                    // Both result tables are requested by name in one call and read back by those
                    // names; MaxId is passed to the procedure as well.
                    DM.ExecuteStoredResult("CONFIG_NODOS_MAPA_RED", Params, ref Result, "NODOS_MAPA_RED,VINCULOS_MAPA_RED");
                    Objeto.Nodes = SQLUtilities.DataTableToList(Result.Tables["NODOS_MAPA_RED"], GlobalVars.ConfToken);
                    Objeto.Edges = SQLUtilities.DataTableToList(Result.Tables["VINCULOS_MAPA_RED"], GlobalVars.ConfToken);
                }
                else
                {
                    List<BaseCollection> Nodos = new List<BaseCollection>();
                    List<BaseCollection> Vinculos = new List<BaseCollection>();
                    BaseCollection Nodo;
                    BaseCollection Vinculo;
                    // Numbering starts one past MaxId. With MaxId 10 and three related objects,
                    // the nodes get ids 11, 12 and 13, and the edges run from ParentId to 11, to
                    // 12 and to 13.
                    int i = (MaxId + 1);
                    // The parent entity is loaded from ParentObjectName and ParentObjectWhere, and
                    // ObjectName selects which related objects are listed. ObjectWhere and
                    // ModuleName play no part on this path.
                    EntityObject Objeto1 = new EntityObject(ParentObjectName, ParentObjectWhere, GlobalVars.ConfToken);
                    foreach (var item in Objeto1.RelatedObjects(ObjectName))
                    {
                        Nodo = new BaseCollection
                       {
                           { BaseModule.KEY_ID, i },
                           { "DESCRIPCION", item.Description },
                           { "NOMBREOBJETO", item.Name },
                           { "WHEREOBJETO", item.Where }
                       };
                        Nodos.Add(Nodo);

                        Vinculo = new BaseCollection 
                        { 
                            {"DESDE", ParentId}, 
                            {"HASTA", i} 
                        };
                        Vinculos.Add(Vinculo);
                        i = i + 1;
                    }
                    Objeto.Nodes = Nodos;
                    Objeto.Edges = Vinculos;
                }
                return Objeto;
            }
            catch (Exception ex)
            {
                throw new LocalizedException(ex);
            }
        }
    }
}
