/*
 * Runs the program's command handling over one project without any user interface of its own. Menu
 * ids go through OnCommand: the topmost action gets them first, then the switch in OnFrameCommand,
 * then the commandActions table, whose factory builds an action that SetAction pushes.
 * OnUpdateCommand follows the same order to work out the enabled and checked state of each id. The
 * action stack normally holds a SelectObjectsAction at index 0, which owns the selection; the
 * selectedObjects field holds it only while no such action sits there. Replacing Project or
 * calling Dispose empties the stack. The static clipboard and its per-drawing block copies are
 * shared by every frame in the process.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using RalveLin.Actions;
using RalveLin.GeoObject;
using RalveLin.UserInterface;

namespace RalveLin
{
    /// <summary>
    /// The frame without a user interface: the project, the views, the stack of actions with a
    /// select action at the bottom, the selection, the snap modes and the settings. The forms
    /// library derives its frame from it and adds the UI service and the properties explorer.
    /// </summary>
    public class FrameImpl : IFrame, ICommandHandler
    {
        /// <summary>The frame of the main window (the one the application shows).</summary>
        public static IFrame MainFrame { get; set; }

        /// <summary>
        /// The open project, or null. Many commands return early when it is null, and RemoveAction
        /// only pushes a fresh select action while it is set.
        /// </summary>
        private Project project;
        /// <summary>
        /// Created by the Project setter only when a project is open and UIService is not null.
        /// Since UIService returns null in this class, only a frame that supplies UI services gets
        /// one.
        /// </summary>
        private PartsListLiveUpdates partsListLiveUpdates;
        /// <summary>
        /// Views in the order AddView received them. RemoveView makes the first remaining view
        /// active when the active one goes.
        /// </summary>
        private readonly List<IView> views = new List<IView>();
        /// <summary>
        /// Bottom first: the last item is ActiveAction. SetAction keeps at most one
        /// SelectObjectsAction, and only at index 0, because pushing one first empties the stack.
        /// </summary>
        private readonly List<Actions.Action> actionStack = new List<Actions.Action>();
        private IView activeView;
        /// <summary>
        /// Fallback selection, read and written only while index 0 of the stack is not a
        /// SelectObjectsAction, such as before a project is opened.
        /// </summary>
        private GeoObjectList selectedObjects = new GeoObjectList();

        /// <summary>The actions that menu ids start. Actions that work on the selection get it when they start.</summary>
        private static readonly Dictionary<string, Func<IFrame, Actions.Action>> commandActions = new Dictionary<string, Func<IFrame, Actions.Action>>(StringComparer.OrdinalIgnoreCase)
        {
            { "MenuId.Select", frame => new SelectObjectsAction(frame) },
            // construction (draft) lines
            { "MenuId.Constr.DraftLine.Cross", frame => new ConstrDraftLine(ConstrDraftLine.DraftLineMode.Cross) },
            { "MenuId.Constr.DraftLine.Horizontal", frame => new ConstrDraftLine(ConstrDraftLine.DraftLineMode.Horizontal) },
            { "MenuId.Constr.DraftLine.Vertical", frame => new ConstrDraftLine(ConstrDraftLine.DraftLineMode.Vertical) },
            { "MenuId.Constr.DraftLine.TwoPointAngle", frame => new ConstrDraftLine(ConstrDraftLine.DraftLineMode.TwoPointAngle) },
            { "MenuId.Constr.DraftLine.Angle", frame => new ConstrDraftLine(ConstrDraftLine.DraftLineMode.Angle) },
            { "MenuId.Constr.DraftLine.RelativeAngle", frame => new ConstrDraftLine(ConstrDraftLine.DraftLineMode.RelativeAngle) },
            { "MenuId.Constr.DraftLine.PointTangent", frame => new ConstrDraftLine(ConstrDraftLine.DraftLineMode.PointTangent) },
            { "MenuId.Constr.DraftLine.TwoTangents", frame => new ConstrDraftLine(ConstrDraftLine.DraftLineMode.TwoTangents) },
            { "MenuId.Constr.DraftLine.FixedReferenceParallel", frame => new ConstrDraftLine(ConstrDraftLine.DraftLineMode.FixedReferenceParallel) },
            { "MenuId.Constr.DraftLine.MovingReferenceParallel", frame => new ConstrDraftLine(ConstrDraftLine.DraftLineMode.MovingReferenceParallel) },
            // curves
            { "MenuId.Constr.Line.TwoPoints", frame => new ConstrLine2Points() },
            { "MenuId.Constr.Line.RPoint", frame => new ConstrPolyline(false) },
            { "MenuId.Constr.Line.PointLengthAngle", frame => new ConstrLine(ConstrLine.LineMode.PointLengthAngle) },
            { "MenuId.Constr.Line.ParallelDist", frame => new ConstrLine(ConstrLine.LineMode.ParallelDist) },
            { "MenuId.Constr.Line.ParallelPoint", frame => new ConstrLine(ConstrLine.LineMode.ParallelPoint) },
            { "MenuId.Constr.Line.PointPerp", frame => new ConstrLine(ConstrLine.LineMode.PointPerp) },
            { "MenuId.Constr.Line.MiddlePerp", frame => new ConstrLine(ConstrLine.LineMode.MiddlePerp) },
            { "MenuId.Constr.Line.BisectAngle", frame => new ConstrLine(ConstrLine.LineMode.BisectAngle) },
            { "MenuId.Constr.Line.CenterBetween", frame => new ConstrLine(ConstrLine.LineMode.CenterBetween) },
            { "MenuId.Constr.Line.PointTangent", frame => new ConstrLine(ConstrLine.LineMode.PointTangent) },
            { "MenuId.Constr.Line.TwoTangents", frame => new ConstrLine(ConstrLine.LineMode.TwoTangents) },
            { "MenuId.Constr.Line.TangentAngle", frame => new ConstrLine(ConstrLine.LineMode.TangentAngle) },
            { "MenuId.Constr.Line.CenterMark", frame => new ConstrLine(ConstrLine.LineMode.CenterMark) },
            { "MenuId.Constr.Polyline", frame => new ConstrPolyline(true) },
            { "MenuId.Constr.MultiLine", frame => new ConstrMultiLine() },
            { "MenuId.Constr.Point", frame => new ConstrPoint() },
            { "MenuId.Constr.Circle.CenterRadius", frame => new ConstrCircleCenterRadius() },
            { "MenuId.Constr.Circle.CenterPoint", frame => new ConstrCircleCenterRadius() },
            { "MenuId.Constr.Rect.2DiagonalPoints", frame => new ConstrRect2Points() },
            { "MenuId.Constr.Rect.PointWidthHeightAngle", frame => new ConstrRect(ConstrRect.RectMode.PointWidthHeightAngle) },
            { "MenuId.Constr.Rect.2PointsHeight", frame => new ConstrRect(ConstrRect.RectMode.TwoPointsHeight) },
            { "MenuId.Constr.Rect.Parallelogram", frame => new ConstrRect(ConstrRect.RectMode.Parallelogram) },
            { "MenuId.Constr.Rect.CenterWidthHeight", frame => new ConstrRect(ConstrRect.RectMode.CenterWidthHeight) },
            { "MenuId.Constr.Polygon", frame => new ConstrPolygon() },
            { "MenuId.Constr.Circle.2Points", frame => new ConstrCircle(ConstrCircle.CircleMode.TwoPoints) },
            { "MenuId.Constr.Circle.3Points", frame => new ConstrCircle(ConstrCircle.CircleMode.ThreePoints) },
            { "MenuId.Constr.Circle.TwoPointsRadius", frame => new ConstrCircle(ConstrCircle.CircleMode.TwoPointsRadius) },
            { "MenuId.Constr.Arc.CenterStartEnd", frame => new ConstrArc(ConstrArc.ArcMode.CenterStartEnd) },
            { "MenuId.Constr.Arc.CenterRadius", frame => new ConstrArc(ConstrArc.ArcMode.CenterRadius) },
            { "MenuId.Constr.Arc.2PointsRadius", frame => new ConstrArc(ConstrArc.ArcMode.TwoPointsRadius) },
            { "MenuId.Constr.Arc.3Points", frame => new ConstrArc(ConstrArc.ArcMode.ThreePoints) },
            { "MenuId.Constr.Ellipse.CenterRadius", frame => new ConstrEllipse(false, false) },
            { "MenuId.Constr.Ellipse.2PointsDirections", frame => new ConstrEllipse(true, false) },
            { "MenuId.Constr.Ellipsearc.CenterRadius", frame => new ConstrEllipse(false, true) },
            { "MenuId.Constr.Ellipsearc.2PointsDirections", frame => new ConstrEllipse(true, true) },
            // solids and surfaces
            { "MenuId.Constr.Box", frame => new ConstrSolidPrimitive(ConstrSolidPrimitive.PrimitiveKind.Box) },
            { "MenuId.Constr.Cylinder", frame => new ConstrSolidPrimitive(ConstrSolidPrimitive.PrimitiveKind.Cylinder) },
            { "MenuId.Constr.Cone", frame => new ConstrSolidPrimitive(ConstrSolidPrimitive.PrimitiveKind.Cone) },
            { "MenuId.Constr.Sphere", frame => new ConstrSolidPrimitive(ConstrSolidPrimitive.PrimitiveKind.Sphere) },
            { "MenuId.Constr.Torus", frame => new ConstrSolidPrimitive(ConstrSolidPrimitive.PrimitiveKind.Torus) },
            { "MenuId.Constr.Solid.FaceExtrude", frame => new ConstrSweepObject(ConstrSweepObject.SweepKind.ExtrudeSolid, frame.SelectedObjects) },
            { "MenuId.Constr.Solid.FaceRotate", frame => new ConstrSweepObject(ConstrSweepObject.SweepKind.RevolveSolid, frame.SelectedObjects) },
            { "MenuId.Constr.Face.ObjectRotate", frame => new ConstrSweepObject(ConstrSweepObject.SweepKind.RevolveSurface, frame.SelectedObjects) },
            { "MenuId.Constr.Face.ObjectExtrude", frame => new ConstrSweepObject(ConstrSweepObject.SweepKind.ExtrudeSurface, frame.SelectedObjects) },
            { "MenuId.Constr.Solid.RuledSolid", frame => new ConstrRuled(true) },
            { "MenuId.Constr.Face.RuledFace", frame => new ConstrRuled(false) },
            { "MenuId.Constr.Solid.Fuse", frame => new ConstrSolidBoolean(ConstrSolidBoolean.BooleanKind.Fuse, frame.SelectedObjects) },
            { "MenuId.Constr.Solid.Difference", frame => new ConstrSolidBoolean(ConstrSolidBoolean.BooleanKind.Difference, frame.SelectedObjects) },
            { "MenuId.Constr.Solid.Intersect", frame => new ConstrSolidBoolean(ConstrSolidBoolean.BooleanKind.Intersect, frame.SelectedObjects) },
            // editing curves and edges
            { "MenuId.Trim", frame => new ConstrTrimCurve(ConstrTrimCurve.TrimMode.Trim) },
            { "MenuId.Trim.Split", frame => new ConstrTrimCurve(ConstrTrimCurve.TrimMode.Split) },
            { "MenuId.Expand", frame => new ConstrTrimCurve(ConstrTrimCurve.TrimMode.Extend) },
            { "MenuId.Aequidist", frame => new ConstrOffsetCurve() },
            { "MenuId.Round.Off", frame => new ConstrFilletChamfer2D(false) },
            { "MenuId.Cut.Off", frame => new ConstrFilletChamfer2D(true) },
            { "MenuId.RoundMultiple", frame => new ConstrRoundMultiple(false, frame.SelectedObjects) },
            { "MenuId.CutOffMultiple", frame => new ConstrRoundMultiple(true, frame.SelectedObjects) },
            { "MenuId.Fillet", frame => new ConstrFillet3D(ConstrFillet3D.FilletKind.Fillet) },
            { "MenuId.Chamfer", frame => new ConstrFillet3D(ConstrFillet3D.FilletKind.Chamfer) },
            { "MenuId.Fillet.ChangeRadius", frame => new ConstrFillet3D(ConstrFillet3D.FilletKind.ChangeRadius) },
            { "MenuId.Constr.Text.1Point", frame => new ConstrText(ConstrText.TextMode.OnePoint) },
            { "MenuId.Constr.Text.2Points", frame => new ConstrText(ConstrText.TextMode.TwoPoints) },
            { "MenuId.Constr.Text.MText", frame => new ConstrText(ConstrText.TextMode.MText) },
            { "MenuId.Constr.Horizontal.Dimension", frame => new ConstrDimension(ConstrDimension.DimensionKind.Horizontal) },
            { "MenuId.Constr.Vertical.Dimension", frame => new ConstrDimension(ConstrDimension.DimensionKind.Vertical) },
            { "MenuId.Constr.Sloping.Dimension", frame => new ConstrDimension(ConstrDimension.DimensionKind.Sloping) },
            { "MenuId.Constr.Distance.Dimension", frame => new ConstrDimension(ConstrDimension.DimensionKind.Distance) },
            { "MenuId.Constr.Radius.Dimension", frame => new ConstrDimension(ConstrDimension.DimensionKind.Radius) },
            { "MenuId.Constr.Diameter.Dimension", frame => new ConstrDimension(ConstrDimension.DimensionKind.Diameter) },
            { "MenuId.Constr.Angle.Dimension.Objects", frame => new ConstrDimension(ConstrDimension.DimensionKind.AngleObjects) },
            { "MenuId.Constr.Angle.Dimension.3p", frame => new ConstrDimension(ConstrDimension.DimensionKind.Angle3Points) },
            { "MenuId.Constr.Angle.Dimension.4p", frame => new ConstrDimension(ConstrDimension.DimensionKind.Angle4Points) },
            { "MenuId.Constr.Hatch.Inside", frame => new ConstrHatchInside(ConstrHatchInside.HatchMode.simple, false) },
            { "MenuId.Constr.Hatch.WithHoles", frame => new ConstrHatchInside(ConstrHatchInside.HatchMode.includeHoles, false) },
            { "MenuId.Constr.Boundary", frame => new ConstrHatchInside(ConstrHatchInside.HatchMode.simple, true) },
            { "MenuId.Constr.BSpline.Points", frame => new ConstrBSplinePoints() },
            { "MenuId.Constr.Helix", frame => new ConstrHelix() },
            { "MenuId.Constr.Clothoid", frame => new ConstrClothoid() },
            { "MenuId.Constr.Clothoid.Basic", frame => new ConstrClothoid() },
            { "MenuId.Constr.Clothoid.Lines", frame => new ConstrClothoidLines() },
            { "MenuId.SectionPlane.Create", frame => new ConstrSectionPlane(ConstrSectionPlane.SectionMode.Create, frame.SelectedObjects) },
            { "MenuId.SectionPlane.Settings", frame => new ConstrSectionPlane(ConstrSectionPlane.SectionMode.Settings, frame.SelectedObjects) },
            { "MenuId.SectionPlane.Generate2D", frame => new ConstrSectionPlane(ConstrSectionPlane.SectionMode.Generate2D, frame.SelectedObjects) },
            { "MenuId.Constr.Solid.SplitByFace", frame => new ConstrSplitByFace(frame.SelectedObjects) },
            { "MenuId.Curve.ProjectToFace", frame => new ConstrProjectCurvesToFace(frame.SelectedObjects) },
            { "MenuId.Constr.Circle.TwoTangentsRadius", frame => new ConstrCircleTangent(ConstrCircleTangent.TangentMode.TwoTangentsRadius, false) },
            { "MenuId.Constr.Circle.TangentPointRadius", frame => new ConstrCircleTangent(ConstrCircleTangent.TangentMode.TangentPointRadius, false) },
            { "MenuId.Constr.Circle.TwoTangentsPoint", frame => new ConstrCircleTangent(ConstrCircleTangent.TangentMode.TwoTangentsPoint, false) },
            { "MenuId.Constr.Circle.ThreeTangents", frame => new ConstrCircleTangent(ConstrCircleTangent.TangentMode.ThreeTangents, false) },
            { "MenuId.Constr.Circle.TangentCenterCurveRadius", frame => new ConstrCircleTangent(ConstrCircleTangent.TangentMode.TangentCenterCurveRadius, false) },
            { "MenuId.Constr.Arc.TwoTangentsRadius", frame => new ConstrCircleTangent(ConstrCircleTangent.TangentMode.TwoTangentsRadius, true) },
            { "MenuId.Constr.Arc.TangentPointRadius", frame => new ConstrCircleTangent(ConstrCircleTangent.TangentMode.TangentPointRadius, true) },
            { "MenuId.Constr.Arc.TwoTangentsPoint", frame => new ConstrCircleTangent(ConstrCircleTangent.TangentMode.TwoTangentsPoint, true) },
            { "MenuId.Constr.Arc.ThreeTangents", frame => new ConstrCircleTangent(ConstrCircleTangent.TangentMode.ThreeTangents, true) },
            { "MenuId.Constr.Picture.RefPointWidthHeight", frame => PictureAction(frame, false) },
            { "MenuId.Constr.Picture.RefPoint2Directions", frame => PictureAction(frame, true) },
            { "MenuId.Constr.Labeling.Dimension", frame => new ConstrLeader(false) },
            { "MenuId.Constr.Point.Dimension", frame => new ConstrLeader(true) },
            { "MenuId.Constr.SurfaceLabel", frame => new ConstrSurfaceLabel() },
            // transformations
            { "MenuId.Object.Rotate", frame => new ConstrTransformObjects(ConstrTransformObjects.TransformKind.Rotate, frame.SelectedObjects) },
            { "MenuId.Object.Reflect", frame => new ConstrTransformObjects(ConstrTransformObjects.TransformKind.Reflect, frame.SelectedObjects) },
            { "MenuId.Object.Scale", frame => new ConstrTransformObjects(ConstrTransformObjects.TransformKind.Scale, frame.SelectedObjects) },
            { "MenuId.Copy.Matrix", frame => new ConstrTransformObjects(ConstrTransformObjects.TransformKind.MatrixCopy, frame.SelectedObjects) },
            { "MenuId.Copy.Circular", frame => new ConstrTransformObjects(ConstrTransformObjects.TransformKind.CircularCopy, frame.SelectedObjects) },
            // drawing planes
            { "MenuId.DrawingPlane.StandardXY.Offset", frame => new ConstrDrawingPlane(ConstrDrawingPlane.PlaneMode.OffsetXY) },
            { "MenuId.DrawingPlane.StandardXZ.Offset", frame => new ConstrDrawingPlane(ConstrDrawingPlane.PlaneMode.OffsetXZ) },
            { "MenuId.DrawingPlane.StandardYZ.Offset", frame => new ConstrDrawingPlane(ConstrDrawingPlane.PlaneMode.OffsetYZ) },
            { "MenuId.DrawingPlane.Current.Offset", frame => new ConstrDrawingPlane(ConstrDrawingPlane.PlaneMode.OffsetCurrent) },
            { "MenuId.DrawingPlane.Three.Points", frame => new ConstrDrawingPlane(ConstrDrawingPlane.PlaneMode.ThreePoints) },
            { "MenuId.DrawingPlane.OfCurve", frame => new ConstrDrawingPlane(ConstrDrawingPlane.PlaneMode.OfCurve) },
            { "MenuId.DrawingPlane.Path.Perpendicular", frame => new ConstrDrawingPlane(ConstrDrawingPlane.PlaneMode.PathPerpendicular) },
            { "MenuId.DrawingPlane.Tangential", frame => new ConstrDrawingPlane(ConstrDrawingPlane.PlaneMode.Tangential) },
            { "MenuId.DrawingPlane.AngleToFace", frame => new ConstrDrawingPlane(ConstrDrawingPlane.PlaneMode.AngleToFace) },
            { "MenuId.DrawingPlane.WcsXAngle", frame => new ConstrDrawingPlane(ConstrDrawingPlane.PlaneMode.WcsXAngle) },
            { "MenuId.DrawingPlane.WcsYAngle", frame => new ConstrDrawingPlane(ConstrDrawingPlane.PlaneMode.WcsYAngle) },
            { "MenuId.DrawingPlane.WcsZAngle", frame => new ConstrDrawingPlane(ConstrDrawingPlane.PlaneMode.WcsZAngle) },
            { "MenuId.DrawingPlane.UcsXAngle", frame => new ConstrDrawingPlane(ConstrDrawingPlane.PlaneMode.UcsXAngle) },
            { "MenuId.DrawingPlane.UcsYAngle", frame => new ConstrDrawingPlane(ConstrDrawingPlane.PlaneMode.UcsYAngle) },
            { "MenuId.DrawingPlane.UcsZAngle", frame => new ConstrDrawingPlane(ConstrDrawingPlane.PlaneMode.UcsZAngle) },
            { "MenuId.DrawingPlane.UcsSetOrigin", frame => new ConstrDrawingPlane(ConstrDrawingPlane.PlaneMode.SetOrigin) },
            { "MenuId.DrawingPlane.UcsSetXDirection", frame => new ConstrDrawingPlane(ConstrDrawingPlane.PlaneMode.SetXDirection) },
            // measuring
            { "MenuId.Measure.Calculate.Distance3D", frame => new CalculateDistance3D() },
            { "MenuId.Measure.Calculate.UcsAngle", frame => new CalculateUcsAngle() },
            { "MenuId.Measure.Calculate.FaceAngle", frame => new CalculateFaceAngle() },
            { "MenuId.Measure.Calculate.Perimeter", frame => new CalculateClosedCurvePerimeter() },
            { "MenuId.Measure.Calculate.SectionProperties", frame => new CalculateSectionProperties() },
            { "MenuId.Measure.Calculate.FaceDistance", frame => new CalculateFaceDistance() },
            { "MenuId.Measure.Calculate.SolidMassProperties", frame => new CalculateSolidMassProperties(frame.SelectedObjects) },
            // editing
            { "MenuId.IxviTo.Modify.Move", frame => new IxviToMoveAction(frame.SelectedObjects) },
            { "MenuId.IxviTo.Modify.Copy", frame => new IxviToCopyAction(frame.SelectedObjects) },
            { "MenuId.IxviTo.Modify.Stretch", frame => new IxviToStretchAction(frame.SelectedObjects) },
            { "MenuId.IxviTo.Modify.Envelope", frame => new IxviToEnvelopeAction() },
            { "MenuId.IxviTo.ClipCopy.Circle", frame => new ClipCopy2DAction(ClipCopy2DBoundaryMode.Circle, frame.SelectedObjects) },
            { "MenuId.IxviTo.ClipCopy.Rectangle", frame => new ClipCopy2DAction(ClipCopy2DBoundaryMode.Rectangle, frame.SelectedObjects) },
            // solids, faces and surfaces
            { "MenuId.Face.Remove", frame => new Constr3DRemoveFaces(SelectedFaces(frame)) },
            { "MenuId.Face.Move", frame => new Constr3DMoveFaces(SelectedFaces(frame)) },
            { "MenuId.Face.Rotate", frame => new Constr3DRotateFaces(SelectedFaces(frame)) },
            { "MenuId.Face.Copy", frame => new Constr3DCopyFaces(SelectedFaces(frame)) },
            { "MenuId.Face.Offset", frame => new Constr3DOffsetFaces(SelectedFaces(frame)) },
            { "MenuId.Face.Taper", frame => new Constr3DTaperFaces(SelectedFaces(frame)) },
            { "MenuId.Face.MoveFeature", frame => new Constr3DMoveSurfaceFeatures(SelectedFaces(frame)) },
            { "MenuId.Fillet.Remove", frame => new Constr3DRemoveFillet(SelectedFaces(frame)) },
            { "MenuId.Constr.Solid.Shell", frame => new Constr3DShell() },
            { "MenuId.Constr.Face.SurfaceTrim", frame => new Constr3DSurfaceTrim(frame.SelectedObjects) },
            { "MenuId.Constr.Face.NetworkSurface", frame => new Constr3DNetworkSurface(frame.SelectedObjects) },
            { "MenuId.Constr.Face.Loft", frame => new Constr3DLoft(frame.SelectedObjects, frame, false) },
            { "MenuId.Constr.Face.PathLoft", frame => new Constr3DLoft(frame.SelectedObjects, frame, false, true) },
            { "MenuId.Constr.Solid.Loft", frame => new Constr3DLoft(frame.SelectedObjects, frame, true) },
            { "MenuId.Constr.Solid.PathLoft", frame => new Constr3DLoft(frame.SelectedObjects, frame, true, true) },
            // annotation and blocks
            { "MenuId.Constr.Labeling.Balloon", frame => new ConstrDimensionCallout(true) },
            { "MenuId.Constr.Labeling.Marker", frame => new ConstrDimensionCallout(false) },
            { "MenuId.Constr.Chamfer.Dimension", frame => new ConstrDimensionChamfer() },
            { "MenuId.Constr.DatumIdentifier", frame => new ConstrDimensionDatumIdentifier() },
            { "MenuId.Constr.GeometricTolerance", frame => ConstrGeometricTolerance.Start(frame) },
            { "MenuId.Constr.SurfaceFinish", frame => ConstrSurfaceFinish.Start(frame) },
            { "MenuId.Constr.Block.AttributeDefinition", frame => new ConstructBlockAttributeDefinition() },
            { "MenuId.Block", frame => new ConstructNamedBlock(ActiveModel(frame), frame.SelectedObjects) },
            { "MenuId.WBlock", frame => new ConstructWriteBlock(ActiveModel(frame), frame.SelectedObjects) },
            { "MenuId.Insert", frame => new ConstructInsertBlock(frame.Project) },
            // drawing views on the sheet of the active layout view
            { "MenuId.ViewBase", frame => frame.ActiveView is LayoutView view ? new ViewBaseAction(view, view.Layout, frame.Project, frame.Project.GetActiveModel()) : null },
            { "MenuId.ViewProject", frame => frame.ActiveView is LayoutView view ? new ViewSourceAction(view, "MenuId.ViewProject") : null },
            { "MenuId.ViewSection", frame => frame.ActiveView is LayoutView view ? new ViewSourceAction(view, "MenuId.ViewSection") : null },
            { "MenuId.ViewAuxiliary", frame => frame.ActiveView is LayoutView view ? new ViewSourceAction(view, "MenuId.ViewAuxiliary") : null },
        };

        /// <summary>
        /// The first frame built becomes MainFrame, and snapping starts in SNAP_POINT mode.
        /// </summary>
        public FrameImpl()
        {
            // Later frames leave an existing MainFrame alone. Dispose clears it only when it still
            // refers to this frame.
            if (MainFrame == null) MainFrame = this;
            SnapMode = SnapPointFinder.SnapModes.SNAP_POINT;
        }

        public FrameImpl(Project project) : this()
        {
            // Assigning through the property rather than the field runs the setter, so the opened
            // event fires and a select action starts.
            Project = project;
        }

        /// <summary>
        /// Raised synchronously from the property setters and stack methods below. A handler sees
        /// the frame already in its new state, except that ProjectClosedEvent still sees the old
        /// project in the field.
        /// </summary>
        public event ProjectClosedDelegate ProjectClosedEvent;
        public event ProjectOpenedDelegate ProjectOpenedEvent;
        public event ViewsChangedDelegate ViewsChangedEvent;
        public event ActiveViewChangedDelegate ActiveViewChangedEvent;
        public event ActionStartedDelegate ActionStartedEvent;
        public event ActionTerminatedDelegate ActionTerminatedEvent;
        public event SettingChangedDelegate SettingChangedEvent;

        /// <summary>The open project; setting another one closes the old one and starts the select action.</summary>
        public virtual Project Project
        {
            get { return project; }
            set
            {
                // Assigning the same project again changes nothing and raises no events. The
                // running actions and the selection are kept.
                if (ReferenceEquals(project, value)) return;
                // The old project is kept so the closed event can name it after the stack has been
                // emptied.
                Project old = project;
                while (actionStack.Count > 0) RemoveAction(actionStack[actionStack.Count - 1]);
                // This fires only after every action has been removed. The loop above removes from
                // the top; if RemoveAction pushes a new select action because the last one removed
                // was not a select action, the next pass removes that one, and removing a select
                // action pushes nothing.
                if (old != null) ProjectClosedEvent?.Invoke(old, this);
                // From here on, RemoveAction and SelectedObjects act on the new project.
                project = value;
                // The fallback selection of the old project is dropped. The select action holding
                // the real selection was removed above.
                selectedObjects = new GeoObjectList();
                // the parts lists of the project shown (in a frame with a user interface) follow its balloons and components
                partsListLiveUpdates?.Dispose();
                // Any earlier live-update object is disposed first, so at most one per frame
                // follows a project. Setting the project to null leaves none.
                partsListLiveUpdates = project != null && UIService != null ? new PartsListLiveUpdates(this) : null;
                if (project != null)
                {
                    ProjectOpenedEvent?.Invoke(project, this);
                    // The stack is empty here, so this select action becomes index 0 and owns the
                    // new project's selection.
                    SetAction(new SelectObjectsAction(this));
                }
            }
        }

        public virtual IView ActiveView
        {
            get { return activeView; }
            set
            {
                // Re-assigning the active view raises no event and keeps the selection.
                if (ReferenceEquals(activeView, value)) return;
                // the selection belongs to the view's model: a sheet does not act on the model's objects, nor the model on the sheet's
                if (!ReferenceEquals(activeView?.Model, value?.Model)) SelectedObjects = new GeoObjectList();
                // Null is allowed; RemoveView assigns null when the last view goes.
                activeView = value;
                // Raised with the new view after the field is set, so handlers reading ActiveView
                // see it.
                ActiveViewChangedEvent?.Invoke(value);
            }
        }

        /// <summary>
        /// Returns a copy, so a caller cannot add or remove views without going through AddView or
        /// RemoveView.
        /// </summary>
        public IView[] AllViews => views.ToArray();

        public virtual void AddView(IView view)
        {
            // Null and duplicate views are ignored, and no event is raised for them.
            if (view == null || views.Contains(view)) return;
            views.Add(view);
            // The first view added becomes active, which also raises ActiveViewChangedEvent before
            // ViewsChangedEvent.
            if (activeView == null) ActiveView = view;
            ViewsChangedEvent?.Invoke(this);
        }

        public virtual void RemoveView(IView view)
        {
            // A view that is not in the list is ignored, and no event is raised.
            if (!views.Remove(view)) return;
            // When the active view goes, the first remaining view takes its place, or null when
            // none is left. Its model decides whether the selection is cleared.
            if (ReferenceEquals(activeView, view)) ActiveView = views.FirstOrDefault();
            ViewsChangedEvent?.Invoke(this);
        }

        /// <summary>The topmost action (null if none runs).</summary>
        public Actions.Action ActiveAction => actionStack.Count > 0 ? actionStack[actionStack.Count - 1] : null;

        /// <summary>The running actions, bottom first.</summary>
        public Actions.Action[] Actions => actionStack.ToArray();

        /// <summary>Starts <paramref name="action"/> on top of the running ones. A construct action replaces
        /// other construct actions (an intermediate construction goes on top of them).</summary>
        public virtual void SetAction(Actions.Action action)
        {
            // A null action, such as one a factory returned after a cancelled dialog, leaves the
            // stack unchanged.
            if (action == null) return;
            // A normal construct action pops everything above the bottom select action. For
            // example, [Select, ConstrLine, X] where X is an intermediate construction becomes
            // [Select] and then [Select, ConstrCircle]. An intermediate construction is pushed on
            // top instead and keeps the action it serves below it.
            if (!(action is SelectObjectsAction) && !(action is IIntermediateConstruction))
            {
                while (actionStack.Count > 0 && !(ActiveAction is SelectObjectsAction)) RemoveAction(ActiveAction);
            }
            // A new select action empties the whole stack, so it always ends up alone at index 0
            // and the selection lives in only one place.
            if (action is SelectObjectsAction)
            {
                while (actionStack.Count > 0) RemoveAction(ActiveAction);
            }
            // The action that loses the top of the stack after pruning. It is told it becomes
            // inactive but not removed; the false flag is the opposite of what RemoveAction
            // passes.
            Actions.Action old = ActiveAction;
            old?.OnInactivate(action, false);
            // The frame and the back link are set before OnSetAction runs, so the action can use
            // them from its first callback.
            action.Frame = this;
            action.PreviousAction = old;
            // The action is pushed before OnSetAction and OnActivate, so during those calls
            // ActiveAction already returns it.
            actionStack.Add(action);
            action.OnSetAction();
            action.OnActivate(old, true);
            // Listeners hear of the action only after it is active. A construct action whose
            // inputs are all given may then finish immediately, which removes it again.
            ActionStartedEvent?.Invoke(action);
            (action as ConstructAction)?.FinishIfAllInputsGiven();
        }

        /// <summary>Ends the running actions down to the selection action, which stays (the main window listens to its selection).</summary>
        private void ReturnToSelection()
        {
            while (actionStack.Count > 0 && !(ActiveAction is SelectObjectsAction)) RemoveAction(ActiveAction);
            // When the stack emptied completely, the old bottom was not a select action, so a new
            // one is started to hold the selection that callers set next.
            if (actionStack.Count == 0) SetAction(new SelectObjectsAction(this));
        }

        public virtual void RemoveActiveAction()
        {
            // A select action that is the only item on the stack is never removed this way; Escape
            // or undo cannot leave a frame without one.
            if (ActiveAction != null && !(ActiveAction is SelectObjectsAction && actionStack.Count == 1)) RemoveAction(ActiveAction);
        }

        /// <summary>Removes <paramref name="action"/> from the stack; the action below becomes active again.</summary>
        public virtual void RemoveAction(Actions.Action action)
        {
            // Any position can be removed, not just the top; callers that end a particular action
            // pass it here.
            int index = actionStack.IndexOf(action);
            // An action no longer on the stack is ignored, so removing the same action twice is
            // harmless.
            if (index < 0) return;
            // Only the topmost action gets the inactivate and activate calls below. Removing one
            // from the middle of the stack only relinks its neighbours.
            bool wasActive = index == actionStack.Count - 1;
            actionStack.RemoveAt(index);
            // The back link is repaired over the gap. Removing B from [A, B, C] leaves
            // C.PreviousAction pointing at A, or at null when index 0 was removed.
            if (index < actionStack.Count) actionStack[index].PreviousAction = index > 0 ? actionStack[index - 1] : null;
            Actions.Action next = ActiveAction;
            // This is called after RemoveAt, so ActiveAction inside the callback is already the
            // action below. The true flag marks a removal, unlike the call in SetAction.
            if (wasActive) action.OnInactivate(next, true);
            action.OnRemoveAction();
            // The terminated event fires before the action below is reactivated.
            ActionTerminatedEvent?.Invoke(action);
            if (wasActive && next != null) next.OnActivate(action, false);
            // While a project is open, removing the last non-select action pushes a fresh select
            // action. Removing a select action last does not, which lets the Project setter and
            // Dispose empty the stack.
            if (actionStack.Count == 0 && project != null && !(action is SelectObjectsAction)) SetAction(new SelectObjectsAction(this));
        }

        public virtual GeoObjectList SelectedObjects
        {
            get
            {
                // The select action at index 0 holds the selection. The field is only a fallback,
                // so the two can differ after the select action replaces its list.
                if (actionStack.FirstOrDefault() is SelectObjectsAction select) return select.GetSelectedObjects();
                return selectedObjects;
            }
            set
            {
                // Null is stored as an empty list, so readers never get null from the fallback.
                selectedObjects = value ?? new GeoObjectList();
                // The same list instance is handed to the select action, which then owns the
                // selection.
                if (actionStack.FirstOrDefault() is SelectObjectsAction select) select.SetSelectedObjects(selectedObjects);
            }
        }

        /// <summary>
        /// Set to SNAP_POINT by the constructor. The frame itself never reads it; actions look it
        /// up through IFrame.
        /// </summary>
        public SnapPointFinder.SnapModes SnapMode { get; set; }

        public Make3D.SolidModellingMode SolidModellingMode { get; set; }

        /// <summary>The user interface services; the frame of the forms library supplies them.</summary>
        public virtual IUIService UIService => null;

        /// <summary>The properties explorer; the frame of the forms library supplies it.</summary>
        public virtual IControlCenter ControlCenter => null;

        /// <summary>A menu command: first the active action, then the frame's own commands, then the action the id starts.</summary>
        public virtual bool OnCommand(string MenuId)
        {
            // A null id is handled by nobody, and none of the steps below runs.
            if (MenuId == null) return false;
            // The running action may take any id first, even one the frame or the table also
            // knows.
            if (ActiveAction != null && ActiveAction.OnCommand(MenuId)) return true;
            // Frame commands come before the table, so an id found in both would never start a
            // table action. OnFrameCommand returns false when no project is open.
            if (OnFrameCommand(MenuId)) return true;
            // The table lookup ignores case because it was built with OrdinalIgnoreCase, and it
            // only happens while a project is open.
            if (project != null && commandActions.TryGetValue(MenuId, out Func<IFrame, Actions.Action> create))
            {
                // The id and the created action are remembered so OnUpdateCommand can mark this
                // menu item as checked while the action runs.
                lastCommandId = MenuId;
                // A factory that reads frame.SelectedObjects or SelectedFaces captures the
                // selection as it is now, before SetAction pushes anything.
                lastCommandAction = create(this);
                // a command may end before an action starts (a file dialog cancelled)
                if (lastCommandAction != null) SetAction(lastCommandAction);
                // This returns true even when the factory returned null. In that case
                // lastCommandAction is null, so no item shows as checked.
                return true;
            }
            return false;
        }

        public virtual bool OnUpdateCommand(string MenuId, CommandState CommandState)
        {
            if (MenuId == null) return false;
            // The running action may set any item's state first and override the frame's own
            // rules.
            if (ActiveAction != null && ActiveAction.OnUpdateCommand(MenuId, CommandState)) return true;
            switch (MenuId)
            {
                // Undo and redo depend only on the project's undo history, not on the selection.
                case "MenuId.Edit.Undo": CommandState.Enabled = project != null && project.Undo.CanUndo(); return true;
                case "MenuId.Edit.Redo": CommandState.Enabled = project != null && project.Undo.CanRedo(); return true;
                case "MenuId.Object.Delete":
                case "MenuId.SelectedObjects.Decompose":
                case "MenuId.Edit.Copy":
                case "MenuId.Edit.Cut":
                case "MenuId.Constr.Face.FromObject":
                case "MenuId.CheckClosedContour":
                case "MenuId.SelectedObjects.TextOutlinePath":
                    // These items need at least one selected object. The count goes through
                    // SelectedObjects, so it follows the select action when there is one.
                    CommandState.Enabled = SelectedObjects.Count > 0; return true;
                case "MenuId.Edit.Paste":
                    // Paste works with the static clipboard, so a copy made in one frame enables
                    // paste in every frame.
                    CommandState.Enabled = project != null && clipboard != null && clipboard.Count > 0; return true;
                case "MenuId.Join":
                case "MenuId.RemoveOverlappingCurves":
                    // Joining curves and removing overlaps need at least two selected objects.
                    CommandState.Enabled = SelectedObjects.Count > 1; return true;
                case "MenuId.LayoutView.Export2D":
                case "MenuId.ViewBase":
                case "MenuId.ViewProject":
                case "MenuId.ViewSection":
                case "MenuId.ViewAuxiliary":
                    // These items only make sense on a sheet view; in a model view they stay
                    // disabled.
                    CommandState.Enabled = ActiveView is LayoutView; return true;
                case "MenuId.SectionPlane.Live":
                    {
                        // Only the first selected section marker counts, so the check mark shows
                        // that marker's live state even when other selected markers differ.
                        Block section = SelectedObjects.OfType<Block>().FirstOrDefault(Attribute.SectionPlaneManager.IsMarker);
                        CommandState.Enabled = section != null;
                        CommandState.Checked = section != null && Attribute.SectionPlaneManager.IsLive(section);
                        return true;
                    }
                case "MenuId.ZAxisUp":
                    CommandState.Enabled = project != null;
                    // The check mark shows the global setting, not the direction of the current
                    // view.
                    CommandState.Checked = GetBooleanSetting(ViewPointAction.ZAxisUpSetting, false);
                    return true;
                case "MenuId.ViewPoint":
                case "MenuId.ViewFixPoint":
                    CommandState.Enabled = project != null && ActiveView is ModelView;
                    // The && pairs bind tighter than ||, so ViewPoint is checked only while
                    // ViewPointAction is on top, and ViewFixPoint only while ViewFixPointAction
                    // is.
                    CommandState.Checked = ActiveAction is ViewPointAction && string.Equals(MenuId, "MenuId.ViewPoint", StringComparison.Ordinal) || ActiveAction is ViewFixPointAction && string.Equals(MenuId, "MenuId.ViewFixPoint", StringComparison.Ordinal);
                    return true;
                case "MenuId.Layer.ShowAll":
                case "MenuId.Layer.ShowCurrentOnly":
                case "MenuId.Constr.Labeling.PartsList":
                case "MenuId.BlockCount":
                    // These only need an open project, not a selection or a particular view.
                    CommandState.Enabled = project != null; return true;
            }
            // Every other table or frame command, including ids that start with the projection
            // direction prefix, is enabled exactly when a project is open.
            if (commandActions.ContainsKey(MenuId) || IsFrameCommand(MenuId))
            {
                CommandState.Enabled = project != null;
                // An item is checked only while the action its own id started is still on top.
                // Both circle ids create a ConstrCircleCenterRadius, but only the id that was used
                // shows as checked.
                CommandState.Checked = ActiveAction != null && commandActions.ContainsKey(MenuId) && lastCommandAction == ActiveAction && lastCommandId == MenuId;
                return true;
            }
            // Unknown ids are left untouched, so other handlers can set their state.
            return false;
        }

        /// <summary>Copies of the objects of the last copy or cut, for paste (within this program).</summary>
        private static GeoObjectList clipboard;
        /// <summary>Per drawing, the copies of the clipboard's block definitions its pastes brought, so a later paste there uses them again.</summary>
        private static System.Runtime.CompilerServices.ConditionalWeakTable<Project, BlockImportOperations> pastedDefinitions = new System.Runtime.CompilerServices.ConditionalWeakTable<Project, BlockImportOperations>();

        /// <summary>
        /// With lastCommandAction, this records which table id started which action. OnCommand
        /// overwrites both on every table command, including one whose factory returned null.
        /// </summary>
        private string lastCommandId;
        private Actions.Action lastCommandAction;

        /// <summary>The picture action for an image file the user chooses (null when none is chosen or it is no image).</summary>
        private static Actions.Action PictureAction(IFrame frame, bool twoDirections)
        {
            // Without UI services no file dialog can be shown, so no picture action starts.
            if (frame.UIService == null) return null;
            int filterIndex = 1;
            string title = StringTable.GetString("MenuId.Constr.Picture");
            // A cancelled dialog or an empty file name gives null, and OnCommand then starts
            // nothing.
            if (frame.UIService.ShowOpenFileDlg("MenuId.Constr.Picture", title, Filter("File.Image.Filter", "Images (*.png;*.jpg;*.jpeg;*.bmp;*.gif)|*.png;*.jpg;*.jpeg;*.bmp;*.gif"), ref filterIndex, out string fileName) != Substitutes.DialogResult.OK || string.IsNullOrEmpty(fileName)) return null;
            try
            {
                // The file is opened as a bitmap and disposed at once, only to check that it is a
                // readable image before the construct action is given the path.
                using (new Bitmap(fileName)) { }
            }
            catch (Exception ex) when (ex is ArgumentException || ex is System.IO.IOException || ex is OutOfMemoryException)
            {
                // A file that is not an image, or cannot be read, shows its error message, and no
                // action starts.
                frame.UIService.ShowMessageBox(ex.Message, title, Substitutes.MessageBoxButtons.OK);
                return null;
            }
            return new ConstrPicture(twoDirections, fileName);
        }

        private static IEnumerable<Face> SelectedFaces(IFrame frame)
        {
            // A snapshot array, so later changes to the selection do not alter the faces an action
            // was started with.
            return frame.SelectedObjects.OfType<Face>().ToArray();
        }

        private static Model ActiveModel(IFrame frame)
        {
            // The model of the active view comes first, then the project's active model; the
            // result is null when neither exists.
            return frame.ActiveView?.Model ?? frame.Project?.GetActiveModel();
        }

        /// <summary>The commands the frame carries out itself (see <see cref="OnFrameCommand"/>).</summary>
        private static readonly HashSet<string> frameCommands = new HashSet<string>
        {
            "MenuId.PlaneIntersection",
            "MenuId.Constr.Automatic.Dimension",
            "MenuId.SectionPlane.Live",
            "MenuId.BlockCount",
            "MenuId.CheckClosedContour",
            "MenuId.Constr.DraftLine.DeleteAll",
            "MenuId.Constr.DraftLine.ToggleVisible",
            "MenuId.Constr.Face.FromObject",
            "MenuId.Constr.Labeling.PartsList",
            "MenuId.DrawingPlane.StandardXY",
            "MenuId.DrawingPlane.StandardXZ",
            "MenuId.DrawingPlane.StandardYZ",
            "MenuId.DrawingPlane.UcsFlipZ",
            "MenuId.Edit.Copy",
            "MenuId.Edit.Cut",
            "MenuId.Edit.Paste",
            "MenuId.Edit.Redo",
            "MenuId.Edit.SelectAll",
            "MenuId.Edit.Undo",
            "MenuId.Export.SVG",
            "MenuId.Export.Selection",
            "MenuId.ExternalReference.Attach",
            "MenuId.Import",
            "MenuId.Import.SVG",
            "MenuId.Join",
            "MenuId.Layer.ShowAll",
            "MenuId.Layer.ShowCurrentOnly",
            "MenuId.LayoutView.Export2D",
            "MenuId.Object.Delete",
            "MenuId.RemoveOverlappingCurves",
            "MenuId.SelectedObjects.Decompose",
            "MenuId.SelectedObjects.TextOutlinePath",
            "MenuId.ViewFixPoint",
            "MenuId.ViewPoint",
            "MenuId.ZAxisUp",
            "MenuId.Zoom.Detail",
            "MenuId.Zoom.DetailMinus",
            "MenuId.Zoom.DetailPlus",
            "MenuId.Zoom.Total",
        };

        private static bool IsFrameCommand(string menuId)
        {
            // Projection direction ids are matched by prefix rather than listed, so any suffix
            // counts here even though OnFrameCommand rejects unknown ones.
            return frameCommands.Contains(menuId) || menuId.StartsWith("MenuId.Projection.Direction.", StringComparison.Ordinal);
        }

        /// <summary>The commands the frame carries out itself (undo, selection, zoom, view directions, drawing planes).</summary>
        private bool OnFrameCommand(string menuId)
        {
            // Without a project no frame command runs. OnCommand then also skips the table, which
            // needs a project too, and reports the id as unhandled.
            if (project == null) return false;
            IView view = ActiveView;
            switch (menuId)
            {
                case "MenuId.Edit.Undo":
                    // A running construct action is removed before the undo. A lone select action
                    // is never removed.
                    if (!(ActiveAction is SelectObjectsAction)) RemoveActiveAction();
                    // The selection is emptied before the step is undone, so it does not go on
                    // listing objects the undo takes out of the model.
                    SelectedObjects = new GeoObjectList();
                    project.Undo.UndoLastStep();
                    InvalidateViews();
                    return true;
                // Redo does not end the running action; it only clears the selection and redoes.
                case "MenuId.Edit.Redo":
                    SelectedObjects = new GeoObjectList();
                    project.Undo.RedoLastStep();
                    InvalidateViews();
                    return true;
                case "MenuId.Edit.SelectAll":
                    // Without a view model there is nothing to select, and the command is reported
                    // as unhandled.
                    if (view?.Model == null) return false;
                    // Running actions are ended first so the new selection goes to the select
                    // action at the bottom of the stack.
                    ReturnToSelection();
                    // Only visible objects that Action.CanSelect accepts for this view and project
                    // are selected, so objects the view excludes stay out.
                    SelectedObjects = new GeoObjectList(view.Model.Where(go => go.IsVisible && RalveLin.Actions.Action.CanSelect(go, view, project)));
                    return true;
                case "MenuId.Object.Delete":
                    {
                        GeoObjectList toDelete = SelectedObjects;
                        // An empty selection is a no-op, but the command still counts as handled.
                        if (toDelete.Count == 0) return true;
                        // The selection is cleared before the objects leave the model, and
                        // toDelete keeps the list being deleted.
                        SelectedObjects = new GeoObjectList();
                        using (project.Undo.UndoFrame)
                        {
                            // Only objects owned directly by a Model are removed; others in the
                            // list are skipped. All removals form one undo step.
                            foreach (IGeoObject go in toDelete) (go.Owner as Model)?.Remove(go);
                        }
                        InvalidateViews();
                        return true;
                    }
                case "MenuId.SelectedObjects.Decompose":
                    {
                        GeoObjectList toDecompose = SelectedObjects;
                        GeoObjectList result = new GeoObjectList();
                        using (project.Undo.UndoFrame)
                        {
                            foreach (IGeoObject go in toDecompose)
                            {
                                // Decompose is called before the ownership check. Objects that are
                                // not owned by a model, or that break into nothing, stay as they
                                // are and are left out of the new selection.
                                GeoObjectList parts = go.Decompose();
                                if (!(go.Owner is Model model) || parts == null || parts.Count == 0) continue;
                                // Each original is replaced by its parts inside the single undo
                                // frame, so one undo restores all of them.
                                model.Remove(go);
                                model.Add(parts);
                                result.AddRange(parts);
                            }
                        }
                        // Afterwards only the parts are selected.
                        SelectedObjects = result;
                        return true;
                    }
                case "MenuId.Edit.Copy":
                case "MenuId.Edit.Cut":
                    {
                        GeoObjectList selected = SelectedObjects;
                        // With nothing selected, the clipboard keeps what it held and nothing is
                        // cut.
                        if (selected.Count == 0) return true;
                        // Clones are stored, so later edits to the originals, or cutting them,
                        // leave the clipboard as it was. Placement is taken relative to the view's
                        // drawing plane, or the XY plane without a view.
                        clipboard = ClipboardWorkPlanePlacement.CreateClipboardPayload(new GeoObjectList(selected.Select(go => go.Clone())), view?.Projection.DrawingPlane ?? Plane.XYPlane);
                        // A new clipboard drops the per-drawing block copies made for the previous
                        // one, so the next paste builds fresh copies.
                        pastedDefinitions = new System.Runtime.CompilerServices.ConditionalWeakTable<Project, BlockImportOperations>();
                        // Cut reuses the delete command after copying. The removal is its own undo
                        // step, and the selection ends up empty.
                        if (menuId == "MenuId.Edit.Cut") OnFrameCommand("MenuId.Object.Delete");
                        return true;
                    }
                case "MenuId.Edit.Paste":
                    {
                        Model model = view?.Model ?? project.GetActiveModel();
                        // An empty clipboard, or no model to paste into, is a handled no-op.
                        if (clipboard == null || clipboard.Count == 0 || model == null) return true;
                        // Fresh objects are made from the clipboard for each paste, laid out for
                        // the current drawing plane, so the clipboard can be pasted again.
                        GeoObjectList pasted = ClipboardWorkPlanePlacement.CreatePasteObjects(clipboard, view?.Projection.DrawingPlane ?? Plane.XYPlane);
                        // a reference to a block of another drawing gets copies of its definitions, so registering them leaves the clipboard's as they are;
                        // the copies made for this drawing by an earlier paste of the same clipboard are used again
                        BlockImportOperations import = pastedDefinitions.GetOrCreateValue(project);
                        // Only references to blocks missing from this project's symbol list are
                        // cloned through the import helper. References to blocks the drawing
                        // already has are kept as they are.
                        pasted = new GeoObjectList(pasted.Select(go => go is BlockRef reference && !project.SymbolList.Contains(reference.ReferencedBlock) ? import.CloneObject(go) : go));
                        using (project.Undo.UndoFrame)
                        {
                            // the block definitions the pasted objects bring from another drawing are registered, and a layer they bring is added and shown, in the paste's undo step
                            int known = project.LayerList.Count;
                            // The definitions are registered in the same undo frame as the
                            // objects, so one undo removes both.
                            BlockImportOperations.RegisterReferences(project, pasted);
                            // Attributes are matched to this project before the objects are added.
                            foreach (IGeoObject go in pasted) go.UpdateAttributes(project);
                            // known is the layer count before registration, so only layers that
                            // the paste added are shown.
                            DrawingImportOperations.ShowNewLayers(this, known);
                            // The objects are added last, when their blocks and layers already
                            // exist in the project.
                            model.Add(pasted);
                        }
                        // Running actions end first so the pasted objects become the select
                        // action's selection.
                        ReturnToSelection();
                        SelectedObjects = pasted;
                        return true;
                    }
                case "MenuId.SelectedObjects.TextOutlinePath":
                    {
                        // Only Text objects owned directly by a model are converted; other
                        // selected objects stay and are not part of the result.
                        GeoObjectList outlines = new GeoObjectList();
                        using (project.Undo.UndoFrame)
                        {
                            foreach (IGeoObject go in SelectedObjects)
                            {
                                if (!(go is Text text) || !(go.Owner is Model model)) continue;
                                GeoObjectList outline = text.GetOutline(true);
                                // A text whose outline is empty or null is kept as it is.
                                if (outline == null || outline.Count == 0) continue;
                                // The outline curves take the text's layer and other attributes
                                // before they replace it.
                                foreach (IGeoObject curve in outline) curve.CopyAttributes(go);
                                model.Remove(go);
                                model.Add(outline);
                                outlines.AddRange(outline);
                            }
                        }
                        // The new selection holds only the outline curves.
                        SelectedObjects = outlines;
                        return true;
                    }
                case "MenuId.Constr.Face.FromObject":
                    {
                        // Only curves owned directly by a model get a face; objects of other kinds
                        // are skipped.
                        GeoObjectList faces = new GeoObjectList();
                        using (project.Undo.UndoFrame)
                        {
                            foreach (IGeoObject go in SelectedObjects)
                            {
                                if (!(go is ICurve) || !(go.Owner is Model model)) continue;
                                // A curve that gives no face is skipped, and the original stays in
                                // the model.
                                Face face = Make3D.MakeFace(go, project, true);
                                if (face == null) continue;
                                face.CopyAttributes(go);
                                model.Add(face);
                                faces.Add(face);
                                // The face is added before the original curve is handed over for
                                // removal, all inside the one undo frame.
                                Constr3DSketchCleanup.RemoveOriginal(this, go, model, null);
                            }
                        }
                        // The new selection holds only the faces that were made.
                        SelectedObjects = faces;
                        return true;
                    }
                case "MenuId.Import":
                case "MenuId.Import.SVG":
                    // Both import ids share one routine, and the flag selects SVG reading.
                    return ImportDrawing(view, menuId == "MenuId.Import.SVG");
                case "MenuId.Export.Selection":
                case "MenuId.Export.SVG":
                    return ExportDrawing(view, menuId == "MenuId.Export.SVG");
                case "MenuId.LayoutView.Export2D":
                    if (!(view is LayoutView layoutView)) return false;
                    // Export of a sheet only works from a layout view; any other view leaves the
                    // command unhandled.
                    Layout2DExportCommand.Execute(layoutView, this);
                    return true;
                case "MenuId.ExternalReference.Attach":
                    return AttachExternalReference(view);
                case "MenuId.PlaneIntersection":
                    {
                        // the sections of the selected (or all shown) solids, shells and faces with the drawing plane
                        Model model = view?.Model ?? project.GetActiveModel();
                        // With no model at all, the command is unhandled.
                        if (model == null) return false;
                        Plane plane = view?.Projection.DrawingPlane ?? Plane.XYPlane;
                        // With nothing selected, every visible object whose layer the view shows
                        // is cut. Without a view, layer visibility is not checked.
                        GeoObjectList sources = SelectedObjects.Count > 0 ? SelectedObjects : new GeoObjectList(model.Where(go => go.IsVisible && (go.Layer == null || view == null || view.IsLayerVisible(go.Layer))));
                        GeoObjectList sections = new GeoObjectList();
                        // Each source adds its intersection curves with the plane to the shared
                        // result list.
                        foreach (IGeoObject go in sources) SectionPlaneIntersection.Collect(go, new PlaneSurface(plane), sections);
                        foreach (IGeoObject go in sections) project.SetDefaults(go);
                        // The sections are added in one undo step, and only when there are any.
                        if (sections.Count > 0) using (project.Undo.UndoFrame) model.Add(sections);
                        // Running actions end and the new sections become the selection, even when
                        // there were none.
                        ReturnToSelection();
                        SelectedObjects = sections;
                        return true;
                    }
                case "MenuId.SectionPlane.Live":
                    {
                        Block[] sections = SelectedObjects.OfType<Block>().Where(Attribute.SectionPlaneManager.IsMarker).ToArray();
                        // With no section marker selected, the command is a handled no-op.
                        if (sections.Length == 0) return true;
                        // The new state is the opposite of the first marker's state, and every
                        // selected marker gets it. A mixed selection therefore ends up all live or
                        // all not live.
                        bool live = !Attribute.SectionPlaneManager.IsLive(sections[0]);
                        using (project.Undo.UndoFrame)
                        {
                            // All markers change inside one undo frame, together with the active
                            // plane below.
                            foreach (Block section in sections) Attribute.SectionPlaneManager.SetLive(section, live);
                            // the plane made live is the one that cuts the display
                            if (live && sections[0].Owner is Model model) Attribute.SectionPlaneManager.SetActive(model, sections[0]);
                        }
                        InvalidateViews();
                        return true;
                    }
                case "MenuId.Constr.Automatic.Dimension":
                    return AutomaticDimensions(view);
                case "MenuId.Join":
                    {
                        // The preparation works on the view's model, which may be null.
                        // ReplaceObjects then does nothing.
                        CurveJoinResult joined = CurveJoinOperations.Prepare(view?.Model, SelectedObjects);
                        ReplaceObjects(view?.Model, joined.Sources, joined.Replacements, joined.SelectedObjects);
                        return true;
                    }
                case "MenuId.RemoveOverlappingCurves":
                    {
                        CurveOverlapRemovalResult merged = CurveOverlapRemovalOperations.Prepare(view?.Model, SelectedObjects);
                        // Nothing changes when the preparation found no overlap, and the selection
                        // stays.
                        if (merged.HasChanges) ReplaceObjects(view?.Model, merged.ConsumedObjects, merged.ReplacementObjects, merged.ResultSelection);
                        return true;
                    }
                case "MenuId.Layer.ShowAll":
                case "MenuId.Layer.ShowCurrentOnly":
                    // Only a model view has layer visibility, and a project without a layer list
                    // leaves the command unhandled.
                    if (!(view is ModelView modelView) || project.LayerList == null) return false;
                    // ShowAll makes every layer visible; ShowCurrentOnly shows only the current
                    // layer and hides the rest. Either way it is one undo step.
                    using (project.Undo.UndoFrame) foreach (Attribute.Layer layer in project.LayerList) modelView.SetLayerVisibility(layer, menuId == "MenuId.Layer.ShowAll" || ReferenceEquals(layer, project.LayerList.Current));
                    return true;
                case "MenuId.Constr.Labeling.PartsList":
                    PartsListOperations.Execute(this);
                    return true;
                case "MenuId.CheckClosedContour":
                    {
                        // The check uses Precision.eps as its tolerance, while gap repair below
                        // uses DefaultRepairGap.
                        ClosedContourCheckResult checkResult = ClosedContourCheckOperations.Check(SelectedObjects, Precision.eps);
                        string text = ClosedContourCheckOperations.FormatResult(checkResult), title = StringTable.GetString("MenuId.CheckClosedContour");
                        // A contour with no problem points and no overlapping pairs only gets the
                        // report; no marks are drawn.
                        if (checkResult.ProblemPoints.Count == 0 && checkResult.OverlapPairCount == 0)
                        {
                            UIService?.ShowMessageBox(text, title, Substitutes.MessageBoxButtons.OK);
                            return true;
                        }
                        // while the answer is asked for, the problem places are marked and the overlapping parts drawn in red
                        Attribute.ColorDef markColor = new Attribute.ColorDef("", Color.Red);
                        List<IGeoObject> marks = new List<IGeoObject>();
                        // Only overlapping curves whose clones carry a colour definition get a red
                        // copy as a mark. The model's own curves are not recoloured.
                        foreach (ICurve curve in checkResult.OverlapCurves) if ((curve as IGeoObject)?.Clone() is Attribute.IColorDef copy) { copy.ColorDef = markColor; marks.Add((IGeoObject)copy); }
                        foreach (GeoPoint problem in checkResult.ProblemPoints)
                        {
                            GeoObject.Point mark = GeoObject.Point.Construct();
                            mark.Location = problem;
                            mark.Symbol = PointSymbol.Circle;
                            // Problem places show as red circle point symbols of size 12.
                            mark.Size = 12;
                            mark.ColorDef = markColor;
                            marks.Add(mark);
                        }
                        Actions.Action marking = ActiveAction;
                        // The marks go into the running action's feedback so they show while the
                        // dialog is open. With no action, nothing is marked.
                        foreach (IGeoObject mark in marks) marking?.FeedBack.Add(mark);
                        // Without UI services this counts as Close: the marks are removed and
                        // nothing else happens.
                        ClosedContourDialogChoice choice = UIService?.ShowClosedContourDialog(text, title) ?? ClosedContourDialogChoice.Close;
                        // The marks are removed whatever the answer, before any change to the
                        // model.
                        foreach (IGeoObject mark in marks) marking?.FeedBack.Remove(mark);
                        // Removing overlaps runs the existing frame command on the same selection.
                        if (choice == ClosedContourDialogChoice.RemoveOverlaps) return OnFrameCommand("MenuId.RemoveOverlappingCurves");
                        if (choice != ClosedContourDialogChoice.ConnectGaps) return true;
                        // Gaps are bridged up to DefaultRepairGap. When nothing can be joined
                        // within it, the message names that gap.
                        ContourGapRepairResult repair = ClosedContourCheckOperations.PrepareGapRepair(view?.Model, SelectedObjects, ClosedContourCheckOperations.DefaultRepairGap);
                        if (repair.HasChanges) ReplaceObjects(view?.Model, repair.ConsumedObjects, repair.ReplacementObjects, repair.ResultSelection);
                        else UIService?.ShowMessageBox(StringTable.GetFormattedString("ClosedContourCheck.Result.NotConnected", ClosedContourCheckOperations.DefaultRepairGap), title, Substitutes.MessageBoxButtons.OK);
                        return true;
                    }
                case "MenuId.BlockCount":
                    {
                        // With nothing selected, every object of the view's model is counted.
                        // Without a view model, nothing is counted.
                        GeoObjectList counted = SelectedObjects.Count > 0 ? SelectedObjects : view?.Model?.AllObjects;
                        if (counted != null) BlockReferenceCounting.InsertTable(this, BlockReferenceCounting.Count(counted));
                        return true;
                    }
                case "MenuId.Constr.DraftLine.DeleteAll":
                    // The "|| true" makes the command always count as handled, whatever the helper
                    // returns.
                    return ConstrDraftLine.DeleteAllDraftLines(this) || true;
                case "MenuId.Constr.DraftLine.ToggleVisible":
                    return ConstrDraftLine.ToggleDraftLineVisibility(this) || true;
                case "MenuId.Zoom.Total":
                    // The view's ZoomTotal is called with 1.1; without a view, nothing happens.
                    view?.ZoomTotal(1.1);
                    return true;
                case "MenuId.Zoom.DetailPlus":
                    // The factor 1.25 enlarges the view. DetailMinus uses 0.8, and 1.25 × 0.8 = 1,
                    // so one step of each gives back the old scale.
                    Zoom(view, 1.25);
                    return true;
                case "MenuId.Zoom.DetailMinus":
                    Zoom(view, 0.8);
                    return true;
                case "MenuId.Zoom.Detail":
                    // These three start interactive actions through SetAction, which ends any
                    // running construct action first.
                    SetAction(new ZoomDetailAction());
                    return true;
                case "MenuId.ViewPoint":
                    SetAction(new ViewPointAction());
                    return true;
                case "MenuId.ViewFixPoint":
                    SetAction(new ViewFixPointAction());
                    return true;
                case "MenuId.ZAxisUp":
                    {
                        // The setting is toggled and stored globally, which raises
                        // SettingChangedEvent.
                        bool zUp = !GetBooleanSetting(ViewPointAction.ZAxisUpSetting, false);
                        SetSetting(ViewPointAction.ZAxisUpSetting, zUp);
                        // Only when the setting is switched on, and the view does not already look
                        // along Z, is the view turned so that Z points up. Switching it off leaves
                        // the view as it is.
                        if (zUp && view != null && !Precision.SameDirection(view.Projection.Direction, GeoVector.ZAxis, true))
                        {
                            view.Projection.SetDirection(view.Projection.Direction, GeoVector.ZAxis);
                            view.InvalidateAll();
                        }
                        return true;
                    }
                case "MenuId.DrawingPlane.StandardXY":
                    // Each standard plane passes through the origin; its two axes give the plane's
                    // X and Y directions.
                    return SetDrawingPlane(view, new Plane(GeoPoint.Origin, GeoVector.XAxis, GeoVector.YAxis));
                case "MenuId.DrawingPlane.StandardXZ":
                    return SetDrawingPlane(view, new Plane(GeoPoint.Origin, GeoVector.XAxis, GeoVector.ZAxis));
                case "MenuId.DrawingPlane.StandardYZ":
                    return SetDrawingPlane(view, new Plane(GeoPoint.Origin, GeoVector.YAxis, GeoVector.ZAxis));
                case "MenuId.DrawingPlane.UcsFlipZ":
                    if (view == null) return false;
                    Plane flipped = view.Projection.DrawingPlane;
                    // The origin and X direction are kept and Y is negated, which reverses the
                    // sense of X × Y. For the XY plane, (1,0,0) × (0,−1,0) = (0,0,−1).
                    return SetDrawingPlane(view, new Plane(flipped.Location, flipped.DirectionX, -flipped.DirectionY));
            }
            const string direction = "MenuId.Projection.Direction.";
            if (menuId.StartsWith(direction, StringComparison.Ordinal) && view != null)
            {
                // Z is the up direction unless a case sets another.
                GeoVector dir, up = GeoVector.ZAxis;
                switch (menuId.Substring(direction.Length))
                {
                    // Looking straight down −Z, the Z axis cannot serve as up because it is
                    // parallel to the view direction, so Y is used instead.
                    case "FromTop": dir = new GeoVector(0, 0, -1); up = GeoVector.YAxis; break;
                    case "FromFront": dir = new GeoVector(0, 1, 0); break;
                    case "FromRight": dir = new GeoVector(-1, 0, 0); break;
                    case "FromLeft": dir = new GeoVector(1, 0, 0); break;
                    // The four isometric views all look downward (z = −1) from the four diagonal
                    // corners in X and Y.
                    case "Isometric": dir = new GeoVector(-1, 1, -1); break;
                    case "Isometric2": dir = new GeoVector(-1, -1, -1); break;
                    case "Isometric3": dir = new GeoVector(1, -1, -1); break;
                    case "Isometric4": dir = new GeoVector(1, 1, -1); break;
                    // The view looks against the drawing plane's normal, with the plane's Y axis
                    // pointing up, so the plane is seen from its front.
                    case "FromDrawingPlane": dir = -view.Projection.DrawingPlane.Normal; up = view.Projection.DrawingPlane.DirectionY; break;
                    // An unknown suffix leaves the view unchanged and reports the command as
                    // unhandled.
                    default: return false;
                }
                view.Projection.SetDirection(dir, up);
                // After the direction changes, the view zooms to show everything, as Zoom.Total
                // does.
                view.ZoomTotal(1.1);
                view.InvalidateAll();
                return true;
            }
            return false;
        }

        /// <summary>Enlarges the view by <paramref name="factor"/> around the centre of its window.</summary>
        private static void Zoom(IView view, double factor)
        {
            // Without a view, the zoom does nothing.
            if (view == null) return;
            Rectangle r = view.DisplayRectangle;
            // f is the scale, and dx and dy are the offsets in window pixels.
            view.Projection.GetPlacement(out double f, out double dx, out double dy);
            double cx = r.Left + r.Width / 2.0, cy = r.Top + r.Height / 2.0;
            // The offsets are scaled about the window centre so the centre stays fixed. With f =
            // 1, dx = 0, cx = 400 and factor 1.25, the new dx is 400 − 400 × 1.25 = −100.
            view.Projection.SetPlacement(f * factor, cx - (cx - dx) * factor, cy - (cy - dy) * factor);
            view.InvalidateAll();
        }

        private static bool SetDrawingPlane(IView view, Plane plane)
        {
            // Without a view, the plane cannot be set and the command is unhandled.
            if (view == null) return false;
            view.Projection.DrawingPlane = plane;
            view.InvalidateAll();
            return true;
        }

        /// <summary>The file dialog filter of a string table entry, <paramref name="fallback"/> when the table has none.</summary>
        private static string Filter(string id, string fallback)
        {
            string filter = StringTable.GetString(id);
            // An entry that comes back as its own id, or that has no '|' between a description and
            // a pattern, is treated as missing, and the fallback is used.
            return filter == id || !filter.Contains("|") ? fallback : filter;
        }

        /// <summary>
        /// The four string table ids, in the same order as the fallback filters in DrawingFilter.
        /// </summary>
        private const string DrawingFilterIds = "File.RalveLin.Filter|File.Dwg.Filter|File.Dxf.Filter|File.Jww.Filter";

        private static string DrawingFilter()
        {
            // The fallbacks are paired with the ids by position, so the two lists must stay the
            // same length and order.
            string[] fallbacks = { "CyneVia (*.jdc)|*.jdc", "DWG (*.dwg)|*.dwg", "DXF (*.dxf)|*.dxf", "JWW (*.jww)|*.jww" };
            string[] ids = DrawingFilterIds.Split('|');
            // Each entry resolves on its own, so a missing translation only falls back for that
            // format. Filter index 1 of the dialog is the first format.
            return string.Join("|", ids.Select((id, i) => Filter(id, fallbacks[i])));
        }

        /// <summary>Reads a drawing (or an SVG file) the user chooses and starts placing its objects in the active model.</summary>
        private bool ImportDrawing(IView view, bool svg)
        {
            // Without UI services, the import is left unhandled.
            if (UIService == null) return false;
            int filterIndex = 1;
            string title = StringTable.GetString(svg ? "MenuId.Import.SVG" : "MenuId.Import");
            // The drawing import filter adds the extra 3D model formats after the drawing formats.
            // Cancelling is a handled no-op.
            if (UIService.ShowOpenFileDlg(svg ? "MenuId.Import.SVG" : "MenuId.Import", title, svg ? Filter("File.Svg.Filter", "SVG (*.svg)|*.svg") : DrawingFilter() + "|" + DialogText.Get("STEPモデル (*.step;*.stp)|*.step;*.stp|ACIS SATモデル (*.sat)|*.sat|STLモデル (*.stl)|*.stl|すべてのファイル (*.*)|*.*"), ref filterIndex, out string fileName) != Substitutes.DialogResult.OK || string.IsNullOrEmpty(fileName)) return true;
            GeoObjectList objects;
            Project source = null;
            try
            {
                // Only non-SVG files are read as a project. source stays null for SVG, and that
                // also gives a null projected model below.
                if (!svg) source = Project.ReadFromFile(fileName);
                // The objects come from the source's active model; a file without one gives null,
                // which is reported as empty below.
                objects = svg ? SvgCadExchange.Read(fileName, project) : source?.GetActiveModel()?.AllObjects;
                // an SVG file has no layers: its objects go on the current layer, as those of the other formats read without one
                if (svg) foreach (IGeoObject go in objects) if (go.Layer == null) go.Layer = project.LayerList.Current;
            }
            catch (Exception ex) when (ex is System.IO.IOException || ex is UnauthorizedAccessException || ex is System.IO.InvalidDataException || ex is FormatException || ex is NotSupportedException || ex is ApplicationException || ex is System.Xml.XmlException)
            {
                // A read error shows its message, and the command still counts as handled.
                UIService.ShowMessageBox(ex.Message, title, Substitutes.MessageBoxButtons.OK);
                return true;
            }
            if (objects == null || objects.Count == 0)
            {
                // A file that gave no objects is reported by name, and nothing is placed.
                UIService.ShowMessageBox(StringTable.GetFormattedString("ImportDrawing.Error.Empty", fileName), title, Substitutes.MessageBoxButtons.OK);
                return true;
            }
            // The objects are not added here: the import action places them in the target model,
            // which DrawingImportOperations chooses.
            SetAction(new ConstructImportDrawing(DrawingImportOperations.ResolveTargetModel(view, project), objects, fileName, source?.GetProjectedModel()));
            return true;
        }

        /// <summary>Writes the selected objects (all of the active model when nothing is selected) to a drawing or SVG file the user chooses.</summary>
        private bool ExportDrawing(IView view, bool svg)
        {
            Model model = view?.Model ?? project.GetActiveModel();
            // Without UI services or a model, the export is left unhandled.
            if (UIService == null || model == null) return false;
            // With nothing selected, the whole model is exported.
            GeoObjectList objects = SelectedObjects.Count > 0 ? SelectedObjects : model.AllObjects;
            string title = StringTable.GetString(svg ? "MenuId.Export.SVG" : "MenuId.Export.Selection");
            int filterIndex = 1;
            string fileName = string.Empty;
            // The name starts empty and comes back through the ref parameter. Cancelling is a
            // handled no-op.
            if (UIService.ShowSaveFileDlg(svg ? "MenuId.Export.SVG" : "MenuId.Export.Selection", title, svg ? Filter("File.Svg.Filter", "SVG (*.svg)|*.svg") : DrawingFilter(), ref filterIndex, ref fileName) != Substitutes.DialogResult.OK || string.IsNullOrEmpty(fileName)) return true;
            // The format comes from the name and the chosen filter index. SVG export does not ask.
            string format = svg ? "svg" : ExportDrawingOperations.GetFormat(fileName, filterIndex);
            // An unknown or forbidden format ends the command silently.
            if (format == null || !Project.CheckExportFormatPermission(format)) return true;
            // The extension of the format is added to the file name as needed before writing.
            fileName = ExportDrawingOperations.EnsureExtension(fileName, format);
            try
            {
                // SVG output and the other formats both use the origin as the reference point.
                if (svg) SvgCadExchange.Write(fileName, objects, GeoPoint.Origin);
                else if (!ExportDrawingOperations.Write(Project.CreateFileExportSelection(model, objects, GeoPoint.Origin), fileName, format, null, null))
                    UIService.ShowMessageBox(StringTable.GetString("ExportDrawing.Error.ExportReturnedFalse"), title, Substitutes.MessageBoxButtons.OK);
            }
            catch (Exception ex) when (ex is System.IO.IOException || ex is UnauthorizedAccessException || ex is NotSupportedException || ex is InvalidOperationException)
            {
                // Write errors are reported with the exception's message, and the command still
                // counts as handled.
                UIService.ShowMessageBox(StringTable.GetFormattedString("ExportDrawing.Error.WriteFailed", ex.Message), title, Substitutes.MessageBoxButtons.OK);
            }
            return true;
        }

        /// <summary>Attaches a drawing the user chooses as an external reference and places it once at the origin of the active model.</summary>
        private bool AttachExternalReference(IView view)
        {
            // Without UI services no file can be chosen, so the command is unhandled.
            if (UIService == null) return false;
            string title = StringTable.GetString("MenuId.ExternalReference.Attach");
            int filterIndex = 1;
            if (UIService.ShowOpenFileDlg("MenuId.ExternalReference.Attach", title, DrawingFilter(), ref filterIndex, out string fileName) != Substitutes.DialogResult.OK || string.IsNullOrEmpty(fileName)) return true;
            // The block takes the file's name without extension, and the chosen path is stored as
            // given.
            ExternalReferenceDefinition definition = new ExternalReferenceDefinition
            {
                Name = System.IO.Path.GetFileNameWithoutExtension(fileName),
                SourcePath = fileName,
            };
            try
            {
                // The drawing is read before anything is added to the project. A failed read only
                // shows the message, and the project gets no new reference.
                ExternalReferenceOperations.Reload(project, definition);
            }
            catch (Exception ex) when (ex is System.IO.IOException || ex is UnauthorizedAccessException || ex is System.IO.InvalidDataException || ex is FormatException || ex is NotSupportedException)
            {
                UIService.ShowMessageBox(ex.Message, title, Substitutes.MessageBoxButtons.OK);
                return true;
            }
            // Registering the reference and its one placement form a single undo step.
            using (project.Undo.UndoFrame)
            {
                project.ExternalReferences.Add(definition);
                project.AddBlockDefinition(definition);
                // One block reference to the new definition is made, takes the project's default
                // attributes, and goes into the active view's model or the project's active model.
                BlockRef reference = BlockRef.Construct(definition);
                project.SetDefaults(reference);
                (view?.Model ?? project.GetActiveModel()).Add(reference);
            }
            // All views are redrawn because the placement may show in more than the active one.
            InvalidateViews();
            return true;
        }

        /// <summary>The overall width and height of the selected objects (all shown objects but dimensions, leaders, balloons, texts, geometric tolerance frames and surface finish symbols when nothing is selected) in the
        /// drawing plane as a horizontal dimension below and a vertical one to the left of them, one undo step.</summary>
        private bool AutomaticDimensions(IView view)
        {
            // Without a model there is nothing to measure, and the command is unhandled.
            Model model = view?.Model ?? project.GetActiveModel();
            if (model == null) return false;
            Plane plane = view?.Projection.DrawingPlane ?? Plane.XYPlane;
            // With nothing selected, the extent covers visible objects on shown layers, except
            // dimensions, texts, and blocks named GeometricTolerance or SurfaceFinish, so earlier
            // annotations do not widen it.
            GeoObjectList objects = SelectedObjects.Count > 0 ? SelectedObjects : new GeoObjectList(model.Where(go => go.IsVisible && !(go is Dimension || go is Text || go is Block { Name: "GeometricTolerance" or "SurfaceFinish" }) && (go.Layer == null || view == null || view.IsLayerVisible(go.Layer))));
            BoundingRect extent = BoundingRect.EmptyBoundingRect;
            foreach (IGeoObject go in objects)
            {
                BoundingCube cube = go.GetBoundingCube();
                // All eight corners of each bounding cube are projected into the drawing plane,
                // and the 2D extent grows to include them; empty cubes are skipped.
                if (!cube.IsEmpty) foreach (GeoPoint p in cube.Points) extent.MinMax(plane.Project(p));
            }
            // An empty extent, or one below Precision.eps in both directions, adds nothing and
            // still counts as handled.
            if (extent.IsEmpty() || (extent.Width < Precision.eps && extent.Height < Precision.eps)) return true;
            // The dimension lines sit a tenth of the larger side away. An extent of 200 × 50 gives
            // an offset of 20.
            double offset = 0.1 * Math.Max(extent.Width, extent.Height);
            GeoObjectList dimensions = new GeoObjectList();
            void Add(GeoPoint2D a, GeoPoint2D b, GeoVector direction, GeoPoint2D lineRef)
            {
                // A zero-length side gives no dimension. A single vertical line, for example, gets
                // only the vertical dimension.
                if ((a | b) < Precision.eps) return;
                Dimension dimension = Dimension.Construct();
                // Defaults are set first, then the current dimension style replaces the default
                // one when the project has a current style.
                project.SetDefaults(dimension);
                if (project.DimensionStyleList?.Current != null) dimension.DimensionStyle = project.DimensionStyleList.Current;
                dimension.DimType = Dimension.EDimType.DimLinear;
                dimension.Normal = plane.Normal;
                dimension.DimLineDirection = direction;
                // The two points go from plane to world coordinates, so the dimension lies in the
                // drawing plane for any orientation.
                dimension.AddPoint(plane.ToGlobal(a));
                dimension.AddPoint(plane.ToGlobal(b));
                dimension.DimLineRef = plane.ToGlobal(lineRef);
                dimensions.Add(dimension);
            }
            // The horizontal dimension spans the bottom edge. For an extent of 0 to 200 by 0 to
            // 50, it runs from (0,0) to (200,0) with its line through (0,−20).
            Add(new GeoPoint2D(extent.Left, extent.Bottom), new GeoPoint2D(extent.Right, extent.Bottom), plane.DirectionX, new GeoPoint2D(extent.Left, extent.Bottom - offset));
            // The vertical dimension spans the left edge; in the same example, from (0,0) to
            // (0,50) with its line through (−20,0).
            Add(new GeoPoint2D(extent.Left, extent.Bottom), new GeoPoint2D(extent.Left, extent.Top), plane.DirectionY, new GeoPoint2D(extent.Left - offset, extent.Bottom));
            // Both dimensions go into the model in one undo step, and only when at least one was
            // made.
            if (dimensions.Count > 0) using (project.Undo.UndoFrame) model.Add(dimensions);
            InvalidateViews();
            return true;
        }

        /// <summary>Replaces <paramref name="sources"/> by <paramref name="replacements"/> in the model as one undo step and selects <paramref name="selection"/>.</summary>
        private void ReplaceObjects(Model model, GeoObjectList sources, GeoObjectList replacements, GeoObjectList selection)
        {
            // Without a model or replacements nothing changes, and the current selection stays.
            if (model == null || replacements == null || replacements.Count == 0) return;
            // The selection is cleared before the sources leave the model, then set to the given
            // result.
            SelectedObjects = new GeoObjectList();
            using (project.Undo.UndoFrame)
            {
                // The removal and the addition share one undo step, so a single undo puts the
                // sources back.
                model.Remove(sources);
                model.Add(replacements);
            }
            SelectedObjects = selection;
            InvalidateViews();
        }

        private void InvalidateViews()
        {
            // Every view of the frame is redrawn, not just the active one, because several views
            // can show the same model.
            foreach (IView view in views) view.InvalidateAll();
        }

        /// <summary>
        /// Menu highlighting is ignored here; the frame that has a user interface can react to it.
        /// </summary>
        public virtual void OnSelected(MenuWithHandler selectedMenuItem, bool selected) { }

        /// <summary>Keys before the canvas handles them: Escape and Enter go to the active action.</summary>
        public virtual bool PreProcessKeyDown(Substitutes.KeyEventArgs e)
        {
            Actions.Action active = ActiveAction;
            // With no running action, no key is handled.
            if (active == null) return false;
            // Only these four keys go to the action; for any other key, Handled keeps the value it
            // came in with.
            switch (e.KeyCode)
            {
                case Substitutes.Keys.Escape: e.Handled = active.OnEscape(this); break;
                case Substitutes.Keys.Enter: e.Handled = active.OnEnter(this); break;
                case Substitutes.Keys.Tab: e.Handled = active.OnTab(this); break;
                case Substitutes.Keys.Delete: e.Handled = active.OnDelete(this); break;
            }
            return e.Handled;
        }

        public virtual object GetSetting(string name)
        {
            // Settings are global, so every frame reads the same values.
            return Settings.GlobalSettings.GetValue(name);
        }

        public virtual void SetSetting(string name, object value)
        {
            Settings.GlobalSettings.SetValue(name, value);
            // Listeners only hear of changes made through this method; values written directly to
            // GlobalSettings raise no event.
            SettingChangedEvent?.Invoke(name, value);
        }

        public Color GetColorSetting(string name, Color defaultValue)
        {
            object val = GetSetting(name);
            // A stored ColorSetting or Color gives its colour; any other value, or none, gives the
            // default.
            if (val is ColorSetting cs) return cs.Color;
            if (val is Color c) return c;
            return defaultValue;
        }

        public int GetIntSetting(string name, int defaultValue)
        {
            // Missing or unusable values give the supplied default, through the GlobalSettings
            // helpers.
            return Settings.GlobalSettings.GetIntValue(name, defaultValue);
        }

        public bool GetBooleanSetting(string name, bool defaultValue)
        {
            return Settings.GlobalSettings.GetBoolValue(name, defaultValue);
        }

        public double GetDoubleSetting(string name, double defaultValue)
        {
            return Settings.GlobalSettings.GetDoubleValue(name, defaultValue);
        }

        public string GetStringSetting(string name, string defaultValue)
        {
            return Settings.GlobalSettings.GetStringValue(name, defaultValue);
        }

        public virtual void Dispose(bool disposing)
        {
            while (actionStack.Count > 0) RemoveAction(actionStack[actionStack.Count - 1]);
            // The stack is emptied as in the Project setter. The views are then dropped without
            // ViewsChangedEvent, and the project field stays set.
            views.Clear();
            // MainFrame is released only when this frame holds it, so another frame set as
            // MainFrame is kept.
            if (ReferenceEquals(MainFrame, this)) MainFrame = null;
        }
    }
}
