/*
 * Builds one closed four-corner polyline in one of four modes chosen in the constructor. Every
 * input passes through Set, which stores the value only when it is valid and then calls Update.
 * Update computes the corners for the current mode in drawing plane coordinates and sets them in
 * global coordinates. Until a mode has its points (second, or second and third), Update sets no
 * corners and the rectangle stays hidden.
 */
using System;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Rectangles and parallelograms (closed polylines) in the drawing plane: from a corner, width, height and
    /// angle; from one side (two points) and the height; from three corners of a parallelogram; from the centre,
    /// width and height. Input that gives no area is refused.
    /// </summary>
    internal class ConstrRect : ConstructAction
    {
        internal enum RectMode
        {
            PointWidthHeightAngle,
            TwoPointsHeight,
            Parallelogram,
            CenterWidthHeight
        }

        private readonly RectMode mode;
        private Polyline rectangle;
        private GeoPoint first, second, third;
        private bool secondGiven, thirdGiven;
        private double width, height;
        private Angle angle;

        public ConstrRect(RectMode mode)
        {
            this.mode = mode;
        }

        public override string GetID()
        {
            switch (mode)
            {
                case RectMode.PointWidthHeightAngle: return "Constr.Rect.PointWidthHeightAngle";
                case RectMode.TwoPointsHeight: return "Constr.Rect.2PointsHeight";
                case RectMode.Parallelogram: return "Constr.Rect.Parallelogram";
                default: return "Constr.Rect.CenterWidthHeight";
            }
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            rectangle = Polyline.Construct();
            Frame.Project?.SetDefaults(rectangle);
            // The defaults are a width of one fifth of the view size and a height of half that
            // width.
            double size = WorldViewSize > 0.0 ? WorldViewSize / 5.0 : 10.0;
            width = size;
            height = size / 2.0;
            angle = new Angle(0.0);
            secondGiven = thirdGiven = false;
            first = ActiveDrawingPlane.Location;
            // In the centre mode, the first point is the centre rather than a corner.
            GeoPointInput firstInput = new GeoPointInput(mode == RectMode.CenterWidthHeight ? "Rect.Center" : "Rect.StartPoint") { DefinesBasePoint = true };
            firstInput.SetGeoPointEvent += p => { first = p; Update(); };
            firstInput.GetGeoPointEvent += () => first;
            switch (mode)
            {
                case RectMode.PointWidthHeightAngle:
                case RectMode.CenterWidthHeight:
                    LengthInput widthInput = new LengthInput("Rect.Width");
                    widthInput.SetLengthEvent += l => Set(() => width = l, l > Precision.eps);
                    widthInput.GetLengthEvent += () => width;
                    // In the centre mode the mouse marks half the size, so the offset is doubled:
                    // centre (0,0) and mouse (30,10) give width 60 and height 20.
                    widthInput.CalculateLengthEvent += p => Offset(p).x * (mode == RectMode.CenterWidthHeight ? 2.0 : 1.0);
                    LengthInput heightInput = new LengthInput("Rect.Height");
                    heightInput.SetLengthEvent += l => Set(() => height = l, l > Precision.eps);
                    heightInput.GetLengthEvent += () => height;
                    heightInput.CalculateLengthEvent += p => Offset(p).y * (mode == RectMode.CenterWidthHeight ? 2.0 : 1.0);
                    if (mode == RectMode.CenterWidthHeight)
                    {
                        SetInput(firstInput, widthInput, heightInput);
                        break;
                    }
                    AngleInput angleInput = new AngleInput("Rect.Angle");
                    // Any angle is accepted.
                    angleInput.SetAngleEvent += a => Set(() => angle = a, true);
                    angleInput.GetAngleEvent += () => angle;
                    angleInput.Optional = true;
                    SetInput(firstInput, widthInput, heightInput, angleInput);
                    break;
                case RectMode.TwoPointsHeight:
                    LengthInput sideHeight = new LengthInput("Rect.Height");
                    // The height may be negative; its sign chooses which side of the first side
                    // the rectangle lies on.
                    sideHeight.SetLengthEvent += l => Set(() => height = l, Math.Abs(l) > Precision.eps);
                    sideHeight.GetLengthEvent += () => height;
                    // The mouse gives a signed height, so the rectangle follows the mouse to
                    // either side.
                    sideHeight.CalculateLengthEvent += p => SignedDistanceFromSide(p);
                    SetInput(firstInput, SecondInput("Rect.SecondPoint"), sideHeight);
                    break;
                default:
                    GeoPointInput thirdInput = new GeoPointInput("Rect.ThirdPoint");
                    // The third point must lie off the line through the first two points, or there
                    // would be no area.
                    thirdInput.SetGeoPointExEvent += (p, didSnap) => Set(() => { third = p; thirdGiven = true; }, Math.Abs(SignedDistanceFromSide(p)) > Precision.eps);
                    thirdInput.GetGeoPointEvent += () => third;
                    SetInput(firstInput, SecondInput("Rect.SecondPoint"), thirdInput);
                    break;
            }
            ActiveObject = rectangle;
            ShowActiveObject = false;
            base.OnSetAction();
        }

        private GeoPointInput SecondInput(string resourceId)
        {
            GeoPointInput input = new GeoPointInput(resourceId);
            // A second point on the first point is refused, which keeps the side length positive
            // in Update.
            input.SetGeoPointExEvent += (p, didSnap) => Set(() => { second = p; secondGiven = true; }, !Precision.IsEqual(p, first));
            input.GetGeoPointEvent += () => second;
            return input;
        }

        /// <summary>Takes a value when <paramref name="valid"/>, and shows the rectangle.</summary>
        private bool Set(System.Action change, bool valid)
        {
            // A refused value leaves all fields as they were.
            if (!valid) return false;
            change();
            Update();
            return true;
        }

        /// <summary>The mouse position relative to the first point, in drawing plane coordinates (absolute values).</summary>
        private GeoVector2D Offset(GeoPoint p)
        {
            GeoPoint2D a = ActiveDrawingPlane.Project(first), b = ActiveDrawingPlane.Project(p);
            // Absolute values make the mouse's direction from the first point irrelevant; the size
            // alone is taken.
            return new GeoVector2D(Math.Abs(b.x - a.x), Math.Abs(b.y - a.y));
        }

        /// <summary>Distance of <paramref name="p"/> from the side first-second, positive on its left.</summary>
        private double SignedDistanceFromSide(GeoPoint p)
        {
            Plane plane = ActiveDrawingPlane;
            GeoPoint2D a = plane.Project(first), b = plane.Project(second), q = plane.Project(p);
            double length = a | b;
            // Returns 0 while the first two points coincide, and that value is refused as a height
            // or third point.
            if (length < Precision.eps) return 0.0;
            // This is the 2D cross product divided by the side length. For a (0,0), b (10,0) and q
            // (3,4): (10·4 − 0·3)/10 = 4, so q lies 4 to the left.
            return ((b.x - a.x) * (q.y - a.y) - (b.y - a.y) * (q.x - a.x)) / length;
        }

        private void Update()
        {
            Plane plane = ActiveDrawingPlane;
            GeoPoint2D a = plane.Project(first);
            GeoPoint2D[] corners = null;
            switch (mode)
            {
                case RectMode.PointWidthHeightAngle:
                    {
                        // The plane's axes are rotated by the angle, and the corners run
                        // counterclockwise from the first point.
                        GeoVector2D dx = new GeoVector2D(Math.Cos(angle), Math.Sin(angle)), dy = new GeoVector2D(-Math.Sin(angle), Math.Cos(angle));
                        corners = new[] { a, a + width * dx, a + width * dx + height * dy, a + height * dy };
                        break;
                    }
                case RectMode.CenterWidthHeight:
                    corners = new[] { new GeoPoint2D(a.x - width / 2, a.y - height / 2), new GeoPoint2D(a.x + width / 2, a.y - height / 2), new GeoPoint2D(a.x + width / 2, a.y + height / 2), new GeoPoint2D(a.x - width / 2, a.y + height / 2) };
                    break;
                case RectMode.TwoPointsHeight:
                    if (secondGiven)
                    {
                        GeoPoint2D b = plane.Project(second);
                        GeoVector2D side = b - a;
                        // The side is turned a quarter turn to the left and scaled to the height;
                        // a negative height puts the rectangle on the right.
                        GeoVector2D up = (height / side.Length) * new GeoVector2D(-side.y, side.x);
                        corners = new[] { a, b, b + up, a + up };
                    }
                    break;
                default:
                    if (secondGiven && thirdGiven)
                    {
                        GeoPoint2D b = plane.Project(second), c = plane.Project(third);
                        // The fourth corner is a + (c − b): a (0,0), b (10,0) and c (12,5) give
                        // (2,5).
                        corners = new[] { a, b, c, a + (c - b) };
                    }
                    break;
            }
            // No corners means the mode's points are not all given yet, so the rectangle stays as
            // it was.
            if (corners == null) return;
            GeoPoint[] points = new GeoPoint[4];
            for (int i = 0; i < 4; i++) points[i] = plane.ToGlobal(corners[i]);
            rectangle.SetPoints(points, true);
            ShowActiveObject = true;
        }
    }
}
