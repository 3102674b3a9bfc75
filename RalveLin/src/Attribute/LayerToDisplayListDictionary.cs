using System.Collections.Generic;

namespace RalveLin.Attribute
{
    /// <summary>
    /// The display list recorded for each layer.
    /// </summary>
    public class LayerToDisplayListDictionary : Dictionary<Layer, IPaintTo3DList>
    {
    }
}
