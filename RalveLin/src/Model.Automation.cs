using System;
using RalveLin.Attribute;
using RalveLin.GeoObject;

namespace RalveLin
{
    /// <summary>
    /// The animation configuration of a model (its drives and schedules) and the attribute use check.
    /// </summary>
    public partial class Model
    {
        [NonSerialized]
        private DriveList allDrives;
        [NonSerialized]
        private ScheduleList allSchedules;

        /// <summary>The drives of the animation of this model.</summary>
        public DriveList AllDrives => allDrives ?? (allDrives = new DriveList());

        /// <summary>The schedules of the animation of this model.</summary>
        public ScheduleList AllSchedules => allSchedules ?? (allSchedules = new ScheduleList());

        /// <summary>True if an object of the model (or a part of it) refers to <paramref name="attribute"/>.</summary>
        public bool IsAttributeUsed(INamedAttribute attribute)
        {
            foreach (IGeoObject go in this)
            {
                if (go.IsAttributeUsed(attribute)) return true;
            }
            return false;
        }
    }
}
