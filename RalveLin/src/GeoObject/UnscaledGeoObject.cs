using System;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// The base of objects whose size is given in pixels (they don't scale with the zoom); they
    /// are painted directly, never into display lists.
    /// </summary>
    [Serializable]
    public abstract class UnscaledGeoObject : IGeoObjectImpl
    {
    }
}
