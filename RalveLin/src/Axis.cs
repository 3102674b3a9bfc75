using System;

namespace RalveLin
{
    /// <summary>
    /// A line in space given by a location and a direction, e.g. the axis of a rotation.
    /// </summary>
    [Serializable]
    public struct Axis
    {
        public GeoPoint Location;
        public GeoVector Direction;

        public Axis(GeoPoint location, GeoVector direction)
        {
            Location = location;
            Direction = direction;
        }
        public bool IsValid => Location.IsValid && Direction.IsValid() && !Direction.IsNullVector();
        // the axis also stands for its direction vector
        public GeoVector Normalized => Direction.Normalized;
        public double Length => Direction.Length;
        public bool IsNullVector()
        {
            return Direction.IsNullVector();
        }
        public static implicit operator GeoVector(Axis a)
        {
            return a.Direction;
        }
    }
}
