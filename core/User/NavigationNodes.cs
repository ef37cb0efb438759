using System;
using System.Collections.Generic;
using System.Data;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.User.Interface.UserNavigateNodes
{
    /// <summary>Navigation nodes by id, in their order.</summary>
    [Serializable]
    public class NavigationNodes : Dictionary<string, NavigationNode>
    {
        public NavigationNodes() { }

        /// <summary>Adds the node under its id.</summary>
        public void Add(NavigationNode node) => Add(node.Id, node);

        protected NavigationNodes(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context) { }
    }

    /// <summary>A node of a navigation tree (a row of config_nodos, or of its auto SQL sentence), or a notice shown as a node.</summary>
    [Serializable]
    public class NavigationNode
    {
        public string Id { get; set; }
        public string Text { get; set; }
        public string Description { get; set; }
        public string Url { get; set; }
        public bool IsAutoSQL { get; set; }
        public NavigationNodes ChildNodes { get; } = new NavigationNodes();

        /// <summary>Fills the node from the notice (config_noticias) if it is addressed to the user.</summary>
        public void BuildNodeFromNotice(string noticeId, UserSecurity userSecurity)
        {
            var dm = new DataManager();
            DataTable notice = dm.DataTable("select n.titulo, n.texto from config_noticias n join config_noticias_usuarios u on u.id_noticia = n.id_noticia where n.id_noticia = @IdNoticia and u.codigo_usuario = @CodigoUsuario",
                new BaseCollection { { "@IdNoticia", Convert.ToInt32(noticeId) }, { "@CodigoUsuario", Convert.ToInt32(userSecurity.UserId) } }) ?? throw dm.LastException;
            if (notice.Rows.Count == 0)
            {
                throw new LocalizedException("Notice " + noticeId + " is not found.");
            }
            Id = noticeId;
            Text = Util.ObjectToStr(notice.Rows[0]["titulo"]);
            Description = Util.ObjectToStr(notice.Rows[0]["texto"]);
        }
    }
}
