/*
 * Builds a loft from picked section curves or faces: a shell or solid through several sections,
 * or, with a guide curve, a path loft, or a pipe when a solid path loft has a single section.
 * Sections come from the initial selection in the constructor or from mouse picks in
 * OnMouseOverSections. FindPath turns each one into a flattened Path, and TryAddSection checks it
 * against the mode. The sections list, guidePath and attributeSource are shared by all handlers;
 * RebuildPreview only highlights sections, while BuildResult creates the object during OnDone.
 * OnDone then inserts, unites or subtracts the result and passes the section originals to
 * Constr3DSketchCleanup.RemoveOriginal.
 */
namespace RalveLin.Actions
{
    using System;
    using System.Collections.Generic;
    using RalveLin.GeoObject;
    using RalveLin.UserInterface;

    public class Constr3DLoft : ConstructAction
    {
        /// <summary>
        /// One accepted section. Path is what is fed to the loft builders. When FindPath assembled
        /// the path from connected model curves, Original and Owner stay null and CreatedFromModel
        /// holds that path instead. Cap is set only when the section was picked as a face.
        /// </summary>
        private sealed class SectionSelection
        {
            internal Path Path;
            internal IGeoObject Original;
            internal IGeoObjectOwner Owner;
            internal Path CreatedFromModel;
            internal Face Cap;
        }

        private readonly bool makeSolid;
        private readonly bool pathGuided;
        /// <summary>
        /// Kept in pick order, and that order is the order in which BuildResult passes paths to the
        /// builders.
        /// </summary>
        private readonly List<SectionSelection> sections;
        /// <summary>
        /// Remembers what RebuildPreview added to FeedBack, so the next rebuild can remove exactly
        /// those highlights before adding the current ones.
        /// </summary>
        private readonly List<IGeoObject> sectionHighlights =
            new List<IGeoObject>();
        private ConstructAction.GeoObjectInput sectionsInput;
        private ConstructAction.CurveInput guideInput;
        private Path guidePath;
        /// <summary>
        /// Source of the first accepted section; its attributes are copied onto the result. It is
        /// reset only when deselection empties the list, so removing just the first section keeps
        /// it.
        /// </summary>
        private IGeoObject attributeSource;
        /// <summary>
        /// Set for the duration of OnDone so that a nested OnDone call returns at once instead of
        /// building and inserting a second time.
        /// </summary>
        private bool completionInProgress;

        /// <summary>
        /// Plain loft constructor; delegates with pathGuided set to false.
        /// </summary>
        public Constr3DLoft(
            GeoObjectList selection,
            IFrame frame,
            bool makeSolid)
        : this(selection, frame, makeSolid, false)
        {
        }
        /// <summary>
        /// Without a selection or an active model the action starts with no sections. Objects that
        /// fail TryAddSection are skipped silently, and duplicate geometry is allowed here because
        /// rejectDuplicateGeometry is false.
        /// </summary>
        public Constr3DLoft(
            GeoObjectList selection,
            IFrame frame,
            bool makeSolid,
            bool pathGuided)
        {
            this.makeSolid = makeSolid;
            this.pathGuided = pathGuided;
            this.sections = new List<SectionSelection>();
            if (selection == null || frame?.ActiveView?.Model == null)
            {
                return;
            }
            GeoObjectList source =
                ConstructAction.GetSolidPathSelectionObjects(selection);
            // With a path guide and more picked objects than the sections it needs, the last one is
            // taken as the guide and the rest as sections. Otherwise every object is a section and
            // no guide is taken from the selection.
            int sectionCount = pathGuided && source.Count > MinimumSections(makeSolid, pathGuided)
                ? source.Count - 1
                : source.Count;
            // Example: a solid path loft with three picked objects has a minimum of 1, so 3 > 1
            // gives two sections and source[2] becomes the guide. A face path loft with two
            // objects has a minimum of 2, so 2 > 2 fails and both become sections with no guide.
            for (int i = 0; i < sectionCount; ++i)
            {
                this.TryAddSection(
                    source[i], frame.ActiveView.Model, false);
            }
            if (pathGuided && sectionCount < source.Count)
            {
                this.TrySetGuide(
                    source[source.Count - 1], frame.ActiveView.Model);
            }
        }
        /// <summary>
        /// Copies only the two mode flags; sections, guide and attribute source start empty.
        /// </summary>
        public Constr3DLoft(Constr3DLoft autorepeat)
        {
            this.makeSolid = autorepeat.makeSolid;
            this.pathGuided = autorepeat.pathGuided;
            this.sections = new List<SectionSelection>();
        }

        public override bool AutoRepeat()
        {
            return false;
        }
        /// <summary>
        /// A loft needs two sections; a solid path loft also takes one, which it sweeps along the guide.
        /// </summary>
        private static int MinimumSections(bool makeSolid, bool pathGuided)
        {
            return makeSolid && pathGuided ? 1 : 2;
        }
        private int MinimumSectionCount => MinimumSections(this.makeSolid, this.pathGuided);
        /// <summary>
        /// One of four resource IDs, picked from the two mode flags; OnSetAction also uses it as
        /// the title.
        /// </summary>
        public override string GetID()
        {
            if (this.pathGuided)
            {
                return this.makeSolid
                    ? "Constr.Solid.PathLoft"
                    : "Constr.Face.PathLoft";
            }
            return this.makeSolid ? "Constr.Solid.Loft" : "Constr.Face.Loft";
        }
        public override void OnSetAction()
        {
            this.TitleId = this.GetID();
            // This placeholder does not stay: RebuildPreview at the end of this method sets
            // ActiveObject back to null.
            this.ActiveObject = Face.Construct();
            this.sectionsInput = new ConstructAction.GeoObjectInput(
                this.pathGuided
                    ? this.makeSolid
                        ? "Constr.Solid.PathLoft.Sections"
                        : "Constr.Face.PathLoft.Sections"
                    : this.makeSolid
                        ? "Constr.Solid.Loft.Sections"
                        : "Constr.Face.Loft.Sections");
            this.sectionsInput.MultipleInput = true;
            this.sectionsInput.ExcludeDraftLines = true;
            this.sectionsInput.ObjectPickMode = PickMode.lightweightCurves;
            this.sectionsInput.FallbackToNormalPickOnClick = true;
            // Further section picks become optional once enough sections exist, so a selection passed
            // in from the constructor can be finished straight away.
            this.sectionsInput.Optional = this.sections.Count >= this.MinimumSectionCount;
            this.sectionsInput.MouseOverGeoObjectsEvent +=
                this.OnMouseOverSections;
            // Face picking on an empty click is registered only for plain lofts, because
            // TryAddSection rejects face sections when a guide is used.
            if (!this.pathGuided)
            {
                this.sectionsInput.EmptyClickBeforeNormalPickEvent +=
                    this.OnPickFaceOnClick;
            }
            if (this.pathGuided)
            {
                this.guideInput = new ConstructAction.CurveInput(
                    this.makeSolid
                        ? "Constr.Solid.PathLoft.Guide"
                        : "Constr.Face.PathLoft.Guide");
                this.guideInput.PreferPath = true;
                this.guideInput.ExcludeDraftLines = true;
                this.guideInput.ObjectPickMode =
                    PickMode.lightweightCurves;
                this.guideInput.FallbackToBlockChildrenPickOnClick = true;
                this.guideInput.MouseOverCurvesEvent +=
                    this.OnMouseOverGuide;
                this.guideInput.CurveSelectionChangedEvent +=
                    this.OnGuideChanged;
            }
            // The insert-mode choice exists only for solids. Its value is read from and written to
            // Frame.SolidModellingMode rather than kept in this action. The order passed to
            // SetInput is sections, then guide, then mode.
            if (this.makeSolid)
            {
                ConstructAction.MultipleChoiceInput modeInput =
                    new ConstructAction.MultipleChoiceInput(
                    "Constr.Solid.SolidInsertMode",
                    "Constr.Solid.SolidInsertMode.Values");
                modeInput.GetChoiceEvent += this.GetInsertMode;
                modeInput.SetChoiceEvent += this.SetInsertMode;
                if (this.pathGuided)
                {
                    this.SetInput(
                        this.sectionsInput, this.guideInput, modeInput);
                }
                else
                {
                    this.SetInput(this.sectionsInput, modeInput);
                }
            }
            else
            {
                if (this.pathGuided)
                {
                    this.SetInput(this.sectionsInput, this.guideInput);
                }
                else
                {
                    this.SetInput(this.sectionsInput);
                }
            }
            this.ShowAttributes = true;
            base.OnSetAction();
            // Shows and highlights sections already taken from the constructor's selection,
            // selecting the last one.
            this.UpdateInputDisplay(
                this.sections.Count > 0
                    ? this.sections[^1].Original
                    : null);
            this.RebuildPreview();
        }
        private int GetInsertMode()
        {
            return (int)this.Frame.SolidModellingMode;
        }
        /// <summary>
        /// The chosen index is cast straight to the enum, so choice positions must match the enum's
        /// numeric values.
        /// </summary>
        private void SetInsertMode(int value)
        {
            this.Frame.SolidModellingMode =
                (Make3D.SolidModellingMode)value;
        }
        /// <summary>
        /// While the button is not released (up false), this only reports whether any object under
        /// the cursor yields a section path. On release it toggles: a known section is removed;
        /// otherwise the candidate is added with duplicate geometry rejected. Returning false
        /// leaves the pick unhandled.
        /// </summary>
        private bool OnMouseOverSections(
            ConstructAction.GeoObjectInput sender,
            IGeoObject[] objects,
            bool up)
        {
            if (this.Frame?.ActiveView?.Model == null)
            {
                return false;
            }
            IGeoObject candidate = null;
            // Each object is first lifted to its outermost owning Path. The first one that yields
            // a path wins, and the rest are ignored.
            for (int i = 0; i < objects.Length; ++i)
            {
                IGeoObject source = SectionSource(objects[i]);
                if (FindPath(
                    source, this.Frame.ActiveView.Model, out bool _)
                        != null)
                {
                    candidate = source;
                    break;
                }
            }
            if (candidate == null)
            {
                return false;
            }
            if (!up)
            {
                return true;
            }
            // Sections with an Original are found by reference. Model-assembled sections store no
            // Original, so they are found by comparing the rebuilt path with CreatedFromModel.
            int selectionIndex = this.FindSelection(candidate);
            if (selectionIndex < 0)
            {
                selectionIndex = this.FindAssembledSelection(
                    candidate, this.Frame.ActiveView.Model);
            }
            if (selectionIndex >= 0)
            {
                this.sections.RemoveAt(selectionIndex);
                if (this.sections.Count == 0)
                {
                    this.attributeSource = null;
                }
            }
            else
            {
                if (!this.TryAddSection(
                    candidate,
                    this.Frame.ActiveView.Model,
                    true))
                {
                    return false;
                }
            }
            // After each change the input becomes optional once the minimum is met; otherwise the
            // need-two error is shown. For a solid path loft the minimum is one.
            this.sectionsInput.Optional = this.sections.Count >= this.MinimumSectionCount;
            this.sectionsInput.SetError(
                this.sections.Count >= this.MinimumSectionCount
                    ? null
                    : StringTable.GetString(
                        "Constr.Loft.Error.NeedTwo"));
            this.UpdateInputDisplay(candidate);
            this.RebuildPreview();
            return true;
        }
        /// <summary>
        /// Picks faces at sender.currentMousePoint in the view under the mouse, falling back to the
        /// active view, and handles the hits like a released section pick.
        /// </summary>
        private bool OnPickFaceOnClick(
            ConstructAction.GeoObjectInput sender,
            GeoPoint mousePosition)
        {
            GeoObjectList picked =
                (this.CurrentMouseView ?? this.Frame.ActiveView).PickObjects(
                    sender.currentMousePoint,
                    PickMode.singleFace);
            return this.OnMouseOverSections(
                sender, picked.ToArray(), true);
        }
        /// <summary>
        /// Climbs through Path owners, so clicking one segment of a nested path selects the
        /// outermost path. Null stays null.
        /// </summary>
        private static IGeoObject SectionSource(IGeoObject source)
        {
            while (source?.Owner is Path owner)
            {
                source = owner;
            }
            return source;
        }
        /// <summary>
        /// Same hover/release pattern as the section handler: the first curve that yields a valid
        /// guide is the candidate. On release it becomes guidePath and is shown as the input's
        /// selected curve.
        /// </summary>
        private bool OnMouseOverGuide(
            ConstructAction.CurveInput sender,
            ICurve[] curves,
            bool up)
        {
            if (this.Frame?.ActiveView?.Model == null || curves == null)
            {
                return false;
            }
            ICurve candidate = null;
            for (int i = 0; i < curves.Length; ++i)
            {
                if (TryCreateGuidePath(
                    curves[i] as IGeoObject,
                    this.Frame.ActiveView.Model,
                    out Path _))
                {
                    candidate = curves[i];
                    break;
                }
            }
            if (candidate == null)
            {
                return false;
            }
            if (!up)
            {
                return true;
            }
            if (!this.TrySetGuide(candidate as IGeoObject,
                this.Frame.ActiveView.Model))
            {
                return false;
            }
            sender.SetCurves(curves, candidate);
            this.RebuildPreview();
            return true;
        }
        /// <summary>
        /// A null curve clears the guide. A curve that cannot form a guide leaves the previous
        /// guidePath and preview unchanged.
        /// </summary>
        private void OnGuideChanged(
            ConstructAction.CurveInput sender,
            ICurve selectedCurve)
        {
            if (this.Frame?.ActiveView?.Model == null)
            {
                return;
            }
            if (selectedCurve == null)
            {
                this.guidePath = null;
                this.RebuildPreview();
                return;
            }
            if (this.TrySetGuide(selectedCurve as IGeoObject,
                this.Frame.ActiveView.Model))
            {
                this.RebuildPreview();
            }
        }
        /// <summary>
        /// guidePath is overwritten only when a valid path could be built, so a failed attempt
        /// keeps the old guide.
        /// </summary>
        private bool TrySetGuide(IGeoObject source, Model model)
        {
            if (!TryCreateGuidePath(source, model, out Path path))
            {
                return false;
            }
            this.guidePath = path;
            return true;
        }
        /// <summary>
        /// A picked Path is cloned. Any other curve is joined with connected model curves through
        /// Path.CreateFromModel and the result cloned; if nothing can be joined, a one-curve path
        /// is built from a clone. A guide must have curves, be open and not be singular.
        /// </summary>
        private static bool TryCreateGuidePath(
            IGeoObject source,
            Model model,
            out Path path)
        {
            path = null;
            if (source == null ||
                model == null ||
                !IsSolidPathSelectionCandidate(source) ||
                !(source is ICurve curve))
            {
                return false;
            }
            if (source is Path sourcePath)
            {
                path = sourcePath.Clone() as Path;
            }
            else
            {
                path = Path.CreateFromModel(
                    curve,
                    model,
                    true,
                    IsSolidPathSelectionCandidate);
                if (path == null)
                {
                    path = Path.Construct();
                    path.Set(new ICurve[] { curve.Clone() });
                }
                else
                {
                    path = path.Clone() as Path;
                }
            }
            return path != null &&
                path.CurveCount > 0 &&
                !path.IsClosed &&
                !path.IsSingular;
        }
        /// <summary>
        /// Acceptance rules: faces are refused for path lofts. Solids need closed sections, and
        /// non-face sections must also be planar. Shells accept planar or under-determined curves.
        /// Every section must match the first one's closedness, so after an open line a closed
        /// circle is refused. Geometric duplicates are refused only when asked.
        /// </summary>
        private bool TryAddSection(
            IGeoObject source,
            Model model,
            bool rejectDuplicateGeometry)
        {
            source = SectionSource(source);
            Face cap = source as Face;
            if (this.pathGuided && cap != null)
            {
                return false;
            }
            Path path = FindPath(source, model, out bool createdFromModel);
            if (path == null)
            {
                return false;
            }
            if (this.makeSolid &&
                (!path.IsClosed || (cap == null && path.GetPlanarState()
                    != PlanarState.Planar)))
            {
                return false;
            }
            if (!this.makeSolid && cap == null)
            {
                PlanarState state = path.GetPlanarState();
                if (state != PlanarState.Planar &&
                    state != PlanarState.UnderDetermined)
                {
                    return false;
                }
            }
            if (this.sections.Count > 0 &&
                this.sections[0].Path.IsClosed != path.IsClosed)
            {
                return false;
            }
            if (rejectDuplicateGeometry &&
                this.ContainsEquivalentPath(path))
            {
                return false;
            }
            // For a model-assembled path there is no single original object, so only
            // CreatedFromModel is kept; display and cleanup use that instead of Original.
            SectionSelection section = new SectionSelection
            {
                Path = path,
                Original = createdFromModel ? null : source,
                Owner = createdFromModel ? null : source.Owner,
                CreatedFromModel = createdFromModel ? path : null,
                Cap = cap
            };
            this.sections.Add(section);
            if (this.attributeSource == null)
            {
                this.attributeSource = source;
            }
            return true;
        }
        /// <summary>
        /// Matches by object identity, so an equal copy of a picked object is not found.
        /// </summary>
        private int FindSelection(IGeoObject source)
        {
            for (int i = 0; i < this.sections.Count; ++i)
            {
                if (ReferenceEquals(
                    this.sections[i].Original, source))
                {
                    return i;
                }
            }
            return -1;
        }
        /// <summary>
        /// Applies only when the candidate's path is assembled from model curves; it compares that
        /// rebuilt path geometrically with each section's stored CreatedFromModel path.
        /// </summary>
        private int FindAssembledSelection(IGeoObject source, Model model)
        {
            Path path = FindPath(source, model, out bool createdFromModel);
            if (path == null || !createdFromModel)
            {
                return -1;
            }
            for (int i = 0; i < this.sections.Count; ++i)
            {
                if (IsEquivalentPath(this.sections[i].CreatedFromModel, path))
                {
                    return i;
                }
            }
            return -1;
        }
        private bool ContainsEquivalentPath(Path path)
        {
            for (int i = 0; i < this.sections.Count; ++i)
            {
                if (IsEquivalentPath(this.sections[i].Path, path))
                {
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// Samples both paths at 13 parameters, t = 0, 1/12, ..., 1, and keeps the largest point
        /// distance (the | operator) for the same direction and for the reversed direction. The
        /// paths are equivalent when either maximum is within tolerance. Different closedness never
        /// matches.
        /// </summary>
        private static bool IsEquivalentPath(Path existing, Path path)
        {
            if (existing == null ||
                existing.IsClosed != path.IsClosed)
            {
                return false;
            }
            double sameDirection = 0.0;
            double reverseDirection = 0.0;
            for (int sample = 0; sample <= 12; ++sample)
            {
                double t = sample / 12.0;
                sameDirection = Math.Max(
                    sameDirection,
                    existing.PointAt(t) | path.PointAt(t));
                reverseDirection = Math.Max(
                    reverseDirection,
                    existing.PointAt(t) |
                        path.PointAt(1.0 - t));
            }
            BoundingCube extent = path.GetExtent(0.0);
            // The tolerance scales with the path's extent, but never drops below 1 in size. For an
            // extent of 500 the scaled term is 5e-7, used unless Precision.eps * 100 is larger.
            double tolerance = Math.Max(
                Precision.eps * 100.0,
                Math.Max(1.0, extent.Size) * 1e-9);
            if (Math.Min(
                sameDirection, reverseDirection) <= tolerance)
            {
                return true;
            }
            return false;
        }
        private void UpdateInputDisplay(IGeoObject current)
        {
            if (this.sectionsInput == null)
            {
                return;
            }
            List<IGeoObject> originals = new List<IGeoObject>();
            for (int i = 0; i < this.sections.Count; ++i)
            {
                if (this.sections[i].Original != null)
                {
                    originals.Add(this.sections[i].Original);
                }
            }
            IGeoObject selected =
                current != null && originals.Contains(current)
                    ? current
                    : originals.Count > 0
                        ? originals[^1]
                        : null;
            this.sectionsInput.SetGeoObject(
                originals.ToArray(), selected);
        }
        /// <summary>
        /// Only highlights sections (the Original, or the path when there is none) and never builds
        /// geometry. The return value tells whether enough sections, and a guide when needed, exist
        /// to build.
        /// </summary>
        private bool RebuildPreview()
        {
            this.ActiveObject = null;
            this.ShowActiveObject = false;
            foreach (IGeoObject highlight in this.sectionHighlights)
            {
                this.FeedBack.RemoveSelected(highlight);
            }
            this.sectionHighlights.Clear();
            foreach (SectionSelection section in this.sections)
            {
                IGeoObject original = section.Original ?? section.Path;
                this.FeedBack.AddSelected(original);
                this.sectionHighlights.Add(original);
            }
            return this.sections.Count >= this.MinimumSectionCount &&
                (!this.pathGuided || this.guidePath != null);
        }
        /// <summary>
        /// Builds the final object from the current sections. Face sections are refused in subtract
        /// mode, and they also require a plain loft of exactly two sections with equal curve
        /// counts; these go to FaceSectionLoft.Make. All other cases go to Make3D. Any failure sets
        /// an error on the sections input and returns false.
        /// </summary>
        private bool BuildResult()
        {
            this.ActiveObject = null;
            this.ShowActiveObject = false;
            if (this.sections.Count < this.MinimumSectionCount ||
                (this.pathGuided && this.guidePath == null))
            {
                return false;
            }
            List<Path> paths = new List<Path>(this.sections.Count);
            for (int i = 0; i < this.sections.Count; ++i)
            {
                paths.Add(this.sections[i].Path);
            }
            IGeoObject result;
            bool hasFaceSection = this.sections.Exists(
                (SectionSelection section) => section.Cap != null);
            if (hasFaceSection)
            {
                if (this.makeSolid &&
                    this.Frame.SolidModellingMode ==
                        Make3D.SolidModellingMode.subtract)
                {
                    this.sectionsInput?.SetError(
                        StringTable.GetString(
                            "Constr.Loft.Error.FaceInsertMode"));
                    return false;
                }
                if (this.pathGuided ||
                    this.sections.Count != 2 ||
                    this.sections[0].Path.CurveCount !=
                        this.sections[1].Path.CurveCount)
                {
                    this.sectionsInput?.SetError(
                        StringTable.GetString(
                            "Constr.Loft.Error.FaceSections"));
                    return false;
                }
                result = FaceSectionLoft.Make(
                    paths[0],
                    this.sections[0].Cap,
                    paths[1],
                    this.sections[1].Cap,
                    this.makeSolid,
                    this.Frame.Project);
            }
            else
            {
                // A single section is swept along the guide.
                result = this.pathGuided
                    ? (this.makeSolid
                        ? paths.Count == 1
                            ? Make3D.MakePipe(
                                paths[0], this.guidePath, this.Frame.Project) as Solid
                            : Make3D.MakePathLoftSolid(
                                paths, this.guidePath, this.Frame.Project)
                        : (IGeoObject)Make3D.MakePathLoftShell(
                            paths, this.guidePath, this.Frame.Project))
                    : (this.makeSolid
                        ? Make3D.MakeLoftSolid(paths, this.Frame.Project)
                        : (IGeoObject)Make3D.MakeLoftShell(
                            paths, this.Frame.Project));
            }
            // Any builder can return null. MakePipe's result is also cast with as Solid, so a
            // non-solid result ends up here too.
            if (result == null)
            {
                this.sectionsInput?.SetError(
                    StringTable.GetString(
                        "Constr.Loft.Error.Invalid"));
                return false;
            }
            // Attributes come from the first accepted section's source, as kept in
            // attributeSource.
            if (this.attributeSource != null)
            {
                result.CopyAttributes(this.attributeSource);
            }
            this.ActiveObject = result;
            this.ShowActiveObject = true;
            this.sectionsInput?.SetError(null);
            return true;
        }
        /// <summary>
        /// Faces give their boundary. Paths are cloned. Closed curves become one-curve paths. Open
        /// curves are joined with connected model curves, which marks createdFromModel true, or
        /// fall back to a one-curve path. The result is flattened, and if flattening throws, the
        /// unflattened path is kept. Empty results return null.
        /// </summary>
        private static Path FindPath(
            IGeoObject source,
            Model model,
            out bool createdFromModel)
        {
            createdFromModel = false;
            if (source is Face sectionFace &&
                IsSolidPathSelectionCandidate(source))
            {
                return FaceSectionLoft.Boundary(sectionFace);
            }
            if (!IsSolidPathSelectionCandidate(source) || !(source is ICurve curve))
            {
                return null;
            }
            Path path = null;
            if (source is Path explicitPath)
            {
                path = explicitPath.Clone() as Path;
            }
            else if (curve.IsClosed)
            {
                path = Path.Construct();
                path.Set(new ICurve[] { curve.Clone() });
            }
            else
            {
                path = Path.CreateFromModel(
                    curve, model, true, IsSolidPathSelectionCandidate);
                if (path != null)
                {
                    createdFromModel = true;
                }
                else
                {
                    path = Path.Construct();
                    path.Set(new ICurve[] { curve.Clone() });
                }
            }
            if (path == null || path.CurveCount == 0)
            {
                return null;
            }
            try
            {
                path.Flatten();
            }
            catch
            {
            }
            return path.CurveCount > 0 ? path : null;
        }

        /// <summary>
        /// Plain loft check; delegates with pathGuided set to false.
        /// </summary>
        public static bool CanUseSelection(
            GeoObjectList selection,
            Model model,
            bool makeSolid)
        {
            return CanUseSelection(selection, model, makeSolid, false);
        }
        /// <summary>
        /// Checks a selection with the same section/guide split as the constructor, but inspects
        /// the curves directly without building paths. An empty selection is accepted.
        /// </summary>
        public static bool CanUseSelection(
            GeoObjectList selection,
            Model model,
            bool makeSolid,
            bool pathGuided)
        {
            if (model == null)
            {
                return false;
            }
            GeoObjectList source =
                ConstructAction.GetSolidPathSelectionObjects(selection);
            if (source.Count == 0)
            {
                return true;
            }

            int sectionCount = pathGuided && source.Count > MinimumSections(makeSolid, pathGuided)
                ? source.Count - 1
                : source.Count;
            bool? wantedClosed = null;
            for (int i = 0; i < sectionCount; ++i)
            {
                IGeoObject sectionSource = SectionSource(source[i]);
                if (pathGuided && sectionSource is Face)
                {
                    return false;
                }
                if (sectionSource is Face)
                {
                    continue;
                }
                if (!(sectionSource is ICurve curve))
                {
                    return false;
                }
                // Open curves that are not Paths are skipped without checks, since their full path
                // is only known after FindPath joins them with model curves.
                if (!(sectionSource is Path) && !curve.IsClosed)
                {
                    continue;
                }
                PlanarState state = curve.GetPlanarState();
                if (makeSolid)
                {
                    if (!curve.IsClosed ||
                        state != PlanarState.Planar)
                    {
                        return false;
                    }
                }
                if (!makeSolid &&
                    state != PlanarState.Planar &&
                    state != PlanarState.UnderDetermined)
                {
                    return false;
                }
                if (wantedClosed.HasValue &&
                    wantedClosed.Value != curve.IsClosed)
                {
                    return false;
                }
                wantedClosed = curve.IsClosed;
            }
            // For a path loft with a separate guide, the last object must be a curve that is not
            // closed. Unlike sections, it is not lifted to its owning Path first.
            if (pathGuided && sectionCount < source.Count &&
                (!(source[source.Count - 1] is ICurve guide) ||
                guide.IsClosed))
            {
                return false;
            }
            return sectionCount > 0;
        }

        /// <summary>
        /// For a path loft that has enough sections but no guide, Enter is handed to the base
        /// handling while the sections input is not fixed. Otherwise Enter is consumed with a
        /// need-guide error. With enough sections and any needed guide, Enter completes the action.
        /// </summary>
        public override bool OnEnter(object sender)
        {
            if (this.pathGuided && this.guidePath == null)
            {
                if (this.sections.Count >= this.MinimumSectionCount &&
                    !this.sectionsInput.Fixed)
                {
                    return base.OnEnter(sender);
                }
                this.guideInput?.SetError(
                    StringTable.GetString(
                        "Constr.PathLoft.Error.NeedGuide"));
                return true;
            }
            if (this.sections.Count >= this.MinimumSectionCount)
            {
                this.OnDone();
                return true;
            }
            this.sectionsInput?.SetError(
                StringTable.GetString("Constr.Loft.Error.NeedTwo"));
            return base.OnEnter(sender);
        }
        /// <summary>
        /// BuildResult runs first, and a failure leaves the action open with its error shown.
        /// Insertion and the removal of originals run inside one undo frame. In unite or subtract
        /// mode the solid is handed to the model here and cleared from ActiveObject before
        /// base.OnDone runs.
        /// </summary>
        public override void OnDone()
        {
            if (this.completionInProgress)
            {
                return;
            }
            this.completionInProgress = true;
            try
            {
            if (!this.BuildResult())
            {
                return;
            }
            bool applyOriginalChanges = true;
            using (this.Frame.Project.Undo.UndoFrame)
            {
                this.KeepAsLastStyle(this.ActiveObject);
                if (this.makeSolid &&
                    this.Frame.SolidModellingMode ==
                        Make3D.SolidModellingMode.unite)
                {
                    applyOriginalChanges =
                        this.Frame.Project.GetActiveModel()
                            .UniteSolid(this.ActiveObject as Solid, false);
                    this.ActiveObject = null;
                    this.ShowActiveObject = false;
                }
                else if (this.makeSolid &&
                    this.Frame.SolidModellingMode ==
                        Make3D.SolidModellingMode.subtract)
                {
                    applyOriginalChanges =
                        this.Frame.Project.GetActiveModel()
                            .RemoveSolid(this.ActiveObject as Solid, false);
                    this.ActiveObject = null;
                    this.ShowActiveObject = false;
                }
                // When UniteSolid or RemoveSolid returns false, the section originals are left
                // untouched.
                if (applyOriginalChanges)
                {
                for (int i = 0; i < this.sections.Count; ++i)
                {
                    // Picked faces and curves owned by an Edge are never passed to cleanup.
                    // Model-assembled sections pass a null Original together with their
                    // CreatedFromModel path.
                    if (this.sections[i].Original is Face ||
                        this.sections[i].Original?.Owner is Edge)
                    {
                        continue;
                    }
                    Constr3DSketchCleanup.RemoveOriginal(
                        this.Frame,
                        this.sections[i].Original,
                        this.sections[i].Owner,
                        this.sections[i].CreatedFromModel);
                }
                }
                base.OnDone();
            }
            }
            finally
            {
                // Reset in finally, so a later OnDone can run again even after a failed build or
                // an exception.
                this.completionInProgress = false;
            }
        }
    }
}
