/*
 * Collects a fixed number of left-click points, snapping the first on its own and later ones
 * relative to the first. It then removes itself and passes the points to the completion callback.
 * The closed callback runs on every removal, whether after completion or after Escape.
 */
using System;
using System.Collections.Generic;
using RalveLin.GeoObject;
using RalveLin.Substitutes;
namespace RalveLin.Actions
{
    public sealed class AnalysisBeamPickAction : Action
    {
        private readonly int count;
        private readonly Action<GeoPoint[]> completed;
        private readonly System.Action closed;
        private readonly List<GeoPoint> points = new List<GeoPoint>();
        public AnalysisBeamPickAction(int count, Action<GeoPoint[]> completed, System.Action closed)
        {
            this.count = count;
            this.completed = completed;
            this.closed = closed;
        }
        public override string GetID()
        {
            return "Analysis.Beam.Pick";
        }
        public override void OnMouseUp(MouseEventArgs e, IView view)
        {
            if (e.Button!=MouseButtons.Left)
                return;
            SnapPointFinder.DidSnapModes mode;
            // Points after the first are snapped with the first point as reference.
            GeoPoint p=points.Count==0?SnapPoint(e,view,out mode):SnapPoint(e,points[0],view,out mode);
            points.Add(p);
            // The check uses equality, so a count below one never completes and the action ends
            // only through Escape.
            if (points.Count==count)
            {
                RemoveThisAction();
                completed(points.ToArray());
            }
        }
        public override bool OnEscape()
        {
            RemoveThisAction();
            return true;
        }
        public override void OnRemoveAction()
        {
            base.OnRemoveAction();
            closed?.Invoke();
        }
    }
}
