using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;

using RalveLin.Attribute;
using Wintellect.PowerCollections;

namespace RalveLin
{
    /// <summary>
    /// A model: the list of the top level GeoObjects of one drawing space of a project, with events
    /// for added, removed and changed objects.
    /// </summary>
    [Serializable]
    public partial class Model : IEnumerable<IGeoObject>, IGeoObjectOwner
    {
        /// <summary>
        /// The length unit in which lengths of the model are shown and exported.
        /// </summary>
        public enum Units
        {
            Millimeters,
            Inches
        }

        public delegate void GeoObjectAddedDelegate(IGeoObject go);
        public delegate void GeoObjectRemovedDelegate(IGeoObject go);
        public delegate void GeoObjectsAddedDelegate(IGeoObject[] added);
        public delegate void GeoObjectsRemovedDelegate(IGeoObject[] removed);
        public delegate void GeoObjectDidChangeDelegate(IGeoObject sender, GeoObjectChange change);

        private readonly List<IGeoObject> geoObjects = new List<IGeoObject>();
        [NonSerialized]
        private BoundingCube? extent;

        [field: NonSerialized]
        public event GeoObjectAddedDelegate GeoObjectAddedEvent;
        [field: NonSerialized]
        public event GeoObjectRemovedDelegate GeoObjectRemovedEvent;
        [field: NonSerialized]
        public event GeoObjectsAddedDelegate GeoObjectsAddedEvent;
        [field: NonSerialized]
        public event GeoObjectsRemovedDelegate GeoObjectsRemovedEvent;
        [field: NonSerialized]
        public event GeoObjectDidChangeDelegate GeoObjectDidChangeEvent;
        /// <summary>
        /// Raised when the display of the model must be built again (display lists, block overlaps):
        /// the views showing the model repaint it.
        /// </summary>
        [field: NonSerialized]
        public event Action<Model> DisplayInvalidatedEvent;

        public Model()
        {
            Name = "Model";
            DefaultScale = 1.0;
            DisplayLengthUnit = Units.Millimeters;
        }

        public string Name { get; set; }

        /// <summary>
        /// The project this model belongs to (null for a free model).
        /// </summary>
        public Project OwnerProject { get; internal set; }

        public double DefaultScale { get; set; }

        public Units DisplayLengthUnit { get; set; }

        /// <summary>
        /// True while the block overlap display is changed continuously (dragging), so its
        /// recalculation waits.
        /// </summary>
        public bool BlockOverlapContinuousChange { get; set; }

        /// <summary>
        /// The undo system of the owning project, or one of the model's own.
        /// </summary>
        public UndoRedoSystem Undo
        {
            get
            {
                if (OwnerProject != null) return OwnerProject.Undo;
                if (ownUndo == null) ownUndo = new UndoRedoSystem();
                return ownUndo;
            }
        }
        [NonSerialized]
        private UndoRedoSystem ownUndo;

        /// <summary>
        /// A model read from a file owns its objects again and hears their changes.
        /// </summary>
        [OnDeserialized]
        private void OnDeserialized(StreamingContext context)
        {
            foreach (IGeoObject go in geoObjects)
            {
                go.Owner = this;
                go.WillChangeEvent += OnGeoObjectWillChange;
                go.DidChangeEvent += OnGeoObjectDidChange;
            }
        }

        public int Count
        {
            get { return geoObjects.Count; }
        }

        public IGeoObject this[int index]
        {
            get { return geoObjects[index]; }
        }

        public GeoObjectList AllObjects
        {
            get { return new GeoObjectList(geoObjects); }
        }

        /// <summary>
        /// Millimetres per drawing unit of the model's coordinates (1 for millimetre drawings).
        /// </summary>
        public double DefinitionCoordinateUnitFactor { get; set; } = 1.0;

        public BoundingCube Extent
        {
            set { extent = value; }
            get
            {
                if (!extent.HasValue)
                {
                    BoundingCube res = BoundingCube.EmptyBoundingCube;
                    foreach (IGeoObject go in geoObjects) res.MinMax(go.GetBoundingCube());
                    extent = res;
                }
                return extent.Value;
            }
        }

        public void Add(IGeoObject toAdd)
        {
            if (toAdd == null || geoObjects.Contains(toAdd)) return;
            Undo.AddUndoStep(new ReversibleChange(this, nameof(Remove), toAdd));
            geoObjects.Add(toAdd);
            toAdd.Owner = this;
            toAdd.WillChangeEvent += OnGeoObjectWillChange;
            toAdd.DidChangeEvent += OnGeoObjectDidChange;
            extent = null;
            GeoObjectAddedEvent?.Invoke(toAdd);
            if (OwnerProject != null) OwnerProject.IsModified = true;
        }

        public void Add(GeoObjectList toAdd)
        {
            List<IGeoObject> added = new List<IGeoObject>();
            using (Undo.UndoFrame)
            {
                foreach (IGeoObject go in toAdd)
                {
                    if (go == null || geoObjects.Contains(go)) continue;
                    Add(go);
                    added.Add(go);
                }
            }
            if (added.Count > 0) GeoObjectsAddedEvent?.Invoke(added.ToArray());
        }

        public void Remove(IGeoObject toRemove)
        {
            if (toRemove == null || !geoObjects.Remove(toRemove)) return;
            Undo.AddUndoStep(new ReversibleChange(this, nameof(Add), toRemove));
            toRemove.WillChangeEvent -= OnGeoObjectWillChange;
            toRemove.DidChangeEvent -= OnGeoObjectDidChange;
            if (ReferenceEquals(toRemove.Owner, this)) toRemove.Owner = null;
            extent = null;
            GeoObjectRemovedEvent?.Invoke(toRemove);
            if (OwnerProject != null) OwnerProject.IsModified = true;
        }

        public void Remove(GeoObjectList toRemove)
        {
            List<IGeoObject> removed = new List<IGeoObject>();
            using (Undo.UndoFrame)
            {
                foreach (IGeoObject go in toRemove.ToArray())
                {
                    if (!geoObjects.Contains(go)) continue;
                    Remove(go);
                    removed.Add(go);
                }
            }
            if (removed.Count > 0) GeoObjectsRemovedEvent?.Invoke(removed.ToArray());
        }

        /// <summary>
        /// Adds the objects read from the named file as one change.
        /// </summary>
        public void Import(GeoObjectList toImport, string fileName)
        {
            Add(toImport);
        }

        /// <summary>
        /// Applies the modification to the given objects of this model as one undo step.
        /// </summary>
        public void Modify(GeoObjectList toModify, ModOp m)
        {
            using (Undo.UndoFrame)
            {
                foreach (IGeoObject go in toModify) go.Modify(m);
            }
            extent = null;
        }

        /// <summary>
        /// A change of an object of the model is an undo step (the change restores the old state).
        /// </summary>
        private void OnGeoObjectWillChange(IGeoObject sender, GeoObjectChange change)
        {
            Undo.AddUndoStep(change);
        }

        private void OnGeoObjectDidChange(IGeoObject sender, GeoObjectChange change)
        {
            extent = null;
            GeoObjectDidChangeEvent?.Invoke(sender, change);
            if (OwnerProject != null) OwnerProject.IsModified = true;
        }

        /// <summary>
        /// The objects whose projection touches the 2D rectangle, on the visible layers and accepted
        /// by the filter.
        /// </summary>
        public GeoObjectList GetObjectsFromRect(BoundingRect rect, Projection projection, Set<Layer> visibleLayers, PickMode pickMode, FilterList filterList)
        {
            GeoObjectList res = new GeoObjectList();
            foreach (IGeoObject go in PickCandidates(visibleLayers, pickMode, filterList, null))
            {
                if (go.HitTest(projection, rect, false)) res.Add(go);
            }
            return res;
        }

        /// <summary>
        /// The objects in the pick area, on the visible layers, accepted by the filter and not in toAvoid.
        /// </summary>
        public GeoObjectList GetObjectsFromRect(Projection.PickArea area, Set<Layer> visibleLayers, PickMode pickMode, FilterList filterList, GeoObjectList toAvoid)
        {
            GeoObjectList res = new GeoObjectList();
            foreach (IGeoObject go in PickCandidates(visibleLayers, pickMode, filterList, toAvoid))
            {
                if (go.HitTest(area, false)) res.Add(go);
            }
            return res;
        }

        /// <summary>
        /// The visible, accepted objects (the faces of solids and shells when only faces are picked).
        /// </summary>
        private IEnumerable<IGeoObject> PickCandidates(Set<Layer> visibleLayers, PickMode pickMode, FilterList filterList, GeoObjectList toAvoid)
        {
            foreach (IGeoObject go in geoObjects)
            {
                if (!go.IsVisible) continue;
                if (visibleLayers != null && go.Layer != null && !visibleLayers.Contains(go.Layer)) continue;
                if (filterList != null && !filterList.Accept(go)) continue;
                if (toAvoid != null && toAvoid.Contains(go)) continue;
                if (pickMode == PickMode.onlyFaces)
                {
                    IEnumerable<Face> faces = go is Solid solid ? solid.Faces : go is Shell shell ? shell.Faces : go is Face face ? new Face[] { face } : new Face[0];
                    foreach (Face f in faces) yield return f;
                }
                else
                {
                    yield return go;
                }
            }
        }

        /// <summary>
        /// Forces the display lists of all objects to be rebuilt on the next paint.
        /// </summary>
        public void InvalidateDisplayLists()
        {
            extent = null;
            DisplayInvalidatedEvent?.Invoke(this);
        }

        /// <summary>
        /// Tells the model that DefaultScale changed: scale dependent display is rebuilt.
        /// </summary>
        public void NotifyDefaultScaleChanged()
        {
            InvalidateDisplayLists();
        }

        /// <summary>
        /// The overlap display of the block references changed: the views repaint the model.
        /// </summary>
        public void InvalidateBlockOverlapDisplay()
        {
            DisplayInvalidatedEvent?.Invoke(this);
        }

        /// <summary>
        /// Unites the solid with the solids of the model it touches; a solid that touches none is added as it is.
        /// Either way the solid is in the model afterwards and true is returned.
        /// </summary>
        public bool UniteSolid(Solid toUnite, bool multipleSolids)
        {
            bool changed = false;
            Solid current = toUnite;
            using (Undo.UndoFrame)
            {
                foreach (Solid solid in geoObjects.OfType<Solid>().ToArray())
                {
                    if (ReferenceEquals(solid, toUnite) || !solid.GetExtent(0.0).Interferes(current.GetExtent(0.0))) continue;
                    Solid united = Solid.Unite(solid, current);
                    if (united == null) continue;
                    Remove(solid);
                    if (changed) Remove(current);
                    Add(united);
                    current = united;
                    changed = true;
                    if (!multipleSolids) break;
                }
                if (!changed) Add(toUnite);
            }
            return true;
        }

        /// <summary>
        /// Subtracts the solid from the solids of the model it touches; returns false if nothing was changed.
        /// </summary>
        public bool RemoveSolid(Solid toRemove, bool multipleSolids)
        {
            bool changed = false;
            using (Undo.UndoFrame)
            {
                foreach (Solid solid in geoObjects.OfType<Solid>().ToArray())
                {
                    if (ReferenceEquals(solid, toRemove) || !solid.GetExtent(0.0).Interferes(toRemove.GetExtent(0.0))) continue;
                    Solid[] parts = Solid.Subtract(solid, toRemove);
                    if (parts == null) continue;
                    Remove(solid);
                    foreach (Solid part in parts) Add(part);
                    changed = true;
                    if (!multipleSolids) break;
                }
            }
            return changed;
        }

        /// <summary>
        /// True for the construction (draft) lines of the draft line command: lines on the layer "下書き線".
        /// </summary>
        internal static bool IsIxviToDraftLine(IGeoObject go)
        {
            return go is Line && go.Layer != null && string.Equals(go.Layer.Name, "下書き線", StringComparison.Ordinal);
        }

        internal static void PaintCurveObjectsWithLineBatches(IPaintTo3D paintTo3D, IEnumerable<IGeoObject> curves, Func<IGeoObject, bool> filter)
        {
            if (curves == null) return;
            foreach (IGeoObject go in curves)
            {
                if (filter == null || filter(go)) go.PaintTo3D(paintTo3D);
            }
        }

        public IEnumerator<IGeoObject> GetEnumerator()
        {
            return geoObjects.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return geoObjects.GetEnumerator();
        }
    }
}
