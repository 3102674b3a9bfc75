/*
 * Inserts a block read from a file into the project, either as one block reference or exploded
 * into separate objects. The constructor checks the file and options. OnSetAction gets a
 * definition for the file and lets the user place a preview reference by point and, when chosen,
 * by on-screen angle. Definitions built from a file are tagged in their user data with the full
 * path, the file's last write time and an import version. A registered definition with matching
 * tags is reused instead of reading the file again. OnDone builds the final objects inside one
 * undo frame, then selects them.
 */
using System;
using System.Globalization;
using System.IO;
using System.Text;
using RalveLin.GeoObject;
using RalveLin.UserInterface;
using Path = System.IO.Path;

namespace RalveLin.Actions
{
    public sealed class ConstructBlockManagerInsert : ConstructAction
    {
        /// <summary>
        /// User-data keys for the source tags. A definition matches only when path, write ticks and
        /// import version all agree.
        /// </summary>
        private const string SourcePathKey = "CyneVia.BlockManager.SourcePath";
        private const string SourceWriteTicksKey = "CyneVia.BlockManager.SourceWriteTicks";
        private const string SourceImportVersionKey = "CyneVia.BlockManager.SourceImportVersion";
        /// <summary>
        /// A definition tagged with any other version string never matches, so the file is read
        /// again.
        /// </summary>
        private const string SourceImportVersion = "references-mm-and-drawing-base-2";

        private readonly Project targetProject;
        private readonly BlockManagerInsertionOptions options;
        // the layers the project had before the command; the file's definition adds those it brings in as it is read
        private readonly int knownLayers;
        private Block sourceDefinition;
        private BlockRef previewReference;
        private GeoPoint insertionPoint;
        private Plane insertionPlane;
        private Angle rotation;
        private GeoPointInput insertionPointInput;
        private AngleInput rotationInput;

        public ConstructBlockManagerInsert(Project targetProject, BlockManagerInsertionOptions options)
        {
            this.targetProject = targetProject ?? throw new ArgumentNullException(nameof(targetProject));
            this.options = options ?? throw new ArgumentNullException(nameof(options));
            // The layer count is taken before any file is read.
            knownLayers = targetProject.LayerList.Count;

            // A blank file name or a file that does not exist throws at construction, before any
            // input is shown.
            if (string.IsNullOrWhiteSpace(options.FileName) || !File.Exists(options.FileName))
            {
                throw new FileNotFoundException("The block file was not found.", options.FileName);
            }

            ValidateScale(options.ScaleX, nameof(options.ScaleX));
            ValidateScale(options.ScaleY, nameof(options.ScaleY));
            // The fixed angle must be finite, and this is checked even when the angle is chosen on
            // screen.
            if (double.IsNaN(options.FixedAngleDegrees) || double.IsInfinity(options.FixedAngleDegrees))
            {
                throw new ArgumentOutOfRangeException(nameof(options.FixedAngleDegrees));
            }

            ChangeTabInControlCenter = true;
        }

        public override string GetID()
        {
            return "Construct.BlockManagerInsert";
        }

        public override bool AutoRepeat()
        {
            return false;
        }

        public override bool WorksOnLayoutView => true;

        public override void OnSetAction()
        {
            TitleId = "MenuId.BlockManager.Insert";
            // An invalid drawing plane falls back to the XY plane. The insertion point starts at
            // the plane's origin.
            insertionPlane = ActiveDrawingPlane.IsValid() ? ActiveDrawingPlane : Plane.XYPlane;
            insertionPoint = insertionPlane.Location;
            // An on-screen angle starts at zero. Otherwise the fixed angle in degrees is used.
            rotation = options.AngleOnScreen ? new Angle(0.0) : Angle.FromDegree(options.FixedAngleDegrees);

            try
            {
                sourceDefinition = ResolveSourceDefinition();
            }
            catch (Exception exception)
            {
                // A read failure is reported and then OnEscape is called. base.OnSetAction still
                // runs first.
                Frame.UIService.ShowMessageBox(
                    StringTable.GetFormattedString("BlockManager.Error.Read", exception.Message),
                    StringTable.GetString("MenuId.BlockManager"),
                    Substitutes.MessageBoxButtons.OK);
                base.OnSetAction();
                OnEscape(this);
                return;
            }

            insertionPointInput = new GeoPointInput("BlockManager.InsertionPoint", insertionPoint);
            insertionPointInput.GetGeoPointEvent += delegate { return insertionPoint; };
            insertionPointInput.SetGeoPointEvent += delegate(GeoPoint value)
            {
                insertionPoint = value;
                UpdatePreview();
            };
            insertionPointInput.DefinesBasePoint = true;
            insertionPointInput.KeepFocusUntilFixed = true;

            // The preview reference is null when there is no definition, and in that case nothing
            // is shown.
            previewReference = CreateReference();
            ActiveObject = previewReference;
            ShowActiveObject = previewReference != null;

            if (options.AngleOnScreen)
            {
                rotationInput = new AngleInput("BlockManager.Rotation", rotation);
                rotationInput.GetAngleEvent += delegate { return rotation; };
                rotationInput.SetAngleEvent += delegate(Angle value)
                {
                    rotation = value;
                    UpdatePreview();
                    return true;
                };
                // While choosing the angle, it follows the mouse around the insertion point.
                rotationInput.CalculateAngleEvent += CalculateRotationFromMouse;
                SetInput(insertionPointInput, rotationInput);
            }
            else
            {
                SetInput(insertionPointInput);
            }

            base.OnSetAction();
        }

        /// <summary>
        /// Returns the angle in radians from the insertion point to the mouse, both projected onto
        /// the insertion plane. For example, (0,0) to (1,1) gives π/4. When the mouse is on the
        /// insertion point, the current rotation is returned instead.
        /// </summary>
        private double CalculateRotationFromMouse(GeoPoint mousePosition)
        {
            GeoPoint2D origin = insertionPlane.Project(insertionPoint);
            GeoPoint2D target = insertionPlane.Project(mousePosition);
            double dx = target.x - origin.x;
            double dy = target.y - origin.y;
            if (Math.Abs(dx) <= Precision.eps && Math.Abs(dy) <= Precision.eps)
            {
                return rotation.Radian;
            }
            return Math.Atan2(dy, dx);
        }

        private Block ResolveSourceDefinition()
        {
            // The full path is used so the tag comparison works on the same form of path each
            // time.
            string sourcePath = Path.GetFullPath(options.FileName);
            long sourceWriteTicks = File.GetLastWriteTimeUtc(sourcePath).Ticks;
            Block existing = FindDefinitionBySource(sourcePath, sourceWriteTicks);
            if (existing != null)
            {
                return existing;
            }

            // A new definition is named uniquely and tagged here. It is registered in the project
            // only later, in OnDone, when the block is not exploded.
            Block created = BlockCommandOperations.CreateBlockDefinitionFromFile(targetProject, sourcePath);
            created.Name = CreateUniqueDefinitionName(created.Name);
            created.UserData[SourcePathKey] = sourcePath;
            created.UserData[SourceWriteTicksKey] = sourceWriteTicks.ToString(CultureInfo.InvariantCulture);
            created.UserData[SourceImportVersionKey] = SourceImportVersion;
            return created;
        }

        private Block FindDefinitionBySource(string sourcePath, long sourceWriteTicks)
        {
            foreach (IGeoObject symbol in targetProject.SymbolList)
            {
                if (!(symbol is Block definition))
                {
                    continue;
                }

                // Paths compare case-insensitively, and the ticks are parsed with the invariant
                // culture to match how they were written.
                if (definition.UserData.GetData(SourcePathKey) is string existingPath &&
                    string.Equals(existingPath, sourcePath, StringComparison.OrdinalIgnoreCase) &&
                    definition.UserData.GetData(SourceWriteTicksKey) is string ticksText &&
                    long.TryParse(ticksText, NumberStyles.Integer, CultureInfo.InvariantCulture, out long existingTicks) &&
                    existingTicks == sourceWriteTicks &&
                    definition.UserData[SourceImportVersionKey] as string == SourceImportVersion)
                {
                    return definition;
                }
            }

            return null;
        }

        /// <summary>
        /// Appends " (2)", " (3)" and so on until the name is free. For example, if "Door" and
        /// "Door (2)" both exist, the result is "Door (3)". A blank name becomes "Block".
        /// </summary>
        private string CreateUniqueDefinitionName(string requestedName)
        {
            string baseName = string.IsNullOrWhiteSpace(requestedName) ? "Block" : requestedName.Trim();
            string candidateName = baseName;
            int suffix = 2;
            while (targetProject.FindBlockDefinition(candidateName) != null)
            {
                candidateName = baseName + " (" + suffix.ToString(CultureInfo.InvariantCulture) + ")";
                suffix++;
            }
            return candidateName;
        }

        private BlockRef CreateReference()
        {
            if (sourceDefinition == null) return null;
            // Uses the current point, both scales, a third scale of 1.0, the rotation and the
            // plane. Insertion attributes from the project are then applied.
            BlockRef created = BlockCommandOperations.CreateBlockReference(
                sourceDefinition,
                insertionPoint,
                options.ScaleX,
                options.ScaleY,
                1.0,
                rotation,
                insertionPlane);
            BlockCommandOperations.ApplyInsertionAttributes(targetProject, created);
            return created;
        }

        /// <summary>
        /// Runs on each point or angle change. A failure to build leaves no preview instead of
        /// throwing out of the input event. Attributes set on the previous preview carry over to
        /// the new one.
        /// </summary>
        private void UpdatePreview()
        {
            if (Frame == null) return;
            BlockRef next;
            try
            {
                next = CreateReference();
            }
            catch
            {
                next = null;
            }
            if (next != null && ActiveObject != null)
            {
                next.CopyAttributes(ActiveObject);
            }
            previewReference = next;
            ActiveObject = next;
            ShowActiveObject = next != null;
        }

        public override void OnDone()
        {
            try
            {
                // The final reference is built fresh and takes its attributes from the preview.
                BlockRef preparedReference = CreateReference();
                if (preparedReference == null)
                {
                    insertionPointInput?.SetError(StringTable.GetString("BlockManager.Error.Empty"));
                    return;
                }
                if (ActiveObject != null) preparedReference.CopyAttributes(ActiveObject);
                // The target model is the one under the mouse, else the active view's, else the
                // project's active model.
                IView view = CurrentMouseView ?? Frame.ActiveView;
                Model targetModel = view?.Model ?? targetProject.GetActiveModel();
                if (targetModel == null) return;

                Block persistentDefinition = null;
                GeoObjectList created;
                if (!options.Explode)
                {
                    // The lookup is repeated here because the definition from OnSetAction may
                    // never have been registered.
                    persistentDefinition = FindDefinitionBySource(
                        Path.GetFullPath(options.FileName),
                        File.GetLastWriteTimeUtc(options.FileName).Ticks);
                    // Cancelling the attribute dialog returns before the undo frame opens, so
                    // nothing is added.
                    if (Settings.GlobalSettings.GetBoolValue("BlockAttributes.PromptOnInsert", true))
                    {
                        var values = BlockAttributePromptOperations.CreatePromptValues(preparedReference);
                        if (values.Count > 0)
                        {
                            string blockName = persistentDefinition?.Name ?? sourceDefinition.Name;
                            if (!Frame.UIService.ShowBlockAttributeValuesDialog(blockName, values))
                            {
                                return;
                            }
                            BlockAttributePromptOperations.ApplyPromptValues(preparedReference, values);
                        }
                    }
                }

                // All model and project changes of one insertion share a single undo frame.
                using (targetProject.Undo.UndoFrame)
                {
                    if (options.Explode)
                    {
                        created = DrawingImportOperations.CreateImportedObjects(preparedReference);
                        // An explode that yields nothing reports an error and adds no objects.
                        if (created.Count == 0)
                        {
                            insertionPointInput?.SetError(StringTable.GetString("BlockManager.Error.Empty"));
                            return;
                        }
                        BlockImportOperations.RegisterReferences(targetProject, created);
                        DrawingImportOperations.UpdateAttributes(created, targetProject);
                        foreach (IGeoObject obj in created)
                        {
                            if (obj is BlockRef reference)
                            {
                                PartsListComponentData.InitializeBlockReferenceName(reference);
                            }
                        }
                        ComponentNumbering.PrepareInsertion(targetModel, created);
                        targetModel.Add(created);
                    }
                    else
                    {
                        // sourceDefinition is registered only if no tagged definition is
                        // registered yet. This way repeated inserts of an unchanged file share one
                        // definition.
                        if (persistentDefinition == null)
                        {
                            persistentDefinition = sourceDefinition;
                            BlockImportOperations.RegisterDefinition(targetProject, persistentDefinition);
                        }

                        // The prepared reference was built on sourceDefinition. If a different
                        // registered definition matched, the reference is rebuilt on that one and
                        // keeps the prepared attributes.
                        if (!ReferenceEquals(preparedReference.ReferencedBlock, persistentDefinition))
                        {
                            BlockRef attachedReference = BlockCommandOperations.CreateBlockReference(
                                persistentDefinition,
                                insertionPoint,
                                options.ScaleX,
                                options.ScaleY,
                                1.0,
                                rotation,
                                insertionPlane);
                            attachedReference.CopyAttributes(preparedReference);
                            preparedReference = attachedReference;
                        }
                        ComponentNumbering.PrepareInsertion(targetModel, new BlockRef[] { preparedReference });
                        targetModel.Add(preparedReference);
                        created = new GeoObjectList(preparedReference);
                    }
                    // the layers the file brought in stay in the project after an undo (see CreateBlockDefinitionFromFile), and so shown
                    targetProject.Undo.UpdateDerivedData(() => DrawingImportOperations.ShowNewLayers(Frame, knownLayers));
                }

                // The preview is cleared before base.OnDone.
                ActiveObject = null;
                ShowActiveObject = false;
                base.OnDone();
                // The new objects are selected if a selection action is active afterwards.
                if (Frame.ActiveAction is SelectObjectsAction selectAction)
                {
                    selectAction.SetSelectedObjects(created);
                }
            }
            catch (Exception exception)
            {
                // Any failure during insertion is shown in a message box instead of being thrown.
                Frame.UIService.ShowMessageBox(
                    StringTable.GetFormattedString("BlockManager.Error.Insert", exception.Message),
                    StringTable.GetString("MenuId.BlockManager"),
                    Substitutes.MessageBoxButtons.OK);
            }
        }

        /// <summary>
        /// Rejects NaN, infinite and near-zero scales. Negative values pass.
        /// </summary>
        private static void ValidateScale(double value, string parameterName)
        {
            if (double.IsNaN(value) || double.IsInfinity(value) || Math.Abs(value) <= Precision.eps)
            {
                throw new ArgumentOutOfRangeException(parameterName);
            }
        }
    }
}
