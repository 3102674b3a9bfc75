/*
 * Lets the user drag a rectangle over a drawing and then trims, extends or erases the line
 * segments it touches, as a two-click modify command. The first left click stores a corner, and
 * mouse moves redraw a four-edge preview on the view's drawing plane. The second click picks the
 * mode (right: erase inside; left with Shift: cut the middle; plain left: envelope), runs Execute
 * and ends the action. Execute replaces line-only composed curves touching the rectangle with
 * loose lines, groups the touched solid lines by color and pattern, and works on each group in 2D
 * drawing-plane coordinates. In envelope mode, pattern strategies for axis-aligned and slanted
 * line pairs run first, with event-based trimming as the fallback. Each strategy collects lines to
 * remove and new segments cut from the originals, then Commit applies them in one undo frame.
 */
using System.Collections.Generic;
using RalveLin.GeoObject;
using RalveLin.Substitutes;
using Point = System.Drawing.Point;

namespace RalveLin.Actions
{
    /// <summary>
    /// Stateful command object that lives from OnSetAction until RemoveThisAction after the second
    /// click. Between those points it works on projected 2D copies of the model's lines held in
    /// LineInfo. The model itself is changed only by ExplodeIntersectingLinearComposedCurves and by
    /// the Commit calls at the end of each strategy.
    /// </summary>
    internal class IxviToEnvelopeAction : ConstructAction
    {
        /// <summary>
        /// Tolerance on the 0..1 parameter along a segment: events, split points and on-segment
        /// tests closer together than this are merged or treated as reaching the endpoint.
        /// </summary>
        private const double ParameterEps = 1e-8;
        /// <summary>
        /// Shortest 3D segment CreateSegment will build; anything shorter makes it return null, and
        /// every caller then adds nothing for that piece.
        /// </summary>
        private const double LengthEps = 1e-7;
        /// <summary>
        /// Tolerance for deciding whether a line endpoint lies in the selection rectangle. These
        /// endpoint tests choose which trim case applies, while candidate collection and event
        /// filtering use Precision.eps instead.
        /// </summary>
        private const double SelectionEndpointEps = 0.0001;

        /// <summary>
        /// Two-click state machine: FirstCorner waits for a left click, SecondCorner follows the
        /// pointer and finishes on the next left or right click.
        /// </summary>
        private enum CommandState
        {
            FirstCorner,
            SecondCorner
        }

        /// <summary>
        /// Chosen in OnMouseUp from the button and modifier keys of the second click, then passed
        /// through Execute to decide which editing path runs.
        /// </summary>
        private enum EnvelopeMode
        {
            /// <summary>
            /// Plain left click: lines are trimmed or extended so they meet at their crossings
            /// inside the rectangle.
            /// </summary>
            Envelope,
            /// <summary>
            /// Right click: every part of a selected line that lies inside the rectangle is cut
            /// away, with no regard to crossings.
            /// </summary>
            EraseInside,
            /// <summary>
            /// Shift plus left click: each line is cut between one pair of consecutive interior
            /// crossings taken from the middle of its sorted crossing list.
            /// </summary>
            EraseMiddle
        }

        /// <summary>
        /// Current step of the two-click input; OnSetAction sets it to FirstCorner, and the first
        /// left click moves it to SecondCorner.
        /// </summary>
        private CommandState state;
        /// <summary>
        /// First corner in view pixel coordinates. It is kept in device form and converted through
        /// the view's projection each time, so the preview and Execute use the same conversion.
        /// </summary>
        private Point firstDevicePoint;
        /// <summary>
        /// The four rubber-band edges. They are created in OnSetAction and registered in FeedBack,
        /// so the view draws them while the action is active.
        /// </summary>
        private readonly Line[] previewLines;

        public IxviToEnvelopeAction() : base()
        {
            // Only the array slots are allocated here; the Line objects are created in
            // OnSetAction, so UpdatePreview must not run before that call.
            previewLines = new Line[4];
        }

        public override string GetID()
        {
            return "MenuId.IxviTo.Modify.Envelope";
        }

        /// <summary>
        /// Prepares the action when it becomes active: builds the four preview lines, clears the
        /// active object, resets to FirstCorner and shows one help text entry instead of
        /// attributes. base.OnSetAction runs last, after the input container has been set.
        /// </summary>
        public override void OnSetAction()
        {
            TitleId = "IxviTo.Envelope";
            ShowAttributes = false;
            ShowActiveObject = false;

            Attribute.ColorDef yellowish = new Attribute.ColorDef("", System.Drawing.Color.Cyan);
            for (int i = 0; i < previewLines.Length; ++i)
            {
                previewLines[i] = Line.Construct();
                // Both ends start at the origin, so each preview edge is a zero-length segment
                // until the first click supplies real corners.
                previewLines[i].SetTwoPoints(GeoPoint.Origin, GeoPoint.Origin);
                // All four edges share one ColorDef instance, drawn in cyan.
                previewLines[i].ColorDef = yellowish;
                FeedBack.Add(previewLines[i]);
            }

            // No active object is placed; the command only edits geometry that is already in the
            // model.
            ActiveObject = null;
            state = CommandState.FirstCorner;
            InputContainer ic = new InputContainer("IxviTo.Envelope");
            ic.SetShowProperties(new UserInterface.IPropertyEntry[]
            {
                new UserInterface.StringProperty("", "IxviTo.Envelope.Help")
            });
            SetInput(new object[] { ic });
            base.OnSetAction();
        }

        /// <summary>
        /// Moves matter only after the first corner is set. The preview is rebuilt from the stored
        /// first corner and the current pointer, and the whole view is invalidated so the feedback
        /// redraws. The base handler runs in both states.
        /// </summary>
        public override void OnMouseMove(MouseEventArgs e, IView vw)
        {
            if (state == CommandState.SecondCorner)
            {
                UpdatePreview(vw, firstDevicePoint, new Point(e.X, e.Y));
                vw.InvalidateAll();
            }
            base.OnMouseMove(e, vw);
        }

        /// <summary>
        /// Handles both clicks. The first left click stores the corner; the second left or right
        /// click applies the edit and ends the command.
        /// </summary>
        public override void OnMouseUp(MouseEventArgs e, IView vw)
        {
            if (state == CommandState.FirstCorner)
            {
                // In FirstCorner, any button but the left one is ignored entirely and is not
                // passed to the base class.
                if (e.Button != MouseButtons.Left)
                {
                    return;
                }
                firstDevicePoint = new Point(e.X, e.Y);
                // Starts the preview as a zero-size rectangle at the click, so its edges are
                // placed at the clicked point before the first mouse move.
                UpdatePreview(vw, firstDevicePoint, firstDevicePoint);
                state = CommandState.SecondCorner;
                vw.InvalidateAll();
            }
            else
            {
                // Buttons other than left and right keep the SecondCorner state and are handed to
                // the base class unchanged.
                if (e.Button != MouseButtons.Left && e.Button != MouseButtons.Right)
                {
                    base.OnMouseUp(e, vw);
                    return;
                }
                Point secondDevicePoint = new Point(e.X, e.Y);
                // Refreshes the preview to the exact release point before the geometry is changed.
                UpdatePreview(vw, firstDevicePoint, secondDevicePoint);
                EnvelopeMode mode = EnvelopeMode.Envelope;
                // A right click always means EraseInside, even with Shift held; Shift is only read
                // for the left button.
                if (e.Button == MouseButtons.Right)
                {
                    mode = EnvelopeMode.EraseInside;
                }
                else if ((Frame.UIService.ModifierKeys & Keys.Shift) != 0)
                {
                    mode = EnvelopeMode.EraseMiddle;
                }
                // Execute edits the model of the clicked view, using the same two pixel corners
                // the preview used.
                Execute(vw, firstDevicePoint, secondDevicePoint, mode);
                vw.InvalidateAll();
                // Ends the command after one rectangle, so each new selection needs the action to
                // be started again.
                RemoveThisAction();
            }
        }

        /// <summary>
        /// Converts both pixel corners to points on the drawing plane, takes the axis-aligned box
        /// in the plane's 2D coordinates and maps its corners back to 3D. The box is aligned with
        /// the drawing plane's axes and matches the BoundingRect that Execute builds. For example,
        /// plane points (4,1) and (1,3) give min (1,1) and max (4,3), with edges
        /// (1,1)-(4,1)-(4,3)-(1,3)-(1,1).
        /// </summary>
        private void UpdatePreview(IView view, Point p1, Point p2)
        {
            Plane plane = view.Projection.DrawingPlane;
            GeoPoint2D a = plane.Project(view.Projection.DrawingPlanePoint(p1));
            GeoPoint2D b = plane.Project(view.Projection.DrawingPlanePoint(p2));
            double minx = System.Math.Min(a.x, b.x);
            double maxx = System.Math.Max(a.x, b.x);
            double miny = System.Math.Min(a.y, b.y);
            double maxy = System.Math.Max(a.y, b.y);
            GeoPoint p00 = plane.ToGlobal(new GeoPoint2D(minx, miny));
            GeoPoint p10 = plane.ToGlobal(new GeoPoint2D(maxx, miny));
            GeoPoint p11 = plane.ToGlobal(new GeoPoint2D(maxx, maxy));
            GeoPoint p01 = plane.ToGlobal(new GeoPoint2D(minx, maxy));
            // The edges run in order around the box, each ending where the next one starts.
            previewLines[0].SetTwoPoints(p00, p10);
            previewLines[1].SetTwoPoints(p10, p11);
            previewLines[2].SetTwoPoints(p11, p01);
            previewLines[3].SetTwoPoints(p01, p00);
        }

        /// <summary>
        /// Builds the selection rectangle in drawing-plane coordinates and runs the chosen mode
        /// group by group. Composed curves are exploded before lines are collected, so their
        /// segments become candidates. Intersection events are added before the strategies that
        /// read them.
        /// </summary>
        private void Execute(IView view, Point p1, Point p2, EnvelopeMode mode)
        {
            Plane plane = view.Projection.DrawingPlane;
            GeoPoint2D p1_2d = plane.Project(view.Projection.DrawingPlanePoint(p1));
            GeoPoint2D p2_2d = plane.Project(view.Projection.DrawingPlanePoint(p2));
            BoundingRect rect = new BoundingRect(System.Math.Min(p1_2d.x, p2_2d.x),
                                                 System.Math.Min(p1_2d.y, p2_2d.y),
                                                 System.Math.Max(p1_2d.x, p2_2d.x),
                                                 System.Math.Max(p1_2d.y, p2_2d.y));
            // A rectangle with no width or no height, such as a press and release on the same
            // pixel or a purely horizontal drag, does nothing.
            if (rect.Width < Precision.eps || rect.Height < Precision.eps)
            {
                return;
            }

            // Changes the model before candidate lines are read, so the exploded segments are
            // collected below as ordinary lines.
            ExplodeIntersectingLinearComposedCurves(view.Model, plane, rect);
            // Each group holds lines with identical color and line pattern, so lines of different
            // appearance never trim or extend one another.
            var lineGroups = CollectCandidateLineGroups(view.Model, plane, rect);
            if (lineGroups.Count == 0)
            {
                return;
            }

            // Erasing inside needs no crossings: each line is clipped to the rectangle on its own,
            // and the early return skips all envelope logic.
            if (mode == EnvelopeMode.EraseInside)
            {
                foreach (var lines in lineGroups)
                {
                    ApplyInsideErase(view.Model, lines, rect);
                }
                return;
            }

            foreach (var lines in lineGroups)
            {
                // Events are filled for every group in both remaining modes, but only
                // ApplyEnvelope reads them.
                AddIntersectionEvents(lines, rect);
                // The && short-circuits, so EraseMiddle never tries the orthogonal and parallel
                // pattern strategies. In Envelope mode, a false result from
                // ApplyOrthogonalEnvelope means nothing was changed, and the event-based trimming
                // runs instead.
                bool orthogonalEnvelope = mode == EnvelopeMode.Envelope && ApplyOrthogonalEnvelope(view.Model, lines, rect);
                if (!orthogonalEnvelope)
                {
                    ApplyEnvelope(view.Model, lines, mode);
                }
            }
        }

        /// <summary>
        /// Finds each non-line object whose line pattern passes IsEnvelopeEligibleObject, that is a
        /// composed curve made only of Line sub-curves, and that has at least one sub-line touching
        /// the rectangle. Each such object is replaced by clones of its sub-lines. Matches are
        /// gathered first and the model is changed once after the loop, so indexes stay valid while
        /// scanning.
        /// </summary>
        private static void ExplodeIntersectingLinearComposedCurves(Model model, Plane plane, BoundingRect rect)
        {
            var removeList = new GeoObjectList();
            var addList = new GeoObjectList();
            for (int i = 0; i < model.Count; ++i)
            {
                if (model[i] is Line)
                {
                    continue;
                }
                IGeoObject go0 = model[i];
                // A null entry falls through here and is dropped by the ICurve check below.
                if (go0 != null && !IsEnvelopeEligibleObject(go0))
                {
                    continue;
                }
                ICurve curve = model[i] as ICurve;
                if (curve == null || curve.IsComposed == false)
                {
                    continue;
                }
                ICurve[] subs = curve.SubCurves;
                if (subs == null || subs.Length == 0)
                {
                    continue;
                }
                bool allLinear = true;
                bool intersectsRect = false;
                foreach (ICurve sub in subs)
                {
                    // One non-line sub-curve disqualifies the whole curve, and the scan of its
                    // sub-curves stops there.
                    Line line = sub as Line;
                    if (line == null)
                    {
                        allLinear = false;
                        break;
                    }
                    GeoPoint2D a2d = plane.Project(line.StartPoint);
                    GeoPoint2D b2d = plane.Project(line.EndPoint);
                    double t0, t1;
                    // A sub-line touches when an endpoint is inside the rectangle (with
                    // Precision.eps slack) or when ClipSegmentToRect finds an overlap; the clip
                    // parameters themselves are not used.
                    if (rect.ContainsEps(a2d, Precision.eps) || rect.ContainsEps(b2d, Precision.eps) ||
                        ClipSegmentToRect(a2d, b2d, rect, out t0, out t1))
                    {
                        intersectsRect = true;
                    }
                }
                if (allLinear == false || intersectsRect == false)
                {
                    continue;
                }

                // AddUnique keeps a curve from entering the removal list twice.
                removeList.AddUnique(model[i]);
                foreach (ICurve sub in subs)
                {
                    IGeoObject ig = sub as IGeoObject;
                    if (ig != null)
                    {
                        addList.Add(ig.Clone());
                    }
                }
            }

            // When no curve qualified, the model is left untouched.
            if (removeList.Count == 0)
            {
                return;
            }

            model.Remove(removeList);
            model.Add(addList);
        }

        /// <summary>
        /// Splits the candidate lines by EnvelopeAttributeKey. The result order follows the
        /// Dictionary's enumeration, and every returned group holds at least one line, because a
        /// group is created only when a line is added to it.
        /// </summary>
        private static List<List<LineInfo>> CollectCandidateLineGroups(Model model, Plane plane, BoundingRect rect)
        {
            var groups = new Dictionary<EnvelopeAttributeKey, List<LineInfo>>();
            foreach (LineInfo info in CollectCandidateLines(model, plane, rect))
            {
                EnvelopeAttributeKey key = EnvelopeAttributeKey.FromLine(info.Line);
                List<LineInfo> group;
                if (!groups.TryGetValue(key, out group))
                {
                    group = new List<LineInfo>();
                    groups[key] = group;
                }
                group.Add(info);
            }

            var result = new List<List<LineInfo>>();
            foreach (List<LineInfo> group in groups.Values)
            {
                if (group.Count > 0)
                {
                    result.Add(group);
                }
            }
            return result;
        }

        /// <summary>
        /// Value key combining color name, ARGB value and line pattern name. Two lines fall in the
        /// same group only when all three match exactly, with ordinal string comparison. Nulls are
        /// stored as empty strings, so Equals and GetHashCode never meet null.
        /// </summary>
        private struct EnvelopeAttributeKey : System.IEquatable<EnvelopeAttributeKey>
        {
            public EnvelopeAttributeKey(string colorName, int colorArgb, string linePatternName)
            {
                ColorName = colorName ?? "";
                ColorArgb = colorArgb;
                LinePatternName = linePatternName ?? "";
            }

            public string ColorName { get; }
            public int ColorArgb { get; }
            public string LinePatternName { get; }

            public static EnvelopeAttributeKey FromLine(Line line)
            {
                // A line without a ColorDef gets the name "" and ARGB 0; a line without a pattern
                // gets the pattern name "".
                Attribute.ColorDef color = line.ColorDef;
                Attribute.LinePattern pattern = line.LinePattern;
                return new EnvelopeAttributeKey(color == null ? "" : color.Name,
                                                color == null ? 0 : color.Color.ToArgb(),
                                                pattern == null ? "" : pattern.Name);
            }

            public bool Equals(EnvelopeAttributeKey other)
            {
                return ColorArgb == other.ColorArgb &&
                       string.Equals(ColorName, other.ColorName, System.StringComparison.Ordinal) &&
                       string.Equals(LinePatternName, other.LinePatternName, System.StringComparison.Ordinal);
            }

            /// <summary>
            /// Object-typed comparison, used when the key is compared through object rather than
            /// through IEquatable.
            /// </summary>
            public override bool Equals(object obj)
            {
                return obj is EnvelopeAttributeKey && Equals((EnvelopeAttributeKey)obj);
            }

            public override int GetHashCode()
            {
                // unchecked lets the multiply-and-add wrap on overflow instead of throwing when
                // the build checks arithmetic.
                unchecked
                {
                    int hash = 17;
                    hash = hash * 31 + ColorArgb.GetHashCode();
                    hash = hash * 31 + ColorName.GetHashCode();
                    hash = hash * 31 + LinePatternName.GetHashCode();
                    return hash;
                }
            }
        }

        /// <summary>
        /// Keeps plain Line objects whose pattern passes IsEnvelopeEligibleObject and whose
        /// projected segment touches the rectangle. Endpoints are projected onto the drawing plane
        /// once here and stored in LineInfo, and all later geometry works on these 2D values.
        /// </summary>
        private static List<LineInfo> CollectCandidateLines(Model model, Plane plane, BoundingRect rect)
        {
            var result = new List<LineInfo>();
            for (int i = 0; i < model.Count; ++i)
            {
                Line line = model[i] as Line;
                if (line == null || IsEnvelopeEligibleObject(line) == false)
                {
                    continue;
                }
                GeoPoint2D start2D = plane.Project(line.StartPoint);
                GeoPoint2D end2D = plane.Project(line.EndPoint);
                double t0, t1;
                // Same touch test as for composed curves: an endpoint inside the rectangle with
                // Precision.eps slack, or an overlap found by ClipSegmentToRect.
                if (rect.ContainsEps(start2D, Precision.eps) || rect.ContainsEps(end2D, Precision.eps) ||
                    ClipSegmentToRect(start2D, end2D, rect, out t0, out t1))
                {
                    result.Add(new LineInfo(line, start2D, end2D));
                }
            }
            return result;
        }

        /// <summary>
        /// Objects without the ILinePattern interface count as eligible. Objects with it qualify
        /// only when they have no pattern or a solid one, so non-solid patterned geometry is left
        /// alone.
        /// </summary>
        private static bool IsEnvelopeEligibleObject(IGeoObject geoObject)
        {
            Attribute.ILinePattern patterned = geoObject as Attribute.ILinePattern;
            if (patterned == null)
            {
                return true;
            }
            Attribute.LinePattern pattern = patterned.LinePattern;
            return pattern == null || pattern.Solid;
        }

        private static List<CircleInfo> CollectCandidateCircles(Model model, Plane plane, BoundingRect rect)
        {
            var result = new List<CircleInfo>();
            for (int i = 0; i < model.Count; ++i)
            {
                Ellipse ellipse = model[i] as Ellipse;
                if (ellipse == null || ellipse.IsCircle == false)
                {
                    continue;
                }
                if (Precision.SameDirection(ellipse.Plane.Normal, plane.Normal, false) == false)
                {
                    continue;
                }
                GeoPoint2D center2D = plane.Project(ellipse.Center);
                double radius = ellipse.Radius;
                if (radius <= LengthEps)
                {
                    continue;
                }
                CircleInfo info = new CircleInfo(ellipse, plane, center2D, radius);
                if (CircleInteractsWithRect(info, rect))
                {
                    result.Add(info);
                }
            }
            return result;
        }

        /// <summary>
        /// Intersects every pair of lines in the group as infinite lines, and when the crossing
        /// lies in the rectangle stores its parameter on both lines. Parameters below 0 or above 1
        /// mean the crossing is on an extension, which lets AddEnvelopeExtension lengthen short
        /// lines. Parallel pairs give no event. Example: A (0,0)-(10,0) and B (12,-1)-(12,1) cross
        /// at (12,0), giving A the event 1.2 and B the event 0.5.
        /// </summary>
        private static void AddIntersectionEvents(List<LineInfo> lines, BoundingRect rect)
        {
            for (int i = 0; i < lines.Count; ++i)
            {
                for (int j = i + 1; j < lines.Count; ++j)
                {
                    GeoPoint2D ip;
                    if (IntersectInfiniteLines(lines[i].Start2D, lines[i].End2D, lines[j].Start2D, lines[j].End2D, out ip) == false)
                    {
                        continue;
                    }
                    // Crossings outside the rectangle are ignored, so only intersections the user
                    // framed affect the result.
                    if (rect.ContainsEps(ip, Precision.eps) == false)
                    {
                        continue;
                    }
                    lines[i].AddEvent(ParameterOf(lines[i].Start2D, lines[i].End2D, ip));
                    lines[j].AddEvent(ParameterOf(lines[j].Start2D, lines[j].End2D, ip));
                }
            }
        }

        private static void AddCircleIntersectionEvents(List<LineInfo> lines, List<CircleInfo> circles, BoundingRect rect)
        {
            foreach (LineInfo line in lines)
            {
                foreach (CircleInfo circle in circles)
                {
                    AddLineCircleIntersectionEvents(line, circle, rect);
                }
            }
            for (int i = 0; i < circles.Count; ++i)
            {
                for (int j = i + 1; j < circles.Count; ++j)
                {
                    AddCircleCircleIntersectionEvents(circles[i], circles[j], rect);
                }
            }
        }

        private static void AddLineCircleIntersectionEvents(LineInfo line, CircleInfo circle, BoundingRect rect)
        {
            GeoVector2D d = line.End2D - line.Start2D;
            GeoVector2D f = line.Start2D - circle.Center2D;
            double a = d * d;
            if (a <= Precision.eps)
            {
                return;
            }
            double b = 2.0 * (f * d);
            double c = f * f - circle.Radius * circle.Radius;
            double discriminant = b * b - 4.0 * a * c;
            if (discriminant < -Precision.eps)
            {
                return;
            }
            if (discriminant < 0.0)
            {
                discriminant = 0.0;
            }
            double sqrt = System.Math.Sqrt(discriminant);
            AddLineCircleIntersectionEvent(line, circle, (-b - sqrt) / (2.0 * a), rect);
            if (sqrt > Precision.eps)
            {
                AddLineCircleIntersectionEvent(line, circle, (-b + sqrt) / (2.0 * a), rect);
            }
        }

        private static void AddLineCircleIntersectionEvent(LineInfo line, CircleInfo circle, double lineParameter, BoundingRect rect)
        {
            GeoPoint2D point = Interpolate(line.Start2D, line.End2D, lineParameter);
            if (rect.ContainsEps(point, Precision.eps) == false)
            {
                return;
            }
            line.AddEvent(lineParameter);
            circle.AddEvent(CircleParameterOf(circle, point));
        }

        private static void AddCircleCircleIntersectionEvents(CircleInfo first, CircleInfo second, BoundingRect rect)
        {
            GeoVector2D delta = second.Center2D - first.Center2D;
            double d = System.Math.Sqrt(delta * delta);
            if (d <= Precision.eps)
            {
                return;
            }
            if (d > first.Radius + second.Radius + Precision.eps)
            {
                return;
            }
            if (d < System.Math.Abs(first.Radius - second.Radius) - Precision.eps)
            {
                return;
            }
            double a = (first.Radius * first.Radius - second.Radius * second.Radius + d * d) / (2.0 * d);
            double h2 = first.Radius * first.Radius - a * a;
            if (h2 < -Precision.eps)
            {
                return;
            }
            if (h2 < 0.0)
            {
                h2 = 0.0;
            }

            GeoVector2D ex = new GeoVector2D(delta.x / d, delta.y / d);
            GeoVector2D ey = new GeoVector2D(-ex.y, ex.x);
            GeoPoint2D midPoint = first.Center2D + a * ex;
            double h = System.Math.Sqrt(h2);
            AddCircleCircleIntersectionEvent(first, second, midPoint + h * ey, rect);
            if (h > Precision.eps)
            {
                AddCircleCircleIntersectionEvent(first, second, midPoint - h * ey, rect);
            }
        }

        private static void AddCircleCircleIntersectionEvent(CircleInfo first, CircleInfo second, GeoPoint2D point, BoundingRect rect)
        {
            if (rect.ContainsEps(point, Precision.eps) == false)
            {
                return;
            }
            first.AddEvent(CircleParameterOf(first, point));
            second.AddEvent(CircleParameterOf(second, point));
        }

        /// <summary>
        /// Event-based trimming for one group. A line with no event had no crossing in the
        /// rectangle and is skipped. All removals and additions are collected and committed once at
        /// the end.
        /// </summary>
        private static void ApplyEnvelope(Model model, List<LineInfo> lines, EnvelopeMode mode)
        {
            GeoObjectList removeList = new GeoObjectList();
            GeoObjectList addList = new GeoObjectList();
            foreach (LineInfo info in lines)
            {
                // Events must be sorted here, because the code below picks events by index.
                info.SortEvents();
                if (info.Events.Count == 0)
                {
                    continue;
                }
                // Only events strictly between the endpoints (more than ParameterEps from 0 and
                // 1); they stay sorted because the filter keeps the order.
                var insideEvents = info.GetEventsInsideSegment();
                if (mode == EnvelopeMode.EraseMiddle)
                {
                    if (insideEvents.Count >= 2)
                    {
                        // Picks a consecutive pair near the middle: 2 or 3 interior events cut
                        // between indexes 0 and 1, 4 or 5 between 1 and 2, and 6 between 2 and 3.
                        int passing = System.Math.Max(0, (insideEvents.Count - 2) / 2);
                        AddTrimmedSegments(info, insideEvents[passing], insideEvents[passing + 1], removeList, addList);
                    }
                    // In EraseMiddle, a line with fewer than two interior events stays unchanged.
                    continue;
                }

                if (insideEvents.Count >= 2)
                {
                    // Removes the stretch between the first and last interior crossings and keeps
                    // both outer pieces; events 0.2, 0.5 and 0.8 give pieces [0,0.2] and [0.8,1].
                    AddTrimmedSegments(info, insideEvents[0], insideEvents[insideEvents.Count - 1], removeList, addList);
                }
                else
                {
                    // With zero or one interior crossing, the line is instead extended to a
                    // crossing beyond one of its ends, if there is one.
                    AddEnvelopeExtension(info, removeList, addList);
                }
            }
            Commit(model, removeList, addList);
        }

        /// <summary>
        /// Axis-aligned strategy chain for one group. The return value tells Execute whether the
        /// model was changed; false leads to the event-based fallback. A group containing any
        /// slanted line goes to the parallel strategies instead.
        /// </summary>
        private static bool ApplyOrthogonalEnvelope(Model model, List<LineInfo> lines, BoundingRect rect)
        {
            var horizontal = new List<LineInfo>();
            var vertical = new List<LineInfo>();
            foreach (LineInfo info in lines)
            {
                // Lines are classified by their projected coordinates against Precision.eps, so a
                // slightly skewed line counts as slanted.
                if (System.Math.Abs(info.Start2D.y - info.End2D.y) < Precision.eps)
                {
                    horizontal.Add(info);
                }
                else if (System.Math.Abs(info.Start2D.x - info.End2D.x) < Precision.eps)
                {
                    vertical.Add(info);
                }
                else
                {
                    // The first slanted line ends the classification, and the whole group is
                    // handled as two slanted families. If neither parallel strategy applies, the
                    // result is false.
                    return TryApplyParallelPairEnvelope(model, lines, rect) ||
                           TryApplyParallelExtensionEnvelope(model, lines, rect);
                }
            }
            // The orthogonal strategies need at least one horizontal and one vertical line.
            if (horizontal.Count == 0 || vertical.Count == 0)
            {
                return false;
            }

            // Tries the fixed 2-plus-2 cases first, then the cases with one or two reference
            // lines. The grid method below runs only when neither of these changed anything.
            if (TryApplySimpleOrthogonalBandEnvelope(model, horizontal, vertical, rect))
            {
                return true;
            }

            if (TryApplyExtendToReferenceEnvelope(model, horizontal, vertical, rect))
            {
                return true;
            }

            // Grid coordinates: every distinct endpoint x and y, merged within Precision.eps, plus
            // the crossings added below.
            var xs = new List<double>();
            var ys = new List<double>();
            foreach (LineInfo info in lines)
            {
                AddUniqueCoordinate(xs, info.Start2D.x);
                AddUniqueCoordinate(xs, info.End2D.x);
                AddUniqueCoordinate(ys, info.Start2D.y);
                AddUniqueCoordinate(ys, info.End2D.y);
            }

            foreach (LineInfo h in horizontal)
            {
                foreach (LineInfo v in vertical)
                {
                    GeoPoint2D ip;
                    double th;
                    double tv;
                    if (TryIntersectHorizontalVertical(h, v, out ip, out th, out tv) == false)
                    {
                        continue;
                    }
                    // Crossings beyond either segment's ends (with ParameterEps slack) neither
                    // split lines nor add grid lines.
                    if (th <= -ParameterEps || th >= 1.0 + ParameterEps || tv <= -ParameterEps || tv >= 1.0 + ParameterEps)
                    {
                        continue;
                    }
                    // Split points cut each line into pieces that span whole grid intervals, so
                    // each piece borders a single row or column of cells.
                    h.AddSplitParameter(th);
                    v.AddSplitParameter(tv);
                    AddUniqueCoordinate(xs, ip.x);
                    AddUniqueCoordinate(ys, ip.y);
                }
            }

            // Sorting makes adjacent entries the bounds of the cells built below.
            xs.Sort();
            ys.Sort();
            // At least one cell is needed in each direction.
            if (xs.Count < 2 || ys.Count < 2)
            {
                return false;
            }

            // occupied[ix, iy] covers the cell from xs[ix] to xs[ix+1] and from ys[iy] to
            // ys[iy+1].
            bool[,] occupied = new bool[xs.Count - 1, ys.Count - 1];
            for (int ix = 0; ix < xs.Count - 1; ++ix)
            {
                for (int iy = 0; iy < ys.Count - 1; ++iy)
                {
                    double x0 = xs[ix];
                    double x1 = xs[ix + 1];
                    double y0 = ys[iy];
                    double y1 = ys[iy + 1];
                    bool bottom = HasHorizontalCoverage(horizontal, y0, x0, x1);
                    bool top = HasHorizontalCoverage(horizontal, y1, x0, x1);
                    bool left = HasVerticalCoverage(vertical, x0, y0, y1);
                    bool right = HasVerticalCoverage(vertical, x1, y0, y1);
                    // A cell counts as occupied when its bottom and top edges both lie on
                    // horizontal lines, or its left and right edges both lie on vertical lines.
                    occupied[ix, iy] = (bottom && top && left && right) || (bottom && top) || (left && right);
                }
            }

            GeoObjectList removeList = new GeoObjectList();
            GeoObjectList addList = new GeoObjectList();
            bool changed = false;
            foreach (LineInfo info in lines)
            {
                info.SortSplitParameters();
                var outsideSegments = new List<System.Tuple<double, double>>();
                bool hasInteriorBoundary = false;
                // Walks the pieces between consecutive sorted split parameters; pieces shorter
                // than ParameterEps are skipped.
                for (int i = 0; i < info.SplitParameters.Count - 1; ++i)
                {
                    double t0 = info.SplitParameters[i];
                    double t1 = info.SplitParameters[i + 1];
                    if (t1 - t0 < ParameterEps)
                    {
                        continue;
                    }
                    GeoPoint2D p0 = Interpolate(info.Start2D, info.End2D, t0);
                    GeoPoint2D p1 = Interpolate(info.Start2D, info.End2D, t1);
                    // A piece with occupied cells on both sides is an inner edge between two
                    // filled regions and is dropped; every other piece is kept. Example:
                    // horizontals y=0 and y=1 over x 0..4 and verticals at x=0, 2 and 4 give xs
                    // {0,2,4}. Both cells are occupied, so the x=2 piece is dropped and the outer
                    // outline stays.
                    if (IsInternalBoundarySegment(p0, p1, xs, ys, occupied))
                    {
                        changed = true;
                        hasInteriorBoundary = true;
                    }
                    else
                    {
                        outsideSegments.Add(System.Tuple.Create(t0, t1));
                    }
                }
                // Lines with no inner piece stay exactly as they are; no new segments are made for
                // them.
                if (hasInteriorBoundary == false)
                {
                    continue;
                }
                // Such a line is replaced by its kept pieces; a piece shorter than LengthEps
                // disappears in CreateSegment.
                removeList.AddUnique(info.Line);
                foreach (System.Tuple<double, double> segment in outsideSegments)
                {
                    Line line = CreateSegment(info.Line, segment.Item1, segment.Item2);
                    if (line != null)
                    {
                        addList.Add(line);
                    }
                }
            }

            // With no inner piece anywhere, nothing is committed and false hands the group back to
            // ApplyEnvelope.
            if (changed == false)
            {
                return false;
            }
            Commit(model, removeList, addList);
            return true;
        }

        /// <summary>
        /// Chooses which family serves as the reference: exactly two horizontals first, then
        /// exactly two verticals, then a single horizontal, then a single vertical. The first match
        /// decides, and its result is returned without trying another case.
        /// </summary>
        private static bool TryApplyExtendToReferenceEnvelope(Model model, List<LineInfo> horizontal, List<LineInfo> vertical, BoundingRect rect)
        {
            if (horizontal.Count == 2 && vertical.Count > 0)
            {
                return ApplyExtendVerticalsBetweenHorizontals(model, horizontal, vertical, rect);
            }
            if (vertical.Count == 2 && horizontal.Count > 0)
            {
                return ApplyExtendHorizontalsBetweenVerticals(model, vertical, horizontal, rect);
            }
            if (horizontal.Count == 1 && vertical.Count > 0)
            {
                return ApplyExtendVerticalsToHorizontal(model, horizontal[0], vertical, rect);
            }
            if (vertical.Count == 1 && horizontal.Count > 0)
            {
                return ApplyExtendHorizontalsToVertical(model, vertical[0], horizontal, rect);
            }
            return false;
        }

        /// <summary>
        /// Slanted counterpart of TryApplyExtendToReferenceEnvelope. It uses the same order of
        /// cases, with groupA (the lines parallel to the first line) checked before groupB.
        /// </summary>
        private static bool TryApplyParallelExtensionEnvelope(Model model, List<LineInfo> lines, BoundingRect rect)
        {
            List<LineInfo> groupA;
            List<LineInfo> groupB;
            if (TryGetParallelGroups(lines, out groupA, out groupB) == false)
            {
                return false;
            }

            if (groupA.Count == 2 && groupB.Count > 0)
            {
                return ApplyParallelTargetsBetweenReferences(model, groupA, groupB, rect);
            }
            if (groupB.Count == 2 && groupA.Count > 0)
            {
                return ApplyParallelTargetsBetweenReferences(model, groupB, groupA, rect);
            }
            if (groupA.Count == 1 && groupB.Count > 0)
            {
                return ApplyParallelTargetsToReference(model, groupA[0], groupB, rect);
            }
            if (groupB.Count == 1 && groupA.Count > 0)
            {
                return ApplyParallelTargetsToReference(model, groupB[0], groupA, rect);
            }
            return false;
        }

        /// <summary>
        /// Splits the lines into those parallel to the first line and the rest. It fails on fewer
        /// than two lines, on a degenerate line, on an empty family, or when the second family is
        /// not parallel to its own first member. Both out lists are assigned even when it returns
        /// false.
        /// </summary>
        private static bool TryGetParallelGroups(List<LineInfo> lines, out List<LineInfo> groupA, out List<LineInfo> groupB)
        {
            groupA = new List<LineInfo>();
            groupB = new List<LineInfo>();
            if (lines.Count < 2)
            {
                return false;
            }
            GeoVector2D dirA = NormalizedDirection(lines[0]);
            if (dirA * dirA < Precision.eps)
            {
                return false;
            }

            foreach (LineInfo info in lines)
            {
                GeoVector2D dir = NormalizedDirection(info);
                if (dir * dir < Precision.eps)
                {
                    return false;
                }
                if (IsParallel(dirA, dir))
                {
                    groupA.Add(info);
                }
                else
                {
                    groupB.Add(info);
                }
            }
            if (groupA.Count == 0 || groupB.Count == 0)
            {
                return false;
            }

            GeoVector2D dirB = NormalizedDirection(groupB[0]);
            if (IsParallel(dirA, dirB))
            {
                return false;
            }
            foreach (LineInfo info in groupB)
            {
                if (IsParallel(dirB, NormalizedDirection(info)) == false)
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// The two references are parallel lines. Each target that touches the rectangle is cut or
        /// extended to run exactly from reference A to reference B, provided both crossings lie on
        /// the reference segments. Example: references y=0 and y=4 and target (2,-1)-(4,5) give
        /// target parameters 1/6 and 5/6, so the new segment runs from about (2.33,0) to (3.67,4).
        /// </summary>
        private static bool ApplyParallelTargetsBetweenReferences(Model model, List<LineInfo> references, List<LineInfo> targets, BoundingRect rect)
        {
            LineInfo referenceA = references[0];
            LineInfo referenceB = references[1];
            GeoObjectList removeList = new GeoObjectList();
            GeoObjectList addList = new GeoObjectList();
            bool changed = false;
            // Start at the extreme values so the first adjusted target sets both bounds; these are
            // read only after at least one change.
            double minAminParameter = double.MaxValue;
            double maxAmaxParameter = double.MinValue;
            double minBminParameter = double.MaxValue;
            double maxBmaxParameter = double.MinValue;

            foreach (LineInfo target in targets)
            {
                if (LineInteractsWithRect(target, rect) == false)
                {
                    continue;
                }

                GeoPoint2D ipA;
                GeoPoint2D ipB;
                if (IntersectInfiniteLines(referenceA.Start2D, referenceA.End2D,
                                           target.Start2D, target.End2D, out ipA) == false)
                {
                    continue;
                }
                if (IntersectInfiniteLines(referenceB.Start2D, referenceB.End2D,
                                           target.Start2D, target.End2D, out ipB) == false)
                {
                    continue;
                }
                if (PointIsOnSegment(referenceA, ipA) == false || PointIsOnSegment(referenceB, ipB) == false)
                {
                    continue;
                }

                double parameterA = ParameterOf(target.Start2D, target.End2D, ipA);
                double parameterB = ParameterOf(target.Start2D, target.End2D, ipB);
                // Min and Max keep the segment in the target's own start-to-end direction;
                // parameters outside [0,1] extend the line.
                Line trimmed = CreateSegment(target.Line, System.Math.Min(parameterA, parameterB), System.Math.Max(parameterA, parameterB));
                if (trimmed == null)
                {
                    continue;
                }
                removeList.AddUnique(target.Line);
                addList.Add(trimmed);

                // Records where the target meets each reference, so the references can later be
                // shortened to the span the targets use.
                double refParameter = ParameterOf(referenceA.Start2D, referenceA.End2D, ipA);
                double refBParameter = ParameterOf(referenceB.Start2D, referenceB.End2D, ipB);
                minAminParameter = System.Math.Min(minAminParameter, refParameter);
                maxAmaxParameter = System.Math.Max(maxAmaxParameter, refParameter);
                minBminParameter = System.Math.Min(minBminParameter, refBParameter);
                maxBmaxParameter = System.Math.Max(maxBmaxParameter, refBParameter);
                changed = true;
            }

            if (changed == false)
            {
                return false;
            }

            // The references are shortened only when both lie completely inside the rectangle;
            // otherwise they keep their full length.
            if (AllEndpointsInRect(references, rect))
            {
                removeList.AddUnique(referenceA.Line);
                removeList.AddUnique(referenceB.Line);
                Line trimmedA = CreateSegment(referenceA.Line, minAminParameter, maxAmaxParameter);
                Line trimmedB = CreateSegment(referenceB.Line, minBminParameter, maxBmaxParameter);
                if (trimmedA != null)
                {
                    addList.Add(trimmedA);
                }
                if (trimmedB != null)
                {
                    addList.Add(trimmedB);
                }
            }

            Commit(model, removeList, addList);
            return true;
        }

        /// <summary>
        /// One reference line. Each target with one endpoint in the rectangle that stops short of
        /// the reference is extended to reach it. A target that already reaches the reference (u
        /// within [0,1]) is skipped. A target lying fully inside sets fullyInsideTarget, which
        /// later keeps the reference from being shortened.
        /// </summary>
        private static bool ApplyParallelTargetsToReference(Model model, LineInfo reference, List<LineInfo> targets, BoundingRect rect)
        {
            GeoObjectList removeList = new GeoObjectList();
            GeoObjectList addList = new GeoObjectList();
            bool changed = false;
            bool fullyInsideTarget = false;
            double minParameter = double.MaxValue;
            double maxParameter = double.MinValue;

            foreach (LineInfo target in targets)
            {
                if (HasEndpointInRect(target, rect) == false)
                {
                    continue;
                }
                if (BothEndpointsInRect(target, rect))
                {
                    fullyInsideTarget = true;
                    continue;
                }

                GeoPoint2D ip;
                if (IntersectInfiniteLines(reference.Start2D, reference.End2D,
                                           target.Start2D, target.End2D, out ip) == false)
                {
                    continue;
                }
                if (PointIsOnSegment(reference, ip) == false)
                {
                    continue;
                }
                // u is the target parameter of the meeting point; for a target (0,2)-(0,5) meeting
                // a reference at (0,0), u = -2/3.
                double u = ParameterOf(target.Start2D, target.End2D, ip);
                if (u > -ParameterEps && u < 1.0 + ParameterEps)
                {
                    continue;
                }

                // Min(0,u) and Max(1,u) keep the whole original and add only the extension, so u =
                // -2/3 gives the segment -2/3..1, from (0,0) to (0,5).
                Line trimmed = CreateSegment(target.Line, System.Math.Min(0.0, u), System.Math.Max(1.0, u));
                if (trimmed == null)
                {
                    continue;
                }
                removeList.AddUnique(target.Line);
                addList.Add(trimmed);
                // Reference parameter of the meeting point, collected to shorten the reference
                // later.
                double v = ParameterOf(reference.Start2D, reference.End2D, ip);
                minParameter = System.Math.Min(minParameter, v);
                maxParameter = System.Math.Max(maxParameter, v);
                changed = true;
            }

            if (changed == false)
            {
                return false;
            }

            // The reference is shortened to the span of the meeting points only when no target lay
            // fully inside and the reference itself is fully inside.
            if (fullyInsideTarget == false && BothEndpointsInRect(reference, rect))
            {
                removeList.AddUnique(reference.Line);
                Line referenceTrim = CreateSegment(reference.Line, minParameter, maxParameter);
                if (referenceTrim != null)
                {
                    addList.Add(referenceTrim);
                }
            }

            Commit(model, removeList, addList);
            return true;
        }

        /// <summary>
        /// Slanted counterpart of the 2-plus-2 band case. It needs exactly four lines in two
        /// families of two parallel lines each, and trims them to a closed outline, to crosses or
        /// to a thick corner depending on which endpoints lie in the rectangle.
        /// </summary>
        private static bool TryApplyParallelPairEnvelope(Model model, List<LineInfo> lines, BoundingRect rect)
        {
            if (lines.Count != 4)
            {
                return false;
            }

            GeoVector2D dirA = NormalizedDirection(lines[0]);
            if (dirA * dirA < Precision.eps)
            {
                return false;
            }
            var groupA = new List<LineInfo>();
            var groupB = new List<LineInfo>();
            foreach (LineInfo info in lines)
            {
                GeoVector2D dir = NormalizedDirection(info);
                if (dir * dir < Precision.eps)
                {
                    return false;
                }
                if (IsParallel(dirA, dir))
                {
                    groupA.Add(info);
                }
                else
                {
                    groupB.Add(info);
                }
            }
            if (groupA.Count != 2 || groupB.Count != 2)
            {
                return false;
            }
            GeoVector2D dirB = NormalizedDirection(groupB[0]);
            if (IsParallel(dirA, dirB))
            {
                return false;
            }
            foreach (LineInfo info in groupB)
            {
                if (IsParallel(dirB, NormalizedDirection(info)) == false)
                {
                    return false;
                }
            }

            // The cross product of the two unit directions; it is near zero only when the families
            // are nearly parallel, and it is the divisor below.
            double det = GeoVector2D.Area(dirA, dirB);
            if (System.Math.Abs(det) < Precision.eps)
            {
                return false;
            }

            // Cramer's rule solving p = u·dirA + v·dirB, with Area as the 2D cross product. For
            // dirA (1,0) and dirB (0,1), det is 1 and (u,v) equals (x,y).
            System.Func<GeoPoint2D, LocalPoint> toLocal = p =>
            {
                double u = GeoVector2D.Area(p - GeoPoint2D.Origin, dirB) / det;
                double v = GeoVector2D.Area(dirA, p - GeoPoint2D.Origin) / det;
                return new LocalPoint(u, v);
            };

            // Family A runs along dirA, so its lines differ in v; the highest average v comes
            // first and is called top. Family B is sorted by ascending average u, so the first is
            // left. These names hold in local coordinates, not on screen.
            groupA.Sort((a, b) => AverageV(b, toLocal).CompareTo(AverageV(a, toLocal)));
            groupB.Sort((a, b) => AverageU(a, toLocal).CompareTo(AverageU(b, toLocal)));
            LineInfo refATop = groupA[0];
            LineInfo refABottom = groupA[1];
            LineInfo refBLeft = groupB[0];
            LineInfo refBRight = groupB[1];

            // When all eight endpoints are inside, the lines are closed into a quadrilateral.
            if (AllEndpointsInRect(groupA, rect) && AllEndpointsInRect(groupB, rect))
            {
                return ApplyParallelCenterEnvelope(model, refATop, refABottom, refBLeft, refBRight);
            }
            // When no endpoint is inside, the rectangle only spans the crossings, and the cross
            // handling removes the inner box edges.
            if (HasEndpointInRect(refATop, rect) == false && HasEndpointInRect(refABottom, rect) == false &&
                HasEndpointInRect(refBLeft, rect) == false && HasEndpointInRect(refBRight, rect) == false)
            {
                return ApplyParallelCrossEnvelope(model, refATop, refABottom, refBLeft, refBRight, toLocal);
            }

            // minUCorner means both family-A lines have their low-u end inside and their high-u
            // end outside; the other three flags follow the same pattern for the other ends and
            // for family B.
            bool minUCorner = LocalMinUEndpointInRect(refATop, rect, toLocal) && LocalMinUEndpointInRect(refABottom, rect, toLocal) &&
                              LocalMaxUEndpointInRect(refATop, rect, toLocal) == false && LocalMaxUEndpointInRect(refABottom, rect, toLocal) == false;
            bool maxUCorner = LocalMaxUEndpointInRect(refATop, rect, toLocal) && LocalMaxUEndpointInRect(refABottom, rect, toLocal) &&
                              LocalMinUEndpointInRect(refATop, rect, toLocal) == false && LocalMinUEndpointInRect(refABottom, rect, toLocal) == false;
            bool maxVCorner = LocalMaxVEndpointInRect(refBLeft, rect, toLocal) && LocalMaxVEndpointInRect(refBRight, rect, toLocal) &&
                              LocalMinVEndpointInRect(refBLeft, rect, toLocal) == false && LocalMinVEndpointInRect(refBRight, rect, toLocal) == false;
            bool minVCorner = LocalMinVEndpointInRect(refBLeft, rect, toLocal) && LocalMinVEndpointInRect(refBRight, rect, toLocal) &&
                              LocalMaxVEndpointInRect(refBLeft, rect, toLocal) == false && LocalMaxVEndpointInRect(refBRight, rect, toLocal) == false;
            // One family-A flag and one family-B flag must hold; any other mix of ends inside
            // leaves the group unchanged.
            if ((minUCorner == false && maxUCorner == false) || (maxVCorner == false && minVCorner == false))
            {
                return false;
            }

            // True for the pairs (minU, maxV) and (maxU, minV), where the outer pair meets at one
            // crossing and the inner pair at the diagonally opposite crossing.
            bool sameMaxCorner = minUCorner == maxVCorner;

            GeoPoint2D ipMinUMaxV;
            GeoPoint2D ipMaxUMaxV;
            GeoPoint2D ipMinUMinV;
            GeoPoint2D ipMaxUMinV;
            if (IntersectInfiniteLines(refATop.Start2D, refATop.End2D, refBLeft.Start2D, refBLeft.End2D, out ipMinUMaxV) == false)
            {
                return false;
            }
            if (IntersectInfiniteLines(refATop.Start2D, refATop.End2D, refBRight.Start2D, refBRight.End2D, out ipMaxUMaxV) == false)
            {
                return false;
            }
            if (IntersectInfiniteLines(refABottom.Start2D, refABottom.End2D, refBLeft.Start2D, refBLeft.End2D, out ipMinUMinV) == false)
            {
                return false;
            }
            if (IntersectInfiniteLines(refABottom.Start2D, refABottom.End2D, refBRight.Start2D, refBRight.End2D, out ipMaxUMinV) == false)
            {
                return false;
            }

            // With minU and maxV, the outer corner is top∩left and the inner corner is
            // bottom∩right. With minU and minV, they are bottom∩left and top∩right.
            GeoPoint2D maxCorner = sameMaxCorner ? ipMinUMaxV : ipMaxUMaxV;
            GeoPoint2D minCorner = sameMaxCorner ? ipMaxUMinV : ipMinUMinV;
            GeoPoint2D vLowCorner = sameMaxCorner ? ipMinUMaxV : ipMinUMinV;
            GeoPoint2D vHighCorner = sameMaxCorner ? ipMaxUMinV : ipMaxUMaxV;

            GeoObjectList removeList = new GeoObjectList();
            GeoObjectList addList = new GeoObjectList();
            removeList.AddUnique(refATop.Line);
            removeList.AddUnique(refABottom.Line);
            removeList.AddUnique(refBLeft.Line);
            removeList.AddUnique(refBRight.Line);

            // Trace for minU with maxV: top keeps from top∩left to its high-u end, bottom from
            // bottom∩right to its high-u end, left from its low-v end up to top∩left, and right
            // from its low-v end up to bottom∩right.
            AddSegment(addList, refATop, minUCorner ? maxCorner : LocalMinUPoint(refATop, toLocal), minUCorner ? LocalMaxUPoint(refATop, toLocal) : maxCorner);
            AddSegment(addList, refABottom, minUCorner ? minCorner : LocalMinUPoint(refABottom, toLocal), minUCorner ? LocalMaxUPoint(refABottom, toLocal) : minCorner);
            AddSegment(addList, refBLeft, maxVCorner ? LocalMinVPoint(refBLeft, toLocal) : vLowCorner, maxVCorner ? vLowCorner : LocalMaxVPoint(refBLeft, toLocal));
            AddSegment(addList, refBRight, maxVCorner ? LocalMinVPoint(refBRight, toLocal) : vHighCorner, maxVCorner ? vHighCorner : LocalMaxVPoint(refBRight, toLocal));
            Commit(model, removeList, addList);
            return true;
        }

        /// <summary>
        /// Trims or extends each of the four lines to its two crossings with the other family,
        /// giving a closed four-sided outline; a false result means a crossing could not be
        /// computed.
        /// </summary>
        private static bool ApplyParallelCenterEnvelope(Model model, LineInfo top, LineInfo bottom, LineInfo left, LineInfo right)
        {
            GeoPoint2D topLeft;
            GeoPoint2D topRight;
            GeoPoint2D bottomLeft;
            GeoPoint2D bottomRight;
            if (IntersectInfiniteLines(top.Start2D, top.End2D, left.Start2D, left.End2D, out topLeft) == false)
            {
                return false;
            }
            if (IntersectInfiniteLines(top.Start2D, top.End2D, right.Start2D, right.End2D, out topRight) == false)
            {
                return false;
            }
            if (IntersectInfiniteLines(bottom.Start2D, bottom.End2D, left.Start2D, left.End2D, out bottomLeft) == false)
            {
                return false;
            }
            if (IntersectInfiniteLines(bottom.Start2D, bottom.End2D, right.Start2D, right.End2D, out bottomRight) == false)
            {
                return false;
            }

            GeoObjectList removeList = new GeoObjectList();
            GeoObjectList addList = new GeoObjectList();
            removeList.AddUnique(top.Line);
            removeList.AddUnique(bottom.Line);
            removeList.AddUnique(left.Line);
            removeList.AddUnique(right.Line);
            AddSegment(addList, top, topLeft, topRight);
            AddSegment(addList, bottom, bottomLeft, bottomRight);
            AddSegment(addList, left, bottomLeft, topLeft);
            AddSegment(addList, right, bottomRight, topRight);
            Commit(model, removeList, addList);
            return true;
        }

        /// <summary>
        /// Keeps only the stubs beyond the crossings and drops the four edges of the inner box. For
        /// example, the top line keeps its low-u end up to top∩left and from top∩right to its
        /// high-u end; zero-length stubs are skipped by AddSegment.
        /// </summary>
        private static bool ApplyParallelCrossEnvelope(Model model, LineInfo top, LineInfo bottom, LineInfo left, LineInfo right, System.Func<GeoPoint2D, LocalPoint> toLocal)
        {
            GeoPoint2D topLeft;
            GeoPoint2D topRight;
            GeoPoint2D bottomLeft;
            GeoPoint2D bottomRight;
            if (IntersectInfiniteLines(top.Start2D, top.End2D, left.Start2D, left.End2D, out topLeft) == false)
            {
                return false;
            }
            if (IntersectInfiniteLines(top.Start2D, top.End2D, right.Start2D, right.End2D, out topRight) == false)
            {
                return false;
            }
            if (IntersectInfiniteLines(bottom.Start2D, bottom.End2D, left.Start2D, left.End2D, out bottomLeft) == false)
            {
                return false;
            }
            if (IntersectInfiniteLines(bottom.Start2D, bottom.End2D, right.Start2D, right.End2D, out bottomRight) == false)
            {
                return false;
            }

            GeoObjectList removeList = new GeoObjectList();
            GeoObjectList addList = new GeoObjectList();
            removeList.AddUnique(top.Line);
            removeList.AddUnique(bottom.Line);
            removeList.AddUnique(left.Line);
            removeList.AddUnique(right.Line);

            AddSegment(addList, top, LocalMinUPoint(top, toLocal), topLeft);
            AddSegment(addList, top, topRight, LocalMaxUPoint(top, toLocal));
            AddSegment(addList, bottom, LocalMinUPoint(bottom, toLocal), bottomLeft);
            AddSegment(addList, bottom, bottomRight, LocalMaxUPoint(bottom, toLocal));
            AddSegment(addList, left, LocalMinVPoint(left, toLocal), bottomLeft);
            AddSegment(addList, left, topLeft, LocalMaxVPoint(left, toLocal));
            AddSegment(addList, right, LocalMinVPoint(right, toLocal), bottomRight);
            AddSegment(addList, right, topRight, LocalMaxVPoint(right, toLocal));
            Commit(model, removeList, addList);
            return true;
        }

        /// <summary>
        /// The two horizontals are the references. Each vertical touching the rectangle whose x
        /// falls within both horizontals is cut or extended to span exactly between them. Example:
        /// horizontals y=10 and y=0 over x 0..20, with a vertical x=5 from y=2 to 15, give
        /// parameters 8/13 and -2/13, so the new segment runs from (5,0) to (5,10).
        /// </summary>
        private static bool ApplyExtendVerticalsBetweenHorizontals(Model model, List<LineInfo> references, List<LineInfo> targets, BoundingRect rect)
        {
            // Sorts the caller's list in place, highest y first. Each line's y is read from
            // Start2D, since both ends of a horizontal share it within Precision.eps.
            references.Sort((a, b) => b.Start2D.y.CompareTo(a.Start2D.y));
            LineInfo upper = references[0];
            LineInfo lower = references[1];
            double upperY = upper.Start2D.y;
            double lowerY = lower.Start2D.y;
            GeoObjectList removeList = new GeoObjectList();
            GeoObjectList addList = new GeoObjectList();
            bool changed = false;
            double minX = double.MaxValue;
            double maxX = double.MinValue;

            foreach (LineInfo target in targets)
            {
                if (LineInteractsWithRect(target, rect) == false)
                {
                    continue;
                }

                GeoPoint2D upperPoint = new GeoPoint2D(target.Start2D.x, upperY);
                GeoPoint2D lowerPoint = new GeoPoint2D(target.Start2D.x, lowerY);
                // Skips a target whose x lies beyond either horizontal's ends, with ParameterEps
                // slack.
                if (PointIsOnSegment(upper, upperPoint) == false || PointIsOnSegment(lower, lowerPoint) == false)
                {
                    continue;
                }

                double upperParameter = ParameterOf(target.Start2D, target.End2D, upperPoint);
                double lowerParameter = ParameterOf(target.Start2D, target.End2D, lowerPoint);
                Line trimmed = CreateSegment(target.Line, System.Math.Min(upperParameter, lowerParameter), System.Math.Max(upperParameter, lowerParameter));
                if (trimmed == null)
                {
                    continue;
                }
                removeList.AddUnique(target.Line);
                addList.Add(trimmed);
                minX = System.Math.Min(minX, target.Start2D.x);
                maxX = System.Math.Max(maxX, target.Start2D.x);
                changed = true;
            }

            if (changed == false)
            {
                return false;
            }

            // When both horizontals lie fully inside the rectangle, they are shortened to the x
            // range of the adjusted verticals.
            if (AllEndpointsInRect(references, rect))
            {
                removeList.AddUnique(upper.Line);
                removeList.AddUnique(lower.Line);
                AddSegment(addList, upper, new GeoPoint2D(minX, upperY), new GeoPoint2D(maxX, upperY));
                AddSegment(addList, lower, new GeoPoint2D(minX, lowerY), new GeoPoint2D(maxX, lowerY));
            }

            Commit(model, removeList, addList);
            return true;
        }

        /// <summary>
        /// Mirror of ApplyExtendVerticalsBetweenHorizontals with the axes swapped: two verticals,
        /// sorted left to right in place, and horizontal targets cut or extended to span between
        /// them.
        /// </summary>
        private static bool ApplyExtendHorizontalsBetweenVerticals(Model model, List<LineInfo> references, List<LineInfo> targets, BoundingRect rect)
        {
            references.Sort((a, b) => a.Start2D.x.CompareTo(b.Start2D.x));
            LineInfo left = references[0];
            LineInfo right = references[1];
            double leftX = left.Start2D.x;
            double rightX = right.Start2D.x;
            GeoObjectList removeList = new GeoObjectList();
            GeoObjectList addList = new GeoObjectList();
            bool changed = false;
            double minY = double.MaxValue;
            double maxY = double.MinValue;

            foreach (LineInfo target in targets)
            {
                if (LineInteractsWithRect(target, rect) == false)
                {
                    continue;
                }

                GeoPoint2D leftPoint = new GeoPoint2D(leftX, target.Start2D.y);
                GeoPoint2D rightPoint = new GeoPoint2D(rightX, target.Start2D.y);
                if (PointIsOnSegment(left, leftPoint) == false || PointIsOnSegment(right, rightPoint) == false)
                {
                    continue;
                }

                double leftParameter = ParameterOf(target.Start2D, target.End2D, leftPoint);
                double rightParameter = ParameterOf(target.Start2D, target.End2D, rightPoint);
                Line trimmed = CreateSegment(target.Line, System.Math.Min(leftParameter, rightParameter), System.Math.Max(leftParameter, rightParameter));
                if (trimmed == null)
                {
                    continue;
                }
                removeList.AddUnique(target.Line);
                addList.Add(trimmed);
                minY = System.Math.Min(minY, target.Start2D.y);
                maxY = System.Math.Max(maxY, target.Start2D.y);
                changed = true;
            }

            if (changed == false)
            {
                return false;
            }

            if (AllEndpointsInRect(references, rect))
            {
                removeList.AddUnique(left.Line);
                removeList.AddUnique(right.Line);
                AddSegment(addList, left, new GeoPoint2D(leftX, minY), new GeoPoint2D(leftX, maxY));
                AddSegment(addList, right, new GeoPoint2D(rightX, minY), new GeoPoint2D(rightX, maxY));
            }

            Commit(model, removeList, addList);
            return true;
        }

        /// <summary>
        /// Single horizontal reference. Each vertical with exactly one endpoint in the rectangle
        /// that stops short of the reference is extended to it, keeping its full length. Example:
        /// reference y=0 over x -5..5 and target (2,3)-(2,8) give u = -0.6 and the new segment
        /// (2,0)-(2,8).
        /// </summary>
        private static bool ApplyExtendVerticalsToHorizontal(Model model, LineInfo reference, List<LineInfo> targets, BoundingRect rect)
        {
            double referenceY = reference.Start2D.y;
            GeoObjectList removeList = new GeoObjectList();
            GeoObjectList addList = new GeoObjectList();
            bool changed = false;
            bool fullyInsideTarget = false;
            double minX = double.MaxValue;
            double maxX = double.MinValue;

            foreach (LineInfo target in targets)
            {
                // The endpoint test here uses Precision.eps slack, while the fully-inside test
                // below uses SelectionEndpointEps.
                if (rect.ContainsEps(target.Start2D, Precision.eps) == false &&
                    rect.ContainsEps(target.End2D, Precision.eps) == false)
                {
                    continue;
                }
                if (BothEndpointsInRect(target, rect))
                {
                    fullyInsideTarget = true;
                    continue;
                }

                GeoPoint2D ip = new GeoPoint2D(target.Start2D.x, referenceY);
                if (PointIsOnSegment(reference, ip) == false)
                {
                    continue;
                }
                double u = ParameterOf(target.Start2D, target.End2D, ip);
                // A target that already reaches or crosses the reference is left alone.
                if (u > -ParameterEps && u < 1.0 + ParameterEps)
                {
                    continue;
                }

                Line trimmed = CreateSegment(target.Line, System.Math.Min(0.0, u), System.Math.Max(1.0, u));
                if (trimmed == null)
                {
                    continue;
                }
                removeList.AddUnique(target.Line);
                addList.Add(trimmed);
                minX = System.Math.Min(minX, target.Start2D.x);
                maxX = System.Math.Max(maxX, target.Start2D.x);
                changed = true;
            }

            if (changed == false)
            {
                return false;
            }

            // The reference is shortened to the x range of the extended targets only when no
            // target lay fully inside and the reference itself is fully inside.
            if (fullyInsideTarget == false && BothEndpointsInRect(reference, rect))
            {
                removeList.AddUnique(reference.Line);
                AddSegment(addList, reference, new GeoPoint2D(minX, referenceY), new GeoPoint2D(maxX, referenceY));
            }

            Commit(model, removeList, addList);
            return true;
        }

        /// <summary>
        /// Mirror of ApplyExtendVerticalsToHorizontal with a single vertical reference and
        /// horizontal targets extended sideways to reach it.
        /// </summary>
        private static bool ApplyExtendHorizontalsToVertical(Model model, LineInfo reference, List<LineInfo> targets, BoundingRect rect)
        {
            double referenceX = reference.Start2D.x;
            GeoObjectList removeList = new GeoObjectList();
            GeoObjectList addList = new GeoObjectList();
            bool changed = false;
            bool fullyInsideTarget = false;
            double minY = double.MaxValue;
            double maxY = double.MinValue;

            foreach (LineInfo target in targets)
            {
                if (rect.ContainsEps(target.Start2D, Precision.eps) == false &&
                    rect.ContainsEps(target.End2D, Precision.eps) == false)
                {
                    continue;
                }
                if (BothEndpointsInRect(target, rect))
                {
                    fullyInsideTarget = true;
                    continue;
                }

                GeoPoint2D ip = new GeoPoint2D(referenceX, target.Start2D.y);
                if (PointIsOnSegment(reference, ip) == false)
                {
                    continue;
                }
                double u = ParameterOf(target.Start2D, target.End2D, ip);
                if (u > -ParameterEps && u < 1.0 + ParameterEps)
                {
                    continue;
                }

                Line trimmed = CreateSegment(target.Line, System.Math.Min(0.0, u), System.Math.Max(1.0, u));
                if (trimmed == null)
                {
                    continue;
                }
                removeList.AddUnique(target.Line);
                addList.Add(trimmed);
                minY = System.Math.Min(minY, target.Start2D.y);
                maxY = System.Math.Max(maxY, target.Start2D.y);
                changed = true;
            }

            if (changed == false)
            {
                return false;
            }

            if (fullyInsideTarget == false && BothEndpointsInRect(reference, rect))
            {
                removeList.AddUnique(reference.Line);
                AddSegment(addList, reference, new GeoPoint2D(referenceX, minY), new GeoPoint2D(referenceX, maxY));
            }

            Commit(model, removeList, addList);
            return true;
        }

        /// <summary>
        /// Exactly two horizontals and two verticals. With every endpoint inside, the lines are
        /// closed into a rectangle. With no endpoint inside, the inner box is cut out. With ends
        /// inside on one side of each pair, a thick corner is formed. Other mixes give false.
        /// </summary>
        private static bool TryApplySimpleOrthogonalBandEnvelope(Model model, List<LineInfo> horizontal, List<LineInfo> vertical, BoundingRect rect)
        {
            if (horizontal.Count != 2 || vertical.Count != 2)
            {
                return false;
            }

            if (AllEndpointsInRect(horizontal, rect) && AllEndpointsInRect(vertical, rect))
            {
                return ApplyCenterRectangleEnvelope(model, horizontal, vertical);
            }

            // Computed before the in-place sort below; the sort does not change these results.
            bool horizontalHasEndpointInside = HasEndpointInRect(horizontal[0], rect) || HasEndpointInRect(horizontal[1], rect);
            bool verticalHasEndpointInside = HasEndpointInRect(vertical[0], rect) || HasEndpointInRect(vertical[1], rect);
            // Sorts the caller's lists in place, top first and then left first; later strategies
            // in ApplyOrthogonalEnvelope see this order.
            horizontal.Sort((a, b) => b.Start2D.y.CompareTo(a.Start2D.y));
            vertical.Sort((a, b) => a.Start2D.x.CompareTo(b.Start2D.x));
            LineInfo top = horizontal[0];
            LineInfo bottom = horizontal[1];
            LineInfo left = vertical[0];
            LineInfo right = vertical[1];
            double topY = top.Start2D.y;
            double bottomY = bottom.Start2D.y;
            double leftX = left.Start2D.x;
            double rightX = right.Start2D.x;

            if (horizontalHasEndpointInside == false && verticalHasEndpointInside == false)
            {
                return ApplyCrossIntersectionEnvelope(model, top, bottom, left, right);
            }
            // When only one family has an endpoint inside, this case does not apply.
            if (horizontalHasEndpointInside == false || verticalHasEndpointInside == false)
            {
                return false;
            }

            // Same corner flags as in TryApplyParallelPairEnvelope, using plain x for the
            // horizontals and plain y for the verticals.
            bool minUCorner = HorizontalLeftEndpointInRect(top, rect) && HorizontalLeftEndpointInRect(bottom, rect) &&
                              HorizontalRightEndpointInRect(top, rect) == false && HorizontalRightEndpointInRect(bottom, rect) == false;
            bool maxUCorner = HorizontalRightEndpointInRect(top, rect) && HorizontalRightEndpointInRect(bottom, rect) &&
                              HorizontalLeftEndpointInRect(top, rect) == false && HorizontalLeftEndpointInRect(bottom, rect) == false;
            bool maxVCorner = VerticalTopEndpointInRect(left, rect) && VerticalTopEndpointInRect(right, rect) &&
                              VerticalBottomEndpointInRect(left, rect) == false && VerticalBottomEndpointInRect(right, rect) == false;
            bool minVCorner = VerticalBottomEndpointInRect(left, rect) && VerticalBottomEndpointInRect(right, rect) &&
                              VerticalTopEndpointInRect(left, rect) == false && VerticalTopEndpointInRect(right, rect) == false;
            if ((minUCorner == false && maxUCorner == false) || (maxVCorner == false && minVCorner == false))
            {
                return false;
            }

            bool sameMaxCorner = minUCorner == maxVCorner;
            // With minU and maxV, the outer corner is (leftX, topY) and the inner corner is
            // (rightX, bottomY). With minU and minV, they are (rightX, topY) and (leftX, bottomY).
            GeoPoint2D maxCorner = sameMaxCorner ? new GeoPoint2D(leftX, topY) : new GeoPoint2D(rightX, topY);
            GeoPoint2D minCorner = sameMaxCorner ? new GeoPoint2D(rightX, bottomY) : new GeoPoint2D(leftX, bottomY);
            // Unlike the slanted case, both corners must already lie on the existing segments, so
            // this case trims but never extends.
            if (PointIsOnSegment(top, maxCorner) == false || PointIsOnSegment(sameMaxCorner ? left : right, maxCorner) == false)
            {
                return false;
            }
            if (PointIsOnSegment(bottom, minCorner) == false || PointIsOnSegment(sameMaxCorner ? right : left, minCorner) == false)
            {
                return false;
            }

            GeoObjectList removeList = new GeoObjectList();
            GeoObjectList addList = new GeoObjectList();
            removeList.AddUnique(top.Line);
            removeList.AddUnique(bottom.Line);
            removeList.AddUnique(left.Line);
            removeList.AddUnique(right.Line);

            double topMin = System.Math.Min(top.Start2D.x, top.End2D.x);
            double topMax = System.Math.Max(top.Start2D.x, top.End2D.x);
            double bottomMin = System.Math.Min(bottom.Start2D.x, bottom.End2D.x);
            double bottomMax = System.Math.Max(bottom.Start2D.x, bottom.End2D.x);
            double leftMin = System.Math.Min(left.Start2D.y, left.End2D.y);
            double leftMax = System.Math.Max(left.Start2D.y, left.End2D.y);
            double rightMin = System.Math.Min(right.Start2D.y, right.End2D.y);
            double rightMax = System.Math.Max(right.Start2D.y, right.End2D.y);

            double topKeepX = sameMaxCorner ? leftX : rightX;
            double bottomKeepX = sameMaxCorner ? rightX : leftX;
            double leftKeepY = sameMaxCorner ? topY : bottomY;
            double rightKeepY = sameMaxCorner ? bottomY : topY;

            // Trace: top y=10 over x -2..20, bottom y=8 over 1..20, left x=0 over y -20..12, right
            // x=2 over -20..9, with the left ends and top ends inside. The result is top 0..20,
            // bottom 2..20, left -20..10 and right -20..8.
            if (minUCorner)
            {
                AddSegment(addList, top, new GeoPoint2D(topKeepX, topY), new GeoPoint2D(topMax, topY));
                AddSegment(addList, bottom, new GeoPoint2D(bottomKeepX, bottomY), new GeoPoint2D(bottomMax, bottomY));
            }
            else
            {
                AddSegment(addList, top, new GeoPoint2D(topMin, topY), new GeoPoint2D(topKeepX, topY));
                AddSegment(addList, bottom, new GeoPoint2D(bottomMin, bottomY), new GeoPoint2D(bottomKeepX, bottomY));
            }

            if (maxVCorner)
            {
                AddSegment(addList, left, new GeoPoint2D(leftX, leftMin), new GeoPoint2D(leftX, leftKeepY));
                AddSegment(addList, right, new GeoPoint2D(rightX, rightMin), new GeoPoint2D(rightX, rightKeepY));
            }
            else
            {
                AddSegment(addList, left, new GeoPoint2D(leftX, leftKeepY), new GeoPoint2D(leftX, leftMax));
                AddSegment(addList, right, new GeoPoint2D(rightX, rightKeepY), new GeoPoint2D(rightX, rightMax));
            }

            Commit(model, removeList, addList);
            return true;
        }

        /// <summary>
        /// All four crossings must lie on the segments. Each line keeps only its parts outside the
        /// inner box; for example, top y=5 over x 0..10 with verticals at 3 and 7 keeps 0..3 and
        /// 7..10.
        /// </summary>
        private static bool ApplyCrossIntersectionEnvelope(Model model, LineInfo top, LineInfo bottom, LineInfo left, LineInfo right)
        {
            double topY = top.Start2D.y;
            double bottomY = bottom.Start2D.y;
            double leftX = left.Start2D.x;
            double rightX = right.Start2D.x;

            if (PointIsOnSegment(top, new GeoPoint2D(leftX, topY)) == false)
            {
                return false;
            }
            if (PointIsOnSegment(top, new GeoPoint2D(rightX, topY)) == false)
            {
                return false;
            }
            if (PointIsOnSegment(bottom, new GeoPoint2D(leftX, bottomY)) == false)
            {
                return false;
            }
            if (PointIsOnSegment(bottom, new GeoPoint2D(rightX, bottomY)) == false)
            {
                return false;
            }
            if (PointIsOnSegment(left, new GeoPoint2D(leftX, topY)) == false)
            {
                return false;
            }
            if (PointIsOnSegment(left, new GeoPoint2D(leftX, bottomY)) == false)
            {
                return false;
            }
            if (PointIsOnSegment(right, new GeoPoint2D(rightX, topY)) == false)
            {
                return false;
            }
            if (PointIsOnSegment(right, new GeoPoint2D(rightX, bottomY)) == false)
            {
                return false;
            }

            GeoObjectList removeList = new GeoObjectList();
            GeoObjectList addList = new GeoObjectList();
            removeList.AddUnique(top.Line);
            removeList.AddUnique(bottom.Line);
            removeList.AddUnique(left.Line);
            removeList.AddUnique(right.Line);
            AddHorizontalOutsideSegments(addList, top, leftX, rightX);
            AddHorizontalOutsideSegments(addList, bottom, leftX, rightX);
            AddVerticalOutsideSegments(addList, left, bottomY, topY);
            AddVerticalOutsideSegments(addList, right, bottomY, topY);
            Commit(model, removeList, addList);
            return true;
        }

        /// <summary>
        /// Adds the parts of a horizontal to the left of leftX and to the right of rightX; a part
        /// that ends exactly at a crossing has zero length and is skipped by AddSegment.
        /// </summary>
        private static void AddHorizontalOutsideSegments(GeoObjectList add, LineInfo info, double leftX, double rightX)
        {
            double y = info.Start2D.y;
            double min = System.Math.Min(info.Start2D.x, info.End2D.x);
            double max = System.Math.Max(info.Start2D.x, info.End2D.x);
            AddSegment(add, info, new GeoPoint2D(min, y), new GeoPoint2D(leftX, y));
            AddSegment(add, info, new GeoPoint2D(rightX, y), new GeoPoint2D(max, y));
        }

        /// <summary>
        /// Vertical version of the outer-part split, keeping the parts below bottomY and above
        /// topY.
        /// </summary>
        private static void AddVerticalOutsideSegments(GeoObjectList add, LineInfo info, double bottomY, double topY)
        {
            double x = info.Start2D.x;
            double min = System.Math.Min(info.Start2D.y, info.End2D.y);
            double max = System.Math.Max(info.Start2D.y, info.End2D.y);
            AddSegment(add, info, new GeoPoint2D(x, min), new GeoPoint2D(x, bottomY));
            AddSegment(add, info, new GeoPoint2D(x, topY), new GeoPoint2D(x, max));
        }

        /// <summary>
        /// Unit direction of the projected segment, or the null vector for a segment shorter than
        /// Precision.eps; callers detect that case by its squared length.
        /// </summary>
        private static GeoVector2D NormalizedDirection(LineInfo info)
        {
            GeoVector2D dir = info.End2D - info.Start2D;
            double length = System.Math.Sqrt(dir * dir);
            if (length < Precision.eps)
            {
                return GeoVector2D.NullVector;
            }
            return new GeoVector2D(dir.x / length, dir.y / length);
        }

        /// <summary>
        /// The cross product of two unit vectors is the sine of the angle between them, so
        /// directions within about 1e-6 radians, in either orientation, count as parallel.
        /// </summary>
        private static bool IsParallel(GeoVector2D a, GeoVector2D b)
        {
            return System.Math.Abs(GeoVector2D.Area(a, b)) < 1e-6;
        }

        /// <summary>
        /// Coordinates in the skewed frame spanned by the two line families, produced by the
        /// toLocal function built in TryApplyParallelPairEnvelope.
        /// </summary>
        private struct LocalPoint
        {
            public LocalPoint(double u, double v)
            {
                U = u;
                V = v;
            }

            public double U { get; }
            public double V { get; }
        }

        /// <summary>
        /// Midpoint u of the line in local coordinates; used only for ordering the lines.
        /// </summary>
        private static double AverageU(LineInfo info, System.Func<GeoPoint2D, LocalPoint> toLocal)
        {
            return (toLocal(info.Start2D).U + toLocal(info.End2D).U) * 0.5;
        }

        private static double AverageV(LineInfo info, System.Func<GeoPoint2D, LocalPoint> toLocal)
        {
            return (toLocal(info.Start2D).V + toLocal(info.End2D).V) * 0.5;
        }

        /// <summary>
        /// Endpoint with the smaller local u; on a tie, Start2D is returned. The three helpers that
        /// follow pick the larger u, the smaller v and the larger v in the same way.
        /// </summary>
        private static GeoPoint2D LocalMinUPoint(LineInfo info, System.Func<GeoPoint2D, LocalPoint> toLocal)
        {
            return toLocal(info.Start2D).U <= toLocal(info.End2D).U ? info.Start2D : info.End2D;
        }

        private static GeoPoint2D LocalMaxUPoint(LineInfo info, System.Func<GeoPoint2D, LocalPoint> toLocal)
        {
            return toLocal(info.Start2D).U >= toLocal(info.End2D).U ? info.Start2D : info.End2D;
        }

        private static GeoPoint2D LocalMinVPoint(LineInfo info, System.Func<GeoPoint2D, LocalPoint> toLocal)
        {
            return toLocal(info.Start2D).V <= toLocal(info.End2D).V ? info.Start2D : info.End2D;
        }

        private static GeoPoint2D LocalMaxVPoint(LineInfo info, System.Func<GeoPoint2D, LocalPoint> toLocal)
        {
            return toLocal(info.Start2D).V >= toLocal(info.End2D).V ? info.Start2D : info.End2D;
        }

        /// <summary>
        /// Endpoint tests in local terms, all with the SelectionEndpointEps tolerance.
        /// </summary>
        private static bool LocalMinUEndpointInRect(LineInfo info, BoundingRect rect, System.Func<GeoPoint2D, LocalPoint> toLocal)
        {
            return rect.ContainsEps(LocalMinUPoint(info, toLocal), SelectionEndpointEps);
        }

        private static bool LocalMaxUEndpointInRect(LineInfo info, BoundingRect rect, System.Func<GeoPoint2D, LocalPoint> toLocal)
        {
            return rect.ContainsEps(LocalMaxUPoint(info, toLocal), SelectionEndpointEps);
        }

        private static bool LocalMinVEndpointInRect(LineInfo info, BoundingRect rect, System.Func<GeoPoint2D, LocalPoint> toLocal)
        {
            return rect.ContainsEps(LocalMinVPoint(info, toLocal), SelectionEndpointEps);
        }

        private static bool LocalMaxVEndpointInRect(LineInfo info, BoundingRect rect, System.Func<GeoPoint2D, LocalPoint> toLocal)
        {
            return rect.ContainsEps(LocalMaxVPoint(info, toLocal), SelectionEndpointEps);
        }

        /// <summary>
        /// Closes two horizontals and two verticals, with all endpoints inside, into an exact
        /// rectangle. After the sorts, bottomY holds the upper line's y and topY the lower one's.
        /// Example: horizontals y=10 over 0..12 and y=2 over -1..11, with verticals x=1 and x=9
        /// reaching both, give the rectangle (1,2)-(9,10).
        /// </summary>
        private static bool ApplyCenterRectangleEnvelope(Model model, List<LineInfo> horizontal, List<LineInfo> vertical)
        {
            horizontal.Sort((a, b) => b.Start2D.y.CompareTo(a.Start2D.y));
            vertical.Sort((a, b) => a.Start2D.x.CompareTo(b.Start2D.x));
            LineInfo top = horizontal[0];
            LineInfo bottom = horizontal[1];
            LineInfo left = vertical[0];
            LineInfo right = vertical[1];
            double bottomY = top.Start2D.y;
            double topY = bottom.Start2D.y;
            double leftX = left.Start2D.x;
            double rightX = right.Start2D.x;

            // Every corner must lie on both of its lines, so this case trims but never extends.
            if (PointIsOnSegment(top, new GeoPoint2D(leftX, bottomY)) == false)
            {
                return false;
            }
            if (PointIsOnSegment(top, new GeoPoint2D(rightX, bottomY)) == false)
            {
                return false;
            }
            if (PointIsOnSegment(bottom, new GeoPoint2D(leftX, topY)) == false)
            {
                return false;
            }
            if (PointIsOnSegment(bottom, new GeoPoint2D(rightX, topY)) == false)
            {
                return false;
            }
            if (PointIsOnSegment(left, new GeoPoint2D(leftX, bottomY)) == false)
            {
                return false;
            }
            if (PointIsOnSegment(left, new GeoPoint2D(leftX, topY)) == false)
            {
                return false;
            }
            if (PointIsOnSegment(right, new GeoPoint2D(rightX, bottomY)) == false)
            {
                return false;
            }
            if (PointIsOnSegment(right, new GeoPoint2D(rightX, topY)) == false)
            {
                return false;
            }

            GeoObjectList removeList = new GeoObjectList();
            GeoObjectList addList = new GeoObjectList();
            removeList.AddUnique(top.Line);
            removeList.AddUnique(bottom.Line);
            removeList.AddUnique(left.Line);
            removeList.AddUnique(right.Line);
            AddSegment(addList, top, new GeoPoint2D(leftX, bottomY), new GeoPoint2D(rightX, bottomY));
            AddSegment(addList, bottom, new GeoPoint2D(leftX, topY), new GeoPoint2D(rightX, topY));
            AddSegment(addList, left, new GeoPoint2D(leftX, topY), new GeoPoint2D(leftX, bottomY));
            AddSegment(addList, right, new GeoPoint2D(rightX, topY), new GeoPoint2D(rightX, bottomY));
            Commit(model, removeList, addList);
            return true;
        }

        /// <summary>
        /// True for an empty list; otherwise every line needs both endpoints inside.
        /// </summary>
        private static bool AllEndpointsInRect(List<LineInfo> lines, BoundingRect rect)
        {
            foreach (LineInfo info in lines)
            {
                if (BothEndpointsInRect(info, rect) == false)
                {
                    return false;
                }
            }
            return true;
        }

        private static bool BothEndpointsInRect(LineInfo info, BoundingRect rect)
        {
            return rect.ContainsEps(info.Start2D, SelectionEndpointEps) &&
                   rect.ContainsEps(info.End2D, SelectionEndpointEps);
        }

        private static bool HasEndpointInRect(LineInfo info, BoundingRect rect)
        {
            return rect.ContainsEps(info.Start2D, SelectionEndpointEps) ||
                   rect.ContainsEps(info.End2D, SelectionEndpointEps);
        }

        /// <summary>
        /// Leftmost endpoint of a horizontal; when both x values are equal, Start2D is taken. The
        /// three helpers that follow pick the rightmost, top and bottom endpoints the same way.
        /// </summary>
        private static bool HorizontalLeftEndpointInRect(LineInfo info, BoundingRect rect)
        {
            GeoPoint2D left = info.Start2D.x <= info.End2D.x ? info.Start2D : info.End2D;
            return rect.ContainsEps(left, SelectionEndpointEps);
        }

        private static bool HorizontalRightEndpointInRect(LineInfo info, BoundingRect rect)
        {
            GeoPoint2D right = info.Start2D.x >= info.End2D.x ? info.Start2D : info.End2D;
            return rect.ContainsEps(right, SelectionEndpointEps);
        }

        private static bool VerticalTopEndpointInRect(LineInfo info, BoundingRect rect)
        {
            GeoPoint2D top = info.Start2D.y >= info.End2D.y ? info.Start2D : info.End2D;
            return rect.ContainsEps(top, SelectionEndpointEps);
        }

        private static bool VerticalBottomEndpointInRect(LineInfo info, BoundingRect rect)
        {
            GeoPoint2D bottom = info.Start2D.y <= info.End2D.y ? info.Start2D : info.End2D;
            return rect.ContainsEps(bottom, SelectionEndpointEps);
        }

        /// <summary>
        /// An endpoint inside with SelectionEndpointEps slack, or any overlap found by clipping the
        /// segment.
        /// </summary>
        private static bool LineInteractsWithRect(LineInfo info, BoundingRect rect)
        {
            if (HasEndpointInRect(info, rect))
            {
                return true;
            }
            double t0, t1;
            return ClipSegmentToRect(info.Start2D, info.End2D, rect, out t0, out t1);
        }

        /// <summary>
        /// Checks only the projected parameter, not the distance from the line, so callers pass
        /// points built on the line's own carrier from its x or y.
        /// </summary>
        private static bool PointIsOnSegment(LineInfo info, GeoPoint2D point)
        {
            double u = ParameterOf(info.Start2D, info.End2D, point);
            return u > -ParameterEps && u < 1.0 + ParameterEps;
        }

        /// <summary>
        /// Turns two plane points into parameters on the original projected segment and builds the
        /// piece from the 3D source line, so the result lies on the original line. Point order does
        /// not matter, and coincident points add nothing.
        /// </summary>
        private static void AddSegment(GeoObjectList add, LineInfo info, GeoPoint2D start, GeoPoint2D end)
        {
            if ((end | start) < Precision.eps)
            {
                return;
            }
            double t0 = ParameterOf(info.Start2D, info.End2D, start);
            double t1 = ParameterOf(info.Start2D, info.End2D, end);
            Line line = CreateSegment(info.Line, System.Math.Min(t0, t1), System.Math.Max(t0, t1));
            if (line != null)
            {
                add.Add(line);
            }
        }

        /// <summary>
        /// For axis-aligned lines the crossing is simply (vertical x, horizontal y); both
        /// parameters may fall outside [0,1].
        /// </summary>
        private static bool TryIntersectHorizontalVertical(LineInfo horizontal, LineInfo vertical, out GeoPoint2D ip, out double horizontalParameter, out double verticalParameter)
        {
            double y = horizontal.Start2D.y;
            double x = vertical.Start2D.x;
            ip = new GeoPoint2D(x, y);
            horizontalParameter = ParameterOf(horizontal.Start2D, horizontal.End2D, ip);
            verticalParameter = ParameterOf(vertical.Start2D, vertical.End2D, ip);
            return true;
        }

        /// <summary>
        /// A horizontal piece is inner when the cells directly below and above it are occupied; a
        /// vertical piece is inner when the cells to its left and right are. Pieces off the grid or
        /// slanted count as outer.
        /// </summary>
        private static bool IsInternalBoundarySegment(GeoPoint2D start, GeoPoint2D end, List<double> xs, List<double> ys, bool[,] occupied)
        {
            double midX = (start.x + end.x) * 0.5;
            double midY = (start.y + end.y) * 0.5;
            if (System.Math.Abs(start.y - end.y) < Precision.eps)
            {
                int ix = FindInterval(xs, midX);
                int yIndex = FindCoordinate(ys, start.y);
                if (ix < 0 || yIndex < 0)
                {
                    return false;
                }
                // A piece on the lowest grid row has no cell below it, so it is never inner; the
                // same holds for the highest row and for the outer columns.
                bool below = yIndex > 0 && occupied[ix, yIndex - 1];
                bool above = yIndex < ys.Count - 1 && occupied[ix, yIndex];
                return below && above;
            }
            if (System.Math.Abs(start.x - end.x) < Precision.eps)
            {
                int xIndex = FindCoordinate(xs, start.x);
                int iy = FindInterval(ys, midY);
                if (xIndex < 0 || iy < 0)
                {
                    return false;
                }
                bool left = xIndex > 0 && occupied[xIndex - 1, iy];
                bool right = xIndex < xs.Count - 1 && occupied[xIndex, iy];
                return left && right;
            }
            return false;
        }

        /// <summary>
        /// True when some horizontal at height y spans the whole interval from x0 to x1 within
        /// Precision.eps; lines that only partly cover it do not count.
        /// </summary>
        private static bool HasHorizontalCoverage(List<LineInfo> horizontal, double y, double x0, double x1)
        {
            foreach (LineInfo info in horizontal)
            {
                if (System.Math.Abs(info.Start2D.y - y) <= Precision.eps)
                {
                    double minx = System.Math.Min(info.Start2D.x, info.End2D.x);
                    double maxx = System.Math.Max(info.Start2D.x, info.End2D.x);
                    if (minx <= x0 + Precision.eps && maxx >= x1 - Precision.eps)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        private static bool HasVerticalCoverage(List<LineInfo> vertical, double x, double y0, double y1)
        {
            foreach (LineInfo info in vertical)
            {
                if (System.Math.Abs(info.Start2D.x - x) <= Precision.eps)
                {
                    double miny = System.Math.Min(info.Start2D.y, info.End2D.y);
                    double maxy = System.Math.Max(info.Start2D.y, info.End2D.y);
                    if (miny <= y0 + Precision.eps && maxy >= y1 - Precision.eps)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Index of the first entry within Precision.eps of value, or -1; this is a linear scan and
        /// needs no sorting.
        /// </summary>
        private static int FindCoordinate(List<double> coordinates, double value)
        {
            for (int i = 0; i < coordinates.Count; ++i)
            {
                if (System.Math.Abs(coordinates[i] - value) < Precision.eps)
                {
                    return i;
                }
            }
            return -1;
        }

        /// <summary>
        /// Index of the first interval that contains value with Precision.eps slack, or -1. It
        /// expects sorted coordinates, and it is called with midpoints so interval borders are not
        /// hit.
        /// </summary>
        private static int FindInterval(List<double> coordinates, double value)
        {
            for (int i = 0; i < coordinates.Count - 1; ++i)
            {
                if (value > coordinates[i] - Precision.eps && value < coordinates[i + 1] + Precision.eps)
                {
                    return i;
                }
            }
            return -1;
        }

        /// <summary>
        /// Linear interpolation; a parameter outside [0,1] gives a point on the extension.
        /// </summary>
        private static GeoPoint2D Interpolate(GeoPoint2D start, GeoPoint2D end, double parameter)
        {
            return start + parameter * (end - start);
        }

        /// <summary>
        /// Adds the value unless an entry within Precision.eps already exists; the list stays
        /// unsorted until the caller sorts it.
        /// </summary>
        private static void AddUniqueCoordinate(List<double> coordinates, double value)
        {
            foreach (double known in coordinates)
            {
                if (System.Math.Abs(known - value) < Precision.eps)
                {
                    return;
                }
            }
            coordinates.Add(value);
        }

        /// <summary>
        /// Extends a line to the nearest crossing beyond one of its ends. With crossings on both
        /// sides, the one closer in parameter wins, and a tie goes to the start side. Example:
        /// events -0.5 and 1.3 give distances 0.5 and 0.3, so the new segment runs from 0 to 1.3.
        /// </summary>
        private static void AddEnvelopeExtension(LineInfo info, GeoObjectList remove, GeoObjectList add)
        {
            bool hasNegative = false;
            bool hasHigher = false;
            double negativeBoundary = double.MinValue;
            double higherBoundary = double.MaxValue;
            foreach (double t in info.Events)
            {
                // Keeps the largest event below 0 and the smallest above 1, which are the
                // crossings nearest to each end.
                if (t < -ParameterEps && t > negativeBoundary)
                {
                    negativeBoundary = t;
                    hasNegative = true;
                }
                else if (t > 1.0 + ParameterEps && t < higherBoundary)
                {
                    higherBoundary = t;
                    hasHigher = true;
                }
            }

            if (hasNegative && hasHigher == false)
            {
                // Keeps the original end and moves the start back to the crossing.
                Line line = CreateSegment(info.Line, negativeBoundary, 1.0);
                if (line != null)
                {
                    remove.AddUnique(info.Line);
                    add.Add(line);
                }
                return;
            }
            if (hasHigher && hasNegative == false)
            {
                Line line = CreateSegment(info.Line, 0.0, higherBoundary);
                if (line != null)
                {
                    remove.AddUnique(info.Line);
                    add.Add(line);
                }
                return;
            }
            if (hasNegative && hasHigher)
            {
                double negativeDistance = -negativeBoundary;
                double higherDistance = higherBoundary - 1.0;
                Line line = negativeDistance <= higherDistance ?
                    CreateSegment(info.Line, negativeBoundary, 1.0) :
                    CreateSegment(info.Line, 0.0, higherBoundary);
                if (line != null)
                {
                    remove.AddUnique(info.Line);
                    add.Add(line);
                }
            }
        }

        private static void ApplyCircleEnvelope(Model model, List<CircleInfo> circles, BoundingRect rect, bool removeEntireInside)
        {
            GeoObjectList removeList = new GeoObjectList();
            GeoObjectList addList = new GeoObjectList();
            foreach (CircleInfo info in circles)
            {
                if (removeEntireInside == false && CircleIsEntirelyInsideRect(info, rect))
                {
                    continue;
                }

                List<double> parameters = new List<double>();
                parameters.Add(0.0);
                parameters.Add(System.Math.PI * 2.0);
                if (removeEntireInside == false && info.Events.Count > 0)
                {
                    foreach (double parameter in info.Events)
                    {
                        AddUniqueParameter(parameters, parameter);
                    }
                }
                else
                {
                    AddCircleRectIntersectionParameters(info, rect, parameters);
                }
                parameters.Sort();

                bool changed = false;
                bool addedArc = false;
                for (int i = 0; i < parameters.Count - 1; ++i)
                {
                    double t0 = parameters[i];
                    double t1 = parameters[i + 1];
                    if (t1 - t0 <= ParameterEps)
                    {
                        continue;
                    }
                    double tm = (t0 + t1) * 0.5;
                    GeoPoint2D midpoint = PointOnCircle(info, tm);
                    bool insideMiddle = rect.ContainsEps(midpoint, Precision.eps);
                    if (insideMiddle)
                    {
                        changed = true;
                        continue;
                    }
                    Ellipse arc = CreateArc(info, t0, t1 - t0);
                    if (arc != null)
                    {
                        addList.Add(arc);
                        addedArc = true;
                    }
                }

                if (changed == false && removeEntireInside && CircleIsEntirelyInsideRect(info, rect))
                {
                    changed = true;
                }
                if (changed)
                {
                    removeList.AddUnique(info.Circle);
                    if (addedArc == false && ((removeEntireInside && CircleIsEntirelyInsideRect(info, rect)) == false))
                    {
                        Ellipse clone = info.Circle.Clone() as Ellipse;
                        if (clone != null)
                        {
                            addList.Add(clone);
                        }
                    }
                }
            }
            Commit(model, removeList, addList);
        }

        private static bool CircleInteractsWithRect(CircleInfo info, BoundingRect rect)
        {
            if (CircleIsEntirelyInsideRect(info, rect))
            {
                return true;
            }
            var parameters = new List<double>();
            AddCircleRectIntersectionParameters(info, rect, parameters);
            if (parameters.Count > 0)
            {
                return true;
            }
            return rect.ContainsEps(info.Center2D, Precision.eps);
        }

        private static bool CircleIsEntirelyInsideRect(CircleInfo info, BoundingRect rect)
        {
            return rect.ContainsEps(new GeoPoint2D(info.Center2D.x + info.Radius, info.Center2D.y), SelectionEndpointEps) &&
                   rect.ContainsEps(new GeoPoint2D(info.Center2D.x - info.Radius, info.Center2D.y), SelectionEndpointEps) &&
                   rect.ContainsEps(new GeoPoint2D(info.Center2D.x, info.Center2D.y + info.Radius), SelectionEndpointEps) &&
                   rect.ContainsEps(new GeoPoint2D(info.Center2D.x, info.Center2D.y - info.Radius), SelectionEndpointEps);
        }

        private static void AddCircleRectIntersectionParameters(CircleInfo info, BoundingRect rect, List<double> parameters)
        {
            AddCircleVerticalLineIntersections(info, rect.Left, rect.Bottom, rect.Top, parameters);
            AddCircleVerticalLineIntersections(info, rect.Right, rect.Bottom, rect.Top, parameters);
            AddCircleHorizontalLineIntersections(info, rect.Bottom, rect.Left, rect.Right, parameters);
            AddCircleHorizontalLineIntersections(info, rect.Top, rect.Left, rect.Right, parameters);
        }

        private static void AddCircleVerticalLineIntersections(CircleInfo info, double x, double minY, double maxY, List<double> parameters)
        {
            double dx = x - info.Center2D.x;
            double h2 = info.Radius * info.Radius - dx * dx;
            if (h2 < -Precision.eps)
            {
                return;
            }
            if (h2 < 0.0)
            {
                h2 = 0.0;
            }
            double h = System.Math.Sqrt(h2);
            AddCircleIntersectionParameter(info, new GeoPoint2D(x, info.Center2D.y + h), minY, maxY, true, parameters);
            if (h > Precision.eps)
            {
                AddCircleIntersectionParameter(info, new GeoPoint2D(x, info.Center2D.y - h), minY, maxY, true, parameters);
            }
        }

        private static void AddCircleHorizontalLineIntersections(CircleInfo info, double y, double minX, double maxX, List<double> parameters)
        {
            double dy = y - info.Center2D.y;
            double h2 = info.Radius * info.Radius - dy * dy;
            if (h2 < -Precision.eps)
            {
                return;
            }
            if (h2 < 0.0)
            {
                h2 = 0.0;
            }
            double h = System.Math.Sqrt(h2);
            AddCircleIntersectionParameter(info, new GeoPoint2D(info.Center2D.x + h, y), minX, maxX, false, parameters);
            if (h > Precision.eps)
            {
                AddCircleIntersectionParameter(info, new GeoPoint2D(info.Center2D.x - h, y), minX, maxX, false, parameters);
            }
        }

        private static void AddCircleIntersectionParameter(CircleInfo info, GeoPoint2D point, double min, double max, bool testY, List<double> parameters)
        {
            double coordinate = testY ? point.y : point.x;
            if (coordinate < min - Precision.eps || coordinate > max + Precision.eps)
            {
                return;
            }
            double t = System.Math.Atan2(point.y - info.Center2D.y, point.x - info.Center2D.x);
            AddUniqueParameter(parameters, NormalizeAngle(t));
        }

        private static GeoPoint2D PointOnCircle(CircleInfo info, double parameter)
        {
            return new GeoPoint2D(info.Center2D.x + info.Radius * System.Math.Cos(parameter),
                                  info.Center2D.y + info.Radius * System.Math.Sin(parameter));
        }

        private static double CircleParameterOf(CircleInfo info, GeoPoint2D point)
        {
            return NormalizeAngle(System.Math.Atan2(point.y - info.Center2D.y, point.x - info.Center2D.x));
        }

        private static Ellipse CreateArc(CircleInfo info, double startParameter, double sweepParameter)
        {
            if (System.Math.Abs(sweepParameter) <= ParameterEps)
            {
                return null;
            }
            Ellipse arc = Ellipse.Construct();
            arc.SetArcPlaneCenterRadiusAngles(info.DrawingPlane,
                                              info.DrawingPlane.ToGlobal(info.Center2D),
                                              info.Radius,
                                              startParameter,
                                              sweepParameter);
            arc.CopyAttributes(info.Circle);
            return arc;
        }

        private static double NormalizeAngle(double angle)
        {
            double twoPi = System.Math.PI * 2.0;
            while (angle < 0.0)
            {
                angle += twoPi;
            }
            while (angle >= twoPi)
            {
                angle -= twoPi;
            }
            return angle;
        }

        private static void AddUniqueParameter(List<double> parameters, double parameter)
        {
            parameter = NormalizeAngle(parameter);
            if (System.Math.Abs(parameter) < ParameterEps)
            {
                parameter = 0.0;
            }
            if (System.Math.Abs(parameter - System.Math.PI * 2.0) < ParameterEps)
            {
                parameter = 0.0;
            }
            foreach (double known in parameters)
            {
                if (System.Math.Abs(known - parameter) < ParameterEps)
                {
                    return;
                }
                if (System.Math.Abs(System.Math.Abs(known - parameter) - System.Math.PI * 2.0) < ParameterEps)
                {
                    return;
                }
            }
            parameters.Add(parameter);
        }

        private sealed class CircleInfo
        {
            public CircleInfo(Ellipse circle, Plane drawingPlane, GeoPoint2D center2D, double radius)
            {
                Circle = circle;
                DrawingPlane = drawingPlane;
                Center2D = center2D;
                Radius = radius;
                Events = new List<double>();
            }

            public Ellipse Circle { get; }
            public Plane DrawingPlane { get; }
            public GeoPoint2D Center2D { get; }
            public double Radius { get; }
            public List<double> Events { get; }
            public void AddEvent(double parameter)
            {
                IxviToEnvelopeAction.AddUniqueParameter(Events, parameter);
            }
        }

        /// <summary>
        /// Right-click mode: each line is clipped to the rectangle, and the clipped range is cut
        /// out. A line lying fully inside clips to [0,1] and is removed with nothing added.
        /// </summary>
        private static void ApplyInsideErase(Model model, List<LineInfo> lines, BoundingRect rect)
        {
            GeoObjectList removeList = new GeoObjectList();
            GeoObjectList addList = new GeoObjectList();
            foreach (LineInfo info in lines)
            {
                double t0, t1;
                if (ClipSegmentToRect(info.Start2D, info.End2D, rect, out t0, out t1) == false)
                {
                    continue;
                }
                AddTrimmedSegments(info, t0, t1, removeList, addList);
            }
            Commit(model, removeList, addList);
        }

        /// <summary>
        /// Removes the parameter range between removeStart and removeEnd, clamped to [0,1], and
        /// keeps the pieces before and after it. Example: 0.3..0.6 gives [0,0.3] and [0.6,1]; 0..1
        /// removes the line with no replacement. A range thinner than ParameterEps does nothing.
        /// </summary>
        private static void AddTrimmedSegments(LineInfo info, double removeStart, double removeEnd, GeoObjectList remove, GeoObjectList add)
        {
            if (removeEnd < removeStart)
            {
                double tmp = removeStart;
                removeStart = removeEnd;
                removeEnd = tmp;
            }
            double t0 = System.Math.Max(0.0, removeStart);
            double t1 = System.Math.Min(1.0, removeEnd);
            if (t1 - t0 <= ParameterEps)
            {
                return;
            }

            bool changed = false;
            if (t0 > ParameterEps)
            {
                Line first = CreateSegment(info.Line, 0.0, t0);
                if (first != null)
                {
                    add.Add(first);
                    changed = true;
                }
            }
            if (t1 < 1.0 - ParameterEps)
            {
                Line second = CreateSegment(info.Line, t1, 1.0);
                if (second != null)
                {
                    add.Add(second);
                    changed = true;
                }
            }
            // The original is removed when a piece replaces it, or when the range covers the whole
            // line.
            if (changed || (t0 <= ParameterEps && t1 >= 1.0 - ParameterEps))
            {
                remove.AddUnique(info.Line);
            }
        }

        /// <summary>
        /// Builds a new line between two parameters of the source via PointAt, using the parameters
        /// measured on the projected segment, and copies the source's attributes. It returns null
        /// when the points are closer than LengthEps.
        /// </summary>
        private static Line CreateSegment(Line source, double startParameter, double endParameter)
        {
            GeoPoint p0 = source.PointAt(startParameter);
            GeoPoint p1 = source.PointAt(endParameter);
            if ((p0 | p1) < LengthEps)
            {
                return null;
            }
            Line result = Line.Construct();
            result.SetTwoPoints(p0, p1);
            result.CopyAttributes(source);
            return result;
        }

        /// <summary>
        /// Applies the removals and additions inside one undo frame. With nothing to remove it does
        /// nothing at all, even if additions were collected.
        /// </summary>
        private static void Commit(Model model, GeoObjectList remove, GeoObjectList add)
        {
            if (remove.Count == 0)
            {
                return;
            }
            using (model.Undo.UndoFrame)
            {
                model.Remove(remove);
                if (add.Count > 0)
                {
                    model.Add(add);
                }
            }
        }

        /// <summary>
        /// Projected copy of one model line, together with its crossing events (unsorted, possibly
        /// outside [0,1]) and its split parameters (clamped to [0,1], always including 0 and 1).
        /// </summary>
        private sealed class LineInfo
        {
            public LineInfo(Line line, GeoPoint2D start2D, GeoPoint2D end2D)
            {
                Line = line;
                Start2D = start2D;
                End2D = end2D;
                Events = new List<double>();
                SplitParameters = new List<double>();
                AddSplitParameter(0.0);
                AddSplitParameter(1.0);
            }

            public Line Line { get; }
            public GeoPoint2D Start2D { get; }
            public GeoPoint2D End2D { get; }
            public List<double> Events { get; }
            public List<double> SplitParameters { get; }

            /// <summary>
            /// Skips an event within ParameterEps of one already stored, so a crossing found twice
            /// is recorded once.
            /// </summary>
            public void AddEvent(double parameter)
            {
                foreach (double known in Events)
                {
                    if (System.Math.Abs(known - parameter) < ParameterEps)
                    {
                        return;
                    }
                }
                Events.Add(parameter);
            }

            /// <summary>
            /// Drops parameters outside [0,1] beyond ParameterEps, clamps slight overshoots onto
            /// the ends, and ignores near-duplicates.
            /// </summary>
            public void AddSplitParameter(double parameter)
            {
                if (parameter < -ParameterEps || parameter > 1.0 + ParameterEps)
                {
                    return;
                }
                if (parameter < 0.0)
                {
                    parameter = 0.0;
                }
                if (parameter > 1.0)
                {
                    parameter = 1.0;
                }
                foreach (double known in SplitParameters)
                {
                    if (System.Math.Abs(known - parameter) < ParameterEps)
                    {
                        return;
                    }
                }
                SplitParameters.Add(parameter);
            }

            public void SortEvents()
            {
                Events.Sort();
            }

            public void SortSplitParameters()
            {
                SplitParameters.Sort();
            }

            /// <summary>
            /// Returns events more than ParameterEps inside both ends, in their current order, so
            /// crossings at the endpoints are excluded.
            /// </summary>
            public List<double> GetEventsInsideSegment()
            {
                var result = new List<double>();
                foreach (double t in Events)
                {
                    if (t > ParameterEps && t < 1.0 - ParameterEps)
                    {
                        result.Add(t);
                    }
                }
                return result;
            }
        }

        /// <summary>
        /// Crosses two infinite lines using cross products and returns false when they are parallel
        /// within Precision.eps. Example: a from (0,0) to (10,0) and b from (12,-1) to (12,1) give
        /// t = 1.2 and the point (12,0).
        /// </summary>
        private static bool IntersectInfiniteLines(GeoPoint2D a0, GeoPoint2D a1, GeoPoint2D b0, GeoPoint2D b1, out GeoPoint2D ip)
        {
            ip = GeoPoint2D.Origin;
            GeoVector2D da = a1 - a0;
            GeoVector2D db = b1 - b0;
            double d = GeoVector2D.Area(da, db);
            if (System.Math.Abs(d) < Precision.eps)
            {
                return false;
            }
            GeoVector2D f = b0 - a0;
            double t = GeoVector2D.Area(f, db) / d;
            ip = a0 + t * da;
            return true;
        }

        /// <summary>
        /// Projects the point onto the segment's direction; 0 is the start and 1 the end. Example:
        /// (0,0) to (10,0) with point (15,3) gives 1.5. A degenerate segment returns 0.
        /// </summary>
        private static double ParameterOf(GeoPoint2D start, GeoPoint2D end, GeoPoint2D point)
        {
            GeoVector2D de = end - start;
            double len2 = de * de;
            if (len2 <= Precision.eps)
            {
                return 0.0;
            }
            return (point - start) * de / len2;
        }

        /// <summary>
        /// Clips the segment to the rectangle with the Liang–Barsky method and narrows t0..t1 to
        /// the part inside. Example: (0,0) to (10,0) against x 2..5, y -1..1 gives t0 = 0.2 and t1
        /// = 0.5.
        /// </summary>
        private static bool ClipSegmentToRect(GeoPoint2D start, GeoPoint2D end, BoundingRect rect, out double t0, out double t1)
        {
            t0 = 0.0;
            t1 = 1.0;
            double dx = end.x - start.x;
            double dy = end.y - start.y;
            return ClipTest(-dx, start.x - rect.Left, ref t0, ref t1) &&
                   ClipTest(dx, rect.Right - start.x, ref t0, ref t1) &&
                   ClipTest(-dy, start.y - rect.Bottom, ref t0, ref t1) &&
                   ClipTest(dy, rect.Top - start.y, ref t0, ref t1) &&
                   t1 >= t0;
        }

        /// <summary>
        /// One rectangle side: p is the direction term and q the distance to the side. A near-zero
        /// p means the segment runs parallel to the side and is kept only if it is on the inner
        /// side. Otherwise the entry or exit parameter tightens t0 or t1, and the test fails when
        /// they cross.
        /// </summary>
        private static bool ClipTest(double p, double q, ref double t0, ref double t1)
        {
            if (System.Math.Abs(p) < Precision.eps)
            {
                return q >= -Precision.eps;
            }
            double r = q / p;
            if (p < 0.0)
            {
                if (r > t1)
                {
                    return false;
                }
                if (r > t0)
                {
                    t0 = r;
                }
            }
            else
            {
                if (r < t0)
                {
                    return false;
                }
                if (r < t1)
                {
                    t1 = r;
                }
            }
            return true;
        }
    }
}
