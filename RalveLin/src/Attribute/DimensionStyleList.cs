using System;

namespace RalveLin.Attribute
{
    /// <summary>
    /// The project's dimension styles.
    /// </summary>
    [Serializable]
    public class DimensionStyleList : AttributeList<DimensionStyle>
    {
    }
}
