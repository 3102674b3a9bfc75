/*
 * Groups many quad-tree entries into one entry, owned by a single geo object, that can itself be
 * placed in a quad tree. Add stores each child in an inner QuadTree and widens a running extent.
 * Object, depth and hit queries are answered by querying that inner tree, and nested collections
 * are flattened into their leaf entries. A second class ties a multiple-choice property to an
 * object's block-overlap setting, reading and writing it by choice index.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace RalveLin.GeoObject
{
    public class QuadTreeCollection : IQuadTreeInsertableZ
    {
        private QuadTree allObjects;
        private IGeoObject go;
        private BoundingRect extent;

        /// <summary>
        /// The projection argument is not stored. The extent starts empty and grows only through
        /// Add.
        /// </summary>
        public QuadTreeCollection(IGeoObject go, Projection projection)
        {
            this.go = go;
            allObjects = new QuadTree();
            extent = BoundingRect.EmptyBoundingRect;
        }
        public void Add(IQuadTreeInsertableZ toAdd)
        {
            allObjects.AddObject(toAdd);
            // Widens the extent to cover the new child, so GetExtent covers every object added so
            // far. Nothing here shrinks it again.
            extent.MinMax(toAdd.GetExtent());
        }
        public void SetOwner(IGeoObject go)
        {
            this.go = go;
        }
        #region IQuadTreeInsertableZ Member
        public IQuadTreeInsertableZ[] GetObjectsFromRect(ref BoundingRect rect)
        {
            List<IQuadTreeInsertableZ> res = new List<IQuadTreeInsertableZ>();
            ICollection goColl = allObjects.GetObjectsFromRect(rect);
            foreach (IQuadTreeInsertableZ e in goColl)
            {
                // Nested collections are expanded recursively with the same rectangle, so the
                // result holds only entries that are not collections.
                if (e is QuadTreeCollection)
                {
                    res.AddRange((e as QuadTreeCollection).GetObjectsFromRect(ref rect));
                }
                else
                {
                    res.Add(e);
                }
            }
            return res.ToArray();
        }
        double IQuadTreeInsertableZ.GetZPosition(GeoPoint2D p)
        {
            // Starting at double.MinValue lets Math.Max pick the highest child. If no child
            // overlaps p, double.MinValue itself is returned.
            double z = double.MinValue;
            // Only children whose stored rectangles touch the point are asked for a Z value.
            ICollection goColl = allObjects.GetObjectsFromRect(new BoundingRect(p));
            foreach (IQuadTreeInsertableZ  e in goColl)
            {
                z = Math.Max(z, e.GetZPosition(p));
            }
            return z;
        }
        #endregion
        #region IQuadTreeInsertable Member
        BoundingRect IQuadTreeInsertable.GetExtent()
        {
            return extent;
        }
        bool IQuadTreeInsertable.HitTest(ref BoundingRect rect, bool includeControlPoints)
        {
            ICollection goColl = allObjects.GetObjectsFromRect(rect);
            foreach (IQuadTreeInsertableZ e in goColl)
            {
                // Returns on the first child that reports a hit and skips the rest.
                if (e.HitTest(ref rect,includeControlPoints))
                {
                    return true;
                }
            }
            return false;
        }

        object IQuadTreeInsertable.ReferencedObject
        {
            get
            {
                // Reports the owner rather than any child, so a hit on the collection resolves to
                // the object set in the constructor or SetOwner.
                return go;
            }
        }
        #endregion
    }

    /// <summary>
    /// Property-sheet driver for <see cref="IGeoObjectImpl.BlockOverlapTreatment"/>.
    /// </summary>
    internal sealed class BlockOverlapLineProperty : RalveLin.UserInterface.MultipleChoiceProperty
    {
        private readonly IGeoObjectImpl target;

        internal BlockOverlapLineProperty(IGeoObjectImpl target)
            : base("GeoObject.BlockOverlap", (int)target.BlockOverlapTreatment)
        {
            this.target = target;
        }

        public override string Value
        {
            // Casts the enum to an index into Choices, so the enum values must match the order of
            // the choices.
            get { return Choices[(int)target.BlockOverlapTreatment]; }
        }

        protected override void OnSelectionChanged(string selected)
        {
            // Updates the target before the base class handles the change.
            target.BlockOverlapTreatment = (BlockOverlapLineMode)ChoiceIndex(selected);
            base.OnSelectionChanged(selected);
        }
    }
}
