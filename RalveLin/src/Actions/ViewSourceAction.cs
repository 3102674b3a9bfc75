using System.Linq;
using RalveLin.UserInterface;

namespace RalveLin.Actions
{
    /// <summary>
    /// The start of the drawing-view commands that work from a view on the sheet: a click (or a typed point) picks the source view (a base
    /// or projected view, see <see cref="ViewBaseAction.CanProjectFrom"/>), then the projected or auxiliary view action
    /// starts on it. For a section view the next clicks (or typed points) are the cutting points on the sheet, which Enter ends, and the
    /// section placement starts with them.
    /// </summary>
    internal sealed class ViewSourceAction : ConstructPointChain
    {
        private readonly LayoutView layoutView;
        private readonly string menuId;
        private GeoPointInput sourceInput;
        private LayoutPatch source;

        internal ViewSourceAction(LayoutView layoutView, string menuId)
        {
            this.layoutView = layoutView;
            this.menuId = menuId;
            OnlyThisView = layoutView;
            ChangeTabInControlCenter = true;
        }

        public override string GetID()
        {
            return "ViewSource";
        }

        public override bool WorksOnLayoutView => true;

        public override void OnSetAction()
        {
            TitleId = menuId;
            points.Clear();
            sourceInput = new GeoPointInput("ViewSource.Source");
            sourceInput.MouseClickEvent += (up, p, view) => { if (up) PickSource(p); };
            // a typed point picks the view as a click there does
            sourceInput.SetGeoPointExEvent += (p, didSnap) => didSnap != SnapPointFinder.DidSnapModes.KeyboardInput || PickSource(p);
            pointInput = new GeoPointInput("ViewSection.CuttingPoint");
            pointInput.SetGeoPointExEvent += (p, didSnap) =>
            {
                // a point on the previous one is refused, as in the polyline
                if (points.Count > 0 && Precision.IsEqual(p, points[points.Count - 1])) return false;
                NoteTyped(didSnap);
                return true;
            };
            // a click adds the point; the input stays open for the next one
            pointInput.MouseClickEvent += (up, p, view) => { if (up && pointInput.Fixed) AddPoint(p); };
            if (menuId == "MenuId.ViewSection") SetInput(sourceInput, pointInput);
            else SetInput(sourceInput);
            base.OnSetAction();
        }

        private bool PickSource(GeoPoint p)
        {
            // the topmost view whose frame holds the point; a refused point keeps the view taken before (Enter takes it)
            LayoutPatch picked = layoutView.Layout.Patches.LastOrDefault(patch => patch.ViewVisible && patch.Area != null && patch.Area.Extent.Contains(new GeoPoint2D(p.x, p.y)));
            if (ViewBaseAction.CanProjectFrom(picked))
            {
                source = picked;
                sourceInput.SetError(null);
                return true;
            }
            sourceInput.Fixed = false;
            sourceInput.SetError(StringTable.GetString("ViewProject.Error.Source"));
            return false;
        }

        // a cutting point typed while no view is taken moves the focus to the 元の図 row, and OnDone is not called: it is added now
        internal override void InputChanged(object activeInput)
        {
            if (activeInput == sourceInput) AddTypedPoint(pointInput.Value);
        }

        public override void OnDone()
        {
            if (AddTypedPoint(pointInput.Value)) return;
            // Enter fixed the 元の図 row without a view taken: the point it shows picks the view or is refused, as a typed one
            if (source == null && !PickSource(sourceInput.Value)) return;
            if (menuId == "MenuId.ViewSection") Frame.SetAction(new ViewSectionPlacementAction(layoutView, layoutView.Layout, Frame.Project, source, points.ToArray()));
            else if (menuId == "MenuId.ViewAuxiliary") Frame.SetAction(new ViewAuxiliaryAction(layoutView, layoutView.Layout, Frame.Project, source));
            else Frame.SetAction(new ViewBaseAction(layoutView, layoutView.Layout, Frame.Project, source));
        }
    }
}
