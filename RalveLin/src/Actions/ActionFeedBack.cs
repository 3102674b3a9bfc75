/*
 * Holds an action's feedback in four lists: self-painting IFeedBack objects, and objects painted
 * normal, selected or transparent. Adding ignores null and objects already listed. Every add or
 * remove that changes a list, and every change event from a listed IFeedBack, invalidates the
 * active drawing aspect of every view of the frame set through SetFrame. PaintTo paints only the
 * IFeedBack objects; views read the other lists through the properties.
 */
using System.Collections.Generic;
using System.Drawing;
using RalveLin.GeoObject;

namespace RalveLin.Actions
{
    /// <summary>
    /// The feedback objects of an action: normal, selected (highlighted) and transparent ones.
    /// The views paint them while the action is active.
    /// </summary>
    public class ActionFeedBack
    {
        /// <summary>
        /// Each object in this list is subscribed to OnFeedBackChanged for as long as it stays
        /// listed.
        /// </summary>
        private readonly List<IFeedBack> repaintObjects = new List<IFeedBack>();
        private readonly List<IGeoObject> paintAsNormal = new List<IGeoObject>();
        private readonly List<IGeoObject> paintAsSelected = new List<IGeoObject>();
        private readonly List<IGeoObject> paintAsTransparent = new List<IGeoObject>();
        /// <summary>
        /// Set by Action.Frame's setter; while it is null, Invalidate does nothing.
        /// </summary>
        private IFrame frame;

        internal void SetFrame(IFrame frame)
        {
            this.frame = frame;
        }

        public IEnumerable<IFeedBack> FeedBackObjects => repaintObjects;
        public IEnumerable<IGeoObject> NormalObjects => paintAsNormal;
        public IEnumerable<IGeoObject> SelectedObjects => paintAsSelected;
        public IEnumerable<IGeoObject> TransparentObjects => paintAsTransparent;

        public void Add(IFeedBack feedBack)
        {
            // The Contains check keeps the change handler from being subscribed twice to the same
            // object.
            if (feedBack == null || repaintObjects.Contains(feedBack)) return;
            repaintObjects.Add(feedBack);
            feedBack.FeedBackChangedEvent += OnFeedBackChanged;
            Invalidate();
        }

        public void Remove(IFeedBack feedBack)
        {
            // List.Remove returns false for an object not listed, so that case neither
            // unsubscribes nor repaints.
            if (feedBack == null || !repaintObjects.Remove(feedBack)) return;
            feedBack.FeedBackChangedEvent -= OnFeedBackChanged;
            Invalidate();
        }

        /// <summary>An object painted like a model object (rubber band, preview).</summary>
        public void Add(IGeoObject geoObject)
        {
            if (geoObject == null) return;
            // A geo object that is also IFeedBack goes to repaintObjects instead of paintAsNormal.
            if (geoObject is IFeedBack feedBack) Add(feedBack);
            else if (!paintAsNormal.Contains(geoObject))
            {
                paintAsNormal.Add(geoObject);
                Invalidate();
            }
        }

        /// <summary>An object of the model's kinds (these are feedback objects themselves).</summary>
        public void Add(IGeoObjectImpl geoObject)
        {
            // The cast selects the IGeoObject overload; without it the call would resolve to this
            // same method.
            Add((IGeoObject)geoObject);
        }

        public void Remove(IGeoObjectImpl geoObject)
        {
            Remove((IGeoObject)geoObject);
        }

        public void Remove(IGeoObject geoObject)
        {
            // Null matches no pattern and is not in the list, so null does nothing.
            if (geoObject is IFeedBack feedBack) Remove(feedBack);
            else if (paintAsNormal.Remove(geoObject)) Invalidate();
        }

        public void AddSelected(IGeoObject geoObject)
        {
            if (geoObject == null || paintAsSelected.Contains(geoObject)) return;
            paintAsSelected.Add(geoObject);
            Invalidate();
        }

        public void AddSelected(IEnumerable<IGeoObject> geoObjects)
        {
            foreach (IGeoObject go in geoObjects) AddSelected(go);
        }

        public void RemoveSelected(IGeoObject geoObject)
        {
            if (paintAsSelected.Remove(geoObject)) Invalidate();
        }

        public void RemoveSelected(IEnumerable<IGeoObject> geoObjects)
        {
            foreach (IGeoObject go in geoObjects) RemoveSelected(go);
        }

        public void AddTransparent(IGeoObject geoObject)
        {
            if (geoObject == null || paintAsTransparent.Contains(geoObject)) return;
            paintAsTransparent.Add(geoObject);
            Invalidate();
        }

        public void RemoveTransparent(IGeoObject geoObject)
        {
            if (paintAsTransparent.Remove(geoObject)) Invalidate();
        }

        public void ClearAll()
        {
            // Handlers are detached before the list is cleared, so the dropped objects no longer
            // trigger repaints. Invalidate runs even when every list was already empty.
            foreach (IFeedBack feedBack in repaintObjects) feedBack.FeedBackChangedEvent -= OnFeedBackChanged;
            repaintObjects.Clear();
            paintAsNormal.Clear();
            paintAsSelected.Clear();
            paintAsTransparent.Clear();
            Invalidate();
        }

        public BoundingCube GetExtent()
        {
            // Starts empty and is widened by each extent, so with all four lists empty the result
            // is EmptyBoundingCube.
            BoundingCube res = BoundingCube.EmptyBoundingCube;
            foreach (IFeedBack feedBack in repaintObjects) res.MinMax(feedBack.GetExtent());
            foreach (IGeoObject go in paintAsNormal) res.MinMax(go.GetExtent(0.0));
            foreach (IGeoObject go in paintAsSelected) res.MinMax(go.GetExtent(0.0));
            foreach (IGeoObject go in paintAsTransparent) res.MinMax(go.GetExtent(0.0));
            return res;
        }

        /// <summary>Paints all feedback objects of one view.</summary>
        public void PaintTo(IPaintTo3D paintTo3D)
        {
            // The normal, selected and transparent lists are not painted here.
            foreach (IFeedBack feedBack in repaintObjects) feedBack.PaintTo3D(paintTo3D);
        }

        private void OnFeedBackChanged(IFeedBack sender)
        {
            Invalidate();
        }

        private void Invalidate()
        {
            if (frame == null) return;
            // Each view invalidates its whole DisplayRectangle, but only the Active aspect.
            foreach (IView view in frame.AllViews) view.Invalidate(PaintBuffer.DrawingAspect.Active, view.DisplayRectangle);
        }
    }
}
