using System.Collections.Generic;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// The drives of a model (<see cref="Model.AllDrives"/>). Keeps the drives in the order in which their movements
    /// are applied (every drive after the drives it depends on); <see cref="InvalidateCache"/> drops that order after a
    /// change of the drives or their dependencies.
    /// </summary>
    public class DriveList : List<IDrive>
    {
        private IDrive[] ordered;

        /// <summary>Forgets the dependency order; it is computed again when it is needed.</summary>
        public void InvalidateCache()
        {
            ordered = null;
        }

        /// <summary>The drives, every one after the drives it depends on (drives in a cycle keep their place).</summary>
        public IDrive[] InDependencyOrder()
        {
            if (ordered != null && ordered.Length == Count) return ordered;
            List<IDrive> result = new List<IDrive>();
            HashSet<IDrive> done = new HashSet<IDrive>(), visiting = new HashSet<IDrive>();
            void Visit(IDrive d)
            {
                if (d == null || done.Contains(d) || !visiting.Add(d)) return;
                Visit(d.DependsOn);
                if (d is DualCurveDrive dual) { Visit(dual.FirstDrive); Visit(dual.SecondDrive); }
                visiting.Remove(d);
                if (done.Add(d) && Contains(d)) result.Add(d);
            }
            foreach (IDrive d in this) Visit(d);
            return ordered = result.ToArray();
        }

        /// <summary>
        /// The whole movement of the objects of <paramref name="drive"/> at the current positions: the movement of the
        /// drive itself, carried by the movement of the drive it depends on.
        /// </summary>
        public static ModOp Movement(IDrive drive)
        {
            return Movement(drive, new HashSet<IDrive>());
        }

        private static ModOp Movement(IDrive drive, HashSet<IDrive> visited)
        {
            if (drive == null || !visited.Add(drive)) return ModOp.Identity;
            ModOp own;
            switch (drive)
            {
                case AxisDrive a: own = a.OwnMovement(); break;
                case CurveDrive c: own = c.OwnMovement(); break;
                case DualCurveDrive d: return d.OwnMovement();
                default: own = ModOp.Identity; break;
            }
            return Movement(drive.DependsOn, visited) * own;
        }
    }
}
