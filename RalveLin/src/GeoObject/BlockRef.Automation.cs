using System;

namespace RalveLin.GeoObject
{
    public partial class BlockRef
    {
        /// <summary>Sets the value of the block attribute with the tag <paramref name="tag"/>.</summary>
        public void SetAttributeValue(string tag, string value)
        {
            int index = -1;
            for (int i = 0; i < BlockAttributes.Count; i++)
            {
                if (BlockAttributes[i].Tag == tag) { index = i; break; }
            }
            if (index < 0) throw new ArgumentException("The block reference has no attribute " + tag + ".", nameof(tag));
            SetAttributeValue(index, value);
        }
    }
}
