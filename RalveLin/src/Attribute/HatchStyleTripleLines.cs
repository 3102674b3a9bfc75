/*
 * Generates a hatch of line groups. Each group holds lineCount parallel lines innerDistance apart,
 * and the groups repeat every period across the direction of lineAngle. GenerateContent can shrink
 * the shape by marginOffset, then rotates its extent into pattern axes and lays horizontal
 * scanlines there, centred on the extent. Each scanline is rotated back, clipped against the shape
 * and tagged with the stored line width and pattern. Both the properties and the property-page
 * entries from SubItems clamp values and raise change notifications, and the angle is written as
 * radians and read back from either a double or an Angle.
 */
using RalveLin.Advanced;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using RalveLin.UserInterface;
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace RalveLin.Attribute
{
    /// <summary>
    /// Hatch consisting of groups of parallel lines (e.g., triple lines with configurable spacing).
    /// </summary>
    [Serializable]
    public class HatchStyleTripleLines : HatchStyle, ISerializable
    {
        #region fields
        /// <summary>
        /// Distance from the start of one group to the next; GenerateContent enlarges it when the
        /// group's own lines would not fit.
        /// </summary>
        private double groupDistance;
        private double innerDistance;
        /// <summary>
        /// Lines per group; the LineCount setter allows 1..20, the property-page choice 1..6.
        /// </summary>
        private int lineCount;
        private Angle lineAngle;
        /// <summary>
        /// Inset applied with Shrink before hatching; zero skips the shrink entirely.
        /// </summary>
        private double marginOffset;
        /// <summary>
        /// When set, every second group's lines run in the opposite direction.
        /// </summary>
        private bool alternate;
        private LineWidth ? lineWidth;
        private LinePattern ? linePattern;
        /// <summary>
        /// Cached property-page entries, filled on the first access of SubItems and returned
        /// afterwards.
        /// </summary>
        private IPropertyEntry[] subItems;
        #endregion

        #region constructor
        public HatchStyleTripleLines()
        {
            this.resourceIdInternal = "HatchStyleNameTripleLines";
            groupDistance = 30.0;
            innerDistance = 3.0;
            lineCount = 3;
            lineAngle = Angle.A45; // Default diagonal 45°
            marginOffset = 0;
            alternate = false;
        }

        /// <summary>
        /// Same defaults as the constructor, plus the project's current line width and line
        /// pattern.
        /// </summary>
        internal override void Init(Project pr)
        {
            groupDistance = 30.0;
            innerDistance = 3.0;
            lineCount = 3;
            lineAngle = Angle.A45; // Default diagonal 45°
            marginOffset = 0;
            alternate = false;
            lineWidth = pr.LineWidthList.Current;
            linePattern = pr.LinePatternList.Current;
        }
        #endregion

        #region serialization
        /// <summary>
        /// Reads the keys written by GetObjectData; LineCount and the distances are taken as
        /// stored, without the setters' clamping.
        /// </summary>
        protected HatchStyleTripleLines(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            groupDistance = info.GetDouble("GroupDistance");
            innerDistance = info.GetDouble("InnerDistance");
            lineCount = info.GetInt32("LineCount");
            // Accepts either an Angle or a Double (radian)
            object valAngle = info.GetValue("LineAngle", typeof(object));
            if (valAngle is Angle)
            {
                Angle rawAngle = (Angle)valAngle;
                lineAngle = rawAngle;
            }
            else if (valAngle is double)
            {
                // A radian value is turned into an Angle through its cosine and sine;
                // GetObjectData writes this form.
                double rad = (double)valAngle;
                lineAngle = new Angle(Math.Cos(rad), Math.Sin(rad));
            }
            else
            {
                // Any other stored type falls back to 45°.
                lineAngle = Angle.A45;
            }
            marginOffset = info.GetDouble("MarginOffset");
            alternate = info.GetBoolean("Alternate");
            // Line width and pattern are read as plain serialized objects under the same keys
            // GetObjectData writes.
            lineWidth = (LineWidth?)info.GetValue("LineWidth", typeof(LineWidth));
            linePattern = (LinePattern?)info.GetValue("LinePattern", typeof(LinePattern));
        }
        #endregion

        /// <summary>
        /// Writes the base data first, then the fields; the angle goes out as a radian double,
        /// which the double branch handles on reading.
        /// </summary>
        void ISerializable.GetObjectData(SerializationInfo info, StreamingContext context)
        {
            this.GetObjectData(info, context);
            info.AddValue("GroupDistance", groupDistance);
            info.AddValue("InnerDistance", innerDistance);
            info.AddValue("LineCount", lineCount);
            info.AddValue("LineAngle", lineAngle.Radian);
            info.AddValue("MarginOffset", marginOffset);
            info.AddValue("Alternate", alternate);
            info.AddValue("LineWidth", lineWidth);
            info.AddValue("LinePattern", linePattern);
        }

        #region properties
        public double GroupDistance
        {
            get { return groupDistance; }
            set
            {
                double old = groupDistance;
                // Clamped to 0.001 so the group period can never be zero.
                groupDistance = Math.Max(0.001, value);
                FireDidChange("GroupDistance", old);
            }
        }

        public double InnerDistance
        {
            get { return innerDistance; }
            set
            {
                double old = innerDistance;
                innerDistance = Math.Max(0.001, value);
                FireDidChange("InnerDistance", old);
            }
        }

        public int LineCount
        {
            get { return lineCount; }
            set
            {
                int old = lineCount;
                // Number of lines is constrained to 1..20
                lineCount = Math.Max(1, Math.Min(20, value));
                FireDidChange("LineCount", old);
            }
        }

        public Angle LineAngle
        {
            get { return lineAngle; }
            set
            {
                Angle old = lineAngle;
                lineAngle = value;
                FireDidChange("LineAngle", old);
            }
        }

        public double MarginOffset
        {
            get { return marginOffset; }
            set
            {
                double old = marginOffset;
                // Any value is accepted here, including negative ones, and is handed to Shrink
                // unchanged.
                marginOffset = value;
                FireDidChange("MarginOffset", old);
            }
        }

        public bool Alternate
        {
            get { return alternate; }
            set
            {
                bool old = alternate;
                alternate = value;
                FireDidChange("Alternate", old);
            }
        }

        public LineWidth ? LineWidth
        {
            get { return lineWidth; }
            set
            {
                LineWidth ? old = lineWidth;
                lineWidth = value;
                FireDidChange("LineWidth", old);
            }
        }

        public LinePattern ? LinePattern
        {
            get { return linePattern; }
            set
            {
                LinePattern? old = linePattern;
                linePattern = value;
                FireDidChange("LinePattern", old);
            }
        }
        #endregion

        #region GenerateContent
        public override GeoObjectList GenerateContent(CompoundShape shape, Plane plane)
        {
            GeoObjectList wl = new GeoObjectList();
            if (shape == null) return wl;
            // The shape is approximated with the global precision (0.01 if unset) before Shrink,
            // and the shrunken shape replaces the input for every later step.
            if (marginOffset != 0)
            {
                shape.Approximate(false, Settings.GlobalSettings.GetDoubleValue("Approximate.Precision", 0.01));
                shape = shape.Shrink(marginOffset);
            }
            // Determine orientation from lineAngle directly
            double angleRad = lineAngle.Radian;
            var toPattern = ModOp2D.Rotate(new SweepAngle(-angleRad));
            BoundingRect extent = shape.GetExtent();
            extent.Modify(toPattern);
            // Build forward transform to convert pattern coordinates back to world coordinates
            var fromPattern = ModOp2D.Rotate(new SweepAngle(angleRad));
            // The period is kept just above the group's full line span so that consecutive groups
            // never overlap. Example: groupDistance 30, innerDistance 3 and lineCount 3 give
            // max(30, 9.001) = 30; groupDistance 5 with the same lines gives 9.001.
            double period = Math.Max(groupDistance, innerDistance * lineCount + 0.001);
            int loopCount = Math.Max(1, lineCount);
            double top = extent.Top, bottom = extent.Bottom;
            int jcount = 0;
            // Centered alignment: group centers evenly distributed across the extent
            double centerY = (bottom + top) / 2.0;
            // One group starts exactly at the centre, and yStart steps back whole periods to at or
            // below the bottom. Example: bottom 0, top 100 and period 30 give centre 50, k =
            // ceil(50/30) = 2 and yStart = -10, so groups start at -10, 20, 50, 80 and 110 (the
            // loop runs while x < 130).
            double k = Math.Ceiling((centerY - bottom) / period);
            double yStart = centerY - k * period;
            for (double x = yStart; x < top + period; x += period)
            {
                for (int j = 0; j < loopCount; ++j)
                {
                    // Line j sits j * innerDistance above its group's start, so one group spans
                    // (lineCount - 1) * innerDistance.
                    double y = x + j * innerDistance;
                    // 添加边界缓冲，确保填充充分覆盖到边界
                    if (y < bottom - period || y > top + period) continue;

                    // Ensure horizontal scanlines span the full restored width
                    var start = fromPattern * (new GeoPoint2D(extent.Left, y));
                    var end = fromPattern * (new GeoPoint2D(extent.Right, y));
                    var l = new Line2D(start, end);
                    // jcount counts groups, not lines, so with alternate set all lines of every
                    // odd group are reversed together.
                    if (alternate && (jcount & 1) != 0) l.Reverse();
                    // Clip yields parameter pairs along l, and each pair is trimmed out as one
                    // inside piece, so a scanline crossing a hole gives several pieces.
                    var d = shape.Clip(l, true);
                    for (int i = 0; i < d.Length; i += 2)
                    {
                        var nline = l.Trim(d[i], d[i + 1]);
                        if (nline != null) 
                        { 
                            var go = nline.MakeGeoObject(plane);
                            // Only curves implementing these interfaces receive the hatch's line
                            // width and pattern.
                            if (go is ILineWidth lineWidthObject)
                            {
                                lineWidthObject.LineWidth = lineWidth;
                            }
                            if (go is ILinePattern linePatternObject)
                            {
                                linePatternObject.LinePattern = linePattern;
                            }
                            wl.Add(go);
                        }
                    }
                }
                ++jcount;
            }
            return wl;
        }
        #endregion

        public override IShowProperty GetShowProperty()
        {
            return this;
        }

        /// <summary>
        /// Copies fields directly, bypassing the setters, so no change notification fires; the
        /// subItems cache is not copied, so the clone builds its own entries.
        /// </summary>
        public override HatchStyle Clone()
        {
            var hatch = new HatchStyleTripleLines();
            hatch.Name = this.Name;
            hatch.groupDistance = this.groupDistance;
            hatch.innerDistance = this.innerDistance;
            hatch.lineCount = this.lineCount;
            hatch.lineAngle = this.lineAngle; // Angle is immutable struct
            hatch.marginOffset = this.marginOffset;
            hatch.alternate = this.alternate;
            hatch.lineWidth = this.lineWidth;
            hatch.linePattern = this.linePattern;
            return hatch;
        }

        /// <summary>
        /// Replaces line width and pattern with the owner's entries of the same name. Unmatched
        /// ones are added to the owner's lists only when AddMissingToList is true. Without a parent
        /// or owner nothing changes.
        /// </summary>
        internal override void Update(bool AddMissingToList)
        {
            if (this.Parent == null) return;
            if (this.Parent.Owner == null) return;
            if (this.lineWidth != null)
            {
                LineWidthList lineWidthList = this.Parent.Owner.LineWidthList;
                LineWidth? other = lineWidthList.Find(this.lineWidth.Name);
                if (other != null)
                {
                    this.lineWidth = other;
                }
                else if (AddMissingToList)
                {
                    lineWidthList.Add(this.lineWidth);
                }
            }
            if (this.linePattern != null)
            {
                LinePatternList linePatternList = this.Parent.Owner.LinePatternList;
                LinePattern? other = linePatternList.Find(this.linePattern.Name);
                if (other != null)
                {
                    this.linePattern = other;
                }
                else if (AddMissingToList)
                {
                    linePatternList.Add(this.linePattern);
                }
            }
        }

    public override IPropertyEntry[]? SubItems
        {
            get
            {
                // Built once, then returned from the cache on every later access.
                if (subItems != null) return subItems;
                List<IPropertyEntry> propertyEntries = new List<IPropertyEntry>();
                IFrame frame = this.Frame;
                // Angle property
                AngleProperty angleProp = new AngleProperty(frame, "HatchStyleTripleLines.Angle");
                angleProp.OnGetValue = () => this.lineAngle;
                // Writes the field directly and fires the change, matching the LineAngle setter.
                angleProp.OnSetValue = (value) =>
                {
                    Angle old = this.lineAngle;
                    this.lineAngle = value;
                    this.FireDidChange("LineAngle", old);
                };
                angleProp.ShowMouseButton = false;
                angleProp.AngleChanged();
                propertyEntries.Add(angleProp);

                // Group distance
                LengthProperty groupProp = new LengthProperty(frame, "HatchStyleTripleLines.GroupDistance");
                groupProp.OnGetValue = () => this.groupDistance;
                groupProp.OnSetValue = (value) =>
                {
                    double old = this.groupDistance;
                    // Same 0.001 floor as the GroupDistance setter, so a zero or negative entry
                    // cannot make the period zero.
                    this.groupDistance = Math.Max(0.001, value);
                    this.FireDidChange("GroupDistance", old);
                };
                propertyEntries.Add(groupProp);

                // Inner distance via LengthProperty
                LengthProperty innerProp = new LengthProperty(frame, "HatchStyleTripleLines.InnerDistance");
                innerProp.OnGetValue = () => this.innerDistance;
                innerProp.OnSetValue = (value) =>
                {
                    double old = this.innerDistance;
                    this.innerDistance = Math.Max(0.001, value);
                    this.FireDidChange("InnerDistance", old);
                };
                propertyEntries.Add(innerProp);

                // Margin via LengthProperty
                LengthProperty marginProp = new LengthProperty(frame, "HatchStyleTripleLines.Margin");
                marginProp.OnGetValue = () => this.marginOffset;
                // Unclamped, like the MarginOffset setter.
                marginProp.OnSetValue = (value) =>
                {
                    double old = this.marginOffset;
                    this.marginOffset = value;
                    this.FireDidChange("MarginOffset", old);
                };
                propertyEntries.Add(marginProp);
                // Lines per group via multiple choice (1..6)
                string[] countItems = new string[] { "1", "2", "3", "4", "5", "6" };
                // The initial choice is clamped to the 1..6 range of the list, so a stored count
                // above 6 is shown as 6.
                int initialCount = Math.Max(1, Math.Min(6, this.lineCount));
                MultipleChoiceProperty countProp = new MultipleChoiceProperty("HatchStyleTripleLines.LineCount", countItems, initialCount.ToString());
                countProp.ValueChangedEvent += (object sender, object newValue) =>
                {
                    int old = this.lineCount;
                    string? s = newValue as string;
                    // An unparsable choice keeps the old count, and the change fires only if the
                    // count actually changed.
                    if (int.TryParse(s, out int v))
                    {
                        // Constrain to reasonable range
                        this.lineCount = Math.Max(1, Math.Min(6, v));
                    }
                    if (old != this.lineCount)
                    {
                        this.FireDidChange("LineCount", old);
                    }
                };
                propertyEntries.Add(countProp);
                // Alternate via multiple choice (Yes/No)
                string[] yesNoItems = new string[] { "No", "Yes" };
                string alternateText = this.alternate ? "Yes" : "No";
                MultipleChoiceProperty alternateProp = new MultipleChoiceProperty("HatchStyleTripleLines.Alternate", yesNoItems, alternateText);
                alternateProp.ValueChangedEvent += (object sender, object newValue) =>
                {
                    bool old = this.alternate;
                    string? s = newValue as string;
                    // Only "Yes", ignoring case, turns alternation on; any other value, including
                    // null, turns it off.
                    this.alternate = string.Equals(s, "Yes", StringComparison.OrdinalIgnoreCase);
                    if (old != this.alternate)
                    {
                        this.FireDidChange("Alternate", old);
                    }
                };
                propertyEntries.Add(alternateProp);

                subItems = propertyEntries.ToArray();
                return subItems;
            }
        }
        
    }
}
