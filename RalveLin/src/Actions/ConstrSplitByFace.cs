using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Splits a solid in two by the plane of a planar face (of any object): the parts on both sides of the
    /// plane replace the solid as one undo step. A face whose plane does not cut the solid is refused.
    /// </summary>
    internal class ConstrSplitByFace : ConstructAction
    {
        private Solid solid;
        private Solid[] parts;

        public ConstrSplitByFace(GeoObjectList selection)
        {
            solid = selection.OfType<Solid>().FirstOrDefault();
        }

        public override string GetID()
        {
            return "Constr.Solid.SplitByFace";
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            parts = null;
            GeoObjectInput solidInput = new GeoObjectInput("SplitByFace.Solid");
            solidInput.MouseOverGeoObjectsEvent += (sender, picked, up) =>
            {
                Solid s = picked.OfType<Solid>().FirstOrDefault();
                if (s == null) return false;
                sender.SetGeoObject(new IGeoObject[] { s }, s);
                solid = s;
                return true;
            };
            if (solid != null)
            {
                solidInput.SetGeoObject(new IGeoObject[] { solid }, solid);
                solidInput.Fixed = true;
            }
            GeoObjectInput faceInput = new GeoObjectInput("SplitByFace.Face") { ObjectPickMode = PickMode.onlyFaces };
            faceInput.MouseOverGeoObjectsEvent += (sender, picked, up) =>
            {
                foreach (Face face in picked.OfType<Face>())
                {
                    if (!face.TryGetPlanarPlane(Precision.eps * 100.0, out Plane plane)) continue;
                    if (!up) return true;
                    if (!Split(plane)) return false;
                    sender.SetGeoObject(new IGeoObject[] { face }, face);
                    return true;
                }
                return false;
            };
            SetInput(solidInput, faceInput);
            base.OnSetAction();
        }

        /// <summary>The parts of the solid on both sides of the plane: the solid cut with a box beyond the plane that is
        /// larger than the solid, and the rest.</summary>
        private bool Split(Plane plane)
        {
            parts = null;
            if (solid == null) return false;
            BoundingCube extent = solid.GetBoundingCube();
            double size = extent.Size * 2.0 + 1.0;
            GeoPoint center = plane.ToGlobal(plane.Project(extent.GetCenter()));
            GeoVector x = plane.DirectionX.Normalized * size, y = plane.DirectionY.Normalized * size, z = plane.Normal.Normalized * size;
            Solid halfSpace = Make3D.MakeBox(center - 0.5 * x - 0.5 * y, x, y, z);
            Solid[] above = Solid.Intersect(solid, halfSpace), below = Solid.Subtract(solid, halfSpace);
            if (above == null || below == null || above.Length == 0 || below.Length == 0) return false;
            parts = above.Concat(below).ToArray();
            foreach (Solid part in parts) part.CopyAttributes(solid);
            return true;
        }

        public override void OnDone()
        {
            if (parts == null || !(solid?.Owner is Model model)) return;
            using (Frame.Project.Undo.UndoFrame)
            {
                model.Remove(solid);
                foreach (Solid part in parts) model.Add(part);
            }
        }
    }
}
