/*
 * Groups geometric objects under one name and reference point, serving as the definition that
 * block references insert, with attribute definitions describing the tags those references fill
 * in. Changes to properties and to the child list run inside Changing or ChangingAttribute scopes,
 * the latter receiving the old value. Child ownership is kept in step with the list: Add detaches
 * an object from its former owner, while Remove, Clear and Set reset Owner only where it still
 * points to this block. Geometry, hit tests, snapping and painting are forwarded to each child and
 * combined by union, any/all or minimum.
 */
using System;
using System.Collections.Generic;
using RalveLin.Attribute;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A named group of GeoObjects with a reference point. As a symbol of the project it is the
    /// definition that block references (BlockRef) insert.
    /// </summary>
    [Serializable]
    public class Block : IGeoObjectImpl, IGeoObjectOwner, IColorDef
    {
        /// <summary>
        /// Objects placed here through Add, Set or cloning get this block as their Owner.
        /// </summary>
        private readonly GeoObjectList children = new GeoObjectList();
        private readonly List<BlockAttributeDefinition> attributeDefinitions = new List<BlockAttributeDefinition>();
        private string name = string.Empty;
        private GeoPoint refPoint;
        private ColorDef colorDef;
        /// <summary>
        /// Kept above zero by the property setter, so it can be used as a scale factor without a
        /// zero or sign check.
        /// </summary>
        private double definitionMillimetersPerUnit = 1.0;
        private string definitionUnitSymbol = "mm";

        /// <summary>
        /// Instances come from Construct, ConstructInternal or Clone; each starts with no children,
        /// empty name and a factor of 1.
        /// </summary>
        protected Block()
        {
        }

        public static Block Construct() => new Block();

        /// <summary>A block created internally (not by a user command); same as Construct.</summary>
        internal static Block ConstructInternal() => new Block();

        public string Name
        {
            get => name;
            set
            {
                // Assigning the current name opens no change scope; a null value is stored as an
                // empty string.
                if (name == value) return;
                using (new ChangingAttribute(this, "Name", name)) { name = value ?? string.Empty; }
            }
        }

        public GeoPoint RefPoint
        {
            get => refPoint;
            set
            {
                // There is no equality check here, so every assignment opens a change scope, even
                // with an unchanged point.
                using (new ChangingAttribute(this, "RefPoint", refPoint)) { refPoint = value; }
            }
        }

        public virtual ColorDef ColorDef
        {
            get => colorDef;
            set
            {
                using (new ChangingAttribute(this, "ColorDef", colorDef)) { colorDef = value; }
            }
        }

        /// <summary>
        /// Sets this block's color, then passes it down only to children implementing IColorDef
        /// whose own color is null, or to all of them when overwriteChildNullColor is true; the
        /// flag is handed on so nested blocks apply the same rule.
        /// </summary>
        public void SetTopLevel(ColorDef newValue, bool overwriteChildNullColor = false)
        {
            ColorDef = newValue;
            foreach (IGeoObject child in children)
            {
                if (child is IColorDef colorChild && (overwriteChildNullColor || colorChild.ColorDef == null)) colorChild.SetTopLevel(newValue, overwriteChildNullColor);
            }
        }

        /// <summary>Millimetres per unit of the definition's coordinates (1 for a block drawn in mm).</summary>
        public double DefinitionMillimetersPerUnit
        {
            get => definitionMillimetersPerUnit;
            // Any value that is not greater than zero, including NaN, becomes 1.0: for example, -2
            // stores 1.0 and 25.4 is kept.
            set => definitionMillimetersPerUnit = value > 0.0 ? value : 1.0;
        }

        public string DefinitionUnitSymbol
        {
            get => definitionUnitSymbol;
            set => definitionUnitSymbol = value ?? string.Empty;
        }

        /// <summary>The attribute definitions (tags) that references of this block fill in.</summary>
        public IReadOnlyList<BlockAttributeDefinition> AttributeDefinitions => attributeDefinitions;

        public void AddAttributeDefinition(BlockAttributeDefinition definition)
        {
            // A null definition is ignored without error; duplicates are not checked and are
            // appended again.
            if (definition == null) return;
            using (new Changing(this, "AddAttributeDefinition")) { attributeDefinitions.Add(definition); }
        }

        /// <summary>The children (the list itself: change it through Add, Remove, Set).</summary>
        public GeoObjectList Children => children;

        public int Count => children.Count;

        public IGeoObject Item(int index) => children[index];

        /// <summary>
        /// These two overrides give the same answers as Count and Item.
        /// </summary>
        public override int NumChildren => children.Count;

        public override IGeoObject Child(int index) => children[index];

        public void Add(IGeoObject toAdd)
        {
            if (toAdd == null) return;
            using (new Changing(this, "Add"))
            {
                // Detaching first keeps an object from sitting in two owners' lists; if its owner
                // is already this block, it is removed and appended again, so it moves to the end.
                toAdd.Owner?.Remove(toAdd);
                children.Add(toAdd);
                toAdd.Owner = this;
            }
        }

        public void Remove(IGeoObject toRemove)
        {
            using (new Changing(this, "Remove"))
            {
                // Owner is reset only when the object was actually in the list and this block
                // still owns it.
                if (children.Remove(toRemove) && ReferenceEquals(toRemove.Owner, this)) toRemove.Owner = null;
            }
        }

        /// <summary>Removes the child at this index.</summary>
        public void Remove(int index) => Remove(children[index]);

        /// <summary>Adds all objects of the list.</summary>
        public void Add(GeoObjectList toAdd)
        {
            if (toAdd == null) return;
            // ToArray takes a snapshot because each Add removes the object from its former owner,
            // which could be the very list being iterated.
            foreach (IGeoObject geoObject in toAdd.ToArray()) Add(geoObject);
        }

        /// <summary>Removes all children and returns them.</summary>
        public GeoObjectList Clear()
        {
            // The copy is taken before clearing, so the caller gets the former children, now with
            // no owner.
            GeoObjectList removed = new GeoObjectList((System.Collections.Generic.IEnumerable<IGeoObject>)children);
            using (new Changing(this, "Clear"))
            {
                foreach (IGeoObject child in children) if (ReferenceEquals(child.Owner, this)) child.Owner = null;
                children.Clear();
            }
            return removed;
        }

        /// <summary>Replaces the children by the given objects.</summary>
        public void Set(GeoObjectList objects)
        {
            using (new Changing(this, "Set"))
            {
                // Former children are released as in Clear; new objects are then appended and
                // given this block as Owner, without the removal from a former owner that Add
                // performs. A null list leaves the block empty.
                foreach (IGeoObject child in children) if (ReferenceEquals(child.Owner, this)) child.Owner = null;
                children.Clear();
                if (objects == null) return;
                foreach (IGeoObject toAdd in objects)
                {
                    children.Add(toAdd);
                    toAdd.Owner = this;
                }
            }
        }

        public override IGeoObject Clone()
        {
            // CopyBlockData makes the deep copy, and CopyAttributes then takes the base attributes
            // and the color.
            Block result = new Block();
            result.CopyBlockData(this);
            result.CopyAttributes(this);
            return result;
        }

        /// <summary>
        /// Replaces all state: attribute definitions and children are cloned one by one, and each
        /// child clone is owned by this block; the ColorDef reference is shared, not cloned.
        /// </summary>
        private void CopyBlockData(Block other)
        {
            name = other.name;
            refPoint = other.refPoint;
            colorDef = other.colorDef;
            definitionMillimetersPerUnit = other.definitionMillimetersPerUnit;
            definitionUnitSymbol = other.definitionUnitSymbol;
            attributeDefinitions.Clear();
            foreach (BlockAttributeDefinition definition in other.attributeDefinitions) attributeDefinitions.Add(definition.Clone());
            children.Clear();
            foreach (IGeoObject child in other.children)
            {
                IGeoObject clone = child.Clone();
                children.Add(clone);
                clone.Owner = this;
            }
        }

        public override void CopyGeometry(IGeoObject toCopyFrom)
        {
            // The cast throws if the source is not a Block; name, units, attribute definitions and
            // children are copied along with the reference point.
            using (new Changing(this)) { CopyBlockData((Block)toCopyFrom); }
        }

        public override void CopyAttributes(IGeoObject toCopyFrom)
        {
            base.CopyAttributes(toCopyFrom);
            // The color field is written directly, so no ChangingAttribute scope is opened for it.
            if (toCopyFrom is IColorDef other) colorDef = other.ColorDef;
        }

        /// <summary>Also points the attribute definitions' text templates at the container's lists.</summary>
        public override void UpdateAttributes(IAttributeListContainer alc)
        {
            base.UpdateAttributes(alc);
            // Definitions without a text template are skipped.
            foreach (BlockAttributeDefinition definition in AttributeDefinitions) definition.TextTemplate?.UpdateAttributes(alc);
        }

        public override void Modify(ModOp m)
        {
            using (new Changing(this, "Modify"))
            {
                // The same transformation is applied to every child and to the reference point, so
                // the point keeps its place relative to the geometry.
                foreach (IGeoObject child in children) child.Modify(m);
                refPoint = m * refPoint;
            }
        }

        public override BoundingCube GetBoundingCube()
        {
            // Starts empty and grows by each child's cube; a block without children returns the
            // empty cube.
            BoundingCube result = BoundingCube.EmptyBoundingCube;
            foreach (IGeoObject child in children) result.MinMax(child.GetBoundingCube());
            return result;
        }

        public override BoundingRect GetExtent(Projection projection, ExtentPrecision extentPrecision)
        {
            BoundingRect result = BoundingRect.EmptyBoundingRect;
            foreach (IGeoObject child in children) result.MinMax(child.GetExtent(projection, extentPrecision));
            return result;
        }

        public override bool HitTest(ref BoundingCube cube, double precision)
        {
            foreach (IGeoObject child in children) if (child.HitTest(ref cube, precision)) return true;
            return false;
        }

        public override bool HitTest(Projection projection, BoundingRect rect, bool onlyInside)
        {
            if (onlyInside)
            {
                // In inside mode every child must lie inside; a block without children returns
                // false through the Count check, not true.
                foreach (IGeoObject child in children) if (!child.HitTest(projection, rect, true)) return false;
                return children.Count > 0;
            }
            foreach (IGeoObject child in children) if (child.HitTest(projection, rect, false)) return true;
            return false;
        }

        public override bool HitTest(Projection.PickArea area, bool onlyInside)
        {
            if (onlyInside)
            {
                // Same rule as the projection overload: all children must pass, and an empty block
                // returns false.
                foreach (IGeoObject child in children) if (!child.HitTest(area, true)) return false;
                return children.Count > 0;
            }
            foreach (IGeoObject child in children) if (child.HitTest(area, false)) return true;
            return false;
        }

        public override double Position(GeoPoint fromHere, GeoVector direction, double precision)
        {
            // The nearest child position wins; a block without children returns double.MaxValue.
            double result = double.MaxValue;
            foreach (IGeoObject child in children) result = Math.Min(result, child.Position(fromHere, direction, precision));
            return result;
        }

        /// <summary>Clones of the children.</summary>
        public override GeoObjectList Decompose() => children.CloneObjects();

        /// <summary>
        /// The painting members forward each call to every child in list order and draw nothing for
        /// the block itself.
        /// </summary>
        public override void PrePaintTo3D(IPaintTo3D paintTo3D)
        {
            foreach (IGeoObject child in children) child.PrePaintTo3D(paintTo3D);
        }

        public override void PaintTo3D(IPaintTo3D paintTo3D)
        {
            foreach (IGeoObject child in children) child.PaintTo3D(paintTo3D);
        }

        public override void PaintTo3DList(IPaintTo3D paintTo3D, ICategorizedDislayLists lists)
        {
            foreach (IGeoObject child in children) child.PaintTo3DList(paintTo3D, lists);
        }

        public override void PrepareDisplayList(double precision)
        {
            foreach (IGeoObject child in children) child.PrepareDisplayList(precision);
        }

        public override void FindSnapPoint(SnapPointFinder spf)
        {
            foreach (IGeoObject child in children) child.FindSnapPoint(spf);
        }

        /// <summary>
        /// Shows the block's name, empty until one is set.
        /// </summary>
        public override string ToString() => name;
    }
}
