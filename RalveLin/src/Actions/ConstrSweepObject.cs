using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Solids and surfaces swept from curves: extruding closed planar curves or faces to solids, or any
    /// curves to surfaces, perpendicular to their plane by a height; revolving closed planar curves or faces
    /// to solids, or any curves to surfaces, about an axis (two points) by an angle. The objects are the
    /// selected ones when the action starts, otherwise one picked object. The result is united or subtracted as the frame's solid modelling
    /// mode says (solids) or added (surfaces), as one undo step; the sketch goes as the settings say.
    /// </summary>
    internal class ConstrSweepObject : ConstructAction
    {
        internal enum SweepKind
        {
            ExtrudeSolid,
            ExtrudeSurface,
            RevolveSolid,
            RevolveSurface
        }

        private readonly SweepKind kind;
        private readonly GeoObjectList preselected;
        private IGeoObject[] sources = new IGeoObject[0];
        private double height;
        private GeoPoint axisStart, axisEnd;
        private bool axisEndGiven;
        private Angle sweep = new Angle(2.0 * Math.PI);
        private GeoObjectList results = new GeoObjectList();

        public ConstrSweepObject(SweepKind kind, GeoObjectList selection)
        {
            this.kind = kind;
            preselected = new GeoObjectList(selection.Where(Accept));
        }

        public override string GetID()
        {
            switch (kind)
            {
                case SweepKind.ExtrudeSolid: return "Constr.Solid.FaceExtrude";
                case SweepKind.ExtrudeSurface: return "Constr.Face.ObjectExtrude";
                case SweepKind.RevolveSurface: return "Constr.Face.ObjectRotate";
                default: return "Constr.Solid.FaceRotate";
            }
        }

        private bool Accept(IGeoObject go)
        {
            bool surface = kind == SweepKind.ExtrudeSurface || kind == SweepKind.RevolveSurface;
            if (go is Face) return !surface;
            if (!(go is ICurve curve)) return false;
            return surface || (curve.IsClosed && curve.GetPlanarState() != PlanarState.NonPlanar);
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            height = WorldViewSize > 0.0 ? WorldViewSize / 10.0 : 10.0;
            axisEndGiven = false;
            GeoObjectInput objectInput = new GeoObjectInput("Sweep.Object");
            objectInput.MouseOverGeoObjectsEvent += (sender, objects, up) =>
            {
                IGeoObject[] accepted = objects.Where(Accept).Take(1).ToArray();
                if (accepted.Length == 0) return false;
                sender.SetGeoObject(accepted, accepted[0]);
                sources = accepted;
                Update();
                return true;
            };
            if (preselected.Count > 0)
            {
                sources = preselected.ToArray();
                objectInput.SetGeoObject(sources, sources[0]);
                objectInput.Fixed = true;
            }
            if (kind == SweepKind.RevolveSolid || kind == SweepKind.RevolveSurface)
            {
                GeoPointInput startInput = new GeoPointInput("Sweep.AxisStart") { DefinesBasePoint = true };
                startInput.SetGeoPointEvent += p => axisStart = p;
                startInput.GetGeoPointEvent += () => axisStart;
                GeoPointInput endInput = new GeoPointInput("Sweep.AxisEnd");
                endInput.SetGeoPointExEvent += (p, didSnap) =>
                {
                    if (Precision.IsEqual(p, axisStart)) return false;
                    axisEnd = p;
                    axisEndGiven = true;
                    Update();
                    return true;
                };
                endInput.GetGeoPointEvent += () => axisEnd;
                AngleInput sweepInput = new AngleInput("Sweep.Angle", sweep) { Optional = true };
                sweepInput.SetAngleEvent += a =>
                {
                    if (Math.Abs(a.Radian) < 1e-9) return false;
                    sweep = a;
                    Update();
                    return true;
                };
                sweepInput.GetAngleEvent += () => sweep;
                SetInput(objectInput, startInput, endInput, sweepInput);
            }
            else
            {
                LengthInput heightInput = new LengthInput("Sweep.Height");
                heightInput.SetLengthEvent += l =>
                {
                    if (Math.Abs(l) < Precision.eps) return false;
                    height = l;
                    Update();
                    return true;
                };
                heightInput.GetLengthEvent += () => height;
                heightInput.CalculateLengthEvent += MouseHeight;
                SetInput(objectInput, heightInput);
            }
            base.OnSetAction();
            Update();
        }

        /// <summary>The direction of extrusion of an object: the normal of its plane, else of the drawing plane.</summary>
        private GeoVector Direction(IGeoObject go)
        {
            GeoVector normal = ActiveDrawingPlane.Normal;
            if (go is Face face && face.TryGetPlanarPlane(Precision.eps * 100.0, out Plane facePlane)) normal = facePlane.Normal;
            else if (go is ICurve curve && curve.GetPlanarState() == PlanarState.Planar) normal = curve.GetPlane().Normal;
            // keep the side of the drawing plane's normal, so that a positive height goes "up"
            if (normal * ActiveDrawingPlane.Normal < 0.0) normal = -normal;
            return normal.Normalized;
        }

        /// <summary>The height the mouse shows: where the viewing ray through the mouse passes the extrusion axis of the
        /// first object; looking along the axis, the distance in the drawing plane from the object's centre.</summary>
        private double MouseHeight(GeoPoint p)
        {
            if (sources.Length == 0) return height;
            GeoPoint center = sources[0].GetBoundingCube().GetCenter();
            GeoVector axis = Direction(sources[0]);
            IView view = CurrentMouseView;
            if (view != null)
            {
                Axis beam = view.Projection.PointBeam(CurrentMousePoint);
                GeoVector n = axis ^ beam.Direction;
                if (n.Length > 1e-6)
                {
                    // closest point of the axis line to the beam
                    GeoVector n2 = beam.Direction ^ n;
                    return ((beam.Location - center) * n2) / (axis * n2);
                }
            }
            return p | center;
        }

        private void Update()
        {
            results = new GeoObjectList();
            foreach (IGeoObject source in sources)
            {
                IGeoObject result = null;
                switch (kind)
                {
                    case SweepKind.ExtrudeSolid:
                        Face face = Make3D.MakeFace(source, Frame.Project, true);
                        if (face != null) result = Make3D.MakePrism(face, height * Direction(source), Frame.Project);
                        break;
                    case SweepKind.ExtrudeSurface:
                        // swept as the automation extrudes a curve to a surface: one face a curve, so a circle is one
                        // whole cylinder (a ruled shell splits a closed curve into two half faces)
                        Path path = source as Path ?? Path.FromSegments(new[] { ((ICurve)source).Clone() }, false);
                        if (path != null) result = Make3D.MakePrism(path, height * Direction(source), Frame.Project, true);
                        break;
                    case SweepKind.RevolveSurface:
                        if (axisEndGiven) result = RevolvedSurface((ICurve)source);
                        break;
                    default:
                        if (axisEndGiven) result = Make3D.MakeRevolution(source, axisStart, axisEnd - axisStart, sweep.Radian, Frame.Project);
                        break;
                }
                if (result != null)
                {
                    result.CopyAttributes(source);
                    results.Add(result);
                }
            }
            FeedBack.ClearAll();
            foreach (IGeoObject result in results) FeedBack.Add(result);
        }

        /// <summary>The surface the curve sweeps turning about the axis: each piece sweeps along an arc about the axis.</summary>
        private Shell RevolvedSurface(ICurve curve)
        {
            GeoVector axis = axisEnd - axisStart;
            Ellipse arc = Ellipse.Construct();
            arc.SetArcPlaneCenterRadiusAngles(new Plane(axisStart, axis), axisStart, 1.0, 0.0, sweep.Radian);
            ICurve[] pieces = curve is Path path ? path.Curves : new[] { curve };
            Face[] faces = pieces.Select(piece => Make3D.ExtrudeCurveToFace(piece.Clone(), arc)).Where(face => face != null).ToArray();
            if (faces.Length != pieces.Length) return null;
            Shell[] shells = Make3D.SewFaces(faces, Precision.eps * 100.0, false);
            return shells.Length == 1 ? shells[0] : null;
        }

        public override void OnDone()
        {
            if (results.Count == 0 || Frame == null) return;
            Model model = (CurrentMouseView ?? Frame.ActiveView)?.Model ?? Frame.Project.GetActiveModel();
            using (Frame.Project.Undo.UndoFrame)
            {
                foreach (IGeoObject result in results)
                {
                    bool combined = result is Solid solid && (Frame.SolidModellingMode == Make3D.SolidModellingMode.subtract ? model.RemoveSolid(solid, true) : model.UniteSolid(solid, true));
                    if (!combined) model.Add(result);
                }
                foreach (IGeoObject source in sources)
                {
                    if (!(source is Face)) Constr3DSketchCleanup.RemoveOriginal(Frame, source, source.Owner, null);
                }
            }
            FeedBack.ClearAll();
        }
    }
}
