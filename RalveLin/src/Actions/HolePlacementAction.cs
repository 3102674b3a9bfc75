/*
 * Lets the user place holes on faces of visible, unlocked solids in the active model, either one
 * click per hole (mode 0) or a planar face followed by a centre or base point that expands into a
 * circular (mode 1) or rectangular (mode 2) pattern. Clicks become anchors. GetPlacements expands
 * them into hole positions, and Markers, RefreshFeedback and UpdateHover draw those positions as a
 * preview. ApplyAsync computes holes on clones of the affected solids through HoleWorkerProcess
 * and swaps the results into the model inside one undo frame. In edit mode the anchors come from
 * an existing hole group and only the definition can change. Model and solid change events clear
 * the placement, except while the publishing flag is set.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

using RalveLin.Attribute;
using RalveLin.GeoObject;
using RalveLin.Substitutes;
using RalveLin.UserInterface;
using Point = System.Drawing.Point;

namespace RalveLin.Actions
{
    /// <summary>与えた孔定義・配置をもとに孔位置を決め、対象ソリッドに穴を作成・編集するアクション。</summary>
    public sealed class HolePlacementAction : Action
    {
        /// <summary>
        /// Placement under the cursor from the last mouse move. It is only drawn as a preview and
        /// is never added to anchors.
        /// </summary>
        private Placement hover;
        /// <summary>
        /// Planar face picked by the first click in modes 1 and 2. Its solid's DidChangeEvent is
        /// subscribed when it is set.
        /// </summary>
        private Placement arrayPlane;
        /// <summary>
        /// Face currently added as selected feedback. It is kept so UpdateHover can remove it
        /// before choosing the next one.
        /// </summary>
        private Face highlighted;
        /// <summary>
        /// True between OnSetAction and OnRemoveAction. RefreshFeedback does nothing while it is
        /// false, and LoadEditTargets subscribes to solid events only when it is true.
        /// </summary>
        private bool attached;
        /// <summary>
        /// Set while ApplyAsync removes and adds solids, so ModelChanged and SourceChanged ignore
        /// the action's own edits.
        /// </summary>
        private bool publishing;
        private Model model;
        private Project project;
        /// <summary>
        /// Non-null only while ApplyAsync is computing. IsBusy is derived from it, and most input
        /// is ignored while it is set.
        /// </summary>
        private System.Threading.CancellationTokenSource cancellation;
        /// <summary>
        /// Null when creating new holes; holds the hole group id in edit mode.
        /// </summary>
        private readonly string editGroupId;
        public bool IsEditing => editGroupId != null;
        /// <summary>
        /// Returns a copy made by a JSON round trip, so callers cannot change the definition this
        /// action uses.
        /// </summary>
        public HoleDefinition Definition => HoleDefinition.FromJson(definition.ToJson());
        /// <summary>
        /// In mode 0 and in edit mode, every hole position. In modes 1 and 2 it holds at most one
        /// entry, the pattern centre or base point.
        /// </summary>
        private readonly List<Placement> anchors = new List<Placement>();
        /// <summary>
        /// Marker objects drawn for the hover preview, removed from feedback before new ones are
        /// drawn.
        /// </summary>
        private readonly List<IGeoObject> hoverFeedback = new List<IGeoObject>();
        private HoleDefinition definition = new HoleDefinition();
        private readonly List<Face> editFaces = new List<Face>();
        /// <summary>
        /// Pattern parameters are changed only through Configure and are read by GetPlacements.
        /// </summary>
        public int CountX {
            get; private set;
        } = 3;
        public int CountY {
            get; private set;
        } = 3;
        public int CircleCount {
            get; private set;
        } = 8;
        public double PitchX {
            get; private set;
        } = 20;
        public double PitchY {
            get; private set;
        } = 20;
        public double Pcd {
            get; private set;
        } = 60;
        public double Sweep {
            get; private set;
        } = 360;
        public string Message {
            get; private set;
        } = DialogText.Get("CAD上の面をクリックして穴の中心を配置してください。");
        public HolePlacementAction() { }
        /// <summary>
        /// Edit mode takes the definition of the first group in the selection. Solid events cannot
        /// be subscribed yet because attached is false, so OnSetAction subscribes them later.
        /// </summary>
        public HolePlacementAction(HoleEditSelection selection)
        {
            if(selection == null)
                throw new ArgumentNullException(nameof(selection));
            editGroupId = selection.GroupId;
            definition = HoleDefinition.FromJson(selection.Groups[0].Definition.ToJson());
            LoadEditTargets(selection.Solids);
        }
        /// <summary>
        /// For each solid, finds the group whose id matches editGroupId and turns every location
        /// into a Placement without a Face. Solids with no matching group are skipped. It is called
        /// from the constructor and again after ApplyAsync with the result solids, when attached is
        /// already true.
        /// </summary>
        private void LoadEditTargets(Solid[] solids)
        {
            foreach(Solid solid in solids)
            {
                HoleGroup group = HoleEditing.ReadForEdit(solid)?.Groups.FirstOrDefault(g => g.Id == editGroupId);
                if(group != null)
                {
                    anchors.AddRange(group.Locations.Select(p => new Placement { Solid=solid, Point=p.Position, Inward=p.Axis }));
                    editFaces.AddRange(HoleEditing.Faces(solid, group));
                    if(attached)
                        solid.DidChangeEvent += SourceChanged;
                }
            }
            Message = DialogText.Format("{0}個の穴をまとめて編集します。ハイライトした穴の形状を確定時に変更します。", anchors.Count);
            RefreshFeedback();
        }
        public event System.Action Changed;
        public event System.Action Closed;
        public int PlacementMode {
            get; private set;
        }
        public double Angle {
            get; private set;
        }
        /// <summary>
        /// PlacementCount and Descriptions expand the pattern on each call. Descriptions are
        /// numbered from 1 with up to three decimals, for example "1: (10, 2.5, 0)".
        /// </summary>
        public bool IsBusy => cancellation != null;
        public override string GetID() { return "Constr.Solid.Holes"; }
        public int PlacementCount => GetPlacements().Count;
        /// <summary>
        /// In array modes, a chosen plane without a centre still counts as a selection.
        /// </summary>
        public bool HasPlacementSelection => anchors.Count > 0 || arrayPlane != null;
        private string PlacementPrompt => PlacementMode == 0 ? DialogText.Get("CAD上の面をクリックして穴の中心を配置してください。") : arrayPlane == null ? DialogText.Get("配置する平面をクリックしてください。次に配列の中心・基準位置を指定します。") : PlacementMode == 1 ? DialogText.Get("円形配置の中心を指定してください。中央穴の中心にもスナップできます。面の選び直しは「配置をクリア」で行います。") : DialogText.Get("矩形配置の基準位置を指定してください。面の選び直しは「配置をクリア」で行います。");
        public string[] Descriptions => GetPlacements().Select((p, i) => $"{i + 1}: ({p.Point.x:0.###}, {p.Point.y:0.###}, {p.Point.z:0.###})").ToArray();
        /// <summary>
        /// Ignored while a computation runs. In edit mode only the definition is taken and the
        /// pattern arguments are ignored. Otherwise the mode must be 0, 1 or 2.
        /// </summary>
        public void Configure(HoleDefinition value, int mode, int nx, int ny, int circleCount, double dx, double dy, double pcd, double angle, double sweep)
        {
            if(IsBusy)
                return;
            value.Validate();
            if(IsEditing)
            {
                definition = HoleDefinition.FromJson(value.ToJson());
                RefreshFeedback();
                Changed?.Invoke();
                return;
            }
            if(mode < 0 || mode > 2)
                throw new ArgumentException(DialogText.Get("配置方法が不正です。"));
            // The generated points are discarded. Any exception from these calls leaves the action
            // unchanged, because nothing has been assigned yet.
            if(mode == 1)
                HoleGeometry.Circular(GeoPoint.Origin, GeoVector.XAxis, GeoVector.YAxis, pcd, circleCount, angle, sweep);
            if(mode == 2)
                HoleGeometry.Rectangular(GeoPoint.Origin, GeoVector.XAxis, GeoVector.YAxis, nx, ny, dx, dy);
            // Switching mode drops the clicks and the plane, since a list of single clicks and a
            // pattern anchor are not interchangeable.
            if(mode != PlacementMode)
                Clear();
            definition = HoleDefinition.FromJson(value.ToJson());
            PlacementMode = mode;
            CountX = nx;
            CountY = ny;
            CircleCount = circleCount;
            PitchX = dx;
            PitchY = dy;
            Pcd = pcd;
            Angle = angle;
            Sweep = sweep;
            Message = anchors.Count == 0 ? PlacementPrompt : PlacementMode == 0 ? DialogText.Get("続けてCAD上をクリックできます。面を替えると、その面の法線から穴方向を取得します。") : DialogText.Get("配置面は固定されています。クリックで中心・基準位置を変更できます。面の選び直しは「配置をクリア」で行います。");
            RefreshFeedback();
            Changed?.Invoke();
        }
        /// <summary>
        /// Captures the project and the active model that CanUse, Pick and ApplyAsync compare
        /// against, and restricts the action to that model.
        /// </summary>
        public override void OnSetAction()
        {
            base.OnSetAction();
            attached = true;
            project = Frame.Project;
            model = project.GetActiveModel();
            OnlyThisModel = model;
            // Edit-mode solids are subscribed here because the constructor ran before attached was
            // true.
            if(IsEditing)
                foreach(Solid solid in anchors.Select(p => p.Solid).Distinct())
                    solid.DidChangeEvent += SourceChanged;
            model.GeoObjectAddedEvent += ModelChanged;
            model.GeoObjectRemovedEvent += ModelChanged;
            RefreshFeedback();
        }
        /// <summary>
        /// Any object added to or removed from the model outside ApplyAsync's own publish cancels a
        /// computation and drops the placement, because stored solids may no longer be in the
        /// model.
        /// </summary>
        private void ModelChanged(IGeoObject obj)
        {
            if(publishing)
                return;
            cancellation?.Cancel();
            Clear();
            Message = DialogText.Get("モデルが変更されたため、穴の配置を解除しました。");
            Changed?.Invoke();
        }
        /// <summary>
        /// Raised by a solid that holds an anchor or the array plane; it is handled the same way as
        /// a model change.
        /// </summary>
        private void SourceChanged(IGeoObject sender, GeoObjectChange change)
        {
            if(publishing)
                return;
            cancellation?.Cancel();
            Clear();
            Message = DialogText.Get("対象形状が変更されたため、再配置してください。");
            Changed?.Invoke();
        }
        /// <summary>
        /// A solid is usable when it belongs to the captured model, is visible, is not on a locked
        /// layer, and its layer is visible in the active view. A solid with no layer, or no
        /// projected model, passes the layer checks.
        /// </summary>
        public bool CanUse(Solid solid)
        {
            return solid != null && ReferenceEquals(solid.Owner, model) && solid.IsVisible && solid.Layer?.Locked != true && (solid.Layer == null || Frame.ActiveView?.ProjectedModel == null || Frame.ActiveView.ProjectedModel.IsLayerVisible(solid.Layer));
        }
        /// <summary>
        /// Adds the face's own visibility and lock checks, and requires the face to belong, through
        /// its Shell, to that solid.
        /// </summary>
        private bool CanUseFace(Face face, Solid solid, IView view)
        {
            return CanUse(solid) && face != null && ReferenceEquals((face.Owner as Shell)?.Owner, solid) && face.IsVisible && face.Layer?.Locked != true && (face.Layer == null || view?.ProjectedModel == null || view.ProjectedModel.IsLayerVisible(face.Layer));
        }
        /// <summary>
        /// Intersects the pick ray with the plane of the chosen face. It returns null if that face
        /// is no longer usable or planar, or if the ray misses the plane.
        /// </summary>
        private Placement PickArrayPosition(MouseEventArgs e, IView view)
        {
            if(!CanUseFace(arrayPlane.Face, arrayPlane.Solid, view) || !(arrayPlane.Face.Surface is PlaneSurface planeSurface))
                return null;
            Plane plane = planeSurface.Plane;
            Axis axis = view.Projection.PointBeam(new Point(e.X, e.Y));
            if(!plane.Intersect(axis.Location, axis.Direction, out GeoPoint point) || !point.IsValid)
                return null;
            GeoPoint snappedPoint = SnapPoint(e, view, out SnapPointFinder.DidSnapModes snapMode);
            // A second finder with a range of 5 checks the centres of elliptical edges on the
            // plane face, so the pattern can centre on an existing circular edge.
            SnapPointFinder snap = new SnapPointFinder();
            snap.Init(new Point(e.X, e.Y), view.Projection, Frame.SnapMode, 5);
            snap.FilterList = project.FilterList;
            snap.AcceptPoint = p => SectionPlaneManager.IsPointVisible(model, p);
            if(snap.SnapToObjectCenter && snap.Accept(arrayPlane.Face))
            {
                foreach(Edge edge in arrayPlane.Face.AllEdges)
                    if(edge.Curve3D is Ellipse arc && snap.Accept(arc))
                        snap.Check(arc.Center, arc, SnapPointFinder.DidSnapModes.DidSnapToObjectCenter);
                // The edge centre replaces the regular snap only when the regular mode's hierarchy
                // value is at least that of the centre snap.
                if(snap.DidSnap == SnapPointFinder.DidSnapModes.DidSnapToObjectCenter && snap.SnapHierarchy(snapMode) >= snap.SnapHierarchy(snap.DidSnap))
                {
                    snappedPoint = snap.SnapPoint;
                    snapMode = snap.DidSnap;
                    SetCursor(snapMode, view);
                }
            }
            // Snapped points are projected onto the plane so the anchor stays in it. With no snap
            // or a face-surface snap, the raw ray intersection is kept.
            if(snappedPoint.IsValid && snapMode != SnapPointFinder.DidSnapModes.DidNotSnap && snapMode != SnapPointFinder.DidSnapModes.DidSnapToFaceSurface)
                point = plane.ToGlobal(plane.Project(snappedPoint));
            // Pattern points take the plane's Inward, so every hole in the pattern shares one
            // direction.
            return new Placement { Solid=arrayPlane.Solid, Face=arrayPlane.Face, Point=point, Inward=arrayPlane.Inward };
        }
        /// <summary>
        /// Views of other models are ignored. Otherwise each usable face under the cursor is
        /// intersected with the pick ray, and the nearest hit inside the face bounds wins.
        /// </summary>
        private Placement Pick(MouseEventArgs e, IView view)
        {
            if(!ReferenceEquals(view.Model, model))
                return null;
            if(PlacementMode != 0 && arrayPlane != null)
                return PickArrayPosition(e, view);
            Point point = new Point(e.X, e.Y);
            Axis axis = view.Projection.PointBeam(point);
            double best = double.MaxValue;
            GeoPoint? globalPoint = null;
            Face bestFace = null;
            Solid bestSolid = null;
            foreach(Face face in view.PickObjects(point, PickMode.onlyFaces).OfType<Face>())
            {
                Solid solid = (face.Owner as Shell)?.Owner as Solid;
                if(!CanUseFace(face, solid, view))
                    continue;
                foreach(GeoPoint2D uv in face.Surface.GetLineIntersection(axis.Location, axis.Direction))
                {
                    GeoPoint2D checkedUV = uv;
                    if(!face.Contains(ref checkedUV, true))
                        continue;
                    GeoPoint p = face.Surface.PointAt(checkedUV);
                    // Signed distance along the ray; negative values are hits behind the ray
                    // origin and are skipped.
                    double distance = (p - axis.Location) * axis.Direction.Normalized;
                    if(distance >= 0 && distance < best)
                    {
                        best = distance;
                        globalPoint = p;
                        bestFace = face;
                        bestSolid = solid;
                    }
                }
            }
            if(!globalPoint.HasValue)
                return null;
            GeoPoint picked = globalPoint.Value;
            GeoPoint snapped = SnapPoint(e, view, out SnapPointFinder.DidSnapModes snapMode);
            // A snap other than a grid point is used only if it lies on the winning face, within
            // max(100·eps, 1e-8·bounding size). For a solid whose bounding size is 200, the second
            // term is 2e-6.
            switch(snapMode)
            {
                case SnapPointFinder.DidSnapModes.DidNotSnap:
                case SnapPointFinder.DidSnapModes.DidSnapToGridPoint: break;
                default:
                GeoPoint2D snappedUV = bestFace.Surface.PositionOf(snapped);
                if(bestFace.Contains(ref snappedUV, true) && bestFace.Surface.PointAt(snappedUV).Distance(snapped) < Math.Max(Precision.eps * 100, bestSolid.GetBoundingCube().Size * 1e-8))
                    picked = snapped;
                break;
            }
            // The surface normal is flipped for faces not oriented outward, and Inward is the
            // negated outward normal. A null normal rejects the pick.
            GeoPoint2D uvPoint = bestFace.Surface.PositionOf(picked);
            GeoVector normal = bestFace.Surface.GetNormal(uvPoint);
            if(!bestFace.OrientedOutward)
                normal = -normal;
            if(normal.IsNullVector())
                return null;
            return new Placement { Solid=bestSolid, Face=bestFace, Point=picked, Inward=-normal.Normalized };
        }
        /// <summary>
        /// Only previews; it is disabled while busy or editing. Picking errors clear the hover
        /// instead of propagating.
        /// </summary>
        public override void OnMouseMove(MouseEventArgs e, IView view)
        {
            if(IsBusy || IsEditing)
                return;
            try
            {
                hover = Pick(e, view);
                UpdateHover();
            }
            catch(Exception)
            {
                hover = null;
                UpdateHover();
            }
        }
        public override void OnMouseUp(MouseEventArgs e, IView view)
        {
            if(IsBusy || IsEditing || e.Button != MouseButtons.Left)
                return;
            try
            {
                Placement picked = Pick(e, view);
                if(picked == null)
                {
                    Message = PlacementMode == 0 ? DialogText.Get("表示中で編集可能なソリッドの面をクリックしてください。") : PlacementPrompt;
                    Changed?.Invoke();
                    return;
                }
                // Array modes need a planar face. The first click stores it as the plane, and
                // later clicks replace the single anchor.
                if(PlacementMode != 0)
                {
                    if(!(picked.Face.Surface is PlaneSurface))
                    {
                        Message = DialogText.Get("円形・矩形配置は基準となる平面をクリックしてください。曲面へは連続クリックで配置できます。");
                        Changed?.Invoke();
                        return;
                    }
                    if(arrayPlane == null)
                    {
                        arrayPlane = picked;
                        picked.Solid.DidChangeEvent += SourceChanged;
                        hover = null;
                        Message = PlacementPrompt;
                        RefreshFeedback();
                        Changed?.Invoke();
                        return;
                    }
                    anchors.Clear();
                }
                // A click on the same solid within 1e-6 of an existing anchor, with almost the
                // same direction, is ignored.
                if(anchors.Any(p => ReferenceEquals(p.Solid, picked.Solid) && p.Point.Distance(picked.Point) < 1e-6 && p.Inward * picked.Inward > 1 - 1e-6))
                    return;
                // A solid is subscribed only if neither the plane nor another anchor already holds
                // it, which keeps one subscription per solid. Clear and RemoveLast unsubscribe by
                // the same rule.
                if(!ReferenceEquals(arrayPlane?.Solid, picked.Solid) && !anchors.Any(p => ReferenceEquals(p.Solid, picked.Solid)))
                    picked.Solid.DidChangeEvent += SourceChanged;
                anchors.Add(picked);
                Message = PlacementMode == 0 ? DialogText.Get("続けてCAD上をクリックできます。面を替えると、その面の法線から穴方向を取得します。") : DialogText.Get("基準位置を設定しました。個数・間隔・角度を変更できます。面の選び直しは「配置をクリア」で行います。");
                RefreshFeedback();
                Changed?.Invoke();
            }
            catch(Exception ex)
            {
                Message = ex.Message;
                Changed?.Invoke();
            }
        }
        /// <summary>
        /// One hole position. Face is null for edit-mode anchors, and Inward is a unit vector
        /// opposite the face's outward normal.
        /// </summary>
        private sealed class Placement
        {
            public Solid Solid;
            public Face Face;
            public GeoPoint Point;
            public GeoVector Inward;
        }
        /// <summary>
        /// Mode 0 and edit mode return a copy of the anchors, since Configure never changes the
        /// mode while editing. Otherwise anchors[0] is expanded in a frame made of side and
        /// rotationSide, where rotationSide is outward crossed with side.
        /// </summary>
        private List<Placement> GetPlacements()
        {
            if(anchors.Count == 0 || PlacementMode == 0)
                return anchors.ToList();
            Placement anchor = anchors[0];
            GeoVector outward = -anchor.Inward;
            GeoVector side = HoleGeometry.Side(outward);
            GeoVector rotationSide = outward ^ side;
            GeoPoint[] points;
            if(PlacementMode == 1)
            {
                points = HoleGeometry.Circular(anchor.Point, side, rotationSide, Pcd, CircleCount, Angle, Sweep);
            }
            else
            {
                // The rectangle's axes are rotated by Angle degrees. At 90, xAxis becomes
                // rotationSide and yAxis becomes -side.
                double radians = Angle * Math.PI / 180;
                GeoVector xAxis = Math.Cos(radians) * side + Math.Sin(radians) * rotationSide;
                GeoVector yAxis = -Math.Sin(radians) * side + Math.Cos(radians) * rotationSide;
                points = HoleGeometry.Rectangular(anchor.Point, xAxis, yAxis, CountX, CountY, PitchX, PitchY);
            }
            return points.Select(p => new Placement { Solid=anchor.Solid, Face=anchor.Face, Point=p, Inward=anchor.Inward }).ToList();
        }
        /// <summary>
        /// Builds the preview for one hole: a circle at the hole diameter, an entry circle when an
        /// entry type is set, an axis line and two arrowhead strokes.
        /// </summary>
        private IEnumerable<IGeoObject> Markers(Placement point)
        {
            Plane plane = new Plane(point.Point, -point.Inward);
            Ellipse entryExit = Ellipse.Construct();
            entryExit.SetCirclePlaneCenterRadius(plane, point.Point, definition.Diameter / 2);
            yield return entryExit;
            if(definition.Entry != HoleEntry.None)
            {
                Ellipse entry = Ellipse.Construct();
                entry.SetCirclePlaneCenterRadius(plane, point.Point, definition.EntryDiameter / 2);
                yield return entry;
            }
            // A through hole is drawn max(2·diameter, 8) long: diameter 5 gives 10, diameter 3
            // gives 8. A blind hole is drawn at its depth.
            double length = definition.Through ? Math.Max(definition.Diameter * 2, 8) : definition.Depth;
            GeoPoint end = point.Point + length * point.Inward;
            Line axis = Line.Construct();
            axis.SetTwoPoints(point.Point, end);
            yield return axis;
            GeoVector side = HoleGeometry.Side(point.Inward);
            // The arrowhead size is min(length/3, diameter/3). For diameter 6 and depth 12 it is
            // 2, so each stroke runs 2 back along the axis and 1 sideways.
            double size = Math.Min(length / 3, definition.Diameter / 3);
            foreach(int sign in new[] { -1, 1 })
            {
                Line mark = Line.Construct();
                mark.SetTwoPoints(end, end - size * point.Inward + sign * size / 2 * side);
                yield return mark;
            }
        }
        /// <summary>
        /// Replaces the hover markers and the highlight. In array modes with a plane chosen, that
        /// plane is highlighted while it stays usable; otherwise the hovered face is. Array modes
        /// never highlight a non-planar face.
        /// </summary>
        private void UpdateHover()
        {
            if(IsEditing)
                return;
            foreach(IGeoObject obj in hoverFeedback)
                FeedBack.RemoveSelected(obj);
            hoverFeedback.Clear();
            if(highlighted != null)
                FeedBack.RemoveSelected(highlighted);
            highlighted = PlacementMode != 0 && arrayPlane != null ? CanUseFace(arrayPlane.Face, arrayPlane.Solid, Frame.ActiveView) ? arrayPlane.Face : null : hover?.Face;
            if(PlacementMode != 0 && !(highlighted?.Surface is PlaneSurface))
                highlighted = null;
            if(highlighted != null)
                FeedBack.AddSelected(highlighted);
            // Before a plane is chosen in array modes, only the face is highlighted, with no hole
            // markers.
            if(hover != null && (PlacementMode == 0 || arrayPlane != null))
                foreach(IGeoObject marker in Markers(hover))
                {
                    hoverFeedback.Add(marker);
                    FeedBack.AddSelected(marker);
                }
        }
        /// <summary>
        /// Rebuilds all feedback from GetPlacements. Circles are grouped into one topmost ring
        /// feedback and other markers are added as selected. It ends with UpdateHover because
        /// ClearAll also removed the hover feedback.
        /// </summary>
        private void RefreshFeedback()
        {
            if(!attached)
                return;
            FeedBack.ClearAll();
            hoverFeedback.Clear();
            highlighted = null;
            if(IsEditing)
                FeedBack.AddSelected(editFaces);
            List<Ellipse> rings = new List<Ellipse>();
            foreach(Placement placement in GetPlacements())
                foreach(IGeoObject marker in Markers(placement))
                    if(marker is Ellipse ellipse)
                        rings.Add(ellipse);
                    else
                        FeedBack.AddSelected(marker);
            if(rings.Count > 0)
                FeedBack.Add(new PlacementRingFeedback(rings));
            UpdateHover();
        }
        /// <summary>
        /// Draws the placement circles over the model: each circle has a 3-pixel dark outline
        /// underneath it and a 1-pixel lime line on top. The extent is computed once, and the
        /// change event has empty accessors because the contents never change.
        /// </summary>
        private sealed class PlacementRingFeedback : ITopmostFeedBack
        {
            private readonly Ellipse[] rings;
            private readonly Ellipse[] outlines;
            private readonly BoundingCube extent;
            internal PlacementRingFeedback(IEnumerable<Ellipse> geometry)
            {
                rings = geometry.ToArray();
                // The outlines are clones, so they can take their own width and colour without
                // changing the rings.
                outlines = rings.Select(r => (Ellipse)r.Clone()).ToArray();
                LineWidth line = new LineWidth("HolePlacement", 1) { Scale=LineWidth.Scaling.Device };
                LineWidth outline = new LineWidth("HolePlacementOutline", 3) { Scale=LineWidth.Scaling.Device };
                ColorDef color = new ColorDef("HolePlacement", Color.Lime);
                ColorDef dark = new ColorDef("HolePlacementOutline", Color.FromArgb(25, 35, 25));
                BoundingCube box = BoundingCube.EmptyBoundingCube;
                foreach(Ellipse ring in rings)
                {
                    ring.LineWidth = line;
                    ring.ColorDef = color;
                    box.MinMax(ring.GetExtent(0));
                }
                foreach(Ellipse ring in outlines)
                {
                    ring.LineWidth = outline;
                    ring.ColorDef = dark;
                }
                extent = box;
            }
            public event FeedBackChangedDelegate FeedBackChangedEvent { add { } remove { } }
            public BoundingCube GetExtent() { return extent; }
            /// <summary>
            /// Outlines are painted first so the lime rings appear on top. The z-buffer is off so
            /// the rings show through geometry, and the saved select mode and line-width setting
            /// are restored in finally.
            /// </summary>
            public void PaintTo3D(IPaintTo3D paint)
            {
                bool saved = paint.SelectMode;
                bool savedLineWidth = paint.UseLineWidth;
                paint.PushState();
                try
                {
                    paint.SelectMode = false;
                    paint.UseLineWidth = true;
                    paint.UseZBuffer(false);
                    paint.SetLinePattern(null, 0);
                    foreach(Ellipse outline in outlines)
                        outline.PaintTo3D(paint);
                    foreach(Ellipse ring in rings)
                        ring.PaintTo3D(paint);
                }
                finally
                {
                    paint.SelectMode = saved;
                    paint.UseLineWidth = savedLineWidth;
                    paint.PopState();
                }
            }
        }
        /// <summary>
        /// Cancels a running computation and unsubscribes each distinct anchor and plane solid
        /// once. It also empties editFaces, so edit mode shows nothing until LoadEditTargets runs
        /// again. The message is kept in edit mode.
        /// </summary>
        public void Clear()
        {
            if(IsBusy)
                cancellation.Cancel();
            foreach(Solid solid in anchors.Select(p => p.Solid).Append(arrayPlane?.Solid).Where(s => s != null).Distinct())
                solid.DidChangeEvent -= SourceChanged;
            anchors.Clear();
            editFaces.Clear();
            hover = null;
            arrayPlane = null;
            if(!IsEditing)
                Message = PlacementPrompt;
            RefreshFeedback();
            Changed?.Invoke();
        }
        /// <summary>
        /// Removes the last click. With no anchors, a chosen plane is cleared instead. The solid is
        /// unsubscribed only if no remaining anchor or plane uses it.
        /// </summary>
        public void RemoveLast()
        {
            if(IsBusy || IsEditing)
                return;
            if(anchors.Count == 0)
            {
                if(arrayPlane != null)
                    Clear();
                return;
            }
            Solid removedSolid = anchors[anchors.Count - 1].Solid;
            anchors.RemoveAt(anchors.Count - 1);
            if(!ReferenceEquals(arrayPlane?.Solid, removedSolid) && !anchors.Any(p => ReferenceEquals(p.Solid, removedSolid)))
                removedSolid.DidChangeEvent -= SourceChanged;
            Message = PlacementPrompt;
            RefreshFeedback();
            Changed?.Invoke();
        }
        public void CancelCalculation() { cancellation?.Cancel(); }
        private bool closeRequested;
        /// <summary>
        /// If the action is not attached yet, the flag makes OnActivate remove it later.
        /// </summary>
        public void RequestClose()
        {
            closeRequested = true;
            cancellation?.Cancel();
            if(attached)
            {
                Clear();
                RemoveThisAction();
            }
        }
        public override void OnActivate(Action previous, bool setting)
        {
            base.OnActivate(previous, setting);
            if(closeRequested)
                RemoveThisAction();
        }
        /// <summary>
        /// Returns true only after results are published. The worker receives clones, and each
        /// location carries the index of its original solid. Each result[i] replaces originals[i].
        /// </summary>
        public async System.Threading.Tasks.Task<bool> ApplyAsync()
        {
            if(IsBusy || !attached)
                return false;
            definition.Validate();
            List<Placement> placements = GetPlacements();
            if(placements.Count == 0)
            {
                Message = PlacementPrompt;
                Changed?.Invoke();
                return false;
            }
            Solid[] originals = placements.Select(p => p.Solid).Distinct().ToArray();
            if(originals.Any(s => !CanUse(s)))
            {
                Message = DialogText.Get("対象の表示・ロック状態が変わりました。再配置してください。");
                Changed?.Invoke();
                return false;
            }
            using System.Threading.CancellationTokenSource token = new System.Threading.CancellationTokenSource();
            cancellation = token;
            Message = DialogText.Format("{0}個の穴を計算しています。中止できます。", placements.Count);
            Changed?.Invoke();
            try
            {
                Solid[] inputs = originals.Select(s => (Solid)s.Clone()).ToArray();
                foreach(Solid input in inputs)
                    foreach(Shell shell in input.Shells)
                        shell.ForgetRememberedFaces();
                HoleLocation[] locations = placements.Select(p => HoleLocation.Create(p.Point, p.Inward, Array.IndexOf(originals, p.Solid))).ToArray();
                Solid[] result = await HoleWorkerProcess.RunAsync(inputs, locations, HoleDefinition.FromJson(definition.ToJson()), token.Token, editGroupId);
                // After the await, results are dropped without a message if the action, project,
                // model or target solids changed or became unusable.
                token.Token.ThrowIfCancellationRequested();
                if(!attached || !IsActive || !ReferenceEquals(Frame.Project, project) || !ReferenceEquals(project.GetActiveModel(), model) || originals.Any(s => !CanUse(s)))
                    return false;
                // Keeps the model events raised by Remove and Add from clearing the placement.
                publishing = true;
                try
                {
                    // Removing originals and adding results happen in one undo frame, so they are
                    // undone together.
                    using(project.Undo.UndoFrame)
                    {
                        for(int i = 0; i < originals.Length; ++i)
                        {
                            // The values the result holds for these keys are kept across
                            // CopyAttributes, and keys the result lacks are removed. This prevents
                            // attributes copied from the original from overriding the worker's
                            // hole data.
                            string[] keys = HoleEditing.MetadataKeys.Concat(new[] { "CyneVia.SheetMetal.Part.v1", "CyneVia.SheetMetal.Placement.v1" }).ToArray();
                            object[] old = keys.Select(key => result[i].UserData.GetData(key)).ToArray();
                            result[i].CopyAttributes(originals[i]);
                            for(int j = 0; j < keys.Length; ++j)
                                if(old[j] != null)
                                    result[i].UserData[keys[j]] = old[j];
                                else
                                    result[i].UserData.Remove(keys[j]);
                            model.Remove(originals[i]);
                            model.Add(result[i]);
                        }
                    }
                    // Cleared before Clear so that Clear does not see the action as busy and
                    // cancel.
                    cancellation = null;
                    Clear();
                    // Edit mode reloads its anchors from the result solids so that later edits
                    // target them.
                    if(IsEditing)
                        LoadEditTargets(result);
                }
                finally
                {
                    publishing = false;
                }
                Message = DialogText.Format(IsEditing ? "{0}個の穴を変更しました。ハイライトした穴を続けて編集できます。" : "{0}個の穴を作成しました。", placements.Count);
                return true;
            }
            catch(OperationCanceledException)
            {
                Message = DialogText.Get("計算を中止しました。元の形状は保持しています。");
                return false;
            }
            catch(Exception ex)
            {
                Message = ex.Message;
                return false;
            }
            finally
            {
                cancellation = null;
                Changed?.Invoke();
            }
        }
        /// <summary>
        /// Escape cancels a computation first; otherwise it closes the action. It always reports
        /// the key as handled.
        /// </summary>
        public override bool OnEscape()
        {
            if(IsBusy)
                CancelCalculation();
            else
                RemoveThisAction();
            return true;
        }
        /// <summary>
        /// Unless it is being removed, the action removes itself when anything other than an
        /// intermediate construction takes over.
        /// </summary>
        public override void OnInactivate(Action next, bool removing)
        {
            cancellation?.Cancel();
            base.OnInactivate(next, removing);
            if(!removing && !(next is IIntermediateConstruction))
                RemoveThisAction();
        }
        /// <summary>
        /// Clear runs while attached is still true, so the feedback is cleared before the model
        /// events are unsubscribed and Closed is raised.
        /// </summary>
        public override void OnRemoveAction()
        {
            cancellation?.Cancel();
            Clear();
            attached = false;
            model.GeoObjectAddedEvent -= ModelChanged;
            model.GeoObjectRemovedEvent -= ModelChanged;
            base.OnRemoveAction();
            Closed?.Invoke();
        }
    }
}
