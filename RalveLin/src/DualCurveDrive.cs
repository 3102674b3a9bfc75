using System.Collections.Generic;
using RalveLin.Actions;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// A drive of an animation controlled by two curve drives: its objects hang between the actuating points of
    /// <see cref="FirstDrive"/> and <see cref="SecondDrive"/> (like a rod whose two ends run on two curves). They follow the
    /// first point and turn so that they keep pointing at the second one; with <see cref="Stretch"/> they are also
    /// stretched in that direction to keep reaching it.
    /// </summary>
    public class DualCurveDrive : IDrive
    {
        private readonly ListWithEvents<IGeoObject> movedObjects = new ListWithEvents<IGeoObject>();

        public DualCurveDrive(CurveDrive firstDrive, CurveDrive secondDrive)
        {
            FirstDrive = firstDrive;
            SecondDrive = secondDrive;
        }

        public string Name { get; set; }
        public IList<IGeoObject> MovedObjects => movedObjects;
        /// <summary>Not used: a dual-curve drive moves only through its two source drives.</summary>
        public IDrive DependsOn { get; set; }
        /// <summary>Not used: a dual-curve drive moves only through its two source drives.</summary>
        public double Position { get; set; }
        public CurveDrive FirstDrive { get; set; }
        public CurveDrive SecondDrive { get; set; }
        /// <summary>True: the objects are stretched so that they keep reaching the second point.</summary>
        public bool Stretch { get; set; }

        /// <summary>The movement given by the current places of the two actuating points.</summary>
        public ModOp OwnMovement()
        {
            if (FirstDrive?.MoveAlong == null || SecondDrive?.MoveAlong == null) return ModOp.Identity;
            GeoPoint a0 = FirstDrive.ActuatingPoint, b0 = SecondDrive.ActuatingPoint;
            GeoPoint a = DriveList.Movement(FirstDrive) * a0, b = DriveList.Movement(SecondDrive) * b0;
            ModOp m = ModOp.Translate(a - a0);
            GeoVector from = b0 - a0, to = b - a;
            if (from.Length <= Precision.eps || to.Length <= Precision.eps) return m;
            m = ModOp.Rotate(a, from, to) * m;
            if (Stretch)
            {
                // scaling by to/from along the direction of "to", fixed at a: I - (1 - k) u uT
                GeoVector u = to.Normalized;
                double k = to.Length / from.Length, f = 1.0 - k;
                ModOp s = new ModOp(1 - f * u.x * u.x, -f * u.x * u.y, -f * u.x * u.z, 0,
                                    -f * u.y * u.x, 1 - f * u.y * u.y, -f * u.y * u.z, 0,
                                    -f * u.z * u.x, -f * u.z * u.y, 1 - f * u.z * u.z, 0);
                GeoVector c = a - GeoPoint.Origin;
                m = ModOp.Translate(c) * s * ModOp.Translate(-c) * m;
            }
            return m;
        }
    }
}
