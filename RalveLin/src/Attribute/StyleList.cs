using System;

namespace RalveLin.Attribute
{
    /// <summary>
    /// The project's styles.
    /// </summary>
    [Serializable]
    public class StyleList : AttributeList<Style>
    {
    }
}
