using System;
using System.Collections.Generic;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A list of GeoObjects (a selection, the result of an operation, the children of a block ...).
    /// </summary>
    [Serializable]
    public class GeoObjectList : List<IGeoObject>
    {
        public GeoObjectList()
        {
        }

        public GeoObjectList(int capacity) : base(capacity)
        {
        }

        public GeoObjectList(params IGeoObject[] objects) : base(objects ?? new IGeoObject[0])
        {
        }

        public GeoObjectList(IEnumerable<IGeoObject> objects) : base(objects ?? new IGeoObject[0])
        {
        }

        [NonSerialized]
        private UserData userData;

        /// <summary>Named values attached to the list (e.g. by the operation that made it).</summary>
        public UserData UserData => userData ??= new UserData();

        /// <summary>Removes the object at this index.</summary>
        public void Remove(int index) => RemoveAt(index);

        public static explicit operator IGeoObject[](GeoObjectList list) => list?.ToArray();

        /// <summary>Adds the object when it is not yet in the list.</summary>
        public void AddUnique(IGeoObject toAdd)
        {
            if (!Contains(toAdd)) Add(toAdd);
        }

        /// <summary>A new list with the same objects.</summary>
        public GeoObjectList Clone() => new GeoObjectList((IEnumerable<IGeoObject>)this);

        /// <summary>A new list with clones of the objects.</summary>
        public GeoObjectList CloneObjects()
        {
            GeoObjectList result = new GeoObjectList(Count);
            foreach (IGeoObject geoObject in this) result.Add(geoObject.Clone());
            return result;
        }

        /// <summary>Modifies every object and returns this list.</summary>
        public GeoObjectList Modify(ModOp m)
        {
            foreach (IGeoObject geoObject in this) geoObject.Modify(m);
            return this;
        }

        public BoundingCube GetExtent()
        {
            BoundingCube result = BoundingCube.EmptyBoundingCube;
            foreach (IGeoObject geoObject in this) result.MinMax(geoObject.GetBoundingCube());
            return result;
        }

        public BoundingRect GetExtent(Projection projection, ExtentPrecision extentPrecision)
        {
            BoundingRect result = BoundingRect.EmptyBoundingRect;
            foreach (IGeoObject geoObject in this) result.MinMax(geoObject.GetExtent(projection, extentPrecision));
            return result;
        }
    }
}
