/*
 * Treats two layers as equal when their names match and takes the hash from the name, so hashed
 * collections group layers by name.
 */
using System;
using System.Collections.Generic;
using MathNet.Numerics.LinearAlgebra;
using RalveLin.UserInterface;
using RalveLin.GeoObject;
using RalveLin.Attribute;
using RalveLin.Advanced;

namespace RalveLin
{
    public class LayerComparer : IEqualityComparer<Layer>
    {
        #region IEqualityComparer<Layer> Members
        bool IEqualityComparer<Layer>.Equals(Layer? x, Layer? y)
        {
            return x!.Name == y!.Name;
        }

        int IEqualityComparer<Layer>.GetHashCode(Layer obj)
        {
            return obj.Name.GetHashCode();
        }
        #endregion
    }

}
