using System;

namespace RalveLin.Actions
{
    /// <summary>
    /// Rotating faces of a solid about an axis.
    /// </summary>
    public partial class Constr3DFaceRotate
    {
    }
}
