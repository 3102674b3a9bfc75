using System.Collections.Generic;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// Hatching the region around a point: a click finds the region of the drawing plane that the shown
    /// curves enclose around it (the smallest one with its inner regions as holes; with holes, parts lying inside those holes are filled again) and fills it
    /// with the current hatch style; as boundary, the outlines of the region become paths instead. A click
    /// outside every region is refused. The action repeats until Escape.
    /// </summary>
    public class ConstrHatchInside : ConstructAction
    {
        /// <summary>Which region around the point is found: the smallest, without holes, or the hull.</summary>
        public enum HatchMode
        {
            simple,
            excludeHoles,
            includeHoles,
            hull
        }

        private readonly HatchMode mode;
        private readonly bool boundaryOnly;
        private GeoObjectList result = new GeoObjectList();

        public ConstrHatchInside(HatchMode mode, bool boundaryOnly)
        {
            this.mode = mode;
            this.boundaryOnly = boundaryOnly;
        }

        public override string GetID()
        {
            return boundaryOnly ? "Constr.Boundary" : mode == HatchMode.includeHoles ? "Constr.Hatch.WithHoles" : "Constr.Hatch.Inside";
        }

        public override bool AutoRepeat()
        {
            return true;
        }

        public override void OnSetAction()
        {
            TitleId = GetID();
            result = new GeoObjectList();
            GeoPointInput pointInput = new GeoPointInput("Hatch.InnerPoint");
            // the region is only looked for on a click (or a typed point), not while the mouse moves
            pointInput.SetGeoPointExEvent += (p, didSnap) => (clicking || didSnap == SnapPointFinder.DidSnapModes.KeyboardInput) && Find(p);
            SetInput(pointInput);
            base.OnSetAction();
        }

        private bool clicking;

        public override void OnMouseUp(Substitutes.MouseEventArgs e, IView vw)
        {
            clicking = true;
            try { base.OnMouseUp(e, vw); }
            finally { clicking = false; }
        }

        /// <summary>The region around <paramref name="p"/>; false if there is none.</summary>
        private bool Find(GeoPoint p)
        {
            result = new GeoObjectList();
            Plane plane = ActiveDrawingPlane;
            IView view = CurrentMouseView ?? Frame.ActiveView;
            Model model = view?.Model;
            if (model == null) return false;
            GeoObjectList curves = new GeoObjectList();
            foreach (IGeoObject go in model)
            {
                if (go is ICurve curve && go.IsVisible && (go.Layer == null || view.IsLayerVisible(go.Layer)) && curve.IsInPlane(plane)) curves.Add(go);
            }
            if (curves.Count == 0) return false;
            Shapes.CurveGraph graph = Shapes.CurveGraph.CrackCurves(curves, plane, Precision.eps * 10, true);
            Shapes.CompoundShape shape = graph?.CreateCompoundShape(true, plane.Project(p), mode, mode == HatchMode.includeHoles);
            if (shape == null || shape.Area <= Precision.eps) return false;
            if (boundaryOnly)
            {
                foreach (Shapes.SimpleShape simple in shape.SimpleShapes)
                {
                    List<Shapes.Border> borders = new List<Shapes.Border> { simple.Outline };
                    for (int i = 0; i < simple.NumHoles; i++) borders.Add(simple.Hole(i));
                    foreach (Shapes.Border border in borders)
                    {
                        Path path = border.MakePath(plane);
                        if (path != null) result.Add(path);
                    }
                }
            }
            else
            {
                Hatch hatch = Hatch.Construct();
                hatch.Plane = plane;
                hatch.CompoundShape = shape;
                if (Frame.Project?.HatchStyleList?.Current != null) hatch.HatchStyle = Frame.Project.HatchStyleList.Current;
                hatch.Recalc();
                result.Add(hatch);
            }
            foreach (IGeoObject go in result) Frame.Project?.SetDefaults(go);
            return result.Count > 0;
        }

        public override void OnDone()
        {
            Model model = (CurrentMouseView ?? Frame.ActiveView)?.Model;
            if (result.Count == 0 || model == null) return;
            using (Frame.Project.Undo.UndoFrame) model.Add(result);
            result = new GeoObjectList();
            // the action goes on, so nothing else repaints the view
            (CurrentMouseView ?? Frame.ActiveView)?.InvalidateAll();
        }
    }
}
