/*
 * Provides an interactive move gizmo that translates a selection of geometric objects along one
 * axis or within one plane, either by dragging handles or by typed input. TransformGizmoGeometry
 * holds the shared pure helpers: screen hit tests, the world size of one pixel, and the octahedron
 * mesh. ObjectTransformGizmoActionBase keeps a preview copy of the selection and commits the final
 * transform in an undo frame. MoveObjectGizmoFeedback draws the arrows, plane squares and centre
 * marker, and it sets the axis length on each paint, which hit testing then reads.
 * MoveObjectsWithGizmo turns mouse input into a displacement, sends it through its vector input,
 * and updates both the preview and the gizmo.
 */
using System;
using System.Drawing;
using RalveLin.GeoObject;
using RalveLin.Substitutes;
using Point = System.Drawing.Point;

namespace RalveLin.Actions
{
    internal static class TransformGizmoGeometry
    {
        /// <summary>
        /// Maps a gizmo axis to the matching fixed world axis. Any other value, including None,
        /// gives the null vector.
        /// </summary>
        internal static GeoVector AxisVector(WcsGizmoAxis axis)
        {
            return axis switch
            {
                WcsGizmoAxis.X => GeoVector.XAxis,
                WcsGizmoAxis.Y => GeoVector.YAxis,
                WcsGizmoAxis.Z => GeoVector.ZAxis,
                _ => GeoVector.NullVector,
            };
        }

        /// <summary>
        /// Colour convention for the axes: X red, Y lime, Z blue, and white for anything else. Move
        /// plane squares use the colour of their normal axis.
        /// </summary>
        internal static Color AxisColor(WcsGizmoAxis axis)
        {
            return axis switch
            {
                WcsGizmoAxis.X => Color.Red,
                WcsGizmoAxis.Y => Color.Lime,
                WcsGizmoAxis.Z => Color.Blue,
                _ => Color.White,
            };
        }

        /// <summary>
        /// Returns the 2D distance from point (px,py) to the segment (x0,y0)-(x1,y1). The out
        /// parameter gets the position of the closest point along the segment, clamped to 0..1.
        /// Example: the point (5,5) against the segment (0,0)-(10,0) gives parameter 50/100 = 0.5,
        /// a projection of (5,0), and a distance of 5.
        /// </summary>
        internal static double DistanceToSegment(double px, double py,
            double x0, double y0, double x1, double y1, out double parameter)
        {
            double dx = x1 - x0;
            double dy = y1 - y0;
            double lengthSquared = dx * dx + dy * dy;
            // A segment of near-zero length is treated as a single point, so the division below
            // can't be by zero. The parameter is then 0.
            if (lengthSquared < 1e-12)
            {
                parameter = 0.0;
                double dx2 = px - x0;
                double dy2 = py - y0;
                return Math.Sqrt(dx2 * dx2 + dy2 * dy2);
            }

            // Projects onto the infinite line, then clamps, so points beyond either end measure to
            // that endpoint.
            parameter = ((px - x0) * dx + (py - y0) * dy) / lengthSquared;
            parameter = Math.Max(0.0, Math.Min(1.0, parameter));
            double projectedX = x0 + parameter * dx;
            double projectedY = y0 + parameter * dy;
            double ddx = px - projectedX;
            double ddy = py - projectedY;
            return Math.Sqrt(ddx * ddx + ddy * ddy);
        }

        /// <summary>
        /// Tests whether a point lies inside a convex quadrilateral of either winding. It requires
        /// the cross product of every edge with the point to have the same sign. A null array, or
        /// one without exactly four corners, counts as outside.
        /// </summary>
        internal static bool PointInQuad(double x, double y, GeoPoint2D[] quad)
        {
            if (quad == null || quad.Length != 4)
                return false;
            bool? pos = null;
            for (int i = 0; i < 4; ++i)
            {
                GeoPoint2D a = quad[i];
                GeoPoint2D b = quad[(i + 1) % 4];
                // The z part of (b-a) x (p-a). A positive value means p lies to the left of edge
                // a->b. Example: for the unit square (0,0),(1,0),(1,1),(0,1) and the point
                // (0.5,0.5), the first edge gives 1*0.5 - 0*0.5 = 0.5.
                double cross = (b.x - a.x) * (y - a.y) - (b.y - a.y) * (x - a.x);
                // A point that lies almost exactly on an edge's line adds no sign, so points on
                // the border still count as inside.
                if (Math.Abs(cross) <= 1e-8)
                    continue;
                bool current = cross > 0.0;
                if (pos == null)
                    pos = current;
                else if (pos.Value != current)
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Returns how many world units one screen pixel spans at the depth of center. The gizmo
        /// uses this to keep a constant size on screen. Without a projection, or with a parallel
        /// projection, it returns the caller's pixel size, floored at Precision.eps. Any failure
        /// also falls back to that value.
        /// </summary>
        internal static double LocalPixelToWorld(Projection projection, GeoPoint center,
            double fallbackPixelToWorld)
        {
            double minimum = Math.Max(fallbackPixelToWorld, Precision.eps);
            if (projection == null || !projection.IsPerspective)
                return minimum;
            try
            {
                GeoPoint2D centerWindow = projection.WorldToWindow(center);
                int x = (int)Math.Round(centerWindow.x);
                int y = (int)Math.Round(centerWindow.y);
                // Casts the view ray through the pixel that holds the centre. The plane through
                // center, facing that ray, is where the neighbouring pixel rays are measured.
                Axis centerBeam = projection.PointBeam(new Point(x, y));
                if (Precision.IsNullVector(centerBeam.Direction))
                    return minimum;
                Plane gizmoPlane = new Plane(center, centerBeam.Direction);
                if (!gizmoPlane.Intersect(centerBeam.Location, centerBeam.Direction, out GeoPoint centerOnPlane))
                    return minimum;
                // Casts rays through the pixels one to the right and one below. Where they cross
                // the plane, they sit about one pixel's width from the centre hit point.
                Axis centerX = projection.PointBeam(new Point(x + 1, y));
                Axis centerY = projection.PointBeam(new Point(x, y + 1));
                if (!gizmoPlane.Intersect(centerX.Location, centerX.Direction, out GeoPoint x1))
                    return minimum;
                if (!gizmoPlane.Intersect(centerY.Location, centerY.Direction, out GeoPoint y1))
                    return minimum;
                // The | operator gives the distance between points. The two one-pixel steps are
                // averaged so that a slightly non-square pixel mapping evens out.
                double distance = 0.5 * (
                    (centerOnPlane | x1) +
                    (centerOnPlane | y1));
                // A non-finite or near-zero result, such as from rays nearly parallel to the
                // plane, falls back to the minimum.
                return double.IsFinite(distance) && distance > Precision.eps ? distance : minimum;
            }
            catch
            {
                return minimum;
            }
        }

        /// <summary>
        /// Draws a solid octahedron, used as the centre handle. Its six vertices sit at plus and
        /// minus radius along the world axes, not the gizmo basis. Each normal points straight out
        /// from the centre.
        /// </summary>
        internal static void PaintCenterOctahedron(IPaintTo3D paint, GeoPoint center,
            double radius, Color color)
        {
            GeoPoint[] vertices = new GeoPoint[]
            {
                center + radius * GeoVector.XAxis,
                center - radius * GeoVector.XAxis,
                center + radius * GeoVector.YAxis,
                center - radius * GeoVector.YAxis,
                center + radius * GeoVector.ZAxis,
                center - radius * GeoVector.ZAxis,
            };
            GeoVector[] normals = new GeoVector[vertices.Length];
            for (int i = 0; i < vertices.Length; ++i)
                normals[i] = (vertices[i] - center).Normalized;

            // Eight triangles. The first four share the +Z apex (index 4) and the last four share
            // the -Z apex (index 5). Each runs around the equator ring 0,2,1,3 in opposite
            // directions, so both halves face outward the same way.
            int[] triangles = new int[]
            {
                4, 0, 2,
                4, 2, 1,
                4, 1, 3,
                4, 3, 0,
                5, 2, 0,
                5, 1, 2,
                5, 3, 1,
                5, 0, 3,
            };
            paint.SetColor(color, 0);
            paint.Triangle(vertices, normals, triangles);
        }
    }

    /// <summary>
    /// Base for gizmo-driven transform actions. It keeps the selected objects, a preview block of
    /// their copies, and the bounding-cube centre and size of the selection. Subclasses call
    /// ShowPreview, then ApplyPreviewTransform while interacting, then FinishTransform once to
    /// commit.
    /// </summary>
    internal abstract class ObjectTransformGizmoActionBase : ConstructAction
    {
        protected readonly GeoObjectList originals;
        protected readonly Block previewBlock;
        protected readonly GeoPoint selectionCenter;
        protected readonly double selectionSize;
        /// <summary>
        /// The transform currently applied to previewBlock, relative to its state at construction.
        /// ApplyPreviewTransform needs it to work out incremental changes.
        /// </summary>
        protected ModOp previewTransform;

        protected ObjectTransformGizmoActionBase(GeoObjectList objects)
        {
            // Copies the list into a new list, so later changes to the caller's list don't alter
            // which objects get transformed.
            this.originals = new GeoObjectList(objects);
            this.previewBlock = Block.Construct();
            BoundingCube aggregate = BoundingCube.EmptyBoundingCube;
            for (int i = 0; i < this.originals.Count; ++i)
            {
                // Objects for which the preview builder returns null are left out of the preview,
                // but they still take part in the bounding box and in the final transform.
                IGeoObject preview = TransformPreviewBuilder.CreatePreviewObject(this.originals[i]);
                if (preview != null)
                    this.previewBlock.Add(preview);
                if (this.originals[i] != null)
                    aggregate.MinMax(this.originals[i].GetBoundingCube());
            }
            // An empty or all-null selection gets the origin as centre and 1.0 as size, so the
            // gizmo still has a place and a scale.
            if (aggregate.IsEmpty)
            {
                this.selectionCenter = GeoPoint.Origin;
                this.selectionSize = 1.0;
            }
            else
            {
                this.selectionCenter = aggregate.GetCenter();
                // The size is floored at 100*eps, so zero-extent selections such as a single point
                // still give a usable positive size.
                this.selectionSize = Math.Max(aggregate.MaxSide,
                    Precision.eps * 100.0);
            }
            this.previewBlock.RefPoint = this.selectionCenter;
            this.previewTransform = ModOp.Identity;
        }

        protected void ShowPreview()
        {
            this.ActiveObject = previewBlock;
            this.ShowActiveObject = true;
        }

        /// <summary>
        /// Moves the preview to desiredTransform by applying only the difference from the last
        /// applied transform, delta = desired * inverse(previous). Example: a previous translation
        /// of (1,0,0) and a desired (3,0,0) give a delta of (2,0,0). Skipping near-identity deltas
        /// saves redundant modifications.
        /// </summary>
        protected void ApplyPreviewTransform(ModOp desiredTransform)
        {
            ModOp delta = desiredTransform * previewTransform.GetInverse();
            if (!delta.IsIdentity(Precision.eps))
                previewBlock.Modify(delta);
            // Must be recorded even when the delta was skipped. Otherwise the next delta would be
            // computed against a stale transform.
            previewTransform = desiredTransform;
            ActiveObject = previewBlock;
            Frame?.ActiveView?.InvalidateAll();
        }

        /// <summary>
        /// Commits the transform to the original objects, not to the preview, inside one undo
        /// frame, so the whole move undoes as one step. It then hides the preview and finishes
        /// through the base OnDone.
        /// </summary>
        protected void FinishTransform(ModOp transform)
        {
            using (Frame.Project.Undo.UndoFrame)
            {
                originals.Modify(transform);
            }
            ActiveObject = null;
            ShowActiveObject = false;
            Frame?.ActiveView?.InvalidateAll();
            base.OnDone();
        }

        /// <summary>
        /// Returning false here means the action doesn't restart on its own after it completes.
        /// </summary>
        public override bool AutoRepeat()
        {
            return false;
        }

        /// <summary>
        /// Clears the preview when the action is removed, including when it is cancelled without
        /// FinishTransform.
        /// </summary>
        public override void OnRemoveAction()
        {
            ActiveObject = null;
            ShowActiveObject = false;
            base.OnRemoveAction();
        }
    }

    /// <summary>
    /// Draws the move gizmo at a constant screen size: three arrows, three translucent plane
    /// squares and a centre octahedron. It also holds the gizmo's orthonormal basis and the
    /// geometry that hit testing reads. Nothing is drawn until the first Set call makes it visible.
    /// </summary>
    internal sealed class MoveObjectGizmoFeedback : ITopmostFeedBack, IFeedBack
    {
        private const int RadialSegments = 10;

        private GeoPoint center;
        private double objectSize;
        /// <summary>
        /// Not set by Set. It is recomputed from the pixel size on every PaintTo3D, so it stays 0
        /// until the first paint, and afterwards it reflects the last painted view.
        /// </summary>
        private double axisLength;
        private Projection projection;
        private MoveGizmoHandle highlightedHandle;
        private bool visible;
        private GeoVector axisX;
        private GeoVector axisY;
        private GeoVector axisZ;

        internal MoveObjectGizmoFeedback()
        {
            SetBasis(GeoVector.XAxis, GeoVector.YAxis, GeoVector.ZAxis);
        }

        internal GeoPoint Center => center;
        internal double AxisLength => axisLength;
        internal bool Visible => visible;

        /// <summary>
        /// Builds a right-handed orthonormal basis by Gram-Schmidt. Z is the cross product of X and
        /// Y, and Y and Z are flipped together if Z would point away from normal. Example:
        /// X=(2,0,0), Y=(1,1,0) and normal=(0,0,-1) give X=(1,0,0), Y=(0,-1,0), Z=(0,0,-1).
        /// Degenerate input falls back to the world axes.
        /// </summary>
        internal void SetBasis(GeoVector directionX, GeoVector directionY, GeoVector normal)
        {
            if (directionX.IsNullVector() || directionY.IsNullVector())
            {
                axisX = GeoVector.XAxis;
                axisY = GeoVector.YAxis;
                axisZ = GeoVector.ZAxis;
                return;
            }

            directionX.Norm();
            // Removes from Y its part along the now-unit X, using the dot product
            // (directionY*directionX) times X. This leaves Y perpendicular to X.
            directionY -= directionY * directionX * directionX;
            if (directionY.IsNullVector())
            {
                axisX = GeoVector.XAxis;
                axisY = GeoVector.YAxis;
                axisZ = GeoVector.ZAxis;
                return;
            }

            directionY.Norm();
            GeoVector resolvedZ = directionX ^ directionY;
            if (resolvedZ.IsNullVector())
            {
                axisX = GeoVector.XAxis;
                axisY = GeoVector.YAxis;
                axisZ = GeoVector.ZAxis;
                return;
            }

            resolvedZ.Norm();
            // Flipping both Y and Z keeps the basis right-handed while making Z agree with the
            // requested normal. A null normal leaves the orientation as computed.
            if (!normal.IsNullVector() && resolvedZ * normal < 0.0)
            {
                directionY = -directionY;
                resolvedZ = -resolvedZ;
            }

            axisX = directionX;
            axisY = directionY;
            axisZ = resolvedZ;
            FeedBackChangedEvent?.Invoke(this);
        }

        internal GeoVector AxisVector(WcsGizmoAxis axis)
        {
            return axis switch
            {
                WcsGizmoAxis.X => axisX,
                WcsGizmoAxis.Y => axisY,
                WcsGizmoAxis.Z => axisZ,
                _ => GeoVector.NullVector,
            };
        }

        /// <summary>
        /// Places the gizmo and makes it visible. It raises the change event only if something
        /// visible differs: it was hidden, the centre moved more than eps, the size changed by more
        /// than a relative 1e-9, or the projection object changed. This avoids needless repaints
        /// during repeated calls.
        /// </summary>
        internal void Set(GeoPoint newCenter, double newObjectSize, Projection newProjection)
        {
            bool changed = !visible ||
                (center | newCenter) > Precision.eps ||
                Math.Abs(objectSize - newObjectSize) > Math.Max(Precision.eps, newObjectSize * 1E-9) ||
                !ReferenceEquals(projection, newProjection);
            center = newCenter;
            objectSize = Math.Max(newObjectSize, Precision.eps * 100.0);
            projection = newProjection;
            visible = true;
            if (changed)
                FeedBackChangedEvent?.Invoke(this);
        }

        /// <summary>
        /// Raises a repaint only when the highlighted handle actually changes. Mouse-move hover
        /// updates call this on every move.
        /// </summary>
        internal void SetHighlight(MoveGizmoHandle handle)
        {
            if (highlightedHandle == handle)
                return;
            highlightedHandle = handle;
            FeedBackChangedEvent?.Invoke(this);
        }

        internal GeoPoint AxisEnd(WcsGizmoAxis axis)
        {
            return center + axisLength * AxisVector(axis);
        }

        /// <summary>
        /// Returns the four corners of a plane handle's square in world space. The square covers
        /// 14% to 38% of the axis length along both plane axes, so it sits off the centre, between
        /// the two arrows. Example: with axisLength 78, the corners run from about 10.92 to 29.64
        /// on each axis. Handles that are not planes get an empty array.
        /// </summary>
        internal GeoPoint[] PlaneCorners(MoveGizmoHandle handle)
        {
            GetPlaneAxes(handle, out GeoVector first, out GeoVector second);
            if (first.IsNullVector() || second.IsNullVector())
                return Array.Empty<GeoPoint>();
            double near = axisLength * 0.14;
            double far = axisLength * 0.38;
            return new GeoPoint[]
            {
                center + near * first + near * second,
                center + far * first + near * second,
                center + far * first + far * second,
                center + near * first + far * second,
            };
        }

        /// <summary>
        /// Both outputs stay null for handles that are not planes. Callers check this to tell
        /// planes apart from other handles.
        /// </summary>
        internal void GetPlaneAxes(MoveGizmoHandle handle, out GeoVector first, out GeoVector second)
        {
            first = GeoVector.NullVector;
            second = GeoVector.NullVector;
            switch (handle)
            {
                case MoveGizmoHandle.XYPlane:
                    first = axisX;
                    second = axisY;
                    break;
                case MoveGizmoHandle.YZPlane:
                    first = axisY;
                    second = axisZ;
                    break;
                case MoveGizmoHandle.ZXPlane:
                    first = axisZ;
                    second = axisX;
                    break;
            }
        }

        public event FeedBackChangedDelegate FeedBackChangedEvent;

        /// <summary>
        /// Sizes everything from the local pixel size, so the arrows span about 78 pixels, the
        /// shafts are 2.4 and the cones 7 pixels in radius, and the centre marker 5.5 pixels. The
        /// z-buffer is turned off so the gizmo draws over the model. PushState and PopState in
        /// try/finally restore the paint state even if drawing throws.
        /// </summary>
        void IFeedBack.PaintTo3D(IPaintTo3D paint)
        {
            if (!visible)
                return;
            double local = TransformGizmoGeometry.LocalPixelToWorld(projection, center, paint.PixelToWorld);
            axisLength = 78 * local;
            double shaft = local * 2.4;
            double cone = local * 7.0;

            paint.PushState();
            try
            {
                paint.UseZBuffer(false);
                // Each plane is tinted with the colour of the axis normal to it, for example the
                // XY square in the Z colour. Planes are drawn before the arrows and the centre, so
                // those paint on top.
                PaintPlane(paint, MoveGizmoHandle.XYPlane, WcsGizmoAxis.Z);
                PaintPlane(paint, MoveGizmoHandle.YZPlane, WcsGizmoAxis.X);
                PaintPlane(paint, MoveGizmoHandle.ZXPlane, WcsGizmoAxis.Y);

                PaintArrow(paint, WcsGizmoAxis.X, shaft, cone);
                PaintArrow(paint, WcsGizmoAxis.Y, shaft, cone);
                PaintArrow(paint, WcsGizmoAxis.Z, shaft, cone);

                TransformGizmoGeometry.PaintCenterOctahedron(paint, center,
                    5.5 * local, highlightedHandle == MoveGizmoHandle.Origin ? Color.Yellow : Color.FromArgb(0, 145, 190));
            }
            finally
            {
                paint.PopState();
            }
        }

        /// <summary>
        /// Draws a plane square as a double-sided translucent quad. It uses alpha 95 in the
        /// normal-axis colour, or 190 in yellow when highlighted. Blending is switched on only for
        /// this draw.
        /// </summary>
        private void PaintPlane(IPaintTo3D paint, MoveGizmoHandle handle, WcsGizmoAxis normalAxis)
        {
            GeoPoint[] corners = PlaneCorners(handle);
            if (corners.Length != 4)
                return;
            Color color = highlightedHandle == handle
                ? Color.FromArgb(190, Color.Yellow)
                : Color.FromArgb(95, TransformGizmoGeometry.AxisColor(normalAxis));

            // The face normal comes from two edges of the square. A collapsed square, for example
            // while axisLength is still 0, yields a null vector and is skipped.
            GeoVector normal = (corners[1] - corners[0]) ^ (corners[3] - corners[0]);
            if (normal.IsNullVector())
                return;
            normal.Norm();
            GeoPoint[] vertices = new GeoPoint[8];
            GeoVector[] normals = new GeoVector[8];
            for (int i = 0; i < 4; ++i)
            {
                vertices[i] = corners[i];
                vertices[i + 4] = corners[i];
                normals[i] = normal;
                normals[i + 4] = -normal;
            }
            paint.Blending(true);
            paint.SetColor(color, 0);
            // Vertices 0-3 carry the front normal and 4-7 copies with the back normal. The back
            // triangles list their corners in reverse order (4,6,5 and 4,7,6), so the quad shows
            // from both sides.
            paint.Triangle(vertices, normals, new int[] { 0, 1, 2, 0, 2, 3, 4, 6, 5, 4, 7, 6 });
            paint.Blending(false);
        }

        /// <summary>
        /// Draws one arrow as an open shaft cylinder plus a cone, both of RadialSegments sides
        /// along the gizmo axis. It turns yellow when its axis handle is highlighted.
        /// </summary>
        private void PaintArrow(IPaintTo3D paint, WcsGizmoAxis axis, double shaftRadius, double coneRadius)
        {
            GeoVector direction = AxisVector(axis);
            MoveGizmoHandle handle = axis switch
            {
                WcsGizmoAxis.X => MoveGizmoHandle.XAxis,
                WcsGizmoAxis.Y => MoveGizmoHandle.YAxis,
                _ => MoveGizmoHandle.ZAxis,
            };
            Color color = highlightedHandle == handle ? Color.Yellow : TransformGizmoGeometry.AxisColor(axis);
            // Builds two unit vectors u and v perpendicular to the arrow direction to span its
            // cross-section. The helper is another basis axis, with world Y as a fallback when the
            // cross product vanishes.
            GeoVector helper = axis == WcsGizmoAxis.Z ? axisX : axisZ;
            GeoVector u = direction ^ helper;
            if (u.IsNullVector())
                u = direction ^ GeoVector.YAxis;
            u.Norm();
            GeoVector v = direction ^ u;
            v.Norm();

            // The cone takes the outer 22% of the arrow, and the shaft runs from the centre up to
            // the cone base.
            double coneLength = axisLength * 0.22;
            double shaftLength = axisLength - coneLength;
            GeoPoint shaftEnd = center + shaftLength * direction;
            GeoPoint tip = center + axisLength * direction;

            // Vertex layout: 0-9 is the shaft ring at the centre, 10-19 the shaft ring at the cone
            // base, 20-29 the wider cone base ring, and 30 the tip. Ring normals are radial, and
            // the tip's normal points along the axis.
            GeoPoint[] vertices = new GeoPoint[31];
            GeoVector[] normals = new GeoVector[31];
            int tipIndex = 30;
            for (int i = 0; i < RadialSegments; ++i)
            {
                double angle = 2.0 * Math.PI * i / RadialSegments;
                GeoVector radial = Math.Cos(angle) * u + Math.Sin(angle) * v;
                vertices[i] = center + shaftRadius * radial;
                vertices[RadialSegments + i] = shaftEnd + shaftRadius * radial;
                vertices[20 + i] = shaftEnd + coneRadius * radial;
                normals[i] = radial;
                normals[RadialSegments + i] = radial;
                normals[20 + i] = radial;
            }
            vertices[tipIndex] = tip;
            normals[tipIndex] = direction;

            // For each segment there are two shaft triangles and one cone triangle, 9 indices per
            // segment and 90 in total. Neither the shaft nor the cone base has a cap.
            int[] triangles = new int[RadialSegments * 2 * 3 + RadialSegments * 3];
            int index = 0;
            for (int i = 0; i < RadialSegments; ++i)
            {
                int next = (i + 1) % RadialSegments;
                triangles[index++] = i;
                triangles[index++] = next;
                triangles[index++] = RadialSegments + next;
                triangles[index++] = i;
                triangles[index++] = RadialSegments + next;
                triangles[index++] = RadialSegments + i;
                triangles[index++] = 20 + i;
                triangles[index++] = 20 + next;
                triangles[index++] = tipIndex;
            }
            paint.SetColor(color, 0);
            paint.Triangle(vertices, normals, triangles);
        }

        /// <summary>
        /// Reports a cube around the centre, big enough for the arrows (1.3 times axisLength) or 2%
        /// of the object size, whichever is larger. While hidden, it reports an empty cube.
        /// </summary>
        BoundingCube IFeedBack.GetExtent()
        {
            if (!visible)
                return BoundingCube.EmptyBoundingCube;
            double length = Math.Max(axisLength * 1.3, objectSize * 0.02);
            return new BoundingCube(center, Math.Max(length, Precision.eps * 100.0));
        }
    }

    /// <summary>
    /// Interactive move action. The gizmo origin is gizmoBaseOrigin + displacement, and the preview
    /// is translated by displacement. Clicking a handle arms a drag, moving the mouse updates it,
    /// and the next click followed by a release commits the move and ends the action. Clicking the
    /// centre instead relocates the gizmo origin without moving the objects.
    /// </summary>
    internal sealed class MoveObjectsWithGizmo : ObjectTransformGizmoActionBase
    {
        private readonly MoveObjectGizmoFeedback gizmo;
        /// <summary>
        /// When true, the gizmo axes follow the active drawing plane instead of the world axes. It
        /// also selects a different action and resource id.
        /// </summary>
        private readonly bool useDrawingPlaneBasis;
        private GeoPointInput originInput;
        private GeoVectorInput vectorInput;
        private GeoVector displacement;
        private bool handleActive;
        /// <summary>
        /// handleActive and originMoveActive track the two drag modes. confirmOnMouseUp is set only
        /// by a mouse-down during a drag, so the release of the click that armed the drag doesn't
        /// end it.
        /// </summary>
        private bool originMoveActive;
        private bool confirmOnMouseUp;
        private MoveGizmoHandle dragHandle;
        private int dragStartX;
        private int dragStartY;
        private GeoVector dragStartDisplacement;
        /// <summary>
        /// axisScreenX/Y is the unit screen direction of the dragged axis. axisWorldPerPixel
        /// converts screen pixels along it into world distance. Both are set by PrepareAxisDrag.
        /// </summary>
        private double axisScreenX;
        private double axisScreenY;
        private double axisWorldPerPixel;
        private GeoVector planeFirst;
        private GeoVector planeSecond;
        /// <summary>
        /// Screen vectors of the two plane axes at full axis length, set by PreparePlaneDrag. They
        /// form the 2x2 system that ApplyDrag solves.
        /// </summary>
        private double planeScreenFirstX;
        private double planeScreenFirstY;
        private double planeScreenSecondX;
        private double planeScreenSecondY;
        private GeoPoint dragWorldBase;
        private GeoPoint gizmoBaseOrigin;
        private GeoPoint originMoveStart;

        internal MoveObjectsWithGizmo(GeoObjectList objects, bool useDrawingPlaneBasis = false)
            : base(objects)
        {
            this.gizmo = new MoveObjectGizmoFeedback();
            this.useDrawingPlaneBasis = useDrawingPlaneBasis;
            this.displacement = GeoVector.NullVector;
            this.gizmoBaseOrigin = selectionCenter;
        }

        private string ActionResourceId =>
            useDrawingPlaneBasis ? "Transform.Gizmo.MoveUcs" : "Transform.Gizmo.Move";

        public override string GetID()
        {
            return ActionResourceId;
        }

        /// <summary>
        /// Wires up two optional inputs: the gizmo origin and the displacement vector. Both read
        /// and write this action's state through the event handlers. Then the feedback and preview
        /// are shown and the gizmo is placed at the current origin.
        /// </summary>
        public override void OnSetAction()
        {
            TitleId = ActionResourceId;
            SetCursor(SnapPointFinder.DidSnapModes.DidNotSnap, "Move");
            if (useDrawingPlaneBasis)
            {
                Plane drawingPlane = ActiveDrawingPlane;
                if (drawingPlane.IsValid())
                    gizmo.SetBasis(drawingPlane.DirectionX, drawingPlane.DirectionY, drawingPlane.Normal);
            }
            originInput = new GeoPointInput(ActionResourceId + ".Origin", CurrentGizmoOrigin);
            originInput.Optional = true;
            originInput.SetGeoPointEvent += SetGizmoOrigin;
            originInput.GetGeoPointEvent += GetGizmoOrigin;
            vectorInput = new GeoVectorInput(ActionResourceId + ".Vector");
            vectorInput.Optional = true;
            vectorInput.SetGeoVectorEvent += SetDisplacement;
            vectorInput.GetGeoVectorEvent += GetDisplacement;
            SetInput(originInput, vectorInput);
            FeedBack.Add(gizmo);
            base.OnSetAction();
            // Makes the current gizmo origin the reference for the action's base point and for
            // object snap tracking.
            BasePoint = CurrentGizmoOrigin;
            SetFixedObjectSnapTrackingReference(CurrentGizmoOrigin);
            ShowPreview();
            gizmo.Set(CurrentGizmoOrigin, selectionSize, Frame?.ActiveView?.Projection);
            Frame?.ActiveView?.InvalidateAll();
        }

        /// <summary>
        /// Central update path for the displacement, from typed input or forwarded from ApplyDrag.
        /// It re-translates the preview by the full displacement, moves the gizmo, and keeps the
        /// origin input in step.
        /// </summary>
        private bool SetDisplacement(GeoVector value)
        {
            displacement = value;
            BasePoint = CurrentGizmoOrigin;
            ApplyPreviewTransform(ModOp.Translate(displacement));
            gizmo.Set(CurrentGizmoOrigin, selectionSize, Frame?.ActiveView?.Projection);
            // Skipped during an origin drag, because ApplyOriginInput is then driving the origin
            // input itself.
            if (originInput != null && !originMoveActive)
                originInput.ForceValue(CurrentGizmoOrigin);
            return true;
        }

        /// <summary>
        /// Derived from the base origin plus the displacement, so moving the objects carries the
        /// gizmo along with them.
        /// </summary>
        private GeoPoint CurrentGizmoOrigin => gizmoBaseOrigin + displacement;

        /// <summary>
        /// Moves the gizmo to point without changing the displacement. It does this by solving
        /// point = gizmoBaseOrigin + displacement for the base origin. Invalid points are ignored.
        /// </summary>
        private void SetGizmoOrigin(GeoPoint point)
        {
            if (!point.IsValid)
                return;
            gizmoBaseOrigin = point - displacement;
            BasePoint = CurrentGizmoOrigin;
            gizmo.Set(CurrentGizmoOrigin, selectionSize, Frame?.ActiveView?.Projection);
        }

        private GeoPoint GetGizmoOrigin()
        {
            return CurrentGizmoOrigin;
        }

        private GeoVector GetDisplacement()
        {
            return displacement;
        }

        /// <summary>
        /// Only the three axis handles map to an axis. Planes, Origin and None map to None, which
        /// callers use to choose plane logic.
        /// </summary>
        private static WcsGizmoAxis AxisFromHandle(MoveGizmoHandle handle)
        {
            return handle switch
            {
                MoveGizmoHandle.XAxis => WcsGizmoAxis.X,
                MoveGizmoHandle.YAxis => WcsGizmoAxis.Y,
                MoveGizmoHandle.ZAxis => WcsGizmoAxis.Z,
                _ => WcsGizmoAxis.None,
            };
        }

        /// <summary>
        /// Finds the gizmo handle under the mouse, checking in priority order. First the centre,
        /// within 10 pixels (100 is that radius squared). Then the nearest axis within 11 pixels,
        /// on its outer part only. Then the first plane square that contains the point. It returns
        /// false before the first paint, because axisLength is still 0 then.
        /// </summary>
        private bool TryHitHandle(int mouseX, int mouseY, IView view,
            out MoveGizmoHandle handle)
        {
            handle = MoveGizmoHandle.None;
            if (!gizmo.Visible || gizmo.AxisLength <= Precision.eps || view == null)
                return false;

            GeoPoint2D centerWindow = view.Projection.WorldToWindow(gizmo.Center);
            double centerDx = mouseX - centerWindow.x;
            double centerDy = mouseY - centerWindow.y;
            if (centerDx * centerDx + centerDy * centerDy <= 100.0)
            {
                handle = MoveGizmoHandle.Origin;
                return true;
            }

            double best = double.MaxValue;
            MoveGizmoHandle[] axes = new[]
            {
                MoveGizmoHandle.XAxis,
                MoveGizmoHandle.YAxis,
                MoveGizmoHandle.ZAxis,
            };
            for (int i = 0; i < axes.Length; ++i)
            {
                WcsGizmoAxis wcsAxis = AxisFromHandle(axes[i]);
                GeoPoint2D end = view.Projection.WorldToWindow(gizmo.AxisEnd(wcsAxis));
                double distance = TransformGizmoGeometry.DistanceToSegment(
                    mouseX, mouseY, centerWindow.x, centerWindow.y, end.x, end.y, out double parameter);
                // Hits on the inner 42% of an axis are ignored, so the centre and plane squares
                // near the origin stay reachable. Example: centre (100,100), X end (178,100) and
                // mouse (150,105) give parameter 50/78 ≈ 0.64 and distance 5, which picks the X
                // axis.
                if (parameter < 0.42 || distance > 11.0 || distance >= best)
                    continue;
                best = distance;
                handle = axes[i];
            }
            if (handle != MoveGizmoHandle.None)
                return true;

            MoveGizmoHandle[] planes = new[]
            {
                MoveGizmoHandle.XYPlane,
                MoveGizmoHandle.YZPlane,
                MoveGizmoHandle.ZXPlane,
            };
            for (int i = 0; i < planes.Length; ++i)
            {
                GeoPoint[] corners = gizmo.PlaneCorners(planes[i]);
                if (corners.Length != 4)
                    continue;
                GeoPoint2D[] window = new GeoPoint2D[4];
                for (int j = 0; j < 4; ++j)
                    window[j] = view.Projection.WorldToWindow(corners[j]);
                if (!TransformGizmoGeometry.PointInQuad(mouseX, mouseY, window))
                    continue;
                handle = planes[i];
                return true;
            }
            return false;
        }

        /// <summary>
        /// Records the axis's unit screen direction and its world-per-pixel scale for screen-space
        /// dragging. Example: an axis 78*local long that projects to 78 pixels gives local world
        /// units per pixel. It refuses when the axis appears shorter than 5 pixels, since it is
        /// then seen nearly end-on.
        /// </summary>
        private bool PrepareAxisDrag(MoveGizmoHandle handle, IView view)
        {
            GeoVector axis = gizmo.AxisVector(AxisFromHandle(handle));
            if (axis.IsNullVector())
                return false;
            GeoPoint2D start = view.Projection.WorldToWindow(gizmo.Center);
            GeoPoint2D end = view.Projection.WorldToWindow(gizmo.Center + gizmo.AxisLength * axis);
            double dx = end.x - start.x;
            double dy = end.y - start.y;
            double length = Math.Sqrt(dx * dx + dy * dy);
            if (length < 5.0)
                return false;
            axisScreenX = dx / length;
            axisScreenY = dy / length;
            axisWorldPerPixel = gizmo.AxisLength / length;
            return true;
        }

        /// <summary>
        /// Stores the screen images of both plane axes. It refuses the drag when their 2D cross
        /// product is 16 square pixels or less, meaning the plane is seen nearly edge-on and the
        /// 2x2 solve in ApplyDrag would be unstable.
        /// </summary>
        private bool PreparePlaneDrag(MoveGizmoHandle handle, IView view)
        {
            gizmo.GetPlaneAxes(handle, out planeFirst, out planeSecond);
            if (planeFirst.IsNullVector() || planeSecond.IsNullVector())
                return false;
            GeoPoint2D start = view.Projection.WorldToWindow(gizmo.Center);
            GeoPoint2D first = view.Projection.WorldToWindow(gizmo.Center + gizmo.AxisLength * planeFirst);
            GeoPoint2D second = view.Projection.WorldToWindow(gizmo.Center + gizmo.AxisLength * planeSecond);
            planeScreenFirstX = first.x - start.x;
            planeScreenFirstY = first.y - start.y;
            planeScreenSecondX = second.x - start.x;
            planeScreenSecondY = second.y - start.y;
            double denominator = planeScreenFirstX * planeScreenSecondY - planeScreenFirstY * planeScreenSecondX;
            return Math.Abs(denominator) > 16.0;
        }

        /// <summary>
        /// Converts the mouse position into a new total displacement. It is the drag-start
        /// displacement plus a step along the dragged axis or plane, so the step never leaves that
        /// axis or plane.
        /// </summary>
        private void ApplyDrag(MouseEventArgs e, IView view)
        {
            int mouseX = e.X;
            int mouseY = e.Y;
            double dx = mouseX - dragStartX;
            double dy = mouseY - dragStartY;
            // This local shadows the field. The field is assigned through this.displacement at the
            // end.
            GeoVector displacement = GeoVector.NullVector;
            WcsGizmoAxis axis = AxisFromHandle(dragHandle);
            GeoPoint snapped = SnapPoint(e, dragWorldBase, view, out SnapPointFinder.DidSnapModes snapType);
            bool snapped3D = snapType != SnapPointFinder.DidSnapModes.DidNotSnap;
            // When a 3D snap point is found, the offset from the drag start is projected onto the
            // axis, or onto the plane, using dot products. That works because the gizmo basis is
            // orthonormal.
            if (snapped3D)
            {
                GeoVector delta = snapped - dragWorldBase;
                if (axis != WcsGizmoAxis.None)
                {
                    GeoVector axisVector = gizmo.AxisVector(axis);
                    displacement = (delta * axisVector) * axisVector;
                }
                else
                {
                    displacement = (delta * planeFirst) * planeFirst +
                        (delta * planeSecond) * planeSecond;
                }
            }
            else if (axis != WcsGizmoAxis.None)
            {
                // Without a snap, the mouse offset projected on the axis's screen direction gives
                // pixels along the axis, which are scaled to world units.
                double projected = dx * axisScreenX + dy * axisScreenY;
                displacement = projected * axisWorldPerPixel * gizmo.AxisVector(axis);
            }
            else
            {
                double determinant = planeScreenFirstX * planeScreenSecondY - planeScreenFirstY * planeScreenSecondX;
                if (Math.Abs(determinant) <= 1e-9)
                    return;
                // Solves (dx,dy) = first*F + second*S by Cramer's rule, where F and S are the
                // plane axes' screen vectors, so first and second come out in units of axisLength.
                // Example: F=(78,0), S=(0,-78) and a step of (39,0) give determinant -6084, first
                // = 0.5 and second = 0.
                double first = (dx * planeScreenSecondY - dy * planeScreenSecondX) / determinant;
                double second = (planeScreenFirstX * dy - planeScreenFirstY * dx) / determinant;
                displacement = first * gizmo.AxisLength * planeFirst + second * gizmo.AxisLength * planeSecond;
            }

            this.displacement = dragStartDisplacement + displacement;
            // Sends the result through the vector input when it exists. Otherwise it sets the
            // displacement directly.
            if (vectorInput != null)
                vectorInput.ForceValue(this.displacement);
            else
                SetDisplacement(this.displacement);
        }

        /// <summary>
        /// Moves the gizmo origin to the snapped mouse point, using the drag-start origin as the
        /// snap reference. It goes through the origin input when that exists.
        /// </summary>
        private void ApplyOriginInput(MouseEventArgs e, IView view)
        {
            GeoPoint point = SnapPoint(e, originMoveStart, view, out SnapPointFinder.DidSnapModes _);
            if (!point.IsValid)
                return;
            if (originInput != null)
                originInput.ForceValue(point);
            else
                SetGizmoOrigin(point);
        }

        /// <summary>
        /// Left button only. A press during an active drag applies that position and marks the drag
        /// to finish on release. A press on a handle starts a drag without moving anything yet. A
        /// failed drag preparation leaves the action idle.
        /// </summary>
        public override void OnMouseDown(MouseEventArgs e, IView vw)
        {
            if (e.Button != MouseButtons.Left)
                return;
            if (originMoveActive)
            {
                ApplyOriginInput(e, vw);
                confirmOnMouseUp = true;
                return;
            }
            if (handleActive)
            {
                ApplyDrag(e, vw);
                confirmOnMouseUp = true;
                return;
            }
            if (TryHitHandle(e.X, e.Y, vw, out MoveGizmoHandle hit))
            {
                if (hit == MoveGizmoHandle.Origin)
                {
                    originMoveActive = true;
                    originMoveStart = CurrentGizmoOrigin;
                    gizmo.SetHighlight(MoveGizmoHandle.Origin);
                    vw?.SetCursor("Move");
                    return;
                }
                bool prepared = AxisFromHandle(hit) != WcsGizmoAxis.None
                    ? PrepareAxisDrag(hit, vw)
                    : PreparePlaneDrag(hit, vw);
                if (!prepared)
                    return;
                handleActive = true;
                dragHandle = hit;
                dragStartX = e.X;
                dragStartY = e.Y;
                // Saves the displacement and gizmo origin at the start, so that ApplyDrag adds its
                // step to them instead of accumulating steps on every mouse event.
                dragStartDisplacement = displacement;
                dragWorldBase = CurrentGizmoOrigin;
                gizmo.SetHighlight(hit);
                vw?.SetCursor("Move");
                return;
            }
        }

        public override void OnMouseMove(MouseEventArgs e, IView vw)
        {
            if (originMoveActive)
            {
                ApplyOriginInput(e, vw);
                return;
            }
            if (handleActive)
            {
                ApplyDrag(e, vw);
                return;
            }
            // When no drag is active, the mouse only updates the hover highlight and cursor.
            MoveGizmoHandle hover = MoveGizmoHandle.None;
            TryHitHandle(e.X, e.Y, vw, out hover);
            gizmo.SetHighlight(hover);
            vw?.SetCursor(hover == MoveGizmoHandle.None ? "Arrow" : "Hand");
        }

        /// <summary>
        /// Finishes only a drag that was confirmed by a second mouse-down. An origin move just ends
        /// and the action continues. An axis or plane drag applies the final position and completes
        /// the whole action through OnDone.
        /// </summary>
        public override void OnMouseUp(MouseEventArgs e, IView vw)
        {
            if (!confirmOnMouseUp)
                return;
            confirmOnMouseUp = false;
            if (originMoveActive)
            {
                ApplyOriginInput(e, vw);
                originMoveActive = false;
                gizmo.SetHighlight(MoveGizmoHandle.None);
                SetFixedObjectSnapTrackingReference(CurrentGizmoOrigin);
                vw?.SetCursor("Arrow");
                return;
            }
            ApplyDrag(e, vw);
            handleActive = false;
            OnDone();
        }

        /// <summary>
        /// Commits the current displacement as a translation of the original objects.
        /// FinishTransform also calls the base OnDone.
        /// </summary>
        public override void OnDone()
        {
            FinishTransform(ModOp.Translate(displacement));
        }
    }
}
