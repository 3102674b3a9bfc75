/*
 * Builds a ruled solid or ruled shell between two picked curves, refreshing the preview on every
 * pick. Each pick stores both the picked curve and a path made from it. Once both paths exist,
 * Update hands clones of them to Make3D and shows the result as the active object. The second pick
 * is kept only when that result exists.
 */
using System.Linq;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// A ruled solid (between two closed planar curves) or a ruled surface (between two curves): the
    /// straight lines connect the points at the same relative position on both curves. Curves that give
    /// no result are refused.
    /// </summary>
    internal class ConstrRuled : ConstructAction
    {
        private readonly bool makeSolid;
        /// <summary>
        /// The paths passed to Make3D. The original curves are kept alongside them so the same
        /// curve can't be picked for both inputs.
        /// </summary>
        private Path first, second;
        private ICurve firstCurve, secondCurve;

        public ConstrRuled(bool makeSolid)
        {
            this.makeSolid = makeSolid;
        }

        public override string GetID()
        {
            return makeSolid ? "Constr.Solid.RuledSolid" : "Constr.Face.RuledFace";
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            first = second = null;
            firstCurve = secondCurve = null;
            SetInput(CurveInputOf("Ruled.FirstCurve", true), CurveInputOf("Ruled.SecondCurve", false));
            base.OnSetAction();
        }

        private CurveInput CurveInputOf(string resourceId, bool isFirst)
        {
            CurveInput input = new CurveInput(resourceId);
            input.MouseOverCurvesEvent += (sender, curves, up) =>
            {
                // For a solid, only closed curves that are not non-planar qualify. For a shell,
                // the first picked curve is taken.
                ICurve curve = curves.FirstOrDefault(c => !makeSolid || (c.IsClosed && c.GetPlanarState() != PlanarState.NonPlanar));
                if (curve == null || ReferenceEquals(curve, isFirst ? secondCurve : firstCurve)) return false;
                // A curve that is not already a path is cloned and wrapped into a one-segment
                // path; if that fails, the pick is refused.
                Path path = curve as Path ?? Path.FromSegments(new[] { curve.Clone() }, false);
                if (path == null) return false;
                if (isFirst) { first = path; firstCurve = curve; }
                else { second = path; secondCurve = curve; }
                sender.SetCurves(new[] { curve }, curve);
                // The first pick is accepted even without a result, since the second curve may
                // still be missing. The second is accepted only when Update produces an object.
                return Update() || isFirst;
            };
            return input;
        }

        private bool Update()
        {
            if (first == null || second == null) return false;
            // Each call gets fresh clones of the stored paths, so any later pick recomputes from
            // the same paths.
            IGeoObject result = makeSolid ? Make3D.MakeRuledSolid((Path)first.Clone(), (Path)second.Clone(), Frame.Project) : Make3D.MakeRuledShell((Path)first.Clone(), (Path)second.Clone(), Frame.Project);
            // A null result clears the preview.
            ActiveObject = result;
            return result != null;
        }
    }
}
