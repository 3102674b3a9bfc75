using System;

namespace RalveLin.Attribute
{
    /// <summary>
    /// The project's hatch styles.
    /// </summary>
    [Serializable]
    public class HatchStyleList : AttributeList<HatchStyle>
    {
        /// <summary>The project (or settings) that holds this list.</summary>
        public IAttributeListContainer Owner { get; set; }

        /// <summary>Adds the style and makes this list its parent.</summary>
        public new void Add(HatchStyle item)
        {
            if (item == null) return;
            item.Parent = this;
            base.Add(item);
        }
    }
}
