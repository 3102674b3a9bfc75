using System;

namespace RalveLin
{
    /// <summary>
    /// A recorded display list of an IPaintTo3D: painted again with IPaintTo3D.List.
    /// </summary>
    public interface IPaintTo3DList : IDisposable
    {
        string Name { get; set; }
    }
}
