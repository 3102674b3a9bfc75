using System.Collections.Generic;

namespace RalveLin.Actions
{
    /// <summary>
    /// An action that takes a chain of points, one click after the other, in <see cref="pointInput"/>: Enter, Escape or
    /// the finish command end the chain once it has two points (before that, Enter does nothing and Escape cancels).
    /// </summary>
    internal abstract class ConstructPointChain : ConstructAction
    {
        protected readonly List<GeoPoint> points = new List<GeoPoint>();
        protected GeoPointInput pointInput;
        private bool typed;

        /// <summary>Notes whether the point the input was given last is typed (see <see cref="AddTypedPoint"/>).</summary>
        protected void NoteTyped(SnapPointFinder.DidSnapModes didSnap) => typed = didSnap == SnapPointFinder.DidSnapModes.KeyboardInput;

        /// <summary>Adds the point to the chain and opens the input for the next one, as a click does.</summary>
        protected void AddPoint(GeoPoint p)
        {
            points.Add(p);
            BasePoint = p;
            pointInput.Fixed = false;
        }

        /// <summary>Where a typed point fixed the input (and so the action is done), adds it as a click does and returns
        /// true: the chain goes on.</summary>
        protected bool AddTypedPoint(GeoPoint p)
        {
            if (!typed || !pointInput.Fixed) return false;
            typed = false;
            AddPoint(p);
            return true;
        }

        public override bool OnEnter(object sender)
        {
            if (points.Count < 2) return true;
            pointInput.Fixed = true;
            return base.OnEnter(sender);
        }

        public override bool OnEscape()
        {
            if (points.Count >= 2) return OnEnter(null);
            return base.OnEscape();
        }

        public override bool OnCommand(string MenuId)
        {
            if (MenuId == "MenuId.Construct.Finish") return OnEnter(null);
            return base.OnCommand(MenuId);
        }
    }
}
