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
