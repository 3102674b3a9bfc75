using System;
using System.Collections.Generic;
using System.Linq;

namespace RalveLin
{
    /// <summary>
    /// A timetable of an animation: for some drives of the model the positions they reach at given times. Between two
    /// key times a drive moves evenly; before its first key it stands at the first position, after its last key at
    /// the last one.
    /// </summary>
    public class Schedule
    {
        /// <summary>The keys of one drive, sorted by time.</summary>
        public class Track
        {
            internal Track(IDrive drive) { Drive = drive; }
            public IDrive Drive { get; }
            /// <summary>(time, position) pairs sorted by time.</summary>
            public List<KeyValuePair<double, double>> Keys { get; } = new List<KeyValuePair<double, double>>();

            /// <summary>The position of the drive at <paramref name="time"/>.</summary>
            public double PositionAt(double time)
            {
                if (Keys.Count == 0) return Drive.Position;
                if (time <= Keys[0].Key) return Keys[0].Value;
                for (int i = 1; i < Keys.Count; i++)
                {
                    if (time <= Keys[i].Key)
                    {
                        double t0 = Keys[i - 1].Key, t1 = Keys[i].Key;
                        return Keys[i - 1].Value + (Keys[i].Value - Keys[i - 1].Value) * (time - t0) / (t1 - t0);
                    }
                }
                return Keys[Keys.Count - 1].Value;
            }
        }

        /// <summary>A part of a track: a key (start equal to end) or the motion between two keys.</summary>
        public class Segment
        {
            public IDrive Drive { get; internal set; }
            public double StartTime { get; internal set; }
            public double EndTime { get; internal set; }
            /// <summary>True for a key, false for the motion between two keys.</summary>
            public bool IsKeyFrame { get; internal set; }
            /// <summary>The position at <see cref="StartTime"/>.</summary>
            public double StartPosition { get; internal set; }
            public double EndPosition { get; internal set; }
        }

        private readonly DriveList drives;
        private readonly List<Track> tracks = new List<Track>();

        public Schedule(DriveList drives)
        {
            this.drives = drives;
        }

        public string Name { get; set; }

        /// <summary>The time of the last key of all tracks (0 for an empty schedule).</summary>
        public double EndTime => tracks.SelectMany(t => t.Keys).Select(k => k.Key).DefaultIfEmpty(0.0).Max();

        public IEnumerable<Track> Tracks() => tracks;

        private Track TrackOf(IDrive drive)
        {
            if (drive == null) throw new ArgumentNullException(nameof(drive));
            Track track = tracks.FirstOrDefault(t => ReferenceEquals(t.Drive, drive));
            if (track == null) tracks.Add(track = new Track(drive));
            return track;
        }

        /// <summary>The drive reaches <paramref name="position"/> at <paramref name="time"/> (replaces a key at the same time).</summary>
        public void AddPosition(IDrive drive, double time, double position)
        {
            Track track = TrackOf(drive);
            track.Keys.RemoveAll(k => k.Key == time);
            track.Keys.Add(new KeyValuePair<double, double>(time, position));
            track.Keys.Sort((a, b) => a.Key.CompareTo(b.Key));
        }

        /// <summary>The curve drive reaches the end of its curve at <paramref name="time"/>.</summary>
        public void AddPositionToCurveEnd(CurveDrive drive, double time)
        {
            AddPosition(drive, time, drive.MoveAlong.Length);
        }

        /// <summary>The keys and motions of all tracks, track by track in time order.</summary>
        public IEnumerable<Segment> GetPositions()
        {
            foreach (Track track in tracks)
            {
                for (int i = 0; i < track.Keys.Count; i++)
                {
                    if (i > 0) yield return new Segment { Drive = track.Drive, StartTime = track.Keys[i - 1].Key, EndTime = track.Keys[i].Key, StartPosition = track.Keys[i - 1].Value, EndPosition = track.Keys[i].Value, IsKeyFrame = false };
                    yield return new Segment { Drive = track.Drive, StartTime = track.Keys[i].Key, EndTime = track.Keys[i].Key, StartPosition = track.Keys[i].Value, EndPosition = track.Keys[i].Value, IsKeyFrame = true };
                }
            }
        }

        /// <summary>Sets the positions of the scheduled drives for <paramref name="time"/> (in the dependency order of the drives).</summary>
        public void SetTime(double time)
        {
            IEnumerable<IDrive> order = drives != null ? drives.InDependencyOrder() : tracks.Select(t => t.Drive);
            foreach (IDrive drive in order)
            {
                Track track = tracks.FirstOrDefault(t => ReferenceEquals(t.Drive, drive));
                if (track != null) drive.Position = track.PositionAt(time);
            }
        }
    }
}
