using System.Collections.Generic;
using RalveLin.Actions;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// A drive of an animation that moves its objects along a curve. <see cref="Position"/> and
    /// <see cref="NullPosition"/> are lengths along <see cref="MoveAlong"/> (0 .. its length): at the null position the
    /// objects are where they are drawn, at another position they are carried from the curve point of the null position
    /// to the curve point of the position (with <see cref="Tangential"/> also turned with the tangent of the curve).
    /// </summary>
    public class CurveDrive : IDrive
    {
        private readonly ListWithEvents<IGeoObject> movedObjects = new ListWithEvents<IGeoObject>();

        public CurveDrive(ICurve moveAlong, double nullPosition)
        {
            MoveAlong = moveAlong;
            NullPosition = nullPosition;
            Position = nullPosition;
        }

        public string Name { get; set; }
        public IList<IGeoObject> MovedObjects => movedObjects;
        public IDrive DependsOn { get; set; }
        public double Position { get; set; }
        /// <summary>The curve the objects follow.</summary>
        public ICurve MoveAlong { get; set; }
        /// <summary>The length along the curve where the objects stand as drawn.</summary>
        public double NullPosition { get; set; }
        /// <summary>True: the objects turn with the tangent of the curve.</summary>
        public bool Tangential { get; set; }

        /// <summary>The curve point at <paramref name="length"/> along the curve (clamped to the curve).</summary>
        public GeoPoint PointAtLength(double length) => MoveAlong.PointAt(MoveAlong.PositionAtLength(Clamp(length)));

        private GeoVector DirectionAtLength(double length) => MoveAlong.DirectionAt(MoveAlong.PositionAtLength(Clamp(length)));

        private double Clamp(double length) => length < 0.0 ? 0.0 : length > MoveAlong.Length ? MoveAlong.Length : length;

        /// <summary>The point of the curve at the null position (where the moved objects are attached).</summary>
        public GeoPoint ActuatingPoint => PointAtLength(NullPosition);

        /// <summary>The movement of this drive alone at its current position.</summary>
        public ModOp OwnMovement()
        {
            if (MoveAlong == null) return ModOp.Identity;
            GeoPoint from = PointAtLength(NullPosition), to = PointAtLength(Position);
            ModOp m = ModOp.Translate(to - from);
            if (Tangential)
            {
                GeoVector d0 = DirectionAtLength(NullPosition), d1 = DirectionAtLength(Position);
                if (!d0.IsNullVector() && !d1.IsNullVector()) m = ModOp.Rotate(to, d0, d1) * m;
            }
            return m;
        }
    }
}
