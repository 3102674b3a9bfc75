using System;
using System.Collections.Generic;
using System.Linq;
using RalveLin.Attribute;

namespace RalveLin.GeoObject
{
    /// <summary>
    /// A reference to a block (symbol): the block's children placed by Insertion, which maps the
    /// block's reference point to the insertion point. Carries the values of the block's attribute
    /// definitions and, for dynamic blocks, the state of the dynamic parameters.
    /// </summary>
    [Serializable]
    public partial class BlockRef : IGeoObjectImpl, IColorDef, ILineWidth, ILinePattern
    {
        private Block referencedBlock;
        private ModOp insertion = ModOp.Identity;
        private ColorDef colorDef;
        private LineWidth lineWidth;
        private LinePattern linePattern;
        private List<BlockAttributeInstance> blockAttributes = new List<BlockAttributeInstance>();
        private BlockOverlapMode overlapMode;
        private Block dynamicSourceDefinition;
        private string dynamicBlockState;

        protected BlockRef()
        {
        }

        public static BlockRef Construct(Block referencedBlock)
        {
            BlockRef result = new BlockRef();
            result.referencedBlock = referencedBlock;
            if (referencedBlock?.UserData[DynamicBlockDefinition.MetadataKey] is string) result.dynamicSourceDefinition = referencedBlock;
            if (referencedBlock != null)
            {
                foreach (BlockAttributeDefinition definition in referencedBlock.AttributeDefinitions)
                    result.blockAttributes.Add(new BlockAttributeInstance { Tag = definition.Tag, Value = definition.DefaultValue, TextTemplate = definition.TextTemplate?.Clone() as Text });
            }
            return result;
        }

        public Block ReferencedBlock
        {
            get => referencedBlock;
            set
            {
                using (new ChangingAttribute(this, "ReferencedBlock", referencedBlock)) { referencedBlock = value; }
            }
        }

        /// <summary>Maps the block's coordinates to the model (an insertion moves the reference point to the insertion point).</summary>
        public ModOp Insertion
        {
            get => insertion;
            set
            {
                using (new ChangingAttribute(this, "Insertion", insertion)) { insertion = value; }
            }
        }

        public ColorDef ColorDef
        {
            get => colorDef;
            set
            {
                using (new ChangingAttribute(this, "ColorDef", colorDef)) { colorDef = value; }
            }
        }

        public void SetTopLevel(ColorDef newValue, bool overwriteChildNullColor = false) => ColorDef = newValue;

        public LineWidth LineWidth
        {
            get => lineWidth;
            set
            {
                using (new ChangingAttribute(this, "LineWidth", lineWidth)) { lineWidth = value; }
            }
        }

        public LinePattern LinePattern
        {
            get => linePattern;
            set
            {
                using (new ChangingAttribute(this, "LinePattern", linePattern)) { linePattern = value; }
            }
        }

        public BlockOverlapMode OverlapMode
        {
            get => overlapMode;
            set => overlapMode = value;
        }

        /// <summary>The placed geometry that overlaps what lies below the reference.</summary>
        public Block OverlapSource => Flattened;

        /// <summary>The values of the attribute definitions of the block, in their order.</summary>
        public IReadOnlyList<BlockAttributeInstance> BlockAttributes => blockAttributes;

        public void SetBlockAttributes(IEnumerable<BlockAttributeInstance> attributes)
        {
            using (new Changing(this, "SetBlockAttributes")) { blockAttributes = attributes == null ? new List<BlockAttributeInstance>() : attributes.ToList(); }
        }

        public string GetAttributeValue(int index) => index >= 0 && index < blockAttributes.Count ? blockAttributes[index].Value : null;

        /// <summary>The value of the attribute with this tag (case-insensitive), or null.</summary>
        public string GetAttributeValue(string tag) => blockAttributes.FirstOrDefault(a => string.Equals(a.Tag, tag, StringComparison.OrdinalIgnoreCase))?.Value;

        public void SetAttributeValue(int index, string value)
        {
            if (index < 0 || index >= blockAttributes.Count) return;
            using (new Changing(this, "SetAttributeValue")) { blockAttributes[index].Value = value ?? string.Empty; }
        }

        /// <summary>The definition of the block attribute with this index (matched by tag), or null.</summary>
        public BlockAttributeDefinition FindBlockAttributeDefinition(int index)
        {
            if (referencedBlock == null || index < 0 || index >= blockAttributes.Count) return null;
            string tag = blockAttributes[index].Tag;
            return referencedBlock.AttributeDefinitions.FirstOrDefault(d => string.Equals(d.Tag, tag, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>For a dynamic block: the definition whose parameters the state refers to.</summary>
        public Block DynamicSourceDefinition
        {
            get => dynamicSourceDefinition;
            set => dynamicSourceDefinition = value;
        }

        /// <summary>The state of the dynamic parameters as a JSON object of strings, or null.</summary>
        public string DynamicBlockState
        {
            get => dynamicBlockState;
            set
            {
                using (new ChangingAttribute(this, "DynamicBlockState", dynamicBlockState)) { dynamicBlockState = value; }
            }
        }

        internal DynamicBlockDefinition DynamicDefinition =>
            dynamicSourceDefinition?.UserData[DynamicBlockDefinition.MetadataKey] is string json ? new DynamicBlockDefinition(dynamicSourceDefinition, json) : null;

        /// <summary>Why the dynamic block can't be edited, or null.</summary>
        public string DynamicBlockStatus => DynamicDefinition?.UnsupportedReason;

        public Dictionary<string, string> ReadDynamicState()
        {
            if (string.IsNullOrEmpty(dynamicBlockState)) return new Dictionary<string, string>();
            return System.Text.Json.JsonSerializer.Deserialize<Dictionary<string, string>>(dynamicBlockState) ?? new Dictionary<string, string>();
        }

        public IEnumerable<DynamicBlockValue> DynamicBlockValues => (IEnumerable<DynamicBlockValue>)DynamicDefinition?.Values(ReadDynamicState()) ?? new DynamicBlockValue[0];

        /// <summary>Sets one dynamic parameter (by key) to the given input and stores the new state; with <paramref name="snap"/>
        /// (a dragged grip) an input outside the limits or off the increment is brought onto them instead of being refused.</summary>
        public void SetDynamicBlockValue(string key, string value, bool snap = false)
        {
            DynamicBlockDefinition definition = DynamicDefinition ?? throw new InvalidOperationException("not a dynamic block reference");
            Dictionary<string, string> state = definition.Change(ReadDynamicState(), key, value, snap);
            DynamicBlockState = System.Text.Json.JsonSerializer.Serialize(state);
        }

        /// <summary>The dynamic parameters that are shown in the properties, under the block's name; none for a static block.</summary>
        public override UserInterface.IPropertyEntry GetShowProperties(IFrame frame)
        {
            UserInterface.IPropertyEntry[] values = DynamicBlockValues.Where(v => v.ShowInProperties).Select(v => new UserInterface.StringProperty(v.Value, null)
            {
                LabelText = v.Label,
                ReadOnly = v.ReadOnly,
                OnGetValue = () => DynamicBlockValues.FirstOrDefault(current => current.Key == v.Key)?.Value,
                // An invalid value is ignored and the entry refreshes, showing the unchanged value.
                OnSetValue = input => { try { SetDynamicBlockValue(v.Key, input); } catch (ArgumentException) { } catch (InvalidOperationException) { } }
            }).ToArray();
            return values.Length == 0 ? null : new UserInterface.GroupProperty(null, values) { LabelText = referencedBlock?.Name };
        }

        /// <summary>Returns every dynamic parameter to its definition's value (an empty stored state).</summary>
        public void ResetDynamicBlock()
        {
            DynamicBlockState = null;
        }

        public IEnumerable<DynamicPlacementParameter> DynamicPlacementParameters => (IEnumerable<DynamicPlacementParameter>)DynamicDefinition?.PlacementParameters ?? new DynamicPlacementParameter[0];

        /// <summary>The reference point of the definition (in block coordinates).</summary>
        public GeoPoint DynamicLocalBasePoint => (dynamicSourceDefinition ?? referencedBlock)?.RefPoint ?? GeoPoint.Origin;

        /// <summary>The frame of a dynamic parameter in the evaluated state (block coordinates).</summary>
        public ModOp DynamicParameterFrame(int parameterId)
        {
            DynamicBlockDefinition definition = DynamicDefinition;
            if (definition == null) return ModOp.Identity;
            definition.Evaluate(ReadDynamicState(), out Dictionary<int, ModOp> frames);
            return frames.TryGetValue(parameterId, out ModOp frame) ? frame : ModOp.Identity;
        }

        public void DynamicExportEndPoints(int parameterId, out GeoPoint first, out GeoPoint second)
        {
            DynamicBlockDefinition definition = DynamicDefinition ?? throw new InvalidOperationException("not a dynamic block reference");
            definition.ExportEndPoints(parameterId, ReadDynamicState(), DynamicParameterFrame(parameterId), out first, out second);
        }

        /// <summary>
        /// Turns and moves the reference so that the alignment parameter lies on the alignment
        /// point with its direction along the tangent (reversed, or perpendicular as the parameter says).
        /// </summary>
        public void AlignDynamicBlock(int parameterId, GeoPoint alignmentPoint, GeoVector alignmentTangent, bool reverse)
        {
            DynamicPlacementParameter parameter = DynamicPlacementParameters.FirstOrDefault(p => p.Id == parameterId)
                ?? throw new ArgumentException("no placement parameter " + parameterId, nameof(parameterId));
            GeoPoint location = insertion * parameter.Location;
            GeoVector normal = (insertion * GeoVector.ZAxis).Normalized;
            GeoVector from = insertion * parameter.Direction;
            GeoVector to = reverse ? -alignmentTangent : alignmentTangent;
            if (parameter.IsPerpendicular) to = normal ^ to;
            from = from - (from * normal) * normal;
            to = to - (to * normal) * normal;
            ModOp rotation = ModOp.Identity;
            if (!from.IsNullVector() && !to.IsNullVector())
            {
                double angle = Math.Atan2((from ^ to) * normal, from * to);
                rotation = ModOp.Rotate(location, normal, new SweepAngle(angle));
            }
            Insertion = ModOp.Translate(alignmentPoint - location) * rotation * insertion;
        }

        /// <summary>Makes this reference use the given definition for its dynamic state (automation re-reads it).</summary>
        public void ReconnectAutomationDefinition(Block definition)
        {
            using (new Changing(this, "ReconnectAutomationDefinition"))
            {
                referencedBlock = definition;
                if (definition?.UserData[DynamicBlockDefinition.MetadataKey] is string) dynamicSourceDefinition = definition;
            }
        }

        /// <summary>The block as evaluated with the dynamic state; the referenced block for static ones.</summary>
        public Block EvaluatedDefinition
        {
            get
            {
                DynamicBlockDefinition definition = DynamicDefinition;
                if (definition == null) return referencedBlock;
                return definition.Evaluate(ReadDynamicState(), out _);
            }
        }

        /// <summary>A new block with the evaluated definition's children placed into the model.</summary>
        public Block Flattened
        {
            get
            {
                Block result = Block.Construct();
                Block definition = EvaluatedDefinition;
                if (definition == null) return result;
                GeoObjectList placed = new GeoObjectList();
                foreach (IGeoObject child in definition.Children)
                {
                    // an attribute definition's text is drawn as the reference's value below
                    if (child is IGeoObjectImpl { IsVisibleInDocument: false } or Text { IsBlockAttributeDefinition: true }) continue;
                    IGeoObject clone = child.Clone();
                    clone.Modify(insertion);
                    placed.Add(clone);
                }
                for (int i = 0; i < blockAttributes.Count; i++)
                {
                    if (!(blockAttributes[i].TextTemplate?.Clone() is Text text) || FindBlockAttributeDefinition(i)?.Flags.HasFlag(BlockAttributeFlags.Hidden) == true) continue;
                    text.TextString = blockAttributes[i].Value ?? string.Empty;
                    text.Modify(insertion);
                    placed.Add(text);
                }
                result.Set(placed);
                result.Name = definition.Name;
                result.RefPoint = insertion * definition.RefPoint;
                result.CopyAttributes(this);
                return result;
            }
        }

        public override IGeoObject Clone()
        {
            BlockRef result = new BlockRef();
            result.CopyData(this);
            result.CopyAttributes(this);
            return result;
        }

        private void CopyData(BlockRef other)
        {
            referencedBlock = other.referencedBlock;
            insertion = other.insertion;
            overlapMode = other.overlapMode;
            dynamicSourceDefinition = other.dynamicSourceDefinition;
            dynamicBlockState = other.dynamicBlockState;
            blockAttributes = other.blockAttributes.Select(a => a.Clone()).ToList();
        }

        public override void CopyGeometry(IGeoObject toCopyFrom)
        {
            using (new Changing(this)) { CopyData((BlockRef)toCopyFrom); }
        }

        public override void CopyAttributes(IGeoObject toCopyFrom)
        {
            base.CopyAttributes(toCopyFrom);
            if (toCopyFrom is IColorDef otherColor) colorDef = otherColor.ColorDef;
            if (toCopyFrom is ILineWidth otherWidth) lineWidth = otherWidth.LineWidth;
            if (toCopyFrom is ILinePattern otherPattern) linePattern = otherPattern.LinePattern;
        }

        /// <summary>Also points the attribute instances' text templates at the container's lists.</summary>
        public override void UpdateAttributes(IAttributeListContainer alc)
        {
            base.UpdateAttributes(alc);
            foreach (BlockAttributeInstance attribute in BlockAttributes) attribute.TextTemplate?.UpdateAttributes(alc);
        }

        public override void Modify(ModOp m)
        {
            using (new Changing(this, "Modify")) { insertion = m * insertion; }
        }

        public override BoundingCube GetBoundingCube() => Flattened.GetBoundingCube();

        public override BoundingRect GetExtent(Projection projection, ExtentPrecision extentPrecision) => Flattened.GetExtent(projection, extentPrecision);

        public override bool HitTest(ref BoundingCube cube, double precision) => Flattened.HitTest(ref cube, precision);

        public override bool HitTest(Projection projection, BoundingRect rect, bool onlyInside) => Flattened.HitTest(projection, rect, onlyInside);

        public override bool HitTest(Projection.PickArea area, bool onlyInside) => Flattened.HitTest(area, onlyInside);

        public override double Position(GeoPoint fromHere, GeoVector direction, double precision) => Flattened.Position(fromHere, direction, precision);

        /// <summary>The placed children (one level).</summary>
        public override GeoObjectList Decompose() => new GeoObjectList((IEnumerable<IGeoObject>)Flattened.Children);

        public override void PaintTo3D(IPaintTo3D paintTo3D) => Flattened.PaintTo3D(paintTo3D);

        public override void PaintTo3DList(IPaintTo3D paintTo3D, ICategorizedDislayLists lists) => Flattened.PaintTo3DList(paintTo3D, lists);

        /// <summary>The placed geometry's snap points; a snap to that temporary copy is a snap to the reference.</summary>
        public override void FindSnapPoint(SnapPointFinder spf)
        {
            IGeoObject before = spf.SnapObject;
            Flattened.FindSnapPoint(spf);
            if (!ReferenceEquals(spf.SnapObject, before)) spf.SnapObject = this;
        }
    }
}
