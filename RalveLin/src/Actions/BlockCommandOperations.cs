/*
 * Builds block definitions and block references in four ways: it turns top-level objects of a
 * model into a named block that replaces them with one reference, writes such objects into a new
 * standalone project, reads a drawing file into a block definition for another project, and
 * composes the insertion transform for a new reference. The checks in ValidateSource run before
 * anything is changed, so a rejected selection leaves the model as it was. AddSourceToDefinition
 * is the shared path for each source object. Texts marked as attribute definitions become
 * attribute definitions, and every other object is cloned.
 */
using System;
using System.Collections.Generic;
using System.IO;
using RalveLin.GeoObject;
using RalveLin.Substitutes;
using Path = System.IO.Path;

namespace RalveLin.Actions
{
    public static class BlockCommandOperations
    {
        /// <summary>
        /// Line width and line pattern each resolve to one of three values. They are null when the
        /// current setting is "by block", the layer placeholder when it is "by layer", and the
        /// current value otherwise. By-block is tested first, so it wins if both flags are set.
        /// </summary>
        internal static void ApplyInsertionAttributes(Project project, BlockRef reference)
        {
            reference.Layer = project.LayerList.Current;
            reference.ColorDef = project.ColorList.Current;
            reference.LineWidth = project.LineWidthList.CurrentByBlock
                ? null
                : project.LineWidthList.CurrentByLayer
                    ? Attribute.LineWidth.LWfromLayer
                    : project.LineWidthList.Current;
            reference.LinePattern = project.LinePatternList.CurrentByBlock
                ? null
                : project.LinePatternList.CurrentByLayer
                    ? Attribute.LinePattern.LPfromLayer
                    : project.LinePatternList.Current;
        }

        /// <summary>
        /// The owner check rejects null entries, objects from another model and objects nested
        /// inside other objects, because only objects owned directly by the model pass.
        /// </summary>
        private static void ValidateSource(Model model, GeoObjectList sourceObjects)
        {
            if (model == null) throw new ArgumentNullException(nameof(model));
            if (sourceObjects == null || sourceObjects.Count == 0)
            {
                throw new ArgumentException("At least one object is required.", nameof(sourceObjects));
            }

            foreach (IGeoObject source in sourceObjects)
            {
                if (source == null || source.Owner != model)
                {
                    throw new ArgumentException("BLOCK/WBLOCK requires top-level objects from one model.", nameof(sourceObjects));
                }
            }
        }

        /// <summary>
        /// With a target project, the clone or the attribute template is rebound to that project's
        /// attributes. With an import helper, cloning goes through the helper instead of the
        /// object's own Clone. A null definition or source is ignored without error.
        /// </summary>
        private static void AddSourceToDefinition(
            Block definition,
            IGeoObject source,
            Project targetProject = null,
            BlockImportOperations import = null)
        {
            if (definition == null || source == null) return;
            // An attribute-definition text is not stored as geometry; it is converted and kept
            // among the definition's attribute definitions, and the return skips the clone below.
            if (source is Text text && text.IsBlockAttributeDefinition)
            {
                BlockAttributeDefinition attributeDefinition = text.CreateBlockAttributeDefinition();
                if (targetProject != null) attributeDefinition.TextTemplate?.UpdateAttributes(targetProject);
                definition.AddAttributeDefinition(attributeDefinition);
                return;
            }
            IGeoObject clone = import != null ? import.CloneObject(source) : source.Clone();
            if (targetProject != null) clone.UpdateAttributes(targetProject);
            definition.Add(clone);
        }

        /// <summary>
        /// Name and sources are checked before the definition is built. The reference first copies
        /// attributes from the first source object, and then takes layer, color, line width and
        /// pattern from the project's current settings. The sources are removed only after the
        /// definition is registered, and the reference then takes their place in the model.
        /// </summary>
        public static BlockRef CreateNamedBlock(
            Project project,
            Model model,
            GeoObjectList sourceObjects,
            string name,
            GeoPoint basePoint,
            PartsListComponentData componentValues = null)
        {
            if (project == null) throw new ArgumentNullException(nameof(project));
            ValidateSource(model, sourceObjects);
            // A name such as "  Bolt " becomes "Bolt" before the duplicate lookup, so the lookup
            // and the stored name use the same string.
            string blockName = name?.Trim();
            if (string.IsNullOrWhiteSpace(blockName))
            {
                throw new ArgumentException("The block name must not be empty.", nameof(name));
            }
            if (project.FindBlockDefinition(blockName) != null)
            {
                throw new ArgumentException("A block with this name already exists.", nameof(name));
            }

            Block definition = Block.Construct();
            definition.Name = blockName;
            definition.RefPoint = basePoint;
            foreach (IGeoObject source in sourceObjects)
            {
                AddSourceToDefinition(definition, source);
            }

            PartsListComponentData.Set(definition, componentValues);
            BlockRef reference = BlockRef.Construct(definition);
            reference.CopyAttributes(sourceObjects[0]);
            ApplyInsertionAttributes(project, reference);
            PartsListComponentData.InitializeBlockReferenceName(reference);
            project.AddBlockDefinition(definition);
            model.Remove(sourceObjects);
            // The reference is prepared for numbering against the model before it is added to that
            // model.
            ComponentNumbering.PrepareInsertion(model, new[] { reference });
            model.Add(reference);
            return reference;
        }

        /// <summary>
        /// The source model is left unchanged. Each object is copied through one shared import
        /// helper and rebound to the new project's attributes. The copies are then registered with
        /// the project and added to its active model. The base point and component values are
        /// stored on the project, which is marked modified so it counts as unsaved.
        /// </summary>
        public static Project CreateWBlockProject(
            Model sourceModel,
            GeoObjectList sourceObjects,
            GeoPoint basePoint,
            PartsListComponentData componentValues = null)
        {
            ValidateSource(sourceModel, sourceObjects);

            Project project = Project.CreateSimpleProject();
            if (sourceModel.OwnerProject != null)
            {
                project.PartsListColumns = sourceModel.OwnerProject.PartsListColumns;
                // the written drawing opens with the view of the drawing it was written from
                if (sourceModel.OwnerProject.GetProjectedModel() != null) project.GetProjectedModel().Projection = sourceModel.OwnerProject.GetProjectedModel().Projection.Clone();
            }
            Model targetModel = project.GetActiveModel();
            BlockImportOperations import = new BlockImportOperations();
            GeoObjectList copies = new GeoObjectList();
            foreach (IGeoObject source in sourceObjects)
            {
                IGeoObject copy = import.CloneObject(source);
                copy.UpdateAttributes(project);
                copies.Add(copy);
            }
            BlockImportOperations.RegisterReferences(project, copies);
            targetModel.Add(copies);
            project.DrawingInsertionBase = basePoint;
            project.PartsListComponentDefaults = componentValues;
            project.IsModified = true;
            return project;
        }

        /// <summary>
        /// The format comes from the extension in lower case, so "Part.DXF" is read as "dxf". A
        /// file with no model objects, or one that cannot be read into a project, is rejected. The
        /// method does not call AddBlockDefinition; the definition is returned to the caller.
        /// </summary>
        public static Block CreateBlockDefinitionFromFile(Project targetProject, string fileName)
        {
            if (targetProject == null) throw new ArgumentNullException(nameof(targetProject));
            if (string.IsNullOrWhiteSpace(fileName) || !File.Exists(fileName))
            {
                throw new FileNotFoundException("The block file was not found.", fileName);
            }

            string format = Path.GetExtension(fileName).TrimStart('.').ToLowerInvariant();
            Project source = Project.ReadFromFile(fileName, format);
            Model sourceModel = source?.GetActiveModel();
            if (sourceModel == null || sourceModel.Count == 0)
            {
                throw new InvalidOperationException("The block file does not contain model objects.");
            }

            string name = Path.GetFileNameWithoutExtension(fileName);
            // A double extension ending in ".jdc" is stripped twice: "pump.jdc.bak" first gives
            // "pump.jdc" and then "pump".
            if (name.EndsWith(".jdc", StringComparison.OrdinalIgnoreCase))
            {
                name = Path.GetFileNameWithoutExtension(name);
            }
            if (string.IsNullOrWhiteSpace(name))
            {
                name = targetProject.GetUniqueBlockName();
            }

            Block definition = Block.Construct();
            // The name is passed through UniqueName against the target project; a blank name first
            // falls back to a generated block name.
            definition.Name = BlockImportOperations.UniqueName(targetProject, name, null);
            // The file's stored insertion base becomes the reference point, or the origin if the
            // file stores none.
            definition.RefPoint = source.DrawingInsertionBase ?? GeoPoint.Origin;
            BlockImportOperations import = new BlockImportOperations();
            // read, not drawn: the layers the file brings into the project are no undo step of their own
            targetProject.Undo.UpdateDerivedData(() =>
            {
                foreach (IGeoObject item in sourceModel)
                {
                    AddSourceToDefinition(definition, item, targetProject, import);
                }
            });

            PartsListProjectImportOperations.AttachSourceProject(definition, source);
            return definition;
        }

        /// <summary>
        /// Unlike CreateNamedBlock, this neither applies the project's current layer, color, line
        /// width or pattern nor adds the reference to a model.
        /// </summary>
        public static BlockRef CreateBlockReference(
            Block definition,
            GeoPoint insertionPoint,
            double scaleX,
            double scaleY,
            double scaleZ,
            Angle rotation,
            Plane insertionPlane)
        {
            if (definition == null) throw new ArgumentNullException(nameof(definition));
            ModOp transform = CreateBlockInsertion(definition, insertionPoint, scaleX, scaleY, scaleZ, rotation, insertionPlane);
            BlockRef reference = BlockRef.Construct(definition);
            reference.Insertion = transform;
            PartsListComponentData.InitializeBlockReferenceName(reference);
            return reference;
        }

        /// <summary>
        /// Read right to left, the transform moves the definition's dynamic base point to the
        /// origin and scales it. It then rotates about the local Z axis, turns the local axes onto
        /// the plane and moves the result to the insertion point. For example, scaleX 2 with 25.4
        /// millimeters per unit gives an X factor of 50.8. An invalid plane falls back to the XY
        /// plane.
        /// </summary>
        internal static ModOp CreateBlockInsertion(
            Block definition,
            GeoPoint insertionPoint,
            double scaleX,
            double scaleY,
            double scaleZ,
            Angle rotation,
            Plane insertionPlane)
        {
            if (definition == null) throw new ArgumentNullException(nameof(definition));
            ValidateScale(scaleX, nameof(scaleX));
            ValidateScale(scaleY, nameof(scaleY));
            ValidateScale(scaleZ, nameof(scaleZ));
            Plane sourcePlane = insertionPlane.IsValid() ? insertionPlane : Plane.XYPlane;
            ModOp localToPlane = ModOp.Fit(
                new[] { GeoVector.XAxis, GeoVector.YAxis, GeoVector.ZAxis },
                new[] { sourcePlane.DirectionX, sourcePlane.DirectionY, sourcePlane.Normal });
            return ModOp.Translate(insertionPoint - GeoPoint.Origin) *
                   localToPlane *
                   ModOp.Rotate(GeoVector.ZAxis, new SweepAngle(rotation.Radian)) *
                   ModOp.Scale(
                       scaleX * definition.DefinitionMillimetersPerUnit,
                       scaleY * definition.DefinitionMillimetersPerUnit,
                       scaleZ * definition.DefinitionMillimetersPerUnit) *
                   ModOp.Translate(GeoPoint.Origin - BlockRef.Construct(definition).DynamicLocalBasePoint);
        }

        /// <summary>
        /// NaN, infinity and any value whose magnitude is at most Precision.eps are rejected.
        /// Negative values pass and mirror the block along that axis.
        /// </summary>
        private static void ValidateScale(double value, string parameterName)
        {
            if (double.IsNaN(value) || double.IsInfinity(value) || System.Math.Abs(value) <= Precision.eps)
            {
                throw new ArgumentOutOfRangeException(parameterName, "A block scale must be a finite non-zero value.");
            }
        }
    }
}
