using OBRIVIA.Caching;
using OBRIVIA.Data;

namespace OBRIVIA.Environment
{
    /// <summary>The skins the application keeps in its cache (MyCache, until it is cleared), each read on first use from the configuration database.</summary>
    public class SkinCollection
    {
        public Skin this[string skinId]
        {
            get
            {
                if (!(MyCache.GetItem("Skin." + skinId) is Skin skin))
                {
                    skin = new Skin(skinId, new DataManager());
                    MyCache.AddItem("Skin." + skinId, skin, -1);
                }
                return skin;
            }
        }
    }
}
