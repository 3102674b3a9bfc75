/*
 * Gathers the curves from the selection when constructed; picking a curve replaces that list with
 * the single picked curve. Picking a face uses the current list, so the curves must be settled
 * before the face. On a face release, TrySplit computes a result and stores it. OnDone swaps the
 * original body for the replacement.
 */
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Projects curves onto a face along the viewing direction, splitting the face (and the faces it reaches)
    /// along them; the curves are the selected ones, otherwise one picked curve. The body with the split faces
    /// replaces the old one as one undo step; a face the curves don't reach is refused with the reason.
    /// </summary>
    internal class ConstrProjectCurvesToFace : ConstructAction
    {
        private readonly List<ICurve> curves;
        private ProjectCurvesToFace.Result result;

        public ConstrProjectCurvesToFace(GeoObjectList selection)
        {
            // Selected objects that are not curves are dropped.
            curves = selection.OfType<ICurve>().ToList();
        }

        public override string GetID()
        {
            return "Curve.ProjectToFace";
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            result = null;
            CurveInput curveInput = new CurveInput("ProjectToFace.Curves");
            curveInput.MouseOverCurvesEvent += (sender, picked, up) =>
            {
                // Only curves whose owner is a model can be picked.
                ICurve curve = picked.FirstOrDefault(c => ((IGeoObject)c).Owner is Model);
                if (curve == null) return false;
                sender.SetCurves(new[] { curve }, curve);
                curves.Clear();
                curves.Add(curve);
                return true;
            };
            // With curves already selected, the curve input starts fixed, so input goes straight
            // to the face.
            if (curves.Count > 0)
            {
                curveInput.SetCurves(curves.ToArray(), curves[0]);
                curveInput.Fixed = true;
            }
            GeoObjectInput faceInput = new GeoObjectInput("ProjectToFace.Face") { ObjectPickMode = PickMode.onlyFaces };
            faceInput.MouseOverGeoObjectsEvent += (sender, picked, up) =>
            {
                Face face = picked.OfType<Face>().FirstOrDefault();
                if (face == null) return false;
                // Hovering only accepts the face; the split is computed when the button is
                // released.
                if (!up) return true;
                // Without a view, the direction is the negative drawing plane normal.
                GeoVector direction = (CurrentMouseView ?? Frame.ActiveView)?.Projection.Direction ?? -ActiveDrawingPlane.Normal;
                // The tolerance scales with the face's extent: a size of 1000 gives 1e-4, and very
                // small faces fall back to Precision.eps.
                double precision = System.Math.Max(Precision.eps, face.GetExtent(0.0).Size * 1e-7);
                if (!ProjectCurvesToFace.TrySplit(curves, face, direction, ProjectCurvesToFace.ProjectionDirectionMode.Nearest, precision, out result, out string error))
                {
                    sender.SetError(error);
                    // Clearing result makes OnDone do nothing after a failed pick.
                    result = null;
                    return false;
                }
                sender.SetError(null);
                sender.SetGeoObject(new IGeoObject[] { face }, face);
                return true;
            };
            SetInput(curveInput, faceInput);
            base.OnSetAction();
        }

        public override void OnDone()
        {
            // Nothing happens unless the original body is still owned by a model.
            if (result?.Original == null || result.Replacement == null || !(result.Original.Owner is Model model)) return;
            using (Frame.Project.Undo.UndoFrame)
            {
                model.Remove(result.Original);
                model.Add(result.Replacement);
            }
        }
    }
}
