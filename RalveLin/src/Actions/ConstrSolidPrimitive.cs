using System;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// The solid primitives, placed on the drawing plane: a box from a corner and its length, width and
    /// height; a cylinder or cone from the centre of its base, radius (two radii for the cone) and height;
    /// a sphere from its centre and radius; a torus from its centre and both radii. Each size follows the
    /// mouse until it is given; zero sizes are refused (but for a cone's top radius). The new solid is united with (or subtracted from)
    /// the solids it touches as the frame's solid modelling mode says, as one undo step.
    /// </summary>
    internal class ConstrSolidPrimitive : ConstructAction
    {
        internal enum PrimitiveKind
        {
            Box,
            Cylinder,
            Cone,
            Sphere,
            Torus
        }

        private readonly PrimitiveKind kind;
        private GeoPoint location;
        private readonly double[] sizes = new double[4];

        public ConstrSolidPrimitive(PrimitiveKind kind)
        {
            this.kind = kind;
        }

        public override string GetID()
        {
            return "Constr." + kind;
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            double size = WorldViewSize > 0.0 ? WorldViewSize / 10.0 : 10.0;
            for (int i = 0; i < sizes.Length; i++) sizes[i] = size;
            sizes[1] = kind == PrimitiveKind.Cone ? size / 2.0 : kind == PrimitiveKind.Torus ? size / 4.0 : size;
            location = ActiveDrawingPlane.Location;
            GeoPointInput locationInput = new GeoPointInput(kind == PrimitiveKind.Box ? "Box.Corner" : kind + ".Center") { DefinesBasePoint = true };
            locationInput.SetGeoPointEvent += p => { location = p; Update(); };
            locationInput.GetGeoPointEvent += () => location;
            string[] names;
            switch (kind)
            {
                case PrimitiveKind.Box: names = new[] { "Box.Length", "Box.Width", "Box.Height" }; break;
                case PrimitiveKind.Cylinder: names = new[] { "Cylinder.Radius", "Cylinder.Height" }; break;
                case PrimitiveKind.Cone: names = new[] { "Cone.Radius1", "Cone.Radius2", "Cone.Height" }; break;
                case PrimitiveKind.Sphere: names = new[] { "Sphere.Radius" }; break;
                default: names = new[] { "Torus.MajorRadius", "Torus.MinorRadius" }; break;
            }
            object[] inputs = new object[names.Length + 1];
            inputs[0] = locationInput;
            for (int i = 0; i < names.Length; i++)
            {
                int index = i;
                LengthInput input = new LengthInput(names[i]);
                input.SetLengthEvent += l =>
                {
                    bool apex = kind == PrimitiveKind.Cone && index == 1 && l >= 0.0; // a cone may end in an apex
                    if ((l <= Precision.eps && !apex) || (kind == PrimitiveKind.Torus && index == 1 && l >= sizes[0])) return false;
                    sizes[index] = l;
                    Update();
                    return true;
                };
                input.GetLengthEvent += () => sizes[index];
                input.CalculateLengthEvent += p => MouseSize(index, p);
                inputs[i + 1] = input;
            }
            SetInput(inputs);
            Update();
            base.OnSetAction();
        }

        /// <summary>A size from the mouse: along the plane's axes for the box, the distance from the centre otherwise;
        /// heights are measured perpendicular to the drawing plane, so they come from the mouse's distance in the plane.</summary>
        private double MouseSize(int index, GeoPoint p)
        {
            Plane plane = ActiveDrawingPlane;
            GeoPoint2D a = plane.Project(location), b = plane.Project(p);
            if (kind == PrimitiveKind.Box && index == 0) return Math.Abs(b.x - a.x);
            if (kind == PrimitiveKind.Box && index == 1) return Math.Abs(b.y - a.y);
            if (kind == PrimitiveKind.Torus && index == 1) return Math.Abs((a | b) - sizes[0]);
            return a | b;
        }

        private void Update()
        {
            Plane plane = ActiveDrawingPlane;
            GeoVector x = plane.DirectionX.Normalized, y = plane.DirectionY.Normalized, z = plane.Normal.Normalized;
            Solid solid;
            switch (kind)
            {
                case PrimitiveKind.Box: solid = Make3D.MakeBox(location, sizes[0] * x, sizes[1] * y, sizes[2] * z); break;
                case PrimitiveKind.Cylinder: solid = Make3D.MakeCylinder(location, sizes[0] * x, sizes[1] * z); break;
                case PrimitiveKind.Cone: solid = Make3D.MakeCone(location, x, sizes[2] * z, sizes[0], sizes[1]); break;
                case PrimitiveKind.Sphere: solid = Make3D.MakeSphere(location, sizes[0]); break;
                default: solid = Make3D.MakeTorus(location, z, sizes[0], sizes[1]); break;
            }
            if (solid == null) return;
            Frame.Project?.SetDefaults(solid);
            ActiveObject = solid;
        }

        public override void OnDone()
        {
            if (!(ActiveObject is Solid solid) || Frame == null) return;
            ActiveObject = null;
            Model model = (CurrentMouseView ?? Frame.ActiveView)?.Model;
            if (model == null) return;
            using (Frame.Project.Undo.UndoFrame)
            {
                bool combined = Frame.SolidModellingMode == Make3D.SolidModellingMode.subtract ? model.RemoveSolid(solid, true) : model.UniteSolid(solid, true);
                if (!combined) model.Add(solid);
            }
        }
    }
}
