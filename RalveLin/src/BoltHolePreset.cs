using System;
using System.Collections.Generic;
using System.Globalization;

namespace RalveLin
{
    /// <summary>
    /// A bolt clearance hole for a metric bolt size: the clearance hole diameter (JIS B 1001, 2nd grade) and the
    /// counterbore for a hexagon socket head cap screw (diameter and depth), all in mm.
    /// </summary>
    public sealed class BoltHolePreset
    {
        public BoltHolePreset(string size, double diameter, double counterboreDiameter, double counterboreDepth)
        {
            Size = size;
            Diameter = diameter;
            CounterboreDiameter = counterboreDiameter;
            CounterboreDepth = counterboreDepth;
        }

        /// <summary>The bolt size, e.g. "M6".</summary>
        public string Size { get; }
        public double Diameter { get; }
        public double CounterboreDiameter { get; }
        public double CounterboreDepth { get; }

        /// <summary>The text of the preset in a list, e.g. "M6 (φ6.6 / φ11 × 6.5)".</summary>
        public string DisplayLabel => string.Format(CultureInfo.InvariantCulture, "{0} (φ{1} / φ{2} × {3})", Size, Diameter, CounterboreDiameter, CounterboreDepth);

        public override string ToString() => DisplayLabel;

        /// <summary>
        /// The bolt sizes M3 to M20.
        /// </summary>
        public static IReadOnlyList<BoltHolePreset> All { get; } = new[]
        {
            new BoltHolePreset("M3", 3.4, 6.5, 3.3),
            new BoltHolePreset("M4", 4.5, 8.0, 4.4),
            new BoltHolePreset("M5", 5.5, 9.5, 5.4),
            new BoltHolePreset("M6", 6.6, 11.0, 6.5),
            new BoltHolePreset("M8", 9.0, 14.0, 8.6),
            new BoltHolePreset("M10", 11.0, 17.5, 10.8),
            new BoltHolePreset("M12", 14.0, 20.0, 13.0),
            new BoltHolePreset("M16", 18.0, 26.0, 17.5),
            new BoltHolePreset("M20", 22.0, 32.0, 21.5),
        };

        /// <summary>
        /// True when the hole has this preset's clearance diameter and, if it has a counterbore or spot face
        /// (entry 1 or 3), this preset's counterbore diameter and depth.
        /// </summary>
        public bool Matches(HoleDefinition hole)
        {
            if (hole == null || Math.Abs(hole.Diameter - Diameter) > 1e-6) return false;
            if (hole.Entry != 1 && hole.Entry != 3) return true;
            return Math.Abs(hole.EntryDiameter - CounterboreDiameter) <= 1e-6 && Math.Abs(hole.EntryDepth - CounterboreDepth) <= 1e-6;
        }
    }
}
