/*
 * Rotates, mirrors or scales objects, or adds copies in a grid or around a centre, by building a
 * list of ModOp transformations from the inputs. Each input handler stores its value and calls
 * Update, which clones and transforms the objects into feedback. OnDone either adds those clones
 * to the model or applies the transformations to the objects themselves, inside one undo frame.
 * The inputs share the fields first, angle, factor and the counts, so the feedback and the result
 * are computed from the same values.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Rotating, mirroring and scaling objects, and copying them in a rectangular or circular array. The
    /// objects are the selected ones when the action starts, otherwise one picked object. Rotation and
    /// scaling are about a centre point in the drawing plane; mirroring is at the line through two points
    /// (perpendicular to the drawing plane); a mirror, rotation or scaling may keep the originals (copy).
    /// Everything happens as one undo step.
    /// </summary>
    internal class ConstrTransformObjects : ConstructAction
    {
        internal enum TransformKind
        {
            Rotate,
            Reflect,
            Scale,
            MatrixCopy,
            CircularCopy
        }

        private readonly TransformKind kind;
        private readonly GeoObjectList preselected;
        /// <summary>
        /// The objects the action works on: a copy of the preselection, or the single picked
        /// object.
        /// </summary>
        private GeoObjectList objects = new GeoObjectList();
        private GeoPoint first, second;
        private bool secondGiven;
        private Angle angle;
        private double factor = 1.0;
        private bool copy;
        /// <summary>
        /// Defaults: a 2×2 grid, and six copies around the centre counting the original.
        /// </summary>
        private int rows = 2, columns = 2, count = 6;
        /// <summary>
        /// Grid spacings along DirectionY for rows and DirectionX for columns.
        /// </summary>
        private double rowDistance, columnDistance;

        public ConstrTransformObjects(TransformKind kind, GeoObjectList selection)
        {
            this.kind = kind;
            // Every selected object is taken, whatever its type.
            preselected = new GeoObjectList(selection);
        }

        public override string GetID()
        {
            switch (kind)
            {
                case TransformKind.Rotate: return "Object.Rotate";
                case TransformKind.Reflect: return "Object.Reflect";
                case TransformKind.Scale: return "Object.Scale";
                case TransformKind.MatrixCopy: return "Copy.Matrix";
                default: return "Copy.Circular";
            }
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            secondGiven = false;
            // A circular copy starts with a full turn; every other kind starts with no turn.
            angle = new Angle(kind == TransformKind.CircularCopy ? 2.0 * Math.PI : 0.0);
            objects = new GeoObjectList(preselected);
            double size = objects.Count > 0 ? ObjectsExtent().Size : 0.0;
            if (size < Precision.eps) size = WorldViewSize > 0.0 ? WorldViewSize / 10.0 : 10.0;
            // Grid spacing defaults to 1.2 times the objects' extent so that copies don't overlap:
            // an extent of 50 gives 60. Without objects, a tenth of the visible world size is
            // used, or 10 when that size is not positive.
            rowDistance = columnDistance = size * 1.2;
            GeoObjectInput objectInput = new GeoObjectInput("Transform.Objects");
            objectInput.MouseOverGeoObjectsEvent += (sender, picked, up) =>
            {
                if (picked.Length == 0) return false;
                sender.SetGeoObject(new[] { picked[0] }, picked[0]);
                // Only the first picked object is taken, and it replaces any earlier one.
                objects = new GeoObjectList(picked[0]);
                Update();
                return true;
            };
            if (objects.Count > 0)
            {
                objectInput.SetGeoObject(objects.ToArray(), objects[0]);
                objectInput.Fixed = true;
            }
            GeoPointInput firstInput = new GeoPointInput(kind == TransformKind.Reflect ? "Transform.MirrorStart" : kind == TransformKind.MatrixCopy ? "Transform.BasePoint" : "Transform.Center") { DefinesBasePoint = true };
            firstInput.SetGeoPointEvent += p => { first = p; Update(); };
            firstInput.GetGeoPointEvent += () => first;
            BooleanInput copyInput = new BooleanInput("Transform.Copy", "Transform.Copy.Values", copy);
            copyInput.SetBooleanEvent += b => { copy = b; };
            copyInput.GetBooleanEvent += () => copy;
            switch (kind)
            {
                case TransformKind.Rotate:
                    SetInput(objectInput, firstInput, AngleInputOf("Transform.Angle"), copyInput);
                    break;
                case TransformKind.Reflect:
                    GeoPointInput secondInput = new GeoPointInput("Transform.MirrorEnd");
                    secondInput.SetGeoPointExEvent += (p, didSnap) =>
                    {
                        if (Precision.IsEqual(p, first)) return false;
                        second = p;
                        secondGiven = true;
                        Update();
                        return true;
                    };
                    secondInput.GetGeoPointEvent += () => second;
                    SetInput(objectInput, firstInput, secondInput, copyInput);
                    break;
                case TransformKind.Scale:
                    DoubleInput factorInput = new DoubleInput("Transform.Factor", factor);
                    factorInput.SetDoubleEvent += d =>
                    {
                        // Zero would collapse the objects and a non-finite value can't transform
                        // them; negative factors are accepted.
                        if (Math.Abs(d) < 1e-9 || !double.IsFinite(d)) return false;
                        factor = d;
                        Update();
                        return true;
                    };
                    factorInput.GetDoubleEvent += () => factor;
                    // The mouse sets the factor as its distance from the centre divided by half
                    // the objects' extent: an extent of 20 and a mouse 15 from the centre give
                    // 1.5. The divisor is kept at Precision.eps or more.
                    factorInput.CalculateDoubleEvent += p => (p | first) / Math.Max(ObjectsExtent().Size / 2.0, Precision.eps);
                    SetInput(objectInput, firstInput, factorInput, copyInput);
                    break;
                case TransformKind.MatrixCopy:
                    SetInput(objectInput, firstInput, CountInput("Transform.Rows", () => rows, n => rows = n), CountInput("Transform.Columns", () => columns, n => columns = n),
                        DistanceInput("Transform.RowDistance", () => rowDistance, d => rowDistance = d), DistanceInput("Transform.ColumnDistance", () => columnDistance, d => columnDistance = d));
                    break;
                default:
                    AngleInput totalAngle = AngleInputOf("Transform.TotalAngle");
                    totalAngle.Optional = true;
                    SetInput(objectInput, firstInput, CountInput("Transform.Count", () => count, n => count = n), totalAngle);
                    break;
            }
            base.OnSetAction();
        }

        private BoundingCube ObjectsExtent()
        {
            BoundingCube res = BoundingCube.EmptyBoundingCube;
            // The union of all the objects' bounding cubes; it stays empty when there are no
            // objects.
            foreach (IGeoObject go in objects) res.MinMax(go.GetBoundingCube());
            return res;
        }

        private AngleInput AngleInputOf(string resourceId)
        {
            AngleInput input = new AngleInput(resourceId, angle);
            // Every angle input writes the one shared angle field, so the rotation angle and the
            // total angle use the same value.
            input.SetAngleEvent += a => { angle = a; Update(); return true; };
            input.GetAngleEvent += () => angle;
            input.CalculateAngleEvent += p =>
            {
                // The mouse angle is measured in drawing-plane coordinates from the centre: a
                // point straight along DirectionY gives π/2.
                GeoPoint2D c = ActiveDrawingPlane.Project(first), q = ActiveDrawingPlane.Project(p);
                return Math.Atan2(q.y - c.y, q.x - c.x);
            };
            return input;
        }

        private DoubleInput CountInput(string resourceId, Func<int> get, System.Action<int> set)
        {
            DoubleInput input = new DoubleInput(resourceId, get()) { Optional = true };
            input.SetDoubleEvent += d =>
            {
                // Math.Round rounds halves to even, so 2.5 gives 2 and 3.5 gives 4; counts outside
                // 1 to 1000 are refused.
                int n = (int)Math.Round(d);
                if (n < 1 || n > 1000) return false;
                set(n);
                Update();
                return true;
            };
            input.GetDoubleEvent += () => get();
            return input;
        }

        private LengthInput DistanceInput(string resourceId, Func<double> get, System.Action<double> set)
        {
            LengthInput input = new LengthInput(resourceId) { Optional = true };
            // Any distance is taken, zero and negative included; a negative distance lays the
            // copies toward −DirectionX or −DirectionY.
            input.SetLengthEvent += l => { set(l); Update(); return true; };
            input.GetLengthEvent += () => get();
            return input;
        }

        /// <summary>The transformations: one for a rotation, mirror or scaling, one per copy for the arrays.</summary>
        private List<ModOp> Transformations()
        {
            Plane plane = ActiveDrawingPlane;
            List<ModOp> res = new List<ModOp>();
            switch (kind)
            {
                case TransformKind.Rotate:
                    // Rotation is about the axis through the centre along the drawing plane's
                    // normal.
                    res.Add(ModOp.Rotate(first, plane.Normal, new SweepAngle(angle.Radian)));
                    break;
                case TransformKind.Reflect:
                    // The mirror plane contains the picked line and the normal, so it cuts the
                    // drawing plane along that line; with no second point there is no
                    // transformation.
                    if (secondGiven) res.Add(ModOp.ReflectPlane(new Plane(first, second - first, plane.Normal)));
                    break;
                case TransformKind.Scale:
                    res.Add(ModOp.Scale(first, factor));
                    break;
                case TransformKind.MatrixCopy:
                    for (int r = 0; r < rows; r++)
                        for (int c = 0; c < columns; c++)
                            if (r > 0 || c > 0) res.Add(ModOp.Translate(c * columnDistance * plane.DirectionX.Normalized + r * rowDistance * plane.DirectionY.Normalized));
                    break;
                default:
                    // a full turn divides it into count steps; a part of a turn puts the last copy at its end
                    bool full = Math.Abs(Math.Abs(angle.Radian) - 2.0 * Math.PI) < 1e-9;
                    // A full turn with count 6 gives a step of 60° and copies at 60° to 300°. A
                    // 90° turn with count 4 gives a step of 30° and copies at 30°, 60° and 90°. A
                    // count of 1 gives no copies.
                    double step = count > 1 ? angle.Radian / (full ? count : count - 1) : 0.0;
                    for (int i = 1; i < count; i++) res.Add(ModOp.Rotate(first, plane.Normal, new SweepAngle(i * step)));
                    break;
            }
            return res;
        }

        /// <summary>
        /// Grid and circular copies always add objects; rotation, mirror and scaling add them only
        /// when copy is on.
        /// </summary>
        private bool MakesCopies => copy || kind == TransformKind.MatrixCopy || kind == TransformKind.CircularCopy;

        private GeoObjectList Results()
        {
            GeoObjectList res = new GeoObjectList();
            // Clones are grouped by transformation, with every object cloned once per
            // transformation.
            foreach (ModOp m in Transformations())
            {
                foreach (IGeoObject go in objects)
                {
                    IGeoObject clone = go.Clone();
                    clone.Modify(m);
                    res.Add(clone);
                }
            }
            return res;
        }

        private void Update()
        {
            FeedBack.ClearAll();
            if (objects.Count == 0) return;
            foreach (IGeoObject go in Results()) FeedBack.Add(go);
            // When the objects are moved rather than copied, the originals stay visible
            // transparently beside their preview.
            if (!MakesCopies) foreach (IGeoObject go in objects) FeedBack.AddTransparent(go);
        }

        public override void OnDone()
        {
            FeedBack.ClearAll();
            if (objects.Count == 0 || Frame == null) return;
            // Uses the model of the view under the mouse, else that of the active view, else the
            // project's active model.
            Model model = (CurrentMouseView ?? Frame.ActiveView)?.Model ?? Frame.Project.GetActiveModel();
            using (Frame.Project.Undo.UndoFrame)
            {
                if (MakesCopies)
                {
                    model.Add(Results());
                }
                else
                {
                    // Without copies the objects themselves are modified; a mirror without its
                    // second point has no transformation and changes nothing.
                    foreach (ModOp m in Transformations()) model.Modify(objects, m);
                }
            }
        }
    }
}
