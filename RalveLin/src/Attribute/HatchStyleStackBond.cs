/*
 * Generates a stack-bond masonry hatch: a rectangular grid of blocks separated by joints, rotated
 * by a pattern angle and clipped to a compound shape. GenerateContent rotates the shape's extent
 * into pattern axes and walks every grid cell that could touch it. It hands each block edge to
 * AddPatternLine, which rotates the edge back, clips it against the shape and tags the pieces with
 * the stored line width and pattern. The property setters clamp sizes and raise change
 * notifications, and the property-page entries built in SubItems route edits through those setters
 * and stay cached until Removed clears them. The keys written in GetObjectData must match those
 * read by the protected constructor.
 */
using RalveLin.Advanced;
using RalveLin.Curve2D;
using RalveLin.GeoObject;
using RalveLin.Shapes;
using RalveLin.UserInterface;
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

#nullable enable
namespace RalveLin.Attribute
{
    /// <summary>
    /// Masonry hatch (stack bond) with block width / height and joint spacing.
    /// </summary>
    [Serializable]
    public class HatchStyleStackBond : HatchStyle, ISerializable
    {
        #region fields
        /// <summary>
        /// Block size in pattern units along the rotated x axis; the setter keeps it at least 0.001
        /// so the horizontal pitch stays positive.
        /// </summary>
        private double blockWidth;
        private double blockHeight;
        /// <summary>
        /// Joint widths between neighbouring blocks; zero is allowed, and then only one edge is
        /// drawn where two blocks meet (see GenerateContent).
        /// </summary>
        private double horizontalSpacing;
        private double verticalSpacing;
        private Angle patternAngle;
        /// <summary>
        /// Applied to every generated curve that supports it; stays null after the parameterless
        /// constructor until Init or a setter assigns one.
        /// </summary>
        private LineWidth? lineWidth;
        private LinePattern? linePattern;
        /// <summary>
        /// Cached property-page entries built by SubItems; reset to null in Removed so the next
        /// page builds fresh entries.
        /// </summary>
        private IPropertyEntry[]? subItems;
        #endregion

        #region constructor / init
        /// <summary>
        /// Sets the default 20 x 10 block with 2-unit joints at angle zero but leaves line width
        /// and pattern null; Init supplies those from a project.
        /// </summary>
        public HatchStyleStackBond()
        {
            resourceIdInternal = "HatchStyleNameStackBond";
            blockWidth = 20.0;
            blockHeight = 10.0;
            horizontalSpacing = 2.0;
            verticalSpacing = 2.0;
            patternAngle = Angle.A0;
        }

        /// <summary>
        /// Resets the geometry to the same defaults as the constructor and also takes the project's
        /// current line width and line pattern, so a hatch set up through Init draws with the
        /// project's active settings.
        /// </summary>
        internal override void Init(Project project)
        {
            blockWidth = 20.0;
            blockHeight = 10.0;
            horizontalSpacing = 2.0;
            verticalSpacing = 2.0;
            patternAngle = Angle.A0;
            lineWidth = project.LineWidthList.Current;
            linePattern = project.LinePatternList.Current;
        }
        #endregion

        #region serialization
        /// <summary>
        /// Restores the fields from the keys written in GetObjectData; renaming a key on one side
        /// alone breaks loading of stored hatches. The values are taken as stored, without the
        /// clamping the setters apply.
        /// </summary>
        protected HatchStyleStackBond(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
            blockWidth = info.GetDouble("BlockWidth");
            blockHeight = info.GetDouble("BlockHeight");
            horizontalSpacing = info.GetDouble("HorizontalSpacing");
            verticalSpacing = info.GetDouble("VerticalSpacing");
            patternAngle = (Angle)info.GetValue("PatternAngle", typeof(Angle))!;
            lineWidth = LineWidth.Read("LineWidth", info, context);
            linePattern = LinePattern.Read("LinePattern", info, context);
        }
        #endregion

        #region properties
        public double BlockWidth
        {
            get { return blockWidth; }
            set
            {
                double old = blockWidth;
                // Clamped to 0.001 so a zero or negative entry cannot collapse the pitch; the
                // previous value is passed to FireDidChange along with the property name.
                blockWidth = Math.Max(0.001, value);
                FireDidChange("BlockWidth", old);
            }
        }

        public double BlockHeight
        {
            get { return blockHeight; }
            set
            {
                double old = blockHeight;
                blockHeight = Math.Max(0.001, value);
                FireDidChange("BlockHeight", old);
            }
        }

        public double HorizontalSpacing
        {
            get { return horizontalSpacing; }
            set
            {
                double old = horizontalSpacing;
                // Negative joints become zero; zero joints make adjacent blocks share an edge.
                horizontalSpacing = Math.Max(0.0, value);
                FireDidChange("HorizontalSpacing", old);
            }
        }

        public double VerticalSpacing
        {
            get { return verticalSpacing; }
            set
            {
                double old = verticalSpacing;
                verticalSpacing = Math.Max(0.0, value);
                FireDidChange("VerticalSpacing", old);
            }
        }

        public Angle PatternAngle
        {
            get { return patternAngle; }
            set
            {
                Angle old = patternAngle;
                patternAngle = value;
                FireDidChange("PatternAngle", old);
            }
        }

        public LineWidth? LineWidth
        {
            get { return lineWidth; }
            set
            {
                LineWidth? old = lineWidth;
                lineWidth = value;
                FireDidChange("LineWidth", old);
            }
        }

        public LinePattern? LinePattern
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
            var result = new GeoObjectList();
            // Guards against a missing shape and against block sizes that reach this point
            // unclamped, for example from deserialized data.
            if (shape == null || blockWidth <= Precision.eps || blockHeight <= Precision.eps)
            {
                return result;
            }

            double horizontalPitch = blockWidth + horizontalSpacing;
            double verticalPitch = blockHeight + verticalSpacing;
            if (horizontalPitch <= Precision.eps || verticalPitch <= Precision.eps)
            {
                return result;
            }

            // toPattern maps world coordinates into the pattern's axis-aligned frame and
            // fromPattern maps back, so the grid is laid out unrotated and each edge is rotated
            // only when emitted.
            double angleRad = patternAngle.Radian;
            var toPattern = ModOp2D.Rotate(new SweepAngle(-angleRad));
            var fromPattern = ModOp2D.Rotate(new SweepAngle(angleRad));

            BoundingRect extent = shape.GetExtent();
            if (extent.IsEmpty())
            {
                return result;
            }
            // The extent is rotated into pattern axes so the grid index range below covers the
            // whole shape at any angle.
            extent.Modify(toPattern);

            // Index ranges are widened by one cell on each side so blocks straddling the extent
            // border are still produced. Example: pitch 22 (20 + 2) and extent Left 45 give
            // Floor(45/22) - 1 = 1; Right 100 gives Ceiling(100/22) + 1 = 6.
            int minColumn = (int)Math.Floor(extent.Left / horizontalPitch) - 1;
            int maxColumn = (int)Math.Ceiling(extent.Right / horizontalPitch) + 1;
            int minRow = (int)Math.Floor(extent.Bottom / verticalPitch) - 1;
            int maxRow = (int)Math.Ceiling(extent.Top / verticalPitch) + 1;

            // With zero spacing a block's top edge coincides with the next row's bottom edge (row
            // r top = r*pitch + height = (r+1)*pitch), and its right edge coincides with the next
            // column's left edge. These flags suppress the duplicate line in each case.
            bool hasVerticalJoint = horizontalSpacing > Precision.eps;
            bool hasHorizontalJoint = verticalSpacing > Precision.eps;

            for (int row = minRow; row <= maxRow; row++)
            {
                double patternYBottom = row * verticalPitch;
                double patternYTop = patternYBottom + blockHeight;
                // Row shift from GetRowOffset; the zero returned here keeps all rows aligned,
                // which is what makes this a stack bond.
                double offsetX = GetRowOffset(row, horizontalPitch);

                for (int column = minColumn; column <= maxColumn; column++)
                {
                    // Example: column 3, pitch 22 and offset 0 give left 66 and right 86.
                    double patternXLeft = column * horizontalPitch + offsetX;
                    double patternXRight = patternXLeft + blockWidth;

                    // Bottom edge (rising course start).
                    AddPatternLine(
                        result,
                        shape,
                        plane,
                        fromPattern,
                        new GeoPoint2D(patternXLeft, patternYBottom),
                        new GeoPoint2D(patternXRight, patternYBottom));

                    // Left edge of the block.
                    AddPatternLine(
                        result,
                        shape,
                        plane,
                        fromPattern,
                        new GeoPoint2D(patternXLeft, patternYBottom),
                        new GeoPoint2D(patternXLeft, patternYTop));

                    // The top edge is drawn only when a horizontal joint separates it from the
                    // next row's bottom edge.
                    if (hasHorizontalJoint)
                    {
                        AddPatternLine(
                            result,
                            shape,
                            plane,
                            fromPattern,
                            new GeoPoint2D(patternXLeft, patternYTop),
                            new GeoPoint2D(patternXRight, patternYTop));
                    }

                    // The right edge is drawn only when a vertical joint separates it from the
                    // next block's left edge.
                    if (hasVerticalJoint)
                    {
                        AddPatternLine(
                            result,
                            shape,
                            plane,
                            fromPattern,
                            new GeoPoint2D(patternXRight, patternYBottom),
                            new GeoPoint2D(patternXRight, patternYTop));
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Horizontal shift of a pattern row. Override for bond course offset (e.g. running bond).
        /// </summary>
        protected virtual double GetRowOffset(int row, double horizontalPitch)
        {
            return 0.0;
        }

        /// <summary>
        /// Rotates one pattern-space segment into world coordinates, clips it against the shape and
        /// adds each inside piece as a geo object on the given plane. Clip returns line parameters
        /// in pairs (enter, leave), and each pair is trimmed from the full segment, so a segment
        /// crossing a hole yields several pieces and one lying fully outside yields none.
        /// </summary>
        private void AddPatternLine(
            GeoObjectList result,
            CompoundShape shape,
            Plane plane,
            ModOp2D fromPattern,
            GeoPoint2D patternStart,
            GeoPoint2D patternEnd)
        {
            GeoPoint2D worldStart = fromPattern * patternStart;
            GeoPoint2D worldEnd = fromPattern * patternEnd;
            var lineSegment = new Line2D(worldStart, worldEnd);

            double[] clipResult = shape.Clip(lineSegment, true);
            // The i + 1 bound stops the loop before an unpaired trailing parameter.
            for (int i = 0; i + 1 < clipResult.Length; i += 2)
            {
                ICurve2D? trimmed = lineSegment.Trim(clipResult[i], clipResult[i + 1]);
                // A null trim result is skipped, so that pair adds nothing.
                if (trimmed == null)
                {
                    continue;
                }

                IGeoObject geoObject = trimmed.MakeGeoObject(plane);
                // Only objects implementing these interfaces take the hatch's line width and
                // pattern; other objects are added as produced.
                if (geoObject is ILineWidth lineWidthObject)
                {
                    lineWidthObject.LineWidth = lineWidth;
                }
                if (geoObject is ILinePattern linePatternObject)
                {
                    linePatternObject.LinePattern = linePattern;
                }

                result.Add(geoObject);
            }
        }

        public override IShowProperty? GetShowProperty()
        {
            return this;
        }

        /// <summary>
        /// Copies fields directly rather than through the setters, so no change notification fires
        /// and no clamping is applied; the cached subItems are not copied, so the clone builds its
        /// own entries.
        /// </summary>
        public override HatchStyle Clone()
        {
            var hatch = new HatchStyleStackBond
            {
                Name = Name,
                blockWidth = blockWidth,
                blockHeight = blockHeight,
                horizontalSpacing = horizontalSpacing,
                verticalSpacing = verticalSpacing,
                patternAngle = patternAngle,
                lineWidth = lineWidth,
                linePattern = linePattern,
            };
            return hatch;
        }

        /// <summary>
        /// Rebinds line width and pattern to the entries of the same name in the owning container's
        /// lists. A name with no match is added to that list only when addMissingToList is true;
        /// otherwise the current object is kept. With no parent or owner nothing changes.
        /// </summary>
        internal override void Update(bool addMissingToList)
        {
            var container = Parent?.Owner;
            if (container == null)
            {
                return;
            }

            if (lineWidth != null)
            {
                LineWidth? found = container.LineWidthList.Find(lineWidth.Name);
                if (found != null)
                {
                    lineWidth = found;
                }
                else if (addMissingToList)
                {
                    container.LineWidthList.Add(lineWidth);
                }
            }

            if (linePattern != null)
            {
                LinePattern? found = container.LinePatternList.Find(linePattern.Name);
                if (found != null)
                {
                    linePattern = found;
                }
                else if (addMissingToList)
                {
                    container.LinePatternList.Add(linePattern);
                }
            }
        }

        public override IPropertyEntry[]? SubItems
        {
            get
            {
                // Entries are built once and reused until Removed clears the cache.
                if (subItems != null)
                {
                    return subItems;
                }

                var listOfProperties = new List<IPropertyEntry>();
                IFrame frame = Frame!;
                // Lists for the selection entries come from the owner if there is one, else the
                // frame's project, else the global settings.
                IAttributeListContainer container = (Parent?.Owner) ?? (IAttributeListContainer?)frame?.Project ?? Settings.GlobalSettings;

                var anglePropertyEntry = new AngleProperty(frame, "HatchStyleStackBond.Angle");
                anglePropertyEntry.OnGetValue = () => patternAngle;
                // Edits go through the public setters, so clamping and change notification apply
                // exactly as they do for code callers.
                anglePropertyEntry.OnSetValue = (value) => PatternAngle = value;
                anglePropertyEntry.ShowMouseButton = false;
                anglePropertyEntry.AngleChanged();
                listOfProperties.Add(anglePropertyEntry);

                var blockWidthEntry = new LengthProperty(frame, "HatchStyleStackBond.BlockWidth");
                blockWidthEntry.OnGetValue = () => blockWidth;
                blockWidthEntry.OnSetValue = (value) => BlockWidth = value;
                blockWidthEntry.ShowMouseButton = false;
                blockWidthEntry.LengthChanged();
                listOfProperties.Add(blockWidthEntry);

                var blockHeightEntry = new LengthProperty(frame, "HatchStyleStackBond.BlockHeight");
                blockHeightEntry.OnGetValue = () => blockHeight;
                blockHeightEntry.OnSetValue = (value) => BlockHeight = value;
                blockHeightEntry.ShowMouseButton = false;
                blockHeightEntry.LengthChanged();
                listOfProperties.Add(blockHeightEntry);

                var horizontalSpacingEntry = new LengthProperty(frame, "HatchStyleStackBond.HorizontalSpacing");
                horizontalSpacingEntry.OnGetValue = () => horizontalSpacing;
                horizontalSpacingEntry.OnSetValue = (value) => HorizontalSpacing = value;
                horizontalSpacingEntry.ShowMouseButton = false;
                horizontalSpacingEntry.LengthChanged();
                listOfProperties.Add(horizontalSpacingEntry);

                var verticalSpacingEntry = new LengthProperty(frame, "HatchStyleStackBond.VerticalSpacing");
                verticalSpacingEntry.OnGetValue = () => verticalSpacing;
                verticalSpacingEntry.OnSetValue = (value) => VerticalSpacing = value;
                verticalSpacingEntry.ShowMouseButton = false;
                verticalSpacingEntry.LengthChanged();
                listOfProperties.Add(verticalSpacingEntry);

                // Selection entries start at the current line width and pattern, and their change
                // events write back through the properties.
                var lineWidthProperty = new LineWidthSelectionProperty("HatchStyleStackBond.LineWidth", container.LineWidthList, lineWidth);
                lineWidthProperty.LineWidthChangedEvent += (selected) => LineWidth = selected;
                listOfProperties.Add(lineWidthProperty);

                var linePatternProperty = new LinePatternSelectionProperty("HatchStyleStackBond.LinePattern", container.LinePatternList, linePattern);
                linePatternProperty.LinePatternChangedEvent += (selected) => LinePattern = selected;
                listOfProperties.Add(linePatternProperty);

                subItems = listOfProperties.ToArray();
                return subItems;
            }
        }

        /// <summary>
        /// Clearing the cache lets the next SubItems call build entries bound to the frame and
        /// lists then in effect.
        /// </summary>
        public override void Removed(IPropertyPage propertyPage)
        {
            subItems = null;
            base.Removed(propertyPage);
        }
        #endregion

        /// <summary>
        /// Writes the base data first, then the keys the protected constructor reads; the angle is
        /// stored typed as Angle, matching the cast there.
        /// </summary>
        void ISerializable.GetObjectData(SerializationInfo info, StreamingContext context)
        {
            GetObjectData(info, context);
            info.AddValue("BlockWidth", blockWidth);
            info.AddValue("BlockHeight", blockHeight);
            info.AddValue("HorizontalSpacing", horizontalSpacing);
            info.AddValue("VerticalSpacing", verticalSpacing);
            info.AddValue("PatternAngle", patternAngle, typeof(Angle));
            info.AddValue("LineWidth", lineWidth);
            info.AddValue("LinePattern", linePattern);
        }
    }
}
