using System;

namespace RalveLin
{
    /// <summary>
    /// Decides which objects of a project can be picked and selected: objects on locked layers can't.
    /// </summary>
    [Serializable]
    public class FilterList
    {
        public FilterList()
        {
        }

        public bool Accept(IGeoObject go)
        {
            return go != null && !IsOnLockedLayer(go);
        }

        public static bool IsOnLockedLayer(IGeoObject go)
        {
            return go?.Layer != null && go.Layer.Locked;
        }
    }
}
