using System.Collections.Generic;
using RalveLin.Actions;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// A rotation drive of an animation: turns its objects about the axis through <see cref="Location"/> in
    /// <see cref="Direction"/>; <see cref="Position"/> is the angle (radians) turned from the starting place.
    /// </summary>
    public class AxisDrive : IDrive
    {
        private readonly ListWithEvents<IGeoObject> movedObjects = new ListWithEvents<IGeoObject>();

        public AxisDrive(GeoPoint location, GeoVector direction, double position)
        {
            Location = location;
            Direction = direction;
            Position = position;
        }

        public string Name { get; set; }
        public IList<IGeoObject> MovedObjects => movedObjects;
        public IDrive DependsOn { get; set; }
        public double Position { get; set; }
        /// <summary>A point of the axis (where the position 0 lies).</summary>
        public GeoPoint Location { get; set; }
        /// <summary>The direction of the axis (its length does not matter).</summary>
        public GeoVector Direction { get; set; }

        /// <summary>The movement of this drive alone at its current position: a rotation about the axis.</summary>
        public ModOp OwnMovement()
        {
            if (Direction.IsNullVector()) return ModOp.Identity;
            return ModOp.Rotate(Location, Direction, new SweepAngle(Position));
        }
    }
}
