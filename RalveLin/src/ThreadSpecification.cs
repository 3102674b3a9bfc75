/*
 * Describes a metric screw thread cut in a hole, with its diameters, depth placement and display
 * flags, and checks it against a HoleDefinition. StartDepth and EndDepth place the thread along
 * the hole axis and skip past a counterbore or countersink entry when the depth settings measure
 * from the bore start. ThreadDepthSettings.Apply rewrites thread depth, runout, bottom allowance
 * and hole depth from factors of nominal size and pitch. MetricThreadCatalog loads standard sizes
 * once from an embedded comma-separated resource, and each row can create a new
 * ThreadSpecification.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Collections.Generic;

namespace RalveLin
{
    public sealed class ThreadSpecification
    {
        /// <summary>
        /// These defaults keep major &gt; pitch &gt; minor diameter, so a fresh instance passes the
        /// diameter ordering in Validate.
        /// </summary>
        public double Nominal { get; set; } = 6.0;
        public double Pitch { get; set; } = 1.0;
        public double MajorDiameter { get; set; } = 6.0;
        public double PitchDiameter { get; set; } = 5.350;
        public double MinorDiameter { get; set; } = 4.917;
        public double Offset { get; set; }
        public bool FullDepth { get; set; } = true;
        public double Depth { get; set; } = 10.0;
        public bool LeftHand { get; set; }
        public double RunoutLength { get; set; }
        public bool ShowRunout { get; set; }
        public string ToleranceClass { get; set; } = "";
        public ThreadDepthSettings DepthSettings { get; set; }
        public bool ShowModel { get; set; } = true;
        public bool ShowDrawing { get; set; } = true;
        public double StartDepth(HoleDefinition hole)
        {
            // Without settings, or when measuring from the bore start is off, the start is just
            // Offset.
            if (DepthSettings == null || !DepthSettings.MeasureFromBoreStart) return Offset;
            // Entry 1 uses EntryDepth. Entry 2 is a cone: EntryAngle is the included angle in
            // degrees, and dividing by 360 gives the half-angle in radians. For example,
            // EntryDiameter 10, Diameter 5 and angle 90 give 5/(2·tan 45°) = 2.5. Taking the max
            // keeps the thread from starting inside the entry.
            double entry = hole.Entry == 1 ? hole.EntryDepth :
                hole.Entry == 2 ? (hole.EntryDiameter - hole.Diameter) / (2 * Math.Tan(hole.EntryAngle * Math.PI / 360)) : 0.0;
            return Math.Max(Offset, entry);
        }

        /// <summary>
        /// Depth is measured from the thread start, not from the hole top.
        /// </summary>
        public double EndDepth(HoleDefinition hole) { return StartDepth(hole) + Depth; }

        public void Validate(HoleDefinition hole)
        {
            var values = new[] { Nominal, Pitch, MajorDiameter, PitchDiameter, MinorDiameter, Depth };
            // Throws ArgumentException at the first failing group. The main sizes must be positive
            // and finite, while Offset may be zero. The three diameters must be strictly ordered,
            // and the hole diameter must be below the major diameter.
            if (values.Any(v => double.IsNaN(v) || double.IsInfinity(v) || v <= 0) ||
                double.IsNaN(Offset) || double.IsInfinity(Offset) || Offset < 0 ||
                MajorDiameter <= PitchDiameter || PitchDiameter <= MinorDiameter ||
                Pitch < 1e-5 || hole.Diameter >= MajorDiameter)
                throw new ArgumentException("ねじ寸法を確認してください。下穴径はねじの外径より小さくしてください。");
            if (double.IsNaN(RunoutLength) || double.IsInfinity(RunoutLength) || RunoutLength < 0)
                throw new ArgumentException("不完全ねじ部の長さは0以上にしてください。");
            DepthSettings?.Validate();
            // Only blind holes are limited. The start must lie inside the cylinder depth, and a
            // partial-depth thread end, plus runout when shown, may exceed it by at most 1e-7.
            if (!hole.Through && (StartDepth(hole) >= hole.Depth || (!FullDepth && EndDepth(hole) > hole.Depth + 1e-7)))
                throw new ArgumentException("ねじの開始位置と深さは、穴の円筒部の深さ以内にしてください。");
            if (!hole.Through && !FullDepth && ShowRunout && EndDepth(hole) + RunoutLength > hole.Depth + 1e-7)
                throw new ArgumentException("ねじ深さと不完全ねじ部が下穴の円筒部を超えています。下穴深さを増やすか、不完全ねじ部を短くしてください。");
            // Recomputes the same entry depth as StartDepth, so the thread end must lie deeper
            // than the counterbore or countersink.
            double entryEnd = hole.Entry == 1 ? hole.EntryDepth :
                hole.Entry == 2 ? (hole.EntryDiameter - hole.Diameter) / (2 * Math.Tan(hole.EntryAngle * Math.PI / 360)) : 0.0;
            if (!FullDepth && EndDepth(hole) <= entryEnd)
                throw new ArgumentException("ねじの終端は、座ぐり・皿もみより奥に設定してください。");
        }

        /// <summary>
        /// Example: Nominal 8, Pitch 1.25, LeftHand and ToleranceClass " 6H " give "M8×1.25 LH 6H".
        /// The invariant culture keeps a dot decimal, and "0.###" drops trailing zeros.
        /// </summary>
        public string Designation =>
            "M" + Nominal.ToString("0.###", CultureInfo.InvariantCulture) + "×" + Pitch.ToString("0.###", CultureInfo.InvariantCulture) + (LeftHand ? " LH" : "") + (string.IsNullOrWhiteSpace(ToleranceClass) ? "" : " " + ToleranceClass.Trim());
    }

    public sealed class ThreadDepthSettings
    {
        public double DepthFactor { get; set; } = 2.0;
        public bool MeasureFromBoreStart { get; set; } = true;
        public bool AutoThreadDepth { get; set; } = true;
        public bool AutoRunout { get; set; } = true;
        public bool AutoAllowance { get; set; } = true;
        public bool AutoHoleDepth { get; set; } = true;
        public double RunoutPitchFactor { get; set; } = 2.5;
        public double AllowancePitchFactor { get; set; } = 1.0;
        public double BottomAllowance { get; set; }
        public double ToolTipLength { get; set; }

        public void Validate()
        {
            // DepthFactor must be exactly 1.0, 1.5 or 2.0. The other factors and lengths must be
            // finite and not negative.
            if ((DepthFactor != 1.0 && DepthFactor != 1.5 && DepthFactor != 2.0) ||
                new[] { RunoutPitchFactor, AllowancePitchFactor, BottomAllowance, ToolTipLength }.Any(v => double.IsNaN(v) || double.IsInfinity(v) || v < 0))
                throw new ArgumentException("ねじ深さの倍率、底の余裕、工具先端の追加長さを確認してください。");
        }

        public void Apply(HoleDefinition hole)
        {
            Validate();
            var thread = hole.Thread;
            if (thread == null) return;
            // Thread depth and runout are updated before the hole depth, which reads them through
            // EndDepth and RunoutLength.
            if (AutoThreadDepth && !thread.FullDepth) thread.Depth = Math.Round(thread.Nominal * DepthFactor, 3);
            if (AutoRunout) thread.RunoutLength = Math.Round(thread.Pitch * RunoutPitchFactor, 3);
            // BottomAllowance is stored on these settings, not on the thread.
            if (AutoAllowance) BottomAllowance = Math.Round(thread.Pitch * AllowancePitchFactor, 3);
            if (AutoHoleDepth && !hole.Through && !thread.FullDepth)
                hole.Depth = Math.Ceiling((thread.EndDepth(hole) + thread.RunoutLength + BottomAllowance + ToolTipLength) * 1000 - 1e-8) / 1000;
        }
    }

    public sealed class MetricThreadSize
    {
        public double Nominal { get; }
        public double Pitch { get; }
        public double MajorDiameter { get; }
        public double PitchDiameter { get; }
        public double MinorDiameter { get; }
        /// <summary>
        /// Values follow the resource row order: nominal, pitch, major, pitch diameter, minor. They
        /// are not checked here; Load checks them.
        /// </summary>
        internal MetricThreadSize(double[] values)
        {
            Nominal = values[0]; Pitch = values[1]; MajorDiameter = values[2]; PitchDiameter = values[3]; MinorDiameter = values[4];
        }
        /// <summary>
        /// Each call returns a new instance; depth, offset and flags keep the ThreadSpecification
        /// defaults.
        /// </summary>
        public ThreadSpecification Create() => new ThreadSpecification
        {
            Nominal = Nominal,
            Pitch = Pitch,
            MajorDiameter = MajorDiameter,
            PitchDiameter = PitchDiameter,
            MinorDiameter = MinorDiameter
        };
        /// <summary>
        /// Returns only the pitch, for example "1.25".
        /// </summary>
        public override string ToString() => Pitch.ToString("0.###", CultureInfo.InvariantCulture);
    }

    public static class MetricThreadCatalog
    {
        /// <summary>
        /// Number parse failures propagate as FormatException. Wrong field counts, non-positive or
        /// non-finite values, unordered diameters and repeated nominal/pitch pairs throw
        /// InvalidDataException. The duplicate check scans all earlier rows.
        /// </summary>
        private static IReadOnlyList<MetricThreadSize> Load()
        {
            using var stream = typeof(MetricThreadCatalog).Assembly.GetManifestResourceStream("RalveLin.ANASIZE.dat")
                ?? throw new System.IO.InvalidDataException("ねじ寸法表が見つかりません。");
            using var reader = new System.IO.StreamReader(stream);
            var rows = new List<MetricThreadSize>();
            string line;
            while ((line = reader.ReadLine()) != null)
            {
                if (string.IsNullOrWhiteSpace(line)) continue;
                var values = line.Split(',').Select(v => double.Parse(v.Trim(), CultureInfo.InvariantCulture)).ToArray();
                if (values.Length != 5 || values.Any(v => double.IsNaN(v) || double.IsInfinity(v) || v <= 0) ||
                    values[2] <= values[3] || values[3] <= values[4] ||
                    rows.Any(r => r.Nominal == values[0] && r.Pitch == values[1]))
                    throw new System.IO.InvalidDataException("ねじ寸法表の値が不正です。");
                rows.Add(new MetricThreadSize(values));
            }
            return rows.AsReadOnly();
        }

        /// <summary>
        /// Loaded by the static initializer on first use of the class; a load failure then surfaces
        /// as a TypeInitializationException.
        /// </summary>
        public static IReadOnlyList<MetricThreadSize> All { get; } = Load();
    }
}
