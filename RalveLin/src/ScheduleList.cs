using System.Collections.Generic;

namespace RalveLin
{
    /// <summary>The schedules of a model (<see cref="Model.AllSchedules"/>), found by name.</summary>
    public class ScheduleList : List<Schedule>
    {
        /// <summary>The schedule with this name, null if there is none.</summary>
        public Schedule Find(string name)
        {
            foreach (Schedule s in this) if (s.Name == name) return s;
            return null;
        }
    }
}
