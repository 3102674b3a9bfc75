/*
 * Lets the user choose source geometry for an analysis: solids in 3D, or in 2D either curves or a
 * single planar face. Each click toggles an object in or out of the selection. The accepted list,
 * which is null if the user leaves without confirming, is reported through the closed callback
 * exactly once when the action is removed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.GeoObject;
namespace RalveLin.Actions
{
    public sealed class AnalysisSourcePickAction:ConstructAction
    {
        private readonly int dimension;
        private readonly Action<GeoObjectList> closed;
        private GeoObjectInput objectsInput;
        private GeoObjectList accepted;
        private bool notified;
        private readonly List<IGeoObject> selected=new List<IGeoObject>();
        public AnalysisSourcePickAction(int dimension,Action<GeoObjectList> closed)
        {
            // Only dimensions 2 and 3 are accepted, and a closed callback is required.
            if (dimension!=2&&dimension!=3)
                throw new ArgumentOutOfRangeException(nameof(dimension));
            this.dimension=dimension;
            this.closed=closed??throw new ArgumentNullException(nameof(closed));
        }
        public override string GetID()
        {
            return "Analysis.SourcePick";
        }
        public override void OnSetAction()
        {
            TitleId=GetID();
            objectsInput=new GeoObjectInput(GetID()+"."+dimension.ToString())
            {
                MultipleInput=true,
                ObjectPickMode=dimension==2?PickMode.colFacesCurves:PickMode.colBREPs
            };
            objectsInput.MouseOverGeoObjectsEvent+=OnObjects;
            SetInput(objectsInput);
            base.OnSetAction();
        }
        /// <summary>
        /// Hovering over a matching candidate returns true without changing anything; only a
        /// release toggles the first matching candidate.
        /// </summary>
        private bool OnObjects(GeoObjectInput sender,IGeoObject[] candidates,bool up)
        {
            IGeoObject candidate=candidates.FirstOrDefault(o=>dimension==3
                ? o is Solid
                : o is ICurve || o is Face face && face.Surface is PlaneSurface);
            if (candidate==null) return false;
            if (!up) return true;
            if (selected.Contains(candidate))
            {
                selected.Remove(candidate);
                FeedBack.RemoveSelected(candidate);
            }
            else
            {
                // In 2D a face replaces the whole selection, and a curve picked after a face
                // clears that face, so the selection is either one face or any number of curves.
                if (dimension==2 && (candidate is Face || selected.Any(o=>o is Face)))
                {
                    foreach (IGeoObject old in selected) FeedBack.RemoveSelected(old);
                    selected.Clear();
                }
                selected.Add(candidate);
                FeedBack.AddSelected(candidate);
            }
            sender.SetGeoObject(selected.ToArray(),null);
            // The input is marked optional once something is selected.
            sender.Optional=selected.Count>0;
            return true;
        }
        public override bool OnEnter(object sender)
        {
            OnDone();
            return true;
        }
        public override void OnDone()
        {
            // With nothing selected, OnDone returns early and the action stays active.
            if (selected.Count==0) return;
            accepted=new GeoObjectList(selected.ToArray());
            base.OnDone();
        }
        public override void OnRemoveAction()
        {
            base.OnRemoveAction();
            // The flag guarantees the callback runs only once even if removal is triggered more
            // than once.
            if (notified) return;
            notified=true;
            closed(accepted);
        }
    }
}
